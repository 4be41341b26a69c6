/*
 * Registers people and their contacts, verifies contact keys, reads a person back, and stores
 * locations. Every method does its work through stored procedures called via GSQL. Several methods
 * take an optional SqlCommand and GSQL so a caller can run them inside its own transaction. When
 * those arguments are absent, the method creates its own connection or transaction and only then
 * commits, rolls back or closes it. Results come back in one of four forms: an XML document shaped
 * RESPUESTA/ERROR/DESCRIPCION, a single scalar string, a Persona object, or a JObject.
 * registrarPersona adds the user and then sends a verification message per contact,
 * empresa_AddPersonaFondo writes all person rows in a fixed order in one transaction, and
 * AddUbicacionCompleta writes a location and then its additional rows under the id it gets back.
 */
using System;
using System.Xml;
using WE8Persistencia;
using System.Data.SqlClient;
using WE8Generales;
using System.Data;
using Personas.Models;
using ServGenerales;
using Documentos.Negocio;
using Documentos.Models;
using Personas.Models.Tipos;
using RestSharp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Web.Security;
using System.Web;

namespace Personas.Negocio
{
    public partial class RNPersona
    {
        /// <summary>
        /// Hace un registro completo de una persona creando todas sus personas asociadas
        /// </summary>
        public string registrarPersona(string sAccion, Personas.Models.Persona oPersona, string sUrl, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            // Flag 1 records that this method created the GSQL and flag 2 that it created the
            // transaction. Every exit commits or rolls back and closes only what its flag marks,
            // so a transaction passed in by a caller is left open for that caller to finish.
            bool lbCloseConnection1 = false, lbCloseConnection2 = false;
            long Error = 0;
            string sError = "";
            RNDiario RNDiario = null;

            XmlDocument docRes;
            Random r = new Random();
            int num = r.Next(1, 13);

            RNDiario = new RNDiario(gsIdLorrinix);

            Trace.we7Trace.GetInstance.escribir(0, "registrarPersona", "entro");
            //Generamos el keymail, porque registrarPersona es utilizado tanto por admin como por fondo.
            oPersona.KeyMail = generarKeyContacto(oPersona, "CORREO");
            // The SMS key is the same value as the mail key, so both contact types of the person
            // share one generated key.
            oPersona.KeySMS = oPersona.KeyMail;
            
            if (oSQL == null)
            {
                oSQL = new GSQL(gsConexion);
                lbCloseConnection1 = true;
            }
            if (oCmdEjecutar == null)
            {
                // crearTransaccion returns a command already bound to a new transaction, and every
                // later exit calls Transaction.Commit or Rollback on that command.
                oCmdEjecutar = oSQL.crearTransaccion(ref Error, ref sError);
                lbCloseConnection2 = true;
            }

            docRes = addUsuarioGRL(oPersona, oCmdEjecutar, oSQL);
            // && binds tighter than ||, so this reads: null, or (ERROR node present and its text
            // not "0"). A non-null document with no ERROR node therefore counts as success.
            if (docRes == null || docRes.SelectSingleNode("/RESPUESTA/ERROR") != null && docRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                Trace.we7Trace.GetInstance.escribir(0, "registrarPersona", "2 err");
                if (lbCloseConnection2)
                {
                    if (oCmdEjecutar != null)
                    {
                        // Rollback discards everything done through this transaction, including
                        // the user just added, before the connection is closed.
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }
                }
                if (lbCloseConnection1)
                {
                    oSQL.closeConnection();
                }
                // Every return is a string made of a code, a "{" separator and a message: "0" is
                // success, "2" means adding the user failed and "3" means a verification message
                // could not be sent.
                return "2{No se completó el registro.";
            }

            // Action "4" commits right after the user is added and returns without sending any
            // verification mail or SMS.
            if (sAccion == "4")
            {
                if (lbCloseConnection2)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Commit();
                        oCmdEjecutar.Connection.Close();
                    }
                }
                if (lbCloseConnection1)
                {
                    oSQL.closeConnection();
                }
                Trace.we7Trace.GetInstance.escribir(0, "registrarPersona", "0ok");
                return "0{OK";
            }

