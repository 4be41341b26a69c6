/*
 * Writes a person's contact data, addresses, type records, references and catalogs to SQL Server
 * through GSQL, with one stored procedure call per record on a shared SqlCommand. Entry points
 * such as auPContacto, addPContactoEmail, auReferencia and addReferenciasFromList open a
 * transaction with crearTransaccion and call helpers that take the command, connection and
 * lError/sError pair by ref. They then commit and close on success, or roll back and close on
 * failure. Helpers that require the caller's command never commit; they clear the parameters, set
 * a procedure name and report failure through lError and sError, which callers test after each
 * call. Results come back as a RESPUESTA XML document with ERROR and DESCRIPCION, as a JObject, as
 * a string code or as the updated model.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using WE7EncCLV;
using Newtonsoft.Json.Linq;
using Trace;
using Personas.Models;
using Personas.Models.TCI;
using Personas.Models.Tipos;
using WE8Persistencia;
using System.Data;
using System.Data.SqlClient;
using WE8Generales;

namespace Personas.Negocio
{
    public partial class RNPersona
    {

        /// <summary>
        /// Writes a contact in its own transaction by delegating to auPContactoTrx, passing bDel
        /// through and giving it a PNatural that carries only the contact's document type and
        /// number. On success DESCRIPCION holds the IdContacto that comes back on the returned
        /// contact; on any exception it rolls back and answers ERROR 10003 with lError as
        /// DESCRIPCION.
        /// </summary>
        public XmlDocument auPContacto(PContacto oPContacto, bool bDel = false) 
        {
            Persona persona = new PNatural();
            XmlDocument xmlDoc = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            // The command carries the open transaction that both the commit and the rollback below
            // act on.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

            try
            {
                persona.TipoDoc = oPContacto.TDoc;
                persona.NoDoc = oPContacto.NDoc;

                // auPContactoTrx runs on the same command and connection and may set lError and
                // sError, which are checked next; the contact it returns replaces the argument.
                oPContacto = auPContactoTrx(oPContacto, persona, ref oCmdEjecutar, ref loSQL, ref lError, ref sError, bDel);

                // A nonzero lError is turned into an exception so the single catch path does the
                // rollback. Example: lError 547 yields ERROR 10003 with DESCRIPCION 547, while an
                // exception thrown before lError changes yields DESCRIPCION 0.
                if (lError != 0)
                {
                    throw new Exception("Error a insertar en PContacto");
                }

                oCmdEjecutar.Transaction.Commit();
                loSQL.closeConnection();

                we7Trace.GetInstance.escribir(1, "empresa_AddPersonaFondo", "Salió");
                // DESCRIPCION carries the id returned on oPContacto; for example, an id of 15
                // gives <DESCRIPCION>15</DESCRIPCION>.
                xmlDoc.LoadXml("<RESPUESTA>" +
                                    "<ERROR>0</ERROR>" +
                                    "<DESCRIPCION>" + oPContacto.IdContacto.ToString() + "</DESCRIPCION>" +
                               "</RESPUESTA>");

                return xmlDoc;
            }
            catch (Exception ex)
            {
                // The trace records sError rather than the exception text.
                we7Trace.GetInstance.escribir(1, "empresa_AddPersonaFondo", "Error: " + sError);
                oCmdEjecutar.Transaction.Rollback();
                loSQL.closeConnection();

                xmlDoc.LoadXml("<RESPUESTA>" +
                                    "<ERROR>10003</ERROR>" +
                                    "<DESCRIPCION>" + lError.ToString() + "</DESCRIPCION>" +
                               "</RESPUESTA>");

                return xmlDoc;
            }
        }

        /// <summary>
        /// Adds an e-mail contact for a person in its own transaction through ADDPCONTACTOEMAIL,
        /// reading the tdoc, ndoc and email keys of the JSON object. Success returns ERROR 0 with
        /// an empty DESCRIPCION; failure rolls back and returns ERROR 10003 with lError.
        /// </summary>
        public XmlDocument addPContactoEmail(JObject data) 
        {
            XmlDocument xmlDoc = new XmlDocument();

            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

            try
            {
                SqlParameter loParametro = new SqlParameter();
                // Parameters are cleared first because the methods here reuse one command object
                // across successive procedure calls.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "ADDPCONTACTOEMAIL";
                // Every procedure in this file receives gsIdLorrinix as its first parameter,
                // together with the document type and number that identify the person.
                loParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParametro.Value = gsIdLorrinix;
                loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loParametro.Value = data["tdoc"];
                loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loParametro.Value = data["ndoc"];
                loParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
                loParametro.Value = data["email"];

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

                // The nonzero lError is turned into an exception so the catch block performs the
                // rollback.
                if (lError != 0)
                {
                    throw new Exception("Error insertando correo nuevo");
                }

                oCmdEjecutar.Transaction.Commit();
                loSQL.closeConnection();

                xmlDoc.LoadXml("<RESPUESTA>" +
                                    "<ERROR>0</ERROR>" +
                                    "<DESCRIPCION></DESCRIPCION>" +
                               "</RESPUESTA>");

                return xmlDoc;
            }
            catch (Exception ex)
            {
                oCmdEjecutar.Transaction.Rollback();
                loSQL.closeConnection();

                xmlDoc.LoadXml("<RESPUESTA>" +
                                    "<ERROR>10003</ERROR>" +
                                    "<DESCRIPCION>" + lError.ToString() + "</DESCRIPCION>" +
                               "</RESPUESTA>");

                return xmlDoc;
            }
        }

        /// <summary>
        /// Inserts an address through PRS_addPDirecciones, either inside a caller's transaction or
        /// in one it opens itself. bCerrar starts true and becomes false as soon as this method has
        /// to create the connection or the command, and only then does it commit or roll back and
        /// close. When the caller passes both, the caller decides the transaction's outcome and
        /// this method only reports the result as XML.
        /// </summary>
        public XmlDocument addPDirecciones(PDirecciones pDirecciones, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            long lError = 0;
            string sError = string.Empty;
            XmlDocument xmlDoc = new XmlDocument();

            GSQL realLoSQL = new GSQL(gsConexion);

            bool bCerrar = true;

            if (loSQL == null)
            {
                bCerrar = false;
                loSQL = new GSQL(gsConexion);
            }

            // Example: called with neither argument, both branches run, bCerrar ends false and the
            // address is committed here; called with a caller's command and GSQL, bCerrar stays
            // true and nothing is committed.
            if (oCmdEjecutar == null)
            {
                bCerrar = false;
                oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            }

            try
            {

                SqlParameter loParametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PRS_addPDirecciones";
                loParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParametro.Value = gsIdLorrinix;
                loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.TDoc;
                loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.NDoc;
                loParametro = oCmdEjecutar.Parameters.Add("@TDIRECCION", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.TDireccion;
                loParametro = oCmdEjecutar.Parameters.Add("@LINEA1", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.Linea1;
                loParametro = oCmdEjecutar.Parameters.Add("@LINEA2", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.Linea2;
                loParametro = oCmdEjecutar.Parameters.Add("@CODPAIS", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.CodPais;
                loParametro = oCmdEjecutar.Parameters.Add("@CODDANE", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.CodDane;
                loParametro = oCmdEjecutar.Parameters.Add("@TELEFONO", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.Telefono;
                loParametro = oCmdEjecutar.Parameters.Add("@CODESTADO", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.CodEstado;
                loParametro = oCmdEjecutar.Parameters.Add("@CODCIUDAD", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.CodCiudad;
                // PCNoContrato is the only integer parameter; the other address fields are sent as
                // VarChar.
                loParametro = oCmdEjecutar.Parameters.Add("@PCNOCONTRATO", SqlDbType.Int);
                loParametro.Value = pDirecciones.PCNoContrato;
                loParametro = oCmdEjecutar.Parameters.Add("@BARRIO", SqlDbType.VarChar);
                loParametro.Value = pDirecciones.Barrio;

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

                if (lError != 0)
                {
                    throw new Exception("Error a insertar en PDireccion");
                }

                // Commit and close happen only for a transaction this method opened, since an
                // enclosing transaction must stay open for the caller's later steps.
                if (!bCerrar)
                {
                    oCmdEjecutar.Transaction.Commit();
                    loSQL.closeConnection();
                }

                xmlDoc.LoadXml("<RESPUESTA>" +
                                    "<ERROR>0</ERROR>" +
                                    "<DESCRIPCION></DESCRIPCION>" +
                               "</RESPUESTA>");

                return xmlDoc;
            }
            catch (Exception ex)
            {
                // On failure an enclosing transaction is left untouched, so the caller has to read
                // ERROR 10003 in the returned XML and roll back itself.
                if (!bCerrar)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loSQL.closeConnection();
                }

                xmlDoc.LoadXml("<RESPUESTA>" +
                                   "<ERROR>10003</ERROR>" +
                                   "<DESCRIPCION>" + lError.ToString() + "</DESCRIPCION>" +
                               "</RESPUESTA>");

                return xmlDoc;
            }
        }

        /// <summary>
        /// Deletes a person's address for a contract number through TF_delPDireccion and answers
        /// with a JObject holding either a message entry or an Error entry. Unlike addPDirecciones,
        /// it tracks the connection and the transaction with separate flags. It therefore closes
        /// only a GSQL it created, and commits or rolls back only a transaction it opened.
        /// </summary>
        public JObject delPDireccion(PDirecciones pdireccion, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            JObject response = new JObject();
            long lError = 0;
            string sError = string.Empty;

            bool bCloseSql = false;
            bool bCloseTrans = false;

            // Creation happens inside the try, so a failure while building the connection or
            // transaction also ends in the Error response.
            try
            {
                if (loSQL == null)
                {
                    loSQL = new GSQL(gsConexion);
                    bCloseSql = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
                    bCloseTrans = true;
                }

                SqlParameter loParametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "TF_delPDireccion";
                loParametro = oCmdEjecutar.Parameters.Add("@ID_LORRINIX", SqlDbType.VarChar);
                loParametro.Value = gsIdLorrinix;
                loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loParametro.Value = pdireccion.TDoc;
                loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loParametro.Value = pdireccion.NDoc;
                loParametro = oCmdEjecutar.Parameters.Add("@PCNoContrato", SqlDbType.VarChar);
                loParametro.Value = pdireccion.PCNoContrato;

                // This procedure runs through sql_EjecutaSPQuery; failure still arrives through
                // lError, and sError becomes part of the thrown message.
                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);

                if (lError != 0) throw new Exception("Error al eliminar direccion: " + sError);

                response["message"] = "Direccion eliminada";

            }
            catch (Exception ex)
            {

                if (bCloseTrans)
                {
                    oCmdEjecutar.Transaction.Rollback();
                }

                if (bCloseSql)
                {
                    loSQL.closeConnection();
                }

                // The Error value is the exception text, e.g. "Error al eliminar direccion: "
                // followed by sError when the procedure failed.
                response["Error"] = ex.Message;

                return response;
            }

            // Commit sits after the try block, so it runs only when no exception was raised, and
            // only for a transaction created above.
            if (bCloseTrans)
            {
                oCmdEjecutar.Transaction.Commit();
            }

            if (bCloseSql)
            {
                loSQL.closeConnection();
            }

            return response;
        }

        /// <summary>
        /// Records a type association for a person, together with its owner fields, through
        /// add_perXTipo, then writes each entry of ADICIONALES through addPerXTipoAdicional on the
        /// same command. It never commits: the caller owns the transaction and reads lError and
        /// sError afterwards.
        /// </summary>
        public void addPerXTipo(PerXTipo per_tipo, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter loParametro = new SqlParameter();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "add_perXTipo";
            loParametro = oCmdEjecutar.Parameters.Add("@ID_LORRINIX", SqlDbType.VarChar);
            loParametro.Value = gsIdLorrinix;
            loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            loParametro.Value = per_tipo.TDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            loParametro.Value = per_tipo.NDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.VarChar);
            loParametro.Value = per_tipo.Id;
            loParametro = oCmdEjecutar.Parameters.Add("@NdocOwner", SqlDbType.VarChar);
            loParametro.Value = per_tipo.ndocOwner;
            loParametro = oCmdEjecutar.Parameters.Add("@TdocOwner", SqlDbType.VarChar);
            loParametro.Value = per_tipo.tdocOwner;
            loParametro = oCmdEjecutar.Parameters.Add("@IDUbicacionOwner", SqlDbType.VarChar);
            loParametro.Value = per_tipo.IDUbicacionOwner;

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

            // Additional values are written only if the main row succeeded, and the loop stops at
            // the first detail that leaves lError nonzero. Example: with three details and the
            // second failing, the third is skipped and lError keeps the second call's code.
            if (lError == 0)
            {
                foreach (PerXTipoAdicionales pxha in per_tipo.ADICIONALES)
                {
                    if (lError == 0)
                    {
                        addPerXTipoAdicional(per_tipo, pxha, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                    }
                    else
                        break;
                }
            }

        }

        /// <summary>
        /// Writes one additional value of a type record through au_perXTipoAdicional, keyed by the
        /// parent's document and Id plus the detail's IdDetalle. The procedure's result lands in
        /// the caller's lError and sError.
        /// </summary>
        public void addPerXTipoAdicional(PerXTipo per_tipo, PerXTipoAdicionales per_tipo_adicional, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter loParametro = new SqlParameter();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "au_perXTipoAdicional";
            loParametro = oCmdEjecutar.Parameters.Add("@ID_LORRINIX", SqlDbType.VarChar);
            loParametro.Value = gsIdLorrinix;
            loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            loParametro.Value = per_tipo.TDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            loParametro.Value = per_tipo.NDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.VarChar);
            loParametro.Value = per_tipo.Id;
            loParametro = oCmdEjecutar.Parameters.Add("@IDDETALLE", SqlDbType.VarChar);
            loParametro.Value = per_tipo_adicional.IdDetalle;
            loParametro = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
            // A null Valor is sent as the string "0" rather than as a database null.
            loParametro.Value = (per_tipo_adicional.Valor != null) ? per_tipo_adicional.Valor : "0";

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

        }

        #region Referencias

        public Referencia auReferenciaTrx(Referencia oReferencia, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError, bool bDel = false)
        {
            SqlParameter loParametro = new SqlParameter();

            EncClv loEnc = new EncClv();
            XmlDocument xmlDoc2 = new XmlDocument();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_AUReferenciaV2";
            loParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParametro.Value = gsIdLorrinix;
            loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.Int);
            loParametro.Value = oReferencia.TDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            loParametro.Value = oReferencia.NDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@IdReferencia", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.IdReferencia != null) ? oReferencia.IdReferencia : "";
            loParametro = oCmdEjecutar.Parameters.Add("@CelularReferencia", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.CelularReferencia != null) ? oReferencia.CelularReferencia : "";
            loParametro = oCmdEjecutar.Parameters.Add("@IdRefValidado", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.IdRefValidado != null) ? oReferencia.IdRefValidado : "";
            loParametro = oCmdEjecutar.Parameters.Add("@IdKey", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.IdKey != null) ? oReferencia.IdKey : "";
            loParametro = oCmdEjecutar.Parameters.Add("@FechaSolicitud", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.FechaSolicitud != null) ? oReferencia.FechaSolicitud : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Nombre != null) ? oReferencia.Nombre : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Obsv1", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Obsv1 != null) ? oReferencia.Obsv1 : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Obsv2", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Obsv2 != null) ? oReferencia.Obsv2 : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Telefono", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Telefono != null) ? oReferencia.Telefono : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Direccion", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Direccion != null) ? oReferencia.Direccion : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Parentezco", SqlDbType.Int);
            loParametro.Value = oReferencia.Parentezco;
            loParametro = oCmdEjecutar.Parameters.Add("@TiempoConocer", SqlDbType.Int);
            loParametro.Value = oReferencia.TiempoConocer;
            loParametro = oCmdEjecutar.Parameters.Add("@Actividad", SqlDbType.Int);
            loParametro.Value = oReferencia.Actividad;
            loParametro = oCmdEjecutar.Parameters.Add("@Email", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Email != null) ? oReferencia.Email : "";
            loParametro = oCmdEjecutar.Parameters.Add("@TipoReferencia", SqlDbType.Int);
            loParametro.Value = oReferencia.TipoReferencia;
            loParametro = oCmdEjecutar.Parameters.Add("@Ciudad", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Ciudad != null) ? oReferencia.Ciudad : "";
            loParametro = oCmdEjecutar.Parameters.Add("@HorarioReferenciacion", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.HorarioReferenciacion != null) ? oReferencia.HorarioReferenciacion : "";
            loParametro = oCmdEjecutar.Parameters.Add("@DELETE", SqlDbType.Bit);
            loParametro.Value = bDel;

            // The whole InnerText of the returned document is taken as the reference id, so the
            // procedure's result must contain only that value; callers check lError before
            // trusting it.
            xmlDoc2 = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

            oReferencia.IdReferencia = xmlDoc2.InnerText;

            return oReferencia;
        }

        /// <summary>
        /// Runs auReferenciaTrx in its own transaction and returns the updated reference. If lError
        /// is nonzero or anything throws, it rolls back and returns null, so callers detect failure
        /// by the null result and the detail only reaches the trace as sError.
        /// </summary>
        public Referencia auReferencia(Referencia oReferencia, bool bDel = false) 
        {
            XmlDocument xmlDoc = new XmlDocument();
            Referencia respref = new Referencia();
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            SqlCommand oCmdEjecutar =  loSQL.crearTransaccion(ref lError, ref sError);
            try
            {

                // auReferenciaTrx mutates and returns the same instance, so oReferencia's
                // IdReferencia has already changed even if the transaction is later rolled back.
                respref = auReferenciaTrx(oReferencia, ref oCmdEjecutar, ref loSQL, ref lError, ref sError, bDel);
                if (lError != 0)
                {
                    throw new Exception("Error a insertar en Referencia");
                }

                oCmdEjecutar.Transaction.Commit();
                loSQL.closeConnection();

                we7Trace.GetInstance.escribir(1, "auReferencia", "Salió");

                return respref;
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "auReferencia", "Error: " + sError);
                oCmdEjecutar.Transaction.Rollback();
                loSQL.closeConnection();
                return null;
            }
        }

        /// <summary>
        /// Writes a reference built from a phone contact through AUReferenciaDesdeContactos,
        /// sending only the name, telephone and e-mail besides the person's document. It returns
        /// the object with IdReferencia set to the result's InnerText. Like auReferenciaTrx, it
        /// runs in the caller's transaction and leaves the commit to the caller.
        /// </summary>
        public Referencia auReferenciaDesdeContactos(Referencia oReferencia, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter loParametro = new SqlParameter();
            EncClv loEnc = new EncClv();
            XmlDocument xmlDoc2 = new XmlDocument();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "AUReferenciaDesdeContactos";
            loParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParametro.Value = gsIdLorrinix;
            loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.Int);
            loParametro.Value = oReferencia.TDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            loParametro.Value = oReferencia.NDoc;
            loParametro = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Nombre != null) ? oReferencia.Nombre : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Telefono", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Telefono != null) ? oReferencia.Telefono : "";
            loParametro = oCmdEjecutar.Parameters.Add("@Email", SqlDbType.VarChar);
            loParametro.Value = (oReferencia.Email != null) ? oReferencia.Email : "";

            xmlDoc2 = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

            oReferencia.IdReferencia = xmlDoc2.InnerText;

            return oReferencia;

        }

        /// <summary>
        /// Converts phone contacts into references for the person given by sTDoc and sNDoc and
        /// stores them all through addReferenciasFromList, whose XML answer it returns. Contacts
        /// for which contactoMobileToReferencia returns null are dropped; for example, five
        /// contacts with two nulls give a list of three.
        /// </summary>
        public XmlDocument addReferenciasDesdeContactos(List<ContactoMobile> olContactoMobile, string sTDoc, string sNDoc)
        {
            List<Referencia> olReferencias = new List<Referencia>();
            XmlDocument xmlLdoc = new XmlDocument();

            we7Trace.GetInstance.escribir(1, "addReferenciasDesdeContactos", "Entró");

            foreach (ContactoMobile cmkv in olContactoMobile)
            {
                Referencia oReferencia = new Referencia();
                // The Referencia created here only serves to call contactoMobileToReferencia,
                // whose result replaces it.
                oReferencia = oReferencia.contactoMobileToReferencia(cmkv, gsIdLorrinix, sTDoc, sNDoc);

                if (oReferencia != null)
                {
                    olReferencias.Add(oReferencia);
                }
            }

            // An empty list still reaches addReferenciasFromList, which then commits nothing and
            // answers OK.
            xmlLdoc = addReferenciasFromList(olReferencias);

            we7Trace.GetInstance.escribir(1, "addReferenciasDesdeContactos", "Salió");
            return xmlLdoc;
        }

        /// <summary>
        /// Stores a list of references in one transaction, so either every reference with a
        /// telephone is written or none is. Success returns ERROR 0 with DESCRIPCION OK. Failure
        /// returns ERROR 1000 with lError and sError run together in DESCRIPCION; for example,
        /// lError 3 and sError "dup" give 3dup.
        /// </summary>
        public XmlDocument addReferenciasFromList(List<Referencia> olReferencias)
        {
            XmlDocument xmlLdoc = new XmlDocument();

            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            // One transaction spans the whole list, and the commit below is reached only after
            // every reference was written.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

            we7Trace.GetInstance.escribir(1, "addReferenciasFromList", "Entró");

            try
            {
                foreach (Referencia oReferencia in olReferencias)
                {
                    // Only references whose Telefono is exactly the empty string are skipped; a
                    // null Telefono is still sent to the procedure.
                    if (oReferencia.Telefono != "")
                    {
                        // lError is checked after each call, so a failed procedure stops the loop
                        // and rolls back.
                        auReferenciaDesdeContactos(oReferencia, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);

                        if (lError != 0)
                        {
                            throw new Exception("Error a insertar en Referencia");
                        }
                    }
                }

                oCmdEjecutar.Transaction.Commit();
                loSQL.closeConnection();

                xmlLdoc.LoadXml("<RESPUESTA>" +
                                    "<ERROR>0</ERROR>" +
                                    "<DESCRIPCION>OK</DESCRIPCION>" +
                                "</RESPUESTA>");

                we7Trace.GetInstance.escribir(1, "addReferenciasFromList", "Salió OK");
            }
            catch (Exception ex)
            {
                // Rolling back also undoes the references already written earlier in the loop.
                oCmdEjecutar.Transaction.Rollback();
                loSQL.closeConnection();

                xmlLdoc.LoadXml("<RESPUESTA>" +
                                    "<ERROR>1000</ERROR>" +
                                    "<DESCRIPCION>" + lError + sError + "</DESCRIPCION>" +
                                "</RESPUESTA>");

                we7Trace.GetInstance.escribir(1, "addReferenciasFromList", "Salió Error: " + ex.Message);
            }

            return xmlLdoc;
        }

        #endregion

        #region Key

        /// <summary>
        /// Regenerates the validation data for one contact with generarValidacionContactoPersona
        /// and resends it by e-mail or SMS according to Tipo. It returns "0" on success, "1000"
        /// when no contact comes back, "2000" for any Tipo other than CORREO or MOVIL, and
        /// otherwise the ERROR text from the sender's RESPUESTA document.
        /// </summary>
        public string reenviarNotificacion(PContacto oPContacto, string sNombre = "") 
        {
            oPContacto = generarValidacionContactoPersona(oPContacto);

            if (oPContacto != null)
            {
                XmlDocument xmlDoc;

                // sNombre goes only to the e-mail sender; the SMS path uses the contact alone.
                switch (oPContacto.Tipo)
                {
                    case "CORREO":
                        xmlDoc = reenviarCorreoVerificacion(oPContacto, sNombre);
                        break;
                    case "MOVIL":
                        xmlDoc = reenviarSMSVerificacion(oPContacto);
                        break;
                    default:
                        return "2000";
                }

                // Any ERROR other than "0" is handed back as the method's result, so callers
                // compare against the string "0".
                if (xmlDoc == null || xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null || xmlDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")//error
                {
                    return xmlDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText;
                }
                else
                {
                    return "0";
                }
            }
            else
            {
                return "1000";
            }

        }

        /// <summary>
        /// Resends notifications for several contacts that share one key. generarKeyContacto is
        /// called once, using the first contact's Tipo, and its result is stored in each contact's
        /// IdKey just before that contact's resend. The loop stops at the first code other than "0"
        /// and returns it; an empty list returns "2000".
        /// </summary>
        public string reenviarNotificacion(List<PContacto> olPContactos, string sNombre = "")
        {
            string sResponse = "0";

            if (olPContactos.Count > 0)
            {
                // The key depends only on the first contact, so a list that mixes CORREO and MOVIL
                // contacts gets a key derived from the first one's type.
                string sKey = generarKeyContacto(null, olPContactos[0].Tipo, olPContactos[0]);

                foreach (PContacto oPContacto in olPContactos)
                {
                    // Example: with three contacts where the second returns "1000", the third is
                    // never sent and "1000" is returned; if all succeed the result stays "0".
                    if (sResponse == "0")
                    {
                        oPContacto.IdKey = sKey;
                        sResponse = reenviarNotificacion(oPContacto, sNombre);

                    }
                    else
                    {
                        return sResponse;
                    }
                }

                return sResponse;
            }
            else
            {
                return "2000";
            }
        }

        #endregion

        #region Iternos

        /// <summary>
        /// Writes each catalog of a person through SP_AUCATALOGOS, which returns the catalog id as
        /// a single value. It then writes every additional value of that catalog through
        /// SP_AUCATALOGOSADICIONALES under that id. Everything runs on the caller's command and
        /// transaction, nothing is committed or closed here, and results reach the caller through
        /// lError and sError.
        /// </summary>
        public void addCatalogoXComercial(List<Catalogos> olCatalogos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter loParametro = new SqlParameter();
            EncClv loEnc = new EncClv();
            XmlDocument xmlDoc2 = new XmlDocument();

            try
            {
                foreach (Catalogos ocatalogo in olCatalogos)
                {
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "SP_AUCATALOGOS";
                    loParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                    loParametro.Value = gsIdLorrinix;
                    loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                    loParametro.Value = ocatalogo.Tdoc;
                    loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                    loParametro.Value = ocatalogo.Ndoc;
                    loParametro = oCmdEjecutar.Parameters.Add("@IDCATALOGO", SqlDbType.Int);
                    loParametro.Value = ocatalogo.IdCatalogo;
                    loParametro = oCmdEjecutar.Parameters.Add("@NOMBRE", SqlDbType.VarChar);
                    loParametro.Value = ocatalogo.Nombre;

                    // The returned id, not ocatalogo.IdCatalogo, keys the additional rows, so the
                    // details attach to whatever id the procedure reports, which may differ from
                    // the one sent.
                    string idcatalogo = loSQL.sql_valorSPQuery(oCmdEjecutar, ref lError, ref sError);

                    // A failed catalog call skips that catalog's additional values.
                    if (lError == 0)
                    {
                        foreach (AdicionalesCatalogo oAdicionalCatalogo in ocatalogo.Adicionales)
                        {
                            oCmdEjecutar.Parameters.Clear();
                            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                            oCmdEjecutar.CommandText = "SP_AUCATALOGOSADICIONALES";
                            loParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                            loParametro.Value = gsIdLorrinix;
                            loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                            loParametro.Value = ocatalogo.Tdoc;
                            loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                            loParametro.Value = ocatalogo.Ndoc;
                            loParametro = oCmdEjecutar.Parameters.Add("@IDCATALOGO", SqlDbType.Int);
                            loParametro.Value = idcatalogo;
                            loParametro = oCmdEjecutar.Parameters.Add("@IDADICIONAL", SqlDbType.Int);
                            loParametro.Value = oAdicionalCatalogo.Id;
                            loParametro = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
                            loParametro.Value = oAdicionalCatalogo.Valor;

                            xmlDoc2 = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                        }
                    }

                }
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Removes the catalogs of a person, identified by TipoDoc and NoDoc, through DELCATALOGOS
        /// on the caller's command and transaction. It neither commits nor closes; the caller reads
        /// lError and sError to decide what to do.
        /// </summary>
        public void delCatalogoXComercial(PNatural oPersona, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter loParametro = new SqlParameter();
            EncClv loEnc = new EncClv();
            XmlDocument xmlDoc2 = new XmlDocument();

            try
            {

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "DELCATALOGOS";
                loParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParametro.Value = gsIdLorrinix;
                loParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loParametro.Value = oPersona.TipoDoc;
                loParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loParametro.Value = oPersona.NoDoc;

                xmlDoc2 = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);


            }
            catch (Exception ex)
            {

            }
        }

        #endregion

    }
}
