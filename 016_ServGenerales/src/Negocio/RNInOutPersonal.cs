/*
 * Records a person's entry to or exit from work as one database transaction. GenerarTRX maps the
 * IN/OUT acronym to a transaction name and looks up that name's id in the principal-transaction
 * list for this id. It then updates the person's status and writes a diary transaction, both on
 * the command created by GSQL.crearTransaccion. Both steps share that SQL transaction, so a commit
 * happens only when both report ERROR 0, and every other outcome rolls back. Results travel as
 * RESPUESTA documents with ERROR and DESCRIPCION children, and the ERROR value decides each
 * branch.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Models;
using PrisaDex;
using WE8Generales;
using WE8Persistencia;
using Trace;

namespace ServGenerales.Negocio
{
    public class RNInOutPersonal
    {
        #region Variables

        private readonly string gsIdkatios;
        private conectBD goConectBD;
        /// <summary>
        /// Connection string obtained from conectBD. Each GenerarTRX call opens a new GSQL on it.
        /// </summary>
        private readonly string gsConexion;
         #endregion
        public RNInOutPersonal(string sIdLorrinix)
        {
            gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// jParams must carry NDOC, TDOC, UBIC and TRX, because a missing key makes ToString throw
        /// on null. HUB is optional and defaults to empty. The method returns the status-update
        /// response when that step fails, error 1001 when no transaction id is found, and otherwise
        /// the diary response.
        /// </summary>
        public XmlDocument GenerarTRX(JObject jParams) {

            long lError = 0;
            string sError = "";
            SqlCommand oCmdEjecutar;
            XmlDocument xmlDocument;
            XmlDocument xmlIn;
            string sIdTRX;
            string sNameTrx;
            string NDoc = "";
            string TDoc = "";
            string sParam = "";
            string ubic = "";
            string hub = "";

            NDoc = jParams["NDOC"].ToString();
            TDoc = jParams["TDOC"].ToString();
            ubic = jParams["UBIC"].ToString();
            if (null !=  jParams["HUB"]) hub = jParams["HUB"].ToString();

            // The raw acronym, not the mapped name, is what ActualizarStatusUSU sends as the new
            // status.
            sParam = jParams["TRX"].ToString();
            sNameTrx = GetNameTrx(sParam);
            
            WE8Generales.RNDiario oRnDiario = new WE8Generales.RNDiario(gsIdkatios);
            // An unknown acronym maps to an empty name. The lookup then returns empty unless the
            // list has an entry whose TRX attribute is empty, which leads to error 1001 below.
            sIdTRX = GetIdTrxFromLorrinixAsociados(sNameTrx);
            GSQL loSQL;
            if (sIdTRX != "")
            {
                loSQL = new GSQL(gsConexion);
               oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
                // The status update runs first on the transactional command. A person already in
                // the requested status (error 1004) therefore stops the flow before any diary
                // entry is attempted.
                xmlIn = ActualizarStatusUSU(TDoc, NDoc, sParam, oCmdEjecutar, ref lError, ref sError, loSQL);
                if (xmlIn.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {
                    // The diary reference is TDoc and NDoc joined by a hyphen, so TDOC "1" and
                    // NDOC "123" give "1-123". The same command is handed over, so this call runs
                    // on the open transaction.
                    xmlDocument = oRnDiario.crearTransaccionDiario(sIdTRX, 0, TDoc + "-" + NDoc, sNameTrx,
                    "6901", "", "", oCmdEjecutar, "P", "0",
                   sNameTrx, "", TDoc, NDoc, "", "", "", "<CATEGORIAS></CATEGORIAS>", ubic,
                    hub, "", null);

                    if (xmlDocument.SelectSingleNode("/RESPUESTA/ERROR") != null)
                    {
                        if (xmlDocument.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                        {
                            oCmdEjecutar.Transaction.Commit();
                            loSQL.closeConnection();
                        }
                        else
                        {
                            oCmdEjecutar.Transaction.Rollback();
                            loSQL.closeConnection();
                        }
                    }
                    else
                    {
                        // A diary response without an ERROR node counts as a failure: the work is
                        // rolled back, but that response is still returned.
                        oCmdEjecutar.Transaction.Rollback();
                        loSQL.closeConnection();
                    }
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loSQL.closeConnection();
                    xmlDocument = xmlIn;
                }
            }
            else {
                xmlDocument = new XmlDocument();
                xmlDocument.LoadXml("<RESPUESTA>"
                   + "<ERROR>" + 1001 + "</ERROR>"
                   + "<DESCRIPCION>" + "Error al cargar informacion de transaccion. Verificar TRX" + "</DESCRIPCION>"
                    + "</RESPUESTA>");
            }

            return xmlDocument;
        }

        /// <summary>
        /// Maps IN to INGRPERSONAL and OUT to OUTPERSONAL. Matching is exact and case-sensitive, so
        /// "in" or any other value yields an empty string.
        /// </summary>
        public string GetNameTrx(string sAcronimoTrx) {

            switch (sAcronimoTrx)
            {
                //Entra a trabajar
                case "IN":
                    return "INGRPERSONAL";

                //Sale del trabajo
                case "OUT":
                    return "OUTPERSONAL";

                default:
                    return "";
            }
        }
        /// <summary>
        /// Returns the IDTRX attribute of the TRX element whose TRX attribute equals the name. It
        /// returns empty when there is no match or when any step throws, including a name with an
        /// apostrophe, which breaks the quoted XPath literal.
        /// </summary>
        public string GetIdTrxFromLorrinixAsociados(string sTRXName)
        {

            try
            {
                RNSGeneral rngs = new RNSGeneral(gsIdkatios);
                XmlDocument xResp;
                String sTrx = "";
                xResp = rngs.GetTrxsPPalFromLorrinixAsociados();
                if (xResp.SelectSingleNode("/TRXPPAL/TRX[@TRX='" + sTRXName + "']") != null)
                {
                    sTrx = xResp.SelectSingleNode("/TRXPPAL/TRX[@TRX='" + sTRXName + "']/@IDTRX").InnerText;
                }
                return sTrx;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Runs IO_ACUTALIZARSTATUSUSU on the caller's command and condenses the result into a
        /// RESPUESTA document. A database error gives that code and text, a row ERROR of "0" gives
        /// 0, any other row ERROR gives 1004, a missing row ERROR attribute gives 1003, and an
        /// exception gives 10002. It never commits or rolls back, because the caller owns the
        /// transaction.
        /// </summary>
        public XmlDocument ActualizarStatusUSU(string tdoc, string ndoc, string status,
         SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            XmlDocument xmlResp = new XmlDocument();
            SqlParameter prmParametro = new SqlParameter();
            try
            {
                // The command is shared with later steps, so parameters from any earlier use are
                // cleared before these four are added.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "IO_ACUTALIZARSTATUSUSU";
                prmParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar);
                prmParametro.Value = ndoc;

                prmParametro = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar);
                prmParametro.Value = tdoc;

                prmParametro = oCmdEjecutar.Parameters.Add("@Status", SqlDbType.VarChar);
                prmParametro.Value = status;

                xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError == 0)
                {
                    if (xmlResp.SelectSingleNode("/RESPUESTA/row/@ERROR") != null)
                    {
                        if (xmlResp.SelectSingleNode("/RESPUESTA/row/@ERROR").InnerText == "0")
                        {
                            xmlResp.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>" + "" + "</DESCRIPCION>" +
                                 "</RESPUESTA>");
                        }
                        else
                            xmlResp.LoadXml("<RESPUESTA>" +
                               "<ERROR>" + 1004 + "</ERROR>" +
                               "<DESCRIPCION>"
                               + "ERROR, usuario " + ndoc + " ya se encuentra en el status, que intenta procesar. "
                               + "</DESCRIPCION>" +
                                "</RESPUESTA>");
                    }
                    else
                        xmlResp.LoadXml("<RESPUESTA>" +
                           "<ERROR>" + 1003 + "</ERROR>" +
                           "<DESCRIPCION>" + "No se actualizo el status" + "</DESCRIPCION>" +
                            "</RESPUESTA>");
                }
                else
                {
                    xmlResp.LoadXml("<RESPUESTA>" +
                        "<ERROR>" + lError + "</ERROR>" +
                        "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                        "</RESPUESTA>");
                }
                return xmlResp;

            }
            catch
            {
                xmlResp = new XmlDocument();
                xmlResp.LoadXml("<RESPUESTA>" +
                "<ERROR>" + 10002 + "</ERROR>" +
                "<DESCRIPCION>ERROR NO CONTROLADO EN ActualizarStatusUSU</DESCRIPCION>" +
                "</RESPUESTA>");
                return xmlResp;
            }
        }

    }
}
