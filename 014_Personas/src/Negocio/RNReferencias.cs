/*
 * Rebuilds the references stored for one person, identified by document type and number. It first
 * runs a delete procedure for that person, then inserts each reference from three JSON arrays,
 * tagging each with its own reference type. Each instance resolves one tenant's connection string
 * at construction. auReferencias either owns the connection and transaction or reuses ones a
 * caller hands in, and passes the same command to deleteReferencias and auReferencia, which each
 * run one stored procedure. Those two report failures through an "Error" key; auReferencias turns
 * that key into an exception, so one failure stops the rest and, when it owns the transaction,
 * rolls it back.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Net.Http;
using System.Reflection;
using Trace;
using WE8Persistencia;
using System.Data.SqlClient;
using Newtonsoft.Json.Linq;

namespace Personas.Negocio
{
    public class RNReferencias
    {
        string gsIdLorrinix;
        string gsConexion;
        conectBD goConectBD;
        public RNReferencias (string idkatios)
        {
            gsIdLorrinix = idkatios;
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }      

        /// <summary>
        /// The parameters are optional so a caller running its own transaction can pass its command
        /// and GSQL. The flags below record what this method created, because only those are
        /// committed, rolled back or closed here. jparams must hold TDoc and NDoc; a missing one
        /// throws and is returned as Error.
        /// </summary>
        public JObject auReferencias(JObject jparams,SqlCommand oCmdEjecutar = null,GSQL loSQL = null)
        {
            we7Trace.GetInstance.escribir(0,"addReferencias","Entro");
            JObject joRpta = new JObject();

            string sError = "";
            long lError = 0;
            int count = 0;
            // tran is true only when this method opened the transaction, and closed only when it
            // created the GSQL.
            bool tran = false;
            bool closed = false;

            try
            {
                if (loSQL == null)
                {
                    loSQL = new GSQL(gsConexion); closed = true;
                }
                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
                    tran = true;
                }

                // The delete runs before any insert and on the same command, so with an owned
                // transaction a later failure undoes the delete as well.
                joRpta = deleteReferencias(jparams["TDoc"].ToString(), jparams["NDoc"].ToString(), oCmdEjecutar, loSQL);

                // Sub-calls report failure through an Error key; rethrowing it sends every failure
                // to the one catch that handles rollback and closing.
                if (joRpta["Error"] != null) throw new Exception(joRpta["Error"].ToString());

                if (jparams["Referencias"] != null)
                {
                    // Each element is modified in place, so the caller's jparams ends up with
                    // tiporef, TDocSol and NDocSol on every reference. An element that is not a
                    // JSON object makes the cast throw.
                    foreach (JObject referencia in jparams["Referencias"])
                    {
                        // Type 2 is for Referencias; Referenciasp uses 1 and Referenciasc uses 3.
                        // The integer is stored in the JSON and becomes the string "2" when
                        // ToObject fills the string property tiporef.
                        referencia["tiporef"] = 2;
                        referencia["TDocSol"] = jparams["TDoc"];
                        referencia["NDocSol"] = jparams["NDoc"];

                        Referencia ref0 = new Referencia();
                        // ToObject binds JSON keys to Referencia's properties by name; a missing
                        // id stays 0 and missing strings stay null.
                        ref0 = referencia.ToObject<Referencia>();


                        joRpta = auReferencia(ref0, oCmdEjecutar, loSQL);

                        if (joRpta["Error"] != null) throw new Exception(joRpta["Error"].ToString());
                    }
                }

                if (jparams["Referenciasp"] != null)
                {
                    foreach (JObject referencia in jparams["Referenciasp"])
                    {
                        referencia["tiporef"] = 1;
                        referencia["TDocSol"] = jparams["TDoc"];
                        referencia["NDocSol"] = jparams["NDoc"];

                        Referencia ref0 = new Referencia();
                        ref0 = referencia.ToObject<Referencia>();


                        joRpta = auReferencia(ref0, oCmdEjecutar, loSQL);

                        if (joRpta["Error"] != null) throw new Exception(joRpta["Error"].ToString());
                    }
                }

                if (jparams["Referenciasc"] != null)
                {
                    foreach (JObject referencia in jparams["Referenciasc"])
                    {
                        referencia["tiporef"] = 3;
                        referencia["TDocSol"] = jparams["TDoc"];
                        referencia["NDocSol"] = jparams["NDoc"];

                        Referencia ref0 = new Referencia();
                        ref0 = referencia.ToObject<Referencia>();


                        joRpta = auReferencia(ref0, oCmdEjecutar, loSQL);

                        if (joRpta["Error"] != null) throw new Exception(joRpta["Error"].ToString());
                        count++;
                    }
                }
                // On success joRpta is the empty result of the last sub-call plus this Message, so
                // it has no Error key.
                joRpta["Message"] = "Referencias creadas correctamente.";
            }
            catch (Exception ex)
            {
                // Frame 0 is the method that threw; line and column come back as 0 when no debug
                // symbols are available.
                StackFrame frame = new StackTrace(ex, true).GetFrame(0);

                string retorno = "Error:" + ex.Message + ". Line: " + frame.GetFileLineNumber().ToString() + ", " + frame.GetFileColumnNumber().ToString() + ". Method: " + frame.GetMethod();
                we7Trace.GetInstance.escribir(0, "addReferencia", retorno);
                // A sub-call's Error text ends up nested inside this message, because it was
                // rethrown as ex.Message.
                joRpta["Error"] = retorno;
                // Resetting the flags stops the commit and close below from running again after a
                // failure.
                if (tran) { oCmdEjecutar.Transaction.Rollback(); tran = false; };
                if (closed) { loSQL.closeConnection(); closed = false; }
            }

            // tran can still be true here only when no exception occurred, so the commit happens
            // only on full success.
            if (tran) { oCmdEjecutar.Transaction.Commit(); }

            if (closed) { loSQL.closeConnection(); }

            return joRpta;
        }
        /// <summary>
        /// Inserts or updates one reference through SF_AUREFERENCIA. It opens its own connection,
        /// and later closes it, only when both the command and the GSQL are null. When the caller
        /// passes both, it uses them and leaves closing to the caller.
        /// </summary>
        public JObject auReferencia(Referencia oReferencia, SqlCommand oCmdEjecutar = null,GSQL loSQL = null)
        {
            we7Trace.GetInstance.escribir(0, "auReferencia", "Entro");
            JObject joRpta = new JObject();

            string sError = "";
            long lError = 0;

            // true means the connection belongs to the caller, so the close at the end is skipped.
            bool flagOpenConexion = true;

            if (oCmdEjecutar == null && loSQL==null)
            {
                loSQL = new GSQL(gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                flagOpenConexion = false;
            }

            try
            {
                SqlParameter loParam = new SqlParameter();
                // Cleared because a shared command still holds the previous procedure's
                // parameters.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SF_AUREFERENCIA";
                loParam = oCmdEjecutar.Parameters.Add("@idLorrinix", SqlDbType.VarChar); loParam.Value = gsIdLorrinix;
                loParam = oCmdEjecutar.Parameters.Add("@tdoc", SqlDbType.VarChar); loParam.Value = oReferencia.TDocSol;
                loParam = oCmdEjecutar.Parameters.Add("@ndoc", SqlDbType.VarChar); loParam.Value = oReferencia.NDocSol;
                loParam = oCmdEjecutar.Parameters.Add("@idreferencia", SqlDbType.VarChar); loParam.Value = oReferencia.Ndoc;
                loParam = oCmdEjecutar.Parameters.Add("@celular", SqlDbType.VarChar); loParam.Value = oReferencia.Celular;
                loParam = oCmdEjecutar.Parameters.Add("@nombre", SqlDbType.VarChar); loParam.Value = oReferencia.Nombre;
                loParam = oCmdEjecutar.Parameters.Add("@obs1", SqlDbType.VarChar); loParam.Value = oReferencia.Observacion;
                loParam = oCmdEjecutar.Parameters.Add("@obs2", SqlDbType.VarChar); loParam.Value = oReferencia.Nombre_encargado;
                // tiporef and tiempoconocer are strings bound to Int parameters, so the provider
                // converts them at execution. For example, "2" becomes 2, while a non-numeric
                // value makes execution throw, and that is returned as Error.
                loParam = oCmdEjecutar.Parameters.Add("@tiporef", SqlDbType.Int); loParam.Value = oReferencia.tiporef;
                loParam = oCmdEjecutar.Parameters.Add("@tiempoconocer", SqlDbType.Int); loParam.Value = oReferencia.tiempoconocer;
                loParam = oCmdEjecutar.Parameters.Add("@email", SqlDbType.VarChar); loParam.Value = oReferencia.Correo;
                loParam = oCmdEjecutar.Parameters.Add("@ciudad", SqlDbType.VarChar); loParam.Value = oReferencia.Ciudad;
                // Some parameters are filled from differently named properties: @horarioref takes
                // Uaniorenovado, @direccion takes Estado_matricula and @obs2 takes
                // Nombre_encargado.
                loParam = oCmdEjecutar.Parameters.Add("@horarioref", SqlDbType.VarChar); loParam.Value = oReferencia.Uaniorenovado;
                loParam = oCmdEjecutar.Parameters.Add("@telefono", SqlDbType.VarChar); loParam.Value = oReferencia.telefono;
                loParam = oCmdEjecutar.Parameters.Add("@direccion", SqlDbType.VarChar); loParam.Value = oReferencia.Estado_matricula;
                loParam = oCmdEjecutar.Parameters.Add("@parentezco", SqlDbType.VarChar); loParam.Value = oReferencia.Parentesco;
                loParam = oCmdEjecutar.Parameters.Add("@actividad", SqlDbType.VarChar); loParam.Value = oReferencia.Actividad;
                // The int id is sent as VarChar, so 0 goes out when the JSON had no id.
                loParam = oCmdEjecutar.Parameters.Add("@idkey", SqlDbType.VarChar); loParam.Value = oReferencia.id;
                
                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                // Any text in sError counts as a failure, even when lError is 0.
                if (lError != 0 || sError != "") throw new Exception("CodeError: " + lError + ", Message: " + sError);
            }
            catch (Exception ex)
            {
                StackFrame frame = new StackTrace(ex, true).GetFrame(0);

                string retorno = "Error:" + ex.Message + ". Line: " + frame.GetFileLineNumber().ToString() + ", " + frame.GetFileColumnNumber().ToString() + ". Method: " + frame.GetMethod();
                we7Trace.GetInstance.escribir(0, "auReferencia", retorno);
                joRpta["Error"] = retorno;
            }

            if(!flagOpenConexion)loSQL.closeConnection();

            return joRpta;
        }

        /// <summary>
        /// Runs SF_DELETEREFERENCIAS for one person's TDoc and NDoc, with the same
        /// connection-ownership rule and Error reporting as auReferencia. auReferencias calls it on
        /// the shared command before any insert.
        /// </summary>
        public JObject deleteReferencias(string TDoc,string NDoc,SqlCommand oCmdEjecutar = null ,GSQL loSQL = null)
        {
            we7Trace.GetInstance.escribir(0,"deleteReferencias","Entro");
            JObject joRpta = new JObject();

            string sError = "";
            long lError = 0;
            bool flagOpenConexion = true;
            

            if (oCmdEjecutar == null && loSQL == null)
            {
                loSQL = new GSQL(gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                flagOpenConexion = false;
            }

            try
            {
                SqlParameter loParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SF_DELETEREFERENCIAS";
                loParam = oCmdEjecutar.Parameters.Add("@idLorrinix", SqlDbType.VarChar); loParam.Value = gsIdLorrinix;
                loParam = oCmdEjecutar.Parameters.Add("@tdoc", SqlDbType.VarChar); loParam.Value = TDoc;
                loParam = oCmdEjecutar.Parameters.Add("@ndoc", SqlDbType.VarChar); loParam.Value = NDoc;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0 || sError != "") throw new Exception("CodeError: " + lError + ", Message: " + sError);
            }
            catch (Exception ex)
            {
                StackFrame frame = new StackTrace(ex, true).GetFrame(0);

                string retorno = "Error:" + ex.Message + ". Line: " + frame.GetFileLineNumber().ToString() + ", " + frame.GetFileColumnNumber().ToString() + ". Method: " + frame.GetMethod();
                we7Trace.GetInstance.escribir(0, "deleteReferencias", retorno);
                joRpta["Error"] = retorno;
            }

            if (!flagOpenConexion) loSQL.closeConnection();

            return joRpta;
        }


        /// <summary>
        /// Target type for each JSON reference in auReferencias. Values bind only where property
        /// names match the JSON keys, and every property except id is a string, including the two
        /// sent as Int parameters.
        /// </summary>
        public class Referencia
        {
            public string TDocSol { get; set; }
            public string NDocSol { get; set; }
            public string Ndoc { get; set; }
            public string Celular { get; set; }
            public string Nombre { get; set; }
            public string Observacion { get; set; }
            public string Nombre_encargado { get; set; }
            public string tiporef { get; set; }
            public string tiempoconocer { get; set; }
            public string Correo { get; set; }
            public string Ciudad { get; set; }
            public string Uaniorenovado { get; set; }
            public string telefono { get; set; }
            public string Estado_matricula { get; set; }
            public string Parentesco { get; set; }
            public string Actividad { get; set; }
            public int id { get; set;} 
        }
    }
}
