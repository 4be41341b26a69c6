/*
 * Writes person records inside SQL Server transactions by loading stored procedure parameters onto
 * one shared SqlCommand. migrar_persona_natural owns the transaction: it opens it through GSQL,
 * passes the same command and GSQL through auPersonaTrx, auPNGeneralTrx, addUsuarioSistema,
 * auPContactoTrx and addPerXTipo, then commits or rolls back and closes the connection. The ...Trx
 * helpers clear and refill the command's parameters, run one procedure and report failure through
 * the lError and sError references, leaving commit, rollback and closing to their caller.
 * deleteUbics ends its own transaction, and RegistrarCapturasPersonas reports failure by throwing
 * instead of setting the caller's error values.
 */
using Personas.Models;
using System;
using System.Data.SqlClient;
using System.Xml;
using Trace;
using WE8Persistencia;
using Newtonsoft.Json;
using Documentos.Negocio;
using System.Security.Cryptography;
using Documentos.Models;
using Personas.Models.Tipos;
using System.IO.Compression;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using WE7EncCLV;
using System.Data;



namespace Personas.Negocio
{
    public partial class RNPersona
    {
        /* ******************************************
         * Migrar Persona Natural
         * **************************************** */
        public XmlDocument migrar_persona_natural(PNatural oPersona)
        {
            // Zero means success; every helper below writes its status code here by reference, and
            // the catch block reads it to build the error response.
            long lError = 0;
            string sError = string.Empty;
            XmlDocument xResultado = new XmlDocument();
            XmlDocument xRespuesta = new XmlDocument();
            // One GSQL instance holds the connection for the whole migration, so every insert
            // below joins the same transaction.
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            // The returned command already carries the open transaction in its Transaction
            // property; the helpers reuse this single command, so each step must finish before the
            // next one clears its parameters.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

            try
            {
                // Falls back to the full-name field when both split first names are blank, so the
                // @NOMBRES and @PERNombre1 values sent by the next two calls are not just a single
                // space. For example, Nombre1 "", Nombre2 "" and PERNombres "Ana Maria" sets
                // Nombre1 to "Ana Maria".
                if (oPersona.Nombre1 == "" && oPersona.Nombre2 == "" && oPersona.PERNombres != "")
                    oPersona.Nombre1 = oPersona.PERNombres;
                // Passing false skips password encryption, so auPersonaTrx sends an empty @CLAVE
                // for a migrated person.
                auPersonaTrx(oPersona, ref oCmdEjecutar, ref loSQL, ref lError, ref sError, false);
                // Each step is followed by a check that turns a non-zero lError into an exception,
                // so all failures reach the single catch block that rolls everything back.
                if (lError != 0)
                    throw new Exception("Error a insertar en Personas");

                auPNGeneralTrx(oPersona, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                if (lError != 0)
                    throw new Exception("Error a insertar en PNGeneral");

                addUsuarioSistema(oPersona.UsuarioSistema, oCmdEjecutar, loSQL, ref lError, ref sError);
                if (lError != 0)
                    throw new Exception("Error a insertar en UsuarioSistema");

                // Each contact is written in turn; one failed contact aborts the whole migration,
                // including the rows already written in this transaction.
                foreach (PContacto item in oPersona.PContactoList)
                {
                    // A CORREO contact takes the mail key and a MOVIL contact takes the SMS key
                    // when those keys are non-empty; any other contact keeps its own IdKey, which
                    // auPContactoTrx replaces with a generated key if it is empty.
                    if (oPersona.KeyMail != null && oPersona.KeyMail != "" && item.Tipo == "CORREO")
                        item.IdKey = oPersona.KeyMail;
                    else
                        if (oPersona.KeySMS != null && oPersona.KeySMS != "" && item.Tipo == "MOVIL")
                        item.IdKey = oPersona.KeySMS;

                    // auPContactoTrx swallows its own exceptions and returns null, so failure is
                    // detected through the null result or lError.
                    if (auPContactoTrx(item, oPersona, ref oCmdEjecutar, ref loSQL, ref lError, ref sError) == null || lError != 0)
                        throw new Exception("Error a insertar en PContacto");
                }

                // Adds each person-type row with the same command and transaction.
                foreach (PerXTipo perxTipo in oPersona.PerXTipo)
                {
                    addPerXTipo(perxTipo, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                }

                // This check follows the loop, so it sees whatever lError holds after the last
                // addPerXTipo call.
                if (lError != 0)
                    throw new Exception("Error a insertar en PerXTipo");

                // The commit comes only after every step has succeeded; closing follows it because
                // the transaction needs the open connection.
                oCmdEjecutar.Transaction.Commit();
                loSQL.closeConnection();

                we7Trace.GetInstance.escribir(1, "migrar_persona_natural", "Salió");
                // The success response has a fixed shape with ERROR 0 and DESCRIPCION OK.
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");

                return xRespuesta;

            }
            catch (Exception ex)
            {
                // sError holds the last message reported by a helper, which may be empty when the
                // exception came from elsewhere.
                we7Trace.GetInstance.escribir(1, "migrar_persona_natural", "Error: " + sError);

                // An exception raised while lError is still 0 (for example when auPContactoTrx
                // returns null after a local failure) is reported with the code 9999, so callers
                // never get ERROR 0 on the failure path.
                lError = lError != 0 ? lError : 9999;

                // Rolling back undoes every row written by the earlier steps, so a partial
                // migration never persists.
                oCmdEjecutar.Transaction.Rollback();
                loSQL.closeConnection();
                // The response is built by string concatenation, so the exception message and
                // sError are placed into the XML text as they are.
                xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + ": sError=" + sError + "</DESCRIPCION></RESPUESTA>");

                return xRespuesta;
            }
        }

        /// <summary>
        /// Runs SP_ADDCapturasDPersonas on a caller-owned command and transaction; it neither
        /// commits nor closes. lError and sError are passed by value, so failures are raised to the
        /// caller as exceptions and the built response is discarded.
        /// </summary>
        public void RegistrarCapturasPersonas(SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, long lError, string sError, string sTDoc, string sNDoc, string sIdCaptura, string sValor)
        {
            // Runs on the caller's open transaction and does not commit, roll back or close it.
            we7Trace.GetInstance.escribir(0, "RegistrarCapturasPersonas", "Entró");
            XmlDocument xRespuesta = new XmlDocument();
            SqlParameter oParametro = new SqlParameter();
            try
            {
                //se define el comando a ejecutar
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                // Clearing is required because the shared command still holds the parameters of
                // whatever procedure ran before on it.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandText = "SP_ADDCapturasDPersonas";
                oParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                oParametro.Value = gsIdLorrinix;
                oParametro = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar);
                oParametro.Value = sTDoc;
                oParametro = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar);
                oParametro.Value = sNDoc;
                oParametro = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar);
                oParametro.Value = sIdCaptura;
                oParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
                oParametro.Value = sValor;