            // Each CORREO contact gets a verification mail and each MOVIL contact a verification
            // SMS; contacts of other types are skipped. The first send that fails rolls back and
            // returns, so contacts after it are never processed.
            foreach (PContacto item in oPersona.PContactoList)
            {
                if (item.Tipo == "CORREO")
                {
                    // The person's first given name is passed along with the contact for the mail.
                    docRes = reenviarCorreoVerificacion(item, oPersona.Nombre1);
                    if (docRes == null || docRes.SelectSingleNode("/RESPUESTA/ERROR") != null && docRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        if (lbCloseConnection2)
                        {
                            if (oCmdEjecutar != null)
                            {
                                oCmdEjecutar.Transaction.Rollback();
                                oCmdEjecutar.Connection.Close();
                            }
                        }
                        if (lbCloseConnection1)
                        {
                            oSQL.closeConnection();
                        }
                        return "3{No se pudo enviar correo de verificación.";
                    }
                }
                else if (item.Tipo == "MOVIL")
                {
                    docRes = reenviarSMSVerificacion(item);
                    if (docRes == null || docRes.SelectSingleNode("/RESPUESTA/ERROR") != null && docRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        if (lbCloseConnection2)
                        {
                            if (oCmdEjecutar != null)
                            {
                                oCmdEjecutar.Transaction.Rollback();
                                oCmdEjecutar.Connection.Close();
                            }
                        }
                        if (lbCloseConnection1)
                        {
                            oSQL.closeConnection();
                        }
                        return "3{No se pudo enviar SMS de verificación.";
                    }
                }
            }
            // The commit is reached only after every contact's verification message reported
            // success.
            if (lbCloseConnection2)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }
            }
            if (lbCloseConnection1)
            {
                oSQL.closeConnection();
            }
            Trace.we7Trace.GetInstance.escribir(0, "registrarPersona", "0 Ok fin");
            return "0{OK";
        }

        /// <summary>
        /// Add detalles de asociados
        /// </summary>
        /// <param name="oDetalleAsociado">Detalle de asociado</param>
        /// <returns>XML con el id del detalle de asociado</returns>
        public XmlDocument addDetalleAsociado(DetalleAsociados oDetalleAsociado, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            Trace.we7Trace.GetInstance.escribir(0, "addDetalleAsociado", "Entra");
            XmlDocument loRet = new XmlDocument();
            long Error = 0;
            string sError = "";
            // The flag meaning is inverted here: it stays true for a GSQL supplied by the caller
            // and is set false when this method creates one. The connection is closed only when
            // the flag is false.
            bool lbCloseConnection = true;
            if (loSQL == null)
            {
                loSQL = new GSQL(gsConexion);
                // crearComando gives a plain command with no transaction, unlike the
                // crearTransaccion used by the other write methods.
                oCmdEjecutar = loSQL.crearComando(ref Error, ref sError);
                lbCloseConnection = false;
            }
            try
            {
                SqlParameter parameter = new SqlParameter();
                // Parameters are cleared first because a command shared by the caller may still
                // hold the parameters of an earlier procedure.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_AUDetalleAsociados";
                parameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = gsIdLorrinix;
                parameter = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                parameter.Value = oDetalleAsociado.TDoc;
                parameter = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                parameter.Value = oDetalleAsociado.NDoc;
                parameter = oCmdEjecutar.Parameters.Add("@TIPOASOCIADO", SqlDbType.VarChar);
                // Null fields are sent as empty strings or 0 so every procedure parameter gets a
                // value. For example, a null DN3 is sent as 0 and a null DS2 as "".
                parameter.Value = oDetalleAsociado.TipoAsociado == null ? "" : oDetalleAsociado.TipoAsociado;
                parameter = oCmdEjecutar.Parameters.Add("@DN1", SqlDbType.Decimal);
                parameter.Value = oDetalleAsociado.DN1 == null ? 0 : oDetalleAsociado.DN1;
                parameter = oCmdEjecutar.Parameters.Add("@DN2", SqlDbType.Decimal);
                parameter.Value = oDetalleAsociado.DN2 == null ? 0 : oDetalleAsociado.DN2;
                parameter = oCmdEjecutar.Parameters.Add("@DN3", SqlDbType.Decimal);
                parameter.Value = oDetalleAsociado.DN3 == null ? 0 : oDetalleAsociado.DN3;
                parameter = oCmdEjecutar.Parameters.Add("@DN4", SqlDbType.Decimal);
                parameter.Value = oDetalleAsociado.DN4 == null ? 0 : oDetalleAsociado.DN4;
                parameter = oCmdEjecutar.Parameters.Add("@DN5", SqlDbType.Decimal);
                parameter.Value = oDetalleAsociado.DN5 == null ? 0 : oDetalleAsociado.DN5;
                parameter = oCmdEjecutar.Parameters.Add("@DS1", SqlDbType.VarChar);
                parameter.Value = oDetalleAsociado.DS1 == null ? "" : oDetalleAsociado.DS1;
                parameter = oCmdEjecutar.Parameters.Add("@DS2", SqlDbType.VarChar);
                parameter.Value = oDetalleAsociado.DS2 == null ? "" : oDetalleAsociado.DS2;
                parameter = oCmdEjecutar.Parameters.Add("@DS3", SqlDbType.VarChar);
                parameter.Value = oDetalleAsociado.DS3 == null ? "" : oDetalleAsociado.DS3;
                parameter = oCmdEjecutar.Parameters.Add("@DS4", SqlDbType.VarChar);
                parameter.Value = oDetalleAsociado.DS4 == null ? "" : oDetalleAsociado.DS4;
                parameter = oCmdEjecutar.Parameters.Add("@DS5", SqlDbType.VarChar);
                parameter.Value = oDetalleAsociado.DS5 == null ? "" : oDetalleAsociado.DS5;
                parameter = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.Int);
                // Estado true is sent as 1 and false as 0.
                parameter.Value = oDetalleAsociado.Estado == true ? 1 : 0;
                parameter = oCmdEjecutar.Parameters.Add("@ADICIONALES", SqlDbType.VarChar);
                // A null Adicional is sent as an empty ADICIONAL element; otherwise the node's
                // full XML text is sent.
                parameter.Value = oDetalleAsociado.Adicional == null ? "<ADICIONAL/>" : oDetalleAsociado.Adicional.OuterXml;
                // The procedure result arrives as an XML document. When Error is nonzero, its
                // ERROR and DESCRIPCION nodes are overwritten with the numeric code and the
                // trimmed message.
                loRet = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref Error, ref sError, false, false);
                if (Error != 0)
                {
                    loRet.SelectSingleNode("RESPUESTA/ERROR").InnerText = Error.ToString();
                    loRet.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText = sError.Trim();
                }
            }
            catch (Exception ex)
            {
                // Any exception is turned into a fresh document carrying code 1000 and the
                // exception message.
                loRet = new XmlDocument();
                loRet.LoadXml("<RESPUESTA><ERROR></ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                loRet.SelectSingleNode("RESPUESTA/ERROR").InnerText = "1000";
                loRet.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText = ex.Message;
            }
            if (!lbCloseConnection) loSQL.closeConnection();
            return loRet;
        }

        /// <summary>
        /// Verifica el usuario según sus datos de contacto (celular y correo).
        /// </summary>
        /// <param name="celular">Celular del contacto</param>
        /// <param name="email">Correo del contacto</param>
        public XmlDocument verificarUsuarioByDatosContacto(string celular, string email)
        {
            // Opens its own connection on every call and closes it on each exit path.
            GSQL loSQL = new GSQL(gsConexion);
            long Error = 0;
            string sError = "";
            SqlParameter parameter = new SqlParameter();
            XmlDocument loRet = new XmlDocument();
            Trace.we7Trace.GetInstance.escribir(0, "verificarUsuarioByDatosContacto", "Entró");
            SqlCommand loCmd = loSQL.crearComando(ref Error, ref sError);
            // When no command can be created, the method returns null rather than an error
            // document, so callers must test for null before reading nodes.
            if (loCmd == null)
            {
                loSQL.closeConnection();
                return null;
            }
            try
            {
                loCmd.CommandType = CommandType.StoredProcedure;
                loCmd.CommandText = "USU_VERIFICARUSUARIOPORDATOSCONTACTO";
                parameter = loCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = gsIdLorrinix;
                parameter = loCmd.Parameters.Add("@EMAIL", SqlDbType.VarChar);
                parameter.Value = email;
                parameter = loCmd.Parameters.Add("@CELULAR", SqlDbType.VarChar);
                parameter.Value = celular;

                // The document is returned as produced; Error and sError are only written to the
                // trace, never copied into the document.
                loRet = loSQL.sql_SeleccionRegistrosXMLExplicit(loCmd, ref Error, ref sError, false, false);
                Trace.we7Trace.GetInstance.escribir(0, "verificarCorreo", "Salió, sError: " + sError);
                loSQL.closeConnection();
                return loRet;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "verificarCorreo", "Salió Error: " + ex.Message);
                loSQL.closeConnection();
                loRet = new XmlDocument();
                // Any exception yields a fixed document with code 10005.
                loRet.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>");
                return loRet;
            }
        }

        /// <summary>
        /// Revisa en la tabla PContacto si la clave es válida y lo activa.
        /// </summary>
        /// <param name="sIdKey">idKey del PContacto</param>
        /// <returns>
        /// El valor de Error tiene que llegar vacío o 
        /// 89 - Tipo de contacto no válido
        /// 147 - Tipo de contacto no ha sido verificado
        /// </returns>
        public XmlDocument verificarCorreo(string sIdKey)
        {
            // Same open, execute and close pattern as the contact-data check, with the contact key
            // as the only input besides the tenant id.
            GSQL loSQL = new GSQL(gsConexion);
            long Error = 0;
            string sError = "";
            SqlParameter parameter = new SqlParameter();
            XmlDocument loRet = new XmlDocument();
            Trace.we7Trace.GetInstance.escribir(0, "verificarCorreo", "Entró");
            SqlCommand loCmd = loSQL.crearComando(ref Error, ref sError);
            if (loCmd == null)
            {
                loSQL.closeConnection();
                return null;
            }
            try
            {
                loCmd.CommandType = CommandType.StoredProcedure;
                loCmd.CommandText = "SP_VerificarCorreo";
                parameter = loCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = gsIdLorrinix;
                parameter = loCmd.Parameters.Add("@IDKEY", SqlDbType.VarChar);
                parameter.Value = sIdKey;

                // The error codes listed above come from the procedure inside this document; the
                // method passes it back untouched.
                loRet = loSQL.sql_SeleccionRegistrosXMLExplicit(loCmd, ref Error, ref sError, false, false);
                Trace.we7Trace.GetInstance.escribir(0, "verificarCorreo", "Salió, sError: " + sError);
                loSQL.closeConnection();
                return loRet;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "verificarCorreo", "Salió Error: " + ex.Message);
                loSQL.closeConnection();
                loRet = new XmlDocument();
                loRet.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>");
                return loRet;
            }
        }
        /// <summary>
        /// Revisa si el celular de un contacto ya ha sido verificado.
        /// También verifica que el idKey sea válido
        /// </summary>
        /// <param name="sIdKey">idKey del PContacto</param>
        /// <returns>
        /// Se retorna un char que puede ser:
        /// 1: El celular ya está verificado
        /// 0: No está verificado
        /// A: El idKey es inválido
        /// </returns>
        public string verificaCelularUsuariosSistema(string sIdKey, string sNDoc, string sTDoc)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long Error = 0;
            string sError = "";
            SqlParameter parameter = new SqlParameter();
            Trace.we7Trace.GetInstance.escribir(0, "verificaCelularUsuariosSistema", "Entró");
            SqlCommand loCmd = loSQL.crearComando(ref Error, ref sError);
            if (loCmd == null)
            {
                loSQL.closeConnection();
                // A failed command creation returns null, not one of the status characters.
                return null;
            }
            try
            {
                loCmd.CommandType = CommandType.StoredProcedure;
                loCmd.CommandText = "SP_VerificaCelularUsuariosSistema";
                parameter = loCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = gsIdLorrinix;
                parameter = loCmd.Parameters.Add("@IDKEY", SqlDbType.VarChar);
                parameter.Value = sIdKey;
                parameter = loCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
                parameter.Value = sTDoc;
                parameter = loCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
                parameter.Value = sNDoc;
                // sql_valorSPQuery yields the procedure's single value as a string, and that
                // string is returned directly as the status.
                string sRet = loSQL.sql_valorSPQuery(loCmd, ref Error, ref sError);
                Trace.we7Trace.GetInstance.escribir(0, "verificaCelularUsuariosSistema", "Salió, sError: " + sError);
                loSQL.closeConnection();
                return sRet;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "verificaCelularUsuariosSistema", "Salió Error: " + ex.Message);
                loSQL.closeConnection();
                // On exception the exception message itself is returned where a one-character
                // status would normally be.
                return ex.Message;
            }
        }

        /// <summary>
        /// Revisa si el celular de un contacto ya ha sido verificado.
        /// También verifica que el idKey sea válido
        /// </summary>
        /// <param name="sIdKey">idKey del PContacto</param>
        /// <returns>
        /// Se retorna un char que puede ser:
        /// P - Pendiente por verificar
        /// A -  verificado
        /// V -  No verificado
        /// I - Inválido
        /// </returns>
        public string verificarPContacto(string sIdKey, string sNDoc, string sTDoc)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long Error = 0;
            string sError = "";
            SqlParameter parameter = new SqlParameter();
            Trace.we7Trace.GetInstance.escribir(0, "verificarPContacto", "Entró");
            SqlCommand loCmd = loSQL.crearComando(ref Error, ref sError);
            if (loCmd == null)
            {
                loSQL.closeConnection();
                return null;
            }
            int iIdKey;

            if (int.TryParse(sIdKey, out iIdKey))//Validamos que el entero sea de la longitud que corresponde
            {//el KeyMail
                // A numeric key is left-padded with zeros to at least four digits. For example,
                // "42" becomes "0042", while "12345" stays "12345". A key that does not parse as
                // int is sent unchanged.
                sIdKey = iIdKey.ToString("0000");
            }
            try
            {
                loCmd.CommandType = CommandType.StoredProcedure;
                loCmd.CommandText = "VerificarPContacto";
                parameter = loCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = gsIdLorrinix;
                parameter = loCmd.Parameters.Add("@IDKEY", SqlDbType.VarChar);
                parameter.Value = sIdKey;
                parameter = loCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
                parameter.Value = sTDoc;
                parameter = loCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
                parameter.Value = sNDoc;
                // The procedure's single value, one of the status letters above, is returned
                // as-is.
                string sRet = loSQL.sql_valorSPQuery(loCmd, ref Error, ref sError);
                Trace.we7Trace.GetInstance.escribir(0, "verificarPContacto", "Salió, sError: " + sError);
                loSQL.closeConnection();
                return sRet;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "verificarPContacto", "Salió Error: " + ex.Message);
                loSQL.closeConnection();
                return ex.Message;
            }
        }

        /// <summary>
        /// Retorna los datos de una persona según su tipo y documento
        /// </summary>
        public Persona getPersonaExist(string sTDoc, string sNDoc, SqlCommand oCmdEjecutar = null, GSQL oSql = null)
        {
            long Error = 0;
            string sError = "";
            SqlParameter parameter = new SqlParameter();
            XmlDocument loRet = new XmlDocument();
            Persona oPersona;
            XmlNode loNodoIt;
            // Flag 1 marks a GSQL created here; only that connection is closed at the end, and a
            // caller's GSQL is left open.
            bool lbCloseConnection1 = false, lbCloseConnection2 = false;

            Trace.we7Trace.GetInstance.escribir(0, "getPersonaExist", "Entró");

            if (oSql == null)
            {
                oSql = new GSQL(gsConexion);
                lbCloseConnection1 = true;
            }
            if (oCmdEjecutar == null)
            {
                oCmdEjecutar = oSql.crearComando(ref Error, ref sError);
                lbCloseConnection2 = true;
                // A null command is checked only when this method created it; in that case the
                // connection is closed and the method returns null.
                if (oCmdEjecutar == null)
                {
                    oSql.closeConnection();
                    return null;
                }
            }
            try
            {
                // Parameters are cleared because a caller-supplied command may still carry those
                // of a previous call.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_getPersonaExist";
                parameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = gsIdLorrinix;
                parameter = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                parameter.Value = sTDoc;
                parameter = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                parameter.Value = sNDoc;

                loRet = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref Error, ref sError, false, false);

                // With no Per node the result is null, meaning no person matches the given type
                // and number.
                if (loRet.SelectSingleNode("RESPUESTA/Per") != null)
                {
                    loNodoIt = loRet.SelectSingleNode("RESPUESTA/Per");
                    // Document type "3" builds a PJuridica from RazonSocial; every other type
                    // builds a PNatural, the same split empresa_AddPersonaFondo uses.
                    if (sTDoc != "3")
                    {
                        // Each of these attributes is read without a null check, so one missing
                        // attribute throws. The catch below then turns that into a null result.
                        oPersona = new PNatural(sTDoc, sNDoc, loNodoIt.Attributes["Nombre1"].Value, loNodoIt.Attributes["Nombre2"].Value, loNodoIt.Attributes["Apellido1"].Value,
                                                        loNodoIt.Attributes["Apellido2"].Value, loNodoIt.Attributes["FechaNac"].Value, loNodoIt.Attributes["Celular"].Value,
                                                        loNodoIt.Attributes["Email"].Value, loNodoIt.Attributes["VerifEmail"].Value, loNodoIt.Attributes["VerifCel"].Value,
                                                        "", "", "");
                        // NOMBRECORTO and Sexo are optional and are copied only when the attribute
                        // exists.
                        if (loNodoIt.Attributes["NOMBRECORTO"] != null)
                        {
                            oPersona.NOMBRECORTO = loNodoIt.Attributes["NOMBRECORTO"].Value;
                        }
                        if (loNodoIt.Attributes["Sexo"] != null)
                        {
                            oPersona.Sexo = loNodoIt.Attributes["Sexo"].Value;
                        }
                    }
                    else
                    {
                        oPersona = new PJuridica(sTDoc, sNDoc, loNodoIt.Attributes["RazonSocial"].Value, loNodoIt.Attributes["Celular"].Value,
                                                        loNodoIt.Attributes["Email"].Value, loNodoIt.Attributes["VerifEmail"].Value, loNodoIt.Attributes["VerifCel"].Value);
                    }
                }
                else
                {
                    oPersona = null;
                }
            }
            catch (Exception ex)
            {
                // Any exception returns null, the same value as "not found", after closing a
                // connection opened here.
                if (lbCloseConnection1)
                {
                    oSql.closeConnection();
                }
                Trace.we7Trace.GetInstance.escribir(0, "getPersonaExist", "Salió Error: " + ex.Message);
                loRet.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>");
                return null;
            }
            // On success only a GSQL created here is closed; a GSQL passed in stays open for the
            // caller.
            if (lbCloseConnection1)
            {
                oSql.closeConnection();
            }
            Trace.we7Trace.GetInstance.escribir(0, "getPersonaExist", "Salió, sError: " + sError);

            return oPersona;
        }
        /// <summary>
        /// Empresa_AddPersona: Agrega los datos de una persona 
        /// </summary>
        /// <returns>XML de éxito o error</returns>
        public XmlDocument empresa_AddPersonaFondo(Persona oPersona, SqlCommand oCmdEjecutar = null, GSQL loSQL = null, bool change_pass = true)
        {
            Trace.we7Trace.GetInstance.escribir(1, "empresa_AddPersonaFondo", "Entro: " + oPersona.NoDoc);

            long Error = 0;
            string sError = string.Empty;
            XmlDocument loRet = new XmlDocument();
            XmlDocument docTemp = new XmlDocument();
            // Flag 1 marks a GSQL created here and flag 2 a transaction created here. Only those
            // are committed, rolled back or closed, so a caller's transaction can span this call.
            bool lbCloseConection1 = false, lbCloseConection2 = false;
            if (loSQL == null)
            {
                lbCloseConection1 = true;
                loSQL = new GSQL(gsConexion);
            }
            if (oCmdEjecutar == null)
            {
                lbCloseConection2 = true;
                oCmdEjecutar = loSQL.crearTransaccion(ref Error, ref sError);
            }
            // The replacement changes NoDoc on the caller's object, so the caller sees "9999"
            // afterwards. For example, "12" becomes "9999", which every later row in this method
            // then uses.
            if (oPersona.NoDoc.Length < 4)
            {
                //Storage procedure espera el documento con exactamente 4 caracteres o 15 caracteres en algunos casos
                oPersona.NoDoc = "9999";
            }
            try
            {
                // Each helper reports through ref Error and sError. A nonzero Error is turned into
                // an exception so every failure reaches the single rollback in the catch.
                auPersonaTrx(oPersona, ref oCmdEjecutar, ref loSQL, ref Error, ref sError, change_pass);
                if (Error != 0) { throw new Exception("Error a insertar en Personas: " + sError); }

                // A natural person (any type but "3") gets general, occupation and financial rows;
                // a legal person gets only its general row. The casts assume the object's subtype
                // matches TipoDoc.
                if (oPersona.TipoDoc != "3")
                {
                    PNatural pnat = (PNatural)oPersona;
                    auPNGeneralTrx(pnat, ref oCmdEjecutar, ref loSQL, ref Error, ref sError);
                    if (Error != 0) { throw new Exception("Error a insertar en PNGeneral: " + sError); }

                    addPOcupacionTrx(oPersona, ref oCmdEjecutar, ref loSQL, ref Error, ref sError);
                    if (Error != 0) { throw new Exception("Error a insertar en POcupacion: " + sError); }

                    addPFinancierosTrx(oPersona, ref oCmdEjecutar, ref loSQL, ref Error, ref sError);
                    if (Error != 0) { throw new Exception("Error a insertar en PFinancieros: " + sError); }
                }
                else
                {
                    PJuridica pjurid = (PJuridica)oPersona;
                    auPJGeneralTrx(pjurid, ref oCmdEjecutar, ref loSQL, ref Error, ref sError);
                    if (Error != 0) { throw new Exception("Error a insertar en PJGeneral: " + sError); }
                }
                //Ingresamos los tipos de la persona.
                foreach (PerXTipo tipo in oPersona.PerXTipo)
                {
                    // Each type row takes the person's document type and number, after any "9999"
                    // replacement above.
                    tipo.TDoc = oPersona.TipoDoc;
                    tipo.NDoc = oPersona.NoDoc;
                    addPerXTipo(tipo, ref oCmdEjecutar, ref loSQL, ref Error, ref sError);
                    if (Error != 0) { throw new Exception("Error a insertar en PerXTipo: " + sError); }
                }
                foreach (PContacto item in oPersona.PContactoList)
                {
                    // A non-empty person key overwrites the IdKey of CORREO and MOVIL contacts.
                    // Otherwise the contact keeps its own IdKey.
                    if (oPersona.KeyMail != null && oPersona.KeyMail != "" && item.Tipo == "CORREO")
                    {
                        item.IdKey = oPersona.KeyMail;
                    }
                    else if (oPersona.KeySMS != null && oPersona.KeySMS != "" && item.Tipo == "MOVIL")
                    {
                        item.IdKey = oPersona.KeySMS;
                    }
                    // A null result from auPContactoTrx counts as failure, just like a nonzero
                    // Error.
                    if (auPContactoTrx(item, oPersona, ref oCmdEjecutar, ref loSQL, ref Error, ref sError, false) == null || Error != 0) { throw new Exception("Error a insertar en PContacto: " + sError); }
                }
                // A null NOMBREPERFIL is not equal to "", so a system user whose profile name is
                // null is still added. Only an empty profile name or a missing user skips this
                // step.
                if (oPersona.UsuarioSistema != null && oPersona.UsuarioSistema.NOMBREPERFIL != "")
                {
                    oPersona.UsuarioSistema.IDKATIOS = oPersona.IdKatios;
                    oPersona.UsuarioSistema.TDOC = oPersona.TipoDoc;
                    oPersona.UsuarioSistema.NDOC = oPersona.NoDoc;
                    addUsuarioSistema(oPersona.UsuarioSistema, oCmdEjecutar, loSQL, ref Error, ref sError);
                    if (Error != 0) { throw new Exception("Error a insertar en UsuarioSistema: " + sError); }
                }

                if (lbCloseConection2)
                {
                    // Only a transaction created here is committed; one supplied by the caller is
                    // left for the caller to commit.
                    oCmdEjecutar.Transaction.Commit();
                }
                if (lbCloseConection1)
                {
                    loSQL.closeConnection();
                }
                Trace.we7Trace.GetInstance.escribir(1, "empresa_AddPersonaFondo", "Salió");
                loRet.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                return loRet;
            }
            catch (Exception ex)
            {
                // The line number comes from the first stack frame and is 0 when no debug symbols
                // are available.
                var st = new System.Diagnostics.StackTrace(ex, true);
                var frame = st.GetFrame(0);
                var line = frame.GetFileLineNumber();
                string mensaje = "Linea: " + line + " - Mensaje: " + ex.Message;
                Trace.we7Trace.GetInstance.escribir(0, "empresa_AddPersonaFondo", "ERROR CATCH: " + mensaje + " - " + sError);
                if (lbCloseConection2)
                {
                    oCmdEjecutar.Transaction.Rollback();
                }
                if (lbCloseConection1)
                {
                    loSQL.closeConnection();
                }
                // The description joins the numeric Error and the message with no separator. For
                // example, Error 0 and message "x" give "0x".
                loRet.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + Error.ToString() + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return loRet;
            }
        }

        /// <summary>
        /// Envía el criterio de búsqueda según numerodocumento de la dirección
        /// </summary>
        /// <param name="nDoc"></param>
        /// <returns>JObject con data de la búsqueda</returns>
        public JObject getUbicByNdoc(string nDoc)
        {
            Trace.we7Trace.GetInstance.escribir(0, "getUbicByNdoc: RN", "Entra");
            // The result holds "data" with the parsed JSON plus "Ok", or an "Error" entry. If an
            // exception occurs, whatever keys were already set are returned, possibly none.
            JObject jUbic = new JObject();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long Error = 0;
                string sError = string.Empty;
                SqlCommand loCmd = loSQL.crearComando(ref Error, ref sError);
                SqlParameter parameter = new SqlParameter();

                loCmd.CommandType = CommandType.StoredProcedure;
                loCmd.CommandText = "getUbicacionesByNDocAdmin";
                parameter = loCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                parameter.Value = gsIdLorrinix;
                parameter = loCmd.Parameters.Add("@NDoc", SqlDbType.VarChar);
                parameter.Value = nDoc;
                // The procedure is executed here to obtain Error, and it is executed again by
                // ExecuteReader below to read the rows.
                loSQL.sql_EjecutaSPQuery(loCmd, ref Error, ref sError);

                if (Error == 0)
                {
                    Trace.we7Trace.GetInstance.escribir(0, "getUbicByNdoc: RN", "Salio");

                    SqlDataReader dataRead = loCmd.ExecuteReader();

                    if (dataRead.HasRows)
                    {
                        string dataString = "";
                        // The first column of every row is concatenated before parsing, so a JSON
                        // text split across several rows is parsed as one. For example, rows
                        // [{"a":1 and }] join to [{"a":1}].
                        while (dataRead.Read())
                            dataString += dataRead.GetString(0);
                        jUbic["data"] = JToken.Parse(dataString);
                    }
                    else
                        jUbic["Error"] = "No data found";

                    dataRead.Close();
                    // "Ok" is set even when no rows came back, so a caller can receive both
                    // "Error" and "Ok".
                    jUbic["Ok"] = "Ok";
                }
                else
                {
                    jUbic["Error"] = "Error: " + sError;
                    Trace.we7Trace.GetInstance.escribir(0, "getUbicByNdoc: Error", sError);
                }
                loSQL.closeConnection();
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getUbicByNdoc: Error no controlado", ex.Message);
            }
            return jUbic;

        }
        /// <summary>
        /// Permite ingresar nueva ubicacion compelta , Ubi y subir los adicionales
        /// </summary>
        public XmlDocument AddUbicacionCompleta(Ubicacion oUbicacion, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            long Error = 0;
            string sError = string.Empty;
            XmlDocument loRet = new XmlDocument();
            XmlDocument docTemp = new XmlDocument();
            bool lbCloseConection1 = true;
            bool lbCloseConection2 = true;

            // Each flag is set false only when this method creates the connection or transaction.
            // Commit and rollback below run only for a transaction created here, and the
            // connection is closed only when it was created here.
            if (loSQL == null) { lbCloseConection1 = false; loSQL = new GSQL(gsConexion); }
            if (oCmdEjecutar == null) { lbCloseConection2 = false; oCmdEjecutar = loSQL.crearTransaccion(ref Error, ref sError); }
            try
            {
                //AddUbicacion
                loRet = auUbicacionTrx(oUbicacion, ref oCmdEjecutar, ref loSQL, ref Error, ref sError);
                // A failed location write throws, so the catch rolls back any transaction created
                // here.
                if (Error != 0) { throw new Exception("Error a insertar en M3Ubicaciones: " + sError); }

                //Esperamos como respuesta el id de la ubicacion o el error
                if (loRet.SelectSingleNode("/row") != null && !loRet.SelectSingleNode("/row").InnerText.Equals("0"))
                {
                    // A /row node whose text is not "0" carries the new location id, and each
                    // additional row is stamped with it before being written. For example, "57"
                    // sets every GsIdUbicacion to "57".
                    string sIdUbicacion = loRet.SelectSingleNode("/row").InnerText;
                    foreach (UbiAdicionales adicional in oUbicacion.UbiAdicionalesList)//Ubi adicionales
                    {
                        adicional.GsIdUbicacion = sIdUbicacion;
                        auUbiAdic(adicional, ref oCmdEjecutar, ref loSQL, ref Error, ref sError, false);
                        if (Error != 0) { throw new Exception("Error a insertar en M3UbiAdicionales: " + sError); }
                    }
                }
                else{
                    // With no /row node, or a row of "0", no additional rows are written, yet the
                    // method still continues and returns OK.
                    Trace.we7Trace.GetInstance.escribir(1, "AddUbicacionCompleta", "Ubicacion ya existe");
                }

                if (Error != 0) { throw new Exception("Error al insertar empresa: " + sError); }

                Trace.we7Trace.GetInstance.escribir(1, "AddUbicacionCompleta", "Salió");
                // loRet is replaced by a fixed OK document, so the location id returned by
                // auUbicacionTrx does not reach the caller.
                loRet.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                if (!lbCloseConection2) oCmdEjecutar.Transaction.Commit();
                if (!lbCloseConection1) loSQL.closeConnection();
                return loRet;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "AddUbicacionCompleta", "Error: " + ex.Message + " - " + sError);
                if (!lbCloseConection2) oCmdEjecutar.Transaction.Rollback();
                if (!lbCloseConection1) loSQL.closeConnection();
                // Failures return code 10003, with the numeric Error and the exception message
                // joined as in empresa_AddPersonaFondo.
                loRet.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + Error.ToString() + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return loRet;
            }
        }
    }
}
