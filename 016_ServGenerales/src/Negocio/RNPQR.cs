/*
 * Handles PQRs for one id: it reads their configuration through the OBVANEX_GETCONFIGPQRS
 * procedure and adds, modifies and fetches them through RenveRex.FRNLorrinix. The three
 * FRNLorrinix-backed methods share one pattern. They make the call, turn a null or non-"OK" result
 * into an exception, and serialize a JRespuesta with lError 0 on success or 1000 and the exception
 * message on failure. getConfigPQRS instead returns the procedure's XML converted to JSON, or an
 * Error property when it throws.
 */
using PrisaDex;
using RenveRex;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Xml;
using Trace;
using WE8Generales;
using WE8Persistencia;
using GSQL = WE8Persistencia.GSQL;

namespace ServGenerales.Negocio
{
    public class RNPQR
    {
        private string gsIdLorrinix;
        private string gsConexion;
        private string gsIpAddress;
        private conectBD goConectBD;


        /// <summary>
        /// Response shape serialized with JObject.FromObject, for example
        /// {"PQRS":{...},"lError":0,"Descripcion":"OK"}. PQRS stays null on failures and in every
        /// modPQRS result.
        /// </summary>
        public class JRespuesta
        {
            public PQRS PQRS { get; set; }
            public long lError { get; set; }
            public string Descripcion { get; set; }

            public JRespuesta()
            {
            }
        }


        public RNPQR(string isIdLorrinix, string isIpAddress)
        {
            gsIdLorrinix = isIdLorrinix;
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
            gsIpAddress = isIpAddress;
        }


        /// <summary>
        /// Obtiene la configuracion o parametria para el nuevo PQR
        /// </summary>
        /// <returns>JObject con configuración</returns>
        public JObject getConfigPQRS()
        {
            we7Trace.GetInstance.escribir(0, "getConfigPQRS", "Entra");
            JObject jObject = new JObject();
            string sError = "";
            long lError = 0;
            // The GSQL and command are created before the try, so an exception there is not turned
            // into an Error property.
            GSQL oGSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oGSQL.crearComando(ref lError, ref sError);
            XmlDocument oMsj = new XmlDocument();

            try
            {
                SqlParameter prmParametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "OBVANEX_GETCONFIGPQRS";
                prmParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                prmParametro.Value = gsIdLorrinix;

                // The JSON returned mirrors whatever XML the procedure produces for this id.
                oMsj = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
        
                ConvertJson oConvertJson = new ConvertJson();
                oConvertJson.convertXMLToJson(oMsj);
                jObject = JObject.Parse(oConvertJson.convertXMLToJson(oMsj));


            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "getConfigPQRS", "Error: " + e.Message);
                // Reaching this point means the parse never assigned jObject, so the result is the
                // empty object plus Error, for example {"Error": message}.
                jObject["Error"] = e.Message;
            }
            // The connection is closed on both the success and the exception path.
            oGSQL.closeConnection();
            return jObject;
        }

        /// <summary>
        /// Agrega el PQR con sus temas,
        /// los apartes de los temas
        /// y el estado y marializado final en el acumulador
        /// </summary>
        /// <param name="sUsuarioActivo">usuario y password del usuario</param>
        /// <param name="sUsuarioProceso">usuario y password de proceso.
        /// Si tiene que pedir un PDF, utilidad que corre el crontab, entonces se usa el usuario proceso</param>
        /// <returns>JObject pqr y numero de error {PQRS:objeto pqr, lError:value(long), Descripcion:texto}</returns>
        public JObject addPQRS(PQRS oPqr, string sUsuarioActivo, string sUsuarioProceso)
        {

            JObject joRetorno;
            RenveRex.FRNLorrinix fRNLorrinix;
            JRespuesta jResp = new JRespuesta();

            try
            {

                fRNLorrinix = new RenveRex.FRNLorrinix(gsIdLorrinix);
                jResp.PQRS = fRNLorrinix.addPQRS(oPqr, sUsuarioActivo, sUsuarioProceso);
                // ArgumentException appends the parameter name to Message. Descripcion therefore
                // holds "Error, verificar trace" followed by a line naming the parameter Error,
                // not the bare text.
                if (null == jResp.PQRS) throw new ArgumentException("Error, verificar trace","Error");
                jResp.lError = 0;
                jResp.Descripcion = "OK";
            }
            catch (Exception e)
            {
                jResp.Descripcion = e.Message;
                jResp.lError = 1000;
                // On this path PQRS is null, because it is either unassigned or the null result
                // that caused the throw.
                return joRetorno = JObject.FromObject(jResp);
            }

            joRetorno = JObject.FromObject(jResp);
            return joRetorno;
        }

        /// <summary>
        /// Modificar pqr ,los datos generales y solo incluir el numero de factura
        /// </summary>
        public JObject modPQRS(PQRS oPqr, string sUsuarioActivo)
        {

            JObject joRetorno;
            RenveRex.FRNLorrinix fRNLorrinix;
            JRespuesta jResp = new JRespuesta();

            try
            {

                fRNLorrinix = new RenveRex.FRNLorrinix(gsIdLorrinix);
                // Success is signalled only by the exact string "OK". Any other text becomes the
                // description of a 1000 error, with the parameter-name suffix added by
                // ArgumentException.
                jResp.Descripcion =
                        fRNLorrinix.modificarPQRS(oPqr, sUsuarioActivo);
                if (jResp.Descripcion != "OK") throw new ArgumentException(jResp.Descripcion, "Error");
                jResp.lError = 0;
            }
            catch (Exception e)
            {
                jResp.Descripcion = e.Message;
                jResp.lError = 1000;
                return joRetorno = JObject.FromObject(jResp);
            }

            joRetorno = JObject.FromObject(jResp);
            return joRetorno;
        }

        /// <summary>
        /// obtiene el pqr , por Id primario en tabla OBVANEX_PQRS
        /// IdLorrinix y consecutivo, obtenido en addpqrs
        /// </summary>
        public JObject PQR_getPqrByID(string sID)
        {
            JObject joRetorno;
            RenveRex.FRNLorrinix fRNLorrinix;
            JRespuesta jResp = new JRespuesta();

            try
            {
                fRNLorrinix = new RenveRex.FRNLorrinix(gsIdLorrinix);
                // sID is passed through unchanged. A null result is reported as error 1000, the
                // same way as in addPQRS.
                jResp.PQRS = fRNLorrinix.PQR_getPqrByID(sID);
                if (null == jResp.PQRS) throw new ArgumentException("Error, verificar trace", "Error");
                jResp.lError = 0;
                jResp.Descripcion = "OK";
            }
            catch (Exception e)
            {
                jResp.Descripcion = e.Message;
                jResp.lError = 1000;
                return joRetorno = JObject.FromObject(jResp);
            }

            joRetorno = JObject.FromObject(jResp);
            return joRetorno;
        }
    }



}