                // lError and sError are local copies here, so the values written by this call are
                // seen only inside this method.
                xRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                we7Trace.GetInstance.escribir(3, "RegistrarCapturasPersonas", "Se ejecuta stored " + oCmdEjecutar.CommandText);

                //control de errores
                if (lError != 0)
                {
                    xRespuesta.LoadXml("<RESPUESTA>" +
                                     "<ERROR>" + lError + "</ERROR>" +
                                     "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                                      "</RESPUESTA>");
                    we7Trace.GetInstance.escribir(0, "RegistrarCapturasPersonas", "Error: " + sError);
                    // Throwing hands the stored-procedure error to the catch block, which logs it
                    // and rethrows it to the caller.
                    throw new Exception(sError);
                }
            }
            catch (Exception EXC)
            {
                xRespuesta.LoadXml("<RESPUESTA>" +
                                     "<ERROR>" + EXC.Message + "</ERROR>" +
                                      "</RESPUESTA>");
                we7Trace.GetInstance.escribir(0, "RegistrarCapturasPersonas", "Error: " + EXC.Message);
                // A bare throw rethrows the original exception with its stack trace, so the
                // caller's rollback logic sees the real cause.
                throw;
            }
        }

        /* ******************************************
         * Actualizar Persona en tabla Personas
         * **************************************** */

