/*
 * Gets one day's hub summary from the m3_get_resumen_hub_dia stored procedure for the id given at
 * construction, and returns it as a RESPUESTA XML document or as JSON converted from that XML. The
 * constructor resolves the connection string once through conectBD. Each query opens its own GSQL
 * over that string and closes it before returning. Errors, empty results and exceptions come back
 * as RESPUESTA documents with ERROR and DESCRIPCION nodes instead of being thrown.
 */
using System;
using System.Xml;
using WE8Generales;
using WE8Persistencia;

namespace M3.Negocio.Reportes
{
    public class RNReportes
    {
        private readonly string gsIdkatios;
        private conectBD goConectBD;
        private readonly string gsConexion;
        public RNReportes(string idLorrinix)
        {
            gsIdkatios = idLorrinix;
            goConectBD = new conectBD(gsIdkatios);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        public XmlDocument m3_get_resumen_hub_dia(DateTime fecha_diario)
        {
            string vsMsgError = "";
            long vnError = 0;
            XmlDocument xmlResparam = new XmlDocument();
            GSQL ofDB = new GSQL(gsConexion);
            try
            {
                var ocmd = ofDB.crearComando(ref vnError, ref vsMsgError);
                System.Data.SqlClient.SqlParameter oparam = new System.Data.SqlClient.SqlParameter();
                ocmd.Parameters.Clear();
                ocmd.CommandType = System.Data.CommandType.StoredProcedure;
                ocmd.CommandText = "m3_get_resumen_hub_dia";
                oparam = ocmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = ocmd.Parameters.Add("@FECHADIARIO", System.Data.SqlDbType.Date);
                oparam.Value = fecha_diario;
                xmlResparam = ofDB.sql_SeleccionRegistrosXMLExplicit(ocmd, ref vnError, ref vsMsgError, false, false);
                // An empty /RESPUESTA root means no rows and is reported as code 1001. A nonzero
                // vnError keeps the code and message set by the data layer.
                if (vnError != 0 || !xmlResparam.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xmlResparam = new XmlDocument();
                    if (vnError != 0)
                    {
                        xmlResparam.LoadXml("<RESPUESTA><ERROR>" + vnError + "</ERROR><DESCRIPCION>" + vsMsgError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xmlResparam.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - m3_get_resumen_hub_dia</DESCRIPCION></RESPUESTA>");
                    }
                }
            }
            catch (Exception ex)
            {
                // Keeps a code the data layer already set; otherwise 1002 marks an exception
                // raised in this method.
                vnError = vnError == 0 ? 1002 : vnError;
                xmlResparam = new XmlDocument();
                xmlResparam.LoadXml("<RESPUESTA><ERROR>" + vnError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            // Runs after both the normal path and the catch, since neither of them returns early.
            ofDB.closeConnection();
            return xmlResparam;
        }
        public string m3_get_resumen_hub_dia_json(DateTime fecha_diario)
        {
            string vsJson = "";
            XmlDocument xmlResparam = new XmlDocument();
            ConvertJson ofJson = new ConvertJson();
            xmlResparam = m3_get_resumen_hub_dia(fecha_diario);
            vsJson = ofJson.convertXMLToJson(xmlResparam);
            return vsJson;
        }
    }
}