        public void auPersonaTrx(Models.Persona oPersona, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError, bool change_pass = true)
        {
            // TipoDoc "3" marks a legal entity; every other value is treated as a natural person.
            string tipo_persona;
            // Stays empty when change_pass is false, and that empty string is what @CLAVE
            // receives.
            var key_change = "";
            PNatural oPersonaNatural = null;
            SqlParameter oParametro = new SqlParameter();
            EncClv objCifrado = new EncClv();
            if (oPersona.TipoDoc == "3")
            {
                tipo_persona = "JURIDICA";
            }
            else
            {
                tipo_persona = "NATURAL";
                // The cast throws InvalidCastException when a non-"3" document type arrives on an
                // object that is not a PNatural.
                oPersonaNatural = (Models.PNatural)oPersona;
            }

            if (change_pass)
            {
                if (oPersona.Clave == "")
                {
                    // With no password given, the last four characters of the trimmed TipoDoc plus
                    // NoDoc are encrypted: TipoDoc "1" and NoDoc "12345678" give "112345678",
                    // whose last four characters are "5678". A combined string shorter than four
                    // characters makes Substring throw ArgumentOutOfRangeException.
                    key_change = objCifrado.EncripcionClave((oPersona.TipoDoc + oPersona.NoDoc).Trim().Substring((oPersona.TipoDoc + oPersona.NoDoc).Trim().Length - 4));

                }
                else
                {
                    key_change = objCifrado.EncripcionClave(oPersona.Clave);

                }
            }


            //se define el comando a ejecutar
            oCmdEjecutar.Parameters.Clear();
            // The command is reused across calls, so the type, text and parameter list are all
            // reset before each procedure.
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_AUPersonas";
            oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParametro.Value = gsIdLorrinix;
            oParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParametro.Value = oPersona.TipoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParametro.Value = oPersona.NoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@NOMBRES", SqlDbType.VarChar);
            // Legal entities send their business name; natural persons send both first names
            // joined by a space, and a null Nombre2 concatenates as empty, leaving a trailing
            // space ("Ana" gives "Ana ").
            oParametro.Value = (oPersona.TipoDoc == "3" ? oPersona.RazonSocial
                : oPersona.Nombre1 + " " + oPersona.Nombre2);
            oParametro = oCmdEjecutar.Parameters.Add("@APELLIDOS", SqlDbType.VarChar);
            // Joined the same way as the names, so two empty surnames send a single space.
            oParametro.Value = oPersona.Apellido1 + " " + oPersona.Apellido2;
            oParametro = oCmdEjecutar.Parameters.Add("@CELULAR", SqlDbType.VarChar);
            oParametro.Value = oPersona.Celular;
            oParametro = oCmdEjecutar.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar);
            oParametro.Value = tipo_persona;
            oParametro = oCmdEjecutar.Parameters.Add("@IDKEY", SqlDbType.VarChar);
            oParametro.Value = oPersona.KeyMail;
            oParametro = oCmdEjecutar.Parameters.Add("@CIUDOC", SqlDbType.VarChar);
            // Only a natural person can supply the document city; legal entities and null values
            // send an empty string.
            oParametro.Value = (oPersonaNatural != null && oPersonaNatural.PERDocCiudad != null ? oPersonaNatural.PERDocCiudad : "");
            oParametro = oCmdEjecutar.Parameters.Add("@EMAIL", SqlDbType.VarChar);
            oParametro.Value = oPersona.Email;
            oParametro = oCmdEjecutar.Parameters.Add("@CLAVE", SqlDbType.VarChar);
            oParametro.Value = key_change;
            oParametro = oCmdEjecutar.Parameters.Add("@NOMBRECORTO", SqlDbType.VarChar);
            // A legal entity without a short name reuses its business name; in every other case
            // NOMBRECORTO is sent as it is, including null.
            oParametro.Value = (oPersona.TipoDoc == "3" && oPersona.NOMBRECORTO == null
                    ? oPersona.RazonSocial : oPersona.NOMBRECORTO);
            oParametro = oCmdEjecutar.Parameters.Add("@IDTERCERO", SqlDbType.VarChar);
            oParametro.Value = oPersona.IdTercero == null ? "" : oPersona.IdTercero;
            oParametro = oCmdEjecutar.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar);
            // The reader code and issue date are sent only for natural persons; legal entities
            // send empty strings.
            oParametro.Value = (oPersona.TipoDoc != "3" && oPersonaNatural != null ? oPersonaNatural.PERCodigoLector : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERFechaExpedicion", SqlDbType.VarChar);
            oParametro.Value = (oPersona.TipoDoc != "3" && oPersonaNatural != null ? oPersonaNatural.PerFechaExp : "");
            oParametro = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.VarChar);
            // An empty state defaults to "1"; a null Estado is passed through unchanged.
            oParametro.Value = oPersona.Estado == "" ? "1" : oPersona.Estado;

            // Errors are reported only through lError and sError; the caller decides whether to
            // roll back.
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            return;
        }

        /* ******************************************
         * Actualizar Ubicaciones
         * **************************************** */
        public XmlDocument auUbicacionTrx(Ubicacion oUbicacion, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            // Unlike the other helpers, this one returns the procedure's XML result so the caller
            // can read it.
            XmlDocument xRespuesta = new XmlDocument();
            SqlParameter oParametro = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "addM3Ubicacion";

            oParametro = oCmdEjecutar.Parameters.Add("@idLorrinix", SqlDbType.VarChar);
            oParametro.Value = gsIdLorrinix;
            oParametro = oCmdEjecutar.Parameters.Add("@idUbicacion", SqlDbType.VarChar);
            oParametro.Value = oUbicacion.GsIdUbicacion;
            oParametro = oCmdEjecutar.Parameters.Add("@nombre", SqlDbType.VarChar);
            oParametro.Value = oUbicacion.GsNombre;
            oParametro = oCmdEjecutar.Parameters.Add("@tipoUbicacion", SqlDbType.VarChar);
            oParametro.Value = oUbicacion.GsTipoUbicacion;
            oParametro = oCmdEjecutar.Parameters.Add("@tDocAdmin", SqlDbType.VarChar);
            oParametro.Value = oUbicacion.GsTDocAdmin;
            oParametro = oCmdEjecutar.Parameters.Add("@nDocAdmin", SqlDbType.VarChar);
            oParametro.Value = oUbicacion.GsNDocAdmin;
            // The configuration is sent as Text rather than VarChar.
            oParametro = oCmdEjecutar.Parameters.Add("@jConfiguracion", SqlDbType.Text);
            oParametro.Value = oUbicacion.GsJConfiguracion;
            oParametro = oCmdEjecutar.Parameters.Add("@estado", SqlDbType.VarChar);
            oParametro.Value = oUbicacion.GsEstado;
            oParametro = oCmdEjecutar.Parameters.Add("@documentoId", SqlDbType.VarChar);
            oParametro.Value = oUbicacion.GsDocumentoId;

            // lError is not inspected here; the caller must check it before trusting the returned
            // XML.
            xRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
            return xRespuesta;
        }

        /* ******************************************
         * Elimina ubicacion 
         * **************************************** */


        public long deleteUbics(string ndocAdmin, SqlCommand oCmdEjecutar = null, WE8Persistencia.GSQL loSQL = null, long lError = 0, string sError = "")
        {
            // The command and GSQL may come from a caller; when either is missing this method
            // creates its own, opening a new transaction.
            try
            {
                if (loSQL == null)
                    loSQL = new WE8Persistencia.GSQL(gsConexion);
                if (oCmdEjecutar == null)
                    oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

                XmlDocument xRespuesta = new XmlDocument();
                SqlParameter oParametro = new SqlParameter();

                // An empty document number skips the delete and the commit, and the method returns
                // the current lError.
                if (ndocAdmin != "")
                {
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "deleteM3Ubic";
                    oParametro = oCmdEjecutar.Parameters.Add("@idLorrinix", SqlDbType.VarChar);
                    oParametro.Value = gsIdLorrinix;
                    oParametro = oCmdEjecutar.Parameters.Add("@ndocAdmin", SqlDbType.VarChar);
                    oParametro.Value = ndocAdmin;
                    // Runs the delete on the transaction held by the command, whether supplied or
                    // created here.
                    loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);

                    // The transaction is ended here in both outcomes, so a caller that passes in
                    // its own command cannot keep using that transaction afterwards.
                    if (lError == 0)
                        oCmdEjecutar.Transaction.Commit();
                    else
                        oCmdEjecutar.Transaction.Rollback();

                    // The connection is closed on both the commit and the rollback path.
                    loSQL.closeConnection();
                }
            }
            catch (Exception)
            {
                // Exceptions are swallowed after closing the connection; the caller only sees the
                // lError value current at that point.
                loSQL.closeConnection();
            }
            // lError is a by-value parameter, so the returned value is the only way the status
            // reaches the caller.
            return lError;
        }

        /* ******************************************
         * Actualizar Persona Natural
         * **************************************** */
        public void auPNGeneralTrx(PNatural oPNatural, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            // Sends the natural-person detail row for the same TipoDoc and NoDoc key used by
            // auPersonaTrx; string fields left null are mostly sent as empty strings.
            SqlParameter oParametro = new SqlParameter();
            EncClv objCifrado = new EncClv();

            //se define el comando a ejecutar
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_AUPNGeneral";
            oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParametro.Value = gsIdLorrinix;
            oParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParametro.Value = oPNatural.TipoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParametro.Value = oPNatural.NoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@PERNombres", SqlDbType.VarChar);
            // The combined name and surname are sent alongside the split fields further down,
            // joined with a single space.
            oParametro.Value = oPNatural.Nombre1 + " " + oPNatural.Nombre2;
            oParametro = oCmdEjecutar.Parameters.Add("@PERApellidos", SqlDbType.VarChar);
            oParametro.Value = oPNatural.Apellido1 + " " + oPNatural.Apellido2;
            oParametro = oCmdEjecutar.Parameters.Add("@PEREstadoCivil", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.EstadoCivil != null ? oPNatural.EstadoCivil : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERFechaNacimiento", SqlDbType.Date);
            // An empty birth date is stored as 1900-01-01; any other text is parsed by
            // DateTime.Parse under the current culture's rules.
            oParametro.Value = (oPNatural.FechaNac != "" ? DateTime.Parse(oPNatural.FechaNac) : DateTime.Parse("1900-01-01"));
            oParametro = oCmdEjecutar.Parameters.Add("@PERSexo", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.Sexo != null ? oPNatural.Sexo : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERNacionalidad", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.Nacionalidad != null ? oPNatural.Nacionalidad : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERLugarNacimiento", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.LugarNacimiento != null ? oPNatural.LugarNacimiento : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PEREmailConyige", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.EmailConyge != null ? oPNatural.EmailConyge : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERNdocCYG", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.DocumentoConyuge != null ? oPNatural.DocumentoConyuge : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERTVivienda", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.TipoVivienda != null ? oPNatural.TipoVivienda : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERNTdocCYG", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.TipoDocumentoConyuge != null ? oPNatural.TipoDocumentoConyuge : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERDocCiudad", SqlDbType.VarChar);
            oParametro.Value = oPNatural.PERDocCiudad != "" ? oPNatural.PERDocCiudad : oPNatural.PERDocCiudad;
            oParametro = oCmdEjecutar.Parameters.Add("@PEREstrato", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.PEREstrato != null ? oPNatural.PEREstrato : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERNombre1", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.Nombre1 != null ? oPNatural.Nombre1 : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERNombre2", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.Nombre2 != null ? oPNatural.Nombre2 : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERApellido1", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.Apellido1 != null ? oPNatural.Apellido1 : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERApellido2", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.Apellido2 != null ? oPNatural.Apellido2 : "");
            oParametro = oCmdEjecutar.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar);
            oParametro.Value = (oPNatural.PERCodigoLector != null ? oPNatural.PERCodigoLector : "");

            // Failure is left in lError and sError for the caller to check.
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        /* ******************************************
         * Actualizar Persona Jurídica
         * **************************************** */
        public void auPJGeneralTrx(PJuridica oPJuridica, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            // Sends the legal-entity detail row keyed by TipoDoc and NoDoc.
            SqlParameter oParametro = new SqlParameter();
            EncClv objCifrado = new EncClv();

            //se define el comando a ejecutar
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_AUPJGeneral";
            oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParametro.Value = gsIdLorrinix;
            oParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParametro.Value = oPJuridica.TipoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParametro.Value = oPJuridica.NoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@TipoEntidad", SqlDbType.VarChar);
            oParametro.Value = (oPJuridica.TipoEntidad != null ? oPJuridica.TipoEntidad : "");
            oParametro = oCmdEjecutar.Parameters.Add("@ActividadEconomica", SqlDbType.VarChar);
            oParametro.Value = (oPJuridica.ActividaEconomica != null ? oPJuridica.ActividaEconomica : "");
            oParametro = oCmdEjecutar.Parameters.Add("@TDocRL", SqlDbType.VarChar);
            oParametro.Value = (oPJuridica.TipoDocRepresentanteLegal != null ? oPJuridica.TipoDocRepresentanteLegal : "");
            oParametro = oCmdEjecutar.Parameters.Add("@NDocRL", SqlDbType.VarChar);
            oParametro.Value = (oPJuridica.NumeroDocRepresentanteLegal != null ? oPJuridica.NumeroDocRepresentanteLegal : "");
            oParametro = oCmdEjecutar.Parameters.Add("@InfTributaria", SqlDbType.VarChar);
            oParametro.Value = (oPJuridica.InfomacionTributaria != null ? oPJuridica.InfomacionTributaria : "");
            oParametro = oCmdEjecutar.Parameters.Add("@CodigoEscalafon", SqlDbType.Int);
            // The escalafon code goes to an Int parameter, with 0 sent when it is null.
            oParametro.Value = (oPJuridica.CodigoEscalafon != null ? oPJuridica.CodigoEscalafon : 0);

            // Failure is left in lError and sError for the caller to check.
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        /* ******************************************
         * Insertar Ocupación
         * **************************************** */
        public void addPOcupacionTrx(Models.Persona oPersona, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            // Records the person's education level under the person's TipoDoc and NoDoc key.
            SqlParameter oParametro = new SqlParameter();
            EncClv objCifrado = new EncClv();

            //se define el comando a ejecutar
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_AddPOcupacion";
            oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParametro.Value = gsIdLorrinix;
            oParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParametro.Value = oPersona.TipoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParametro.Value = oPersona.NoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@NIVELEDUCACION", SqlDbType.VarChar);
            // A null education level is sent as an empty string.
            oParametro.Value = (oPersona.NivelEducacion != null ? oPersona.NivelEducacion : "");

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        /* ******************************************
         * Insertar Datos Financieros
         * **************************************** */
        public void addPFinancierosTrx(Models.Persona oPersona, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            //se definen los parametros recibidos
            SqlParameter oParametro = new SqlParameter();
            // Only the key fields (the instance id, TipoDoc and NoDoc) are sent to this procedure.
            EncClv objCifrado = new EncClv();

            //se define el comando a ejecutar
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_AddPFinancieros";
            oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParametro.Value = gsIdLorrinix;
            oParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParametro.Value = oPersona.TipoDoc;
            oParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParametro.Value = oPersona.NoDoc;

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        /* ******************************************
         * Guardar datos de contacto
         * **************************************** */
        public PContacto auPContactoTrx(PContacto oPContacto, Models.Persona oPersona, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError, bool bDel = false)
        {
            // Unlike the other helpers, this one catches its own exceptions and signals failure by
            // returning null.
            we7Trace.GetInstance.escribir(1, "auPContactoTrx", "Entro");
            SqlParameter oParametro = new SqlParameter();
            EncClv objCifrado = new EncClv();
            string sKey;
            string response = "";

            try
            {
                // A contact without a key gets one from generarKeyContacto; an existing key is
                // kept, so re-saving a contact does not change its key.
                if (oPContacto.IdKey == null || oPContacto.IdKey == "")
                    sKey = generarKeyContacto(oPersona, oPContacto.Tipo, oPContacto);
                else
                    sKey = oPContacto.IdKey;

                //se define el comando a ejecutar
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_AUPContactoV2";
                oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParametro.Value = gsIdLorrinix;
                oParametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oParametro.Value = oPersona.TipoDoc;
                oParametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oParametro.Value = oPersona.NoDoc;
                oParametro = oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.VarChar);
                oParametro.Value = oPContacto.Tipo;
                oParametro = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar);
                oParametro.Value = oPContacto.Nombre;
                oParametro = oCmdEjecutar.Parameters.Add("@Pais", SqlDbType.VarChar);
                oParametro.Value = oPContacto.Pais != null ? oPContacto.Pais : "";
                oParametro = oCmdEjecutar.Parameters.Add("@CodArea", SqlDbType.VarChar);
                oParametro.Value = oPContacto.CodArea != null ? oPContacto.CodArea : "";
                oParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
                oParametro.Value = oPContacto.Valor1;
                oParametro = oCmdEjecutar.Parameters.Add("@Valor2", SqlDbType.VarChar);
                oParametro.Value = oPContacto.Valor2 != null ? oPContacto.Valor2 : "";
                oParametro = oCmdEjecutar.Parameters.Add("@Principal", SqlDbType.Int);
                // Principal goes through ToBoolean, so only true/t/1 or false/f/0 in any case are
                // accepted; any other value throws, which the catch below turns into a null
                // return.
                oParametro.Value = (ToBoolean(oPContacto.Principal) ? "1" : "0");
                oParametro = oCmdEjecutar.Parameters.Add("@FechaCreacion", SqlDbType.Date);
                // Both dates are sent as yyyy/MM/dd strings of the current local date into Date
                // parameters.
                oParametro.Value = DateTime.Now.ToString("yyyy/MM/dd");
                oParametro = oCmdEjecutar.Parameters.Add("@FechaAct", SqlDbType.Date);
                oParametro.Value = DateTime.Now.ToString("yyyy/MM/dd");
                oParametro = oCmdEjecutar.Parameters.Add("@Usuario", SqlDbType.VarChar);
                // Without an explicit user, the contact's own document is used in the form
                // TDoc-NDoc, for example "1-12345678".
                oParametro.Value = oPContacto.Usuario != null ? oPContacto.Usuario : oPContacto.TDoc + "-" + oPContacto.NDoc;
                oParametro = oCmdEjecutar.Parameters.Add("@Verificacion", SqlDbType.VarChar);
                // Contacts default to unverified, "0", when no verification value is given.
                oParametro.Value = oPContacto.Verificacion != null ? oPContacto.Verificacion : "0";
                oParametro = oCmdEjecutar.Parameters.Add("@IdKey", SqlDbType.VarChar);
                oParametro.Value = sKey;
                oParametro = oCmdEjecutar.Parameters.Add("@IDCONTACTO", SqlDbType.Int);
                // IdContacto is passed as it is, so the procedure receives whatever id the contact
                // object already holds.
                oParametro.Value = oPContacto.IdContacto;
                oParametro = oCmdEjecutar.Parameters.Add("@DELETE", SqlDbType.Int);
                // bDel.ToString() yields "True" or "False", which ToBoolean maps to 1 or 0 for the
                // @DELETE flag.
                oParametro.Value = (ToBoolean(bDel.ToString()) ? "1" : "0");

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
                // A procedure error is turned into an exception so it reaches the same catch
                // block, which logs it and returns null; lError keeps the procedure's code.
                if (lError != 0)
                {
                    throw new Exception(sError);
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "auPContactoTrx", "Error: " + ex.Message);
                return null;
            }
            we7Trace.GetInstance.escribir(1, "auPContactoTrx", "Salio");
            // On success the same contact object is returned, not a copy or a reloaded record.
            return oPContacto;
        }

        /// <summary>
        /// Adds one attribute and value pair for a location on the shared transaction; the bDel
        /// parameter is not sent to the procedure.
        /// </summary>
        public void auUbiAdic(UbiAdicionales oAdicionales, ref SqlCommand oCmdEjecutar, ref WE8Persistencia.GSQL loSQL, ref long lError, ref string sError, bool bDel = false)
        {
            SqlParameter oParametro = new SqlParameter();

            //se define el comando a ejecutar
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "addUbiAdicionales";
            oParametro = oCmdEjecutar.Parameters.Add("@idLorrinix", SqlDbType.VarChar);
            oParametro.Value = gsIdLorrinix;
            oParametro = oCmdEjecutar.Parameters.Add("@idUbicacion", SqlDbType.VarChar);
            oParametro.Value = oAdicionales.GsIdUbicacion;
            oParametro = oCmdEjecutar.Parameters.Add("@atributo", SqlDbType.VarChar);
            oParametro.Value = oAdicionales.GsAtributo;
            oParametro = oCmdEjecutar.Parameters.Add("@valor", SqlDbType.VarChar);
            oParametro.Value = oAdicionales.GsValor;

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        /// <summary>
        /// Converts text to bool, ignoring case through ToLower: "T" becomes "t" and returns true,
        /// "0" returns false. Any value outside the six listed forms throws InvalidCastException,
        /// and a null value throws on the ToLower call.
        /// </summary>
        public bool ToBoolean(string value)
        {
            switch (value.ToLower())
            {
                case "true":
                    return true;
                case "t":
                    return true;
                case "1":
                    return true;
                case "0":
                    return false;
                case "false":
                    return false;
                case "f":
                    return false;
                default:
                    throw new InvalidCastException("You can't cast that value to a bool!");
            }
        }
    }
}
