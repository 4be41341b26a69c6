/*
 * Writes every transaction record of an M3 process through the shared RNM3 and reports the result
 * as a RESPUESTA XML document. The response starts as success. A non-zero lError after a record
 * replaces it with that code and message, and the loop still goes on to the remaining records. Any
 * exception returns code 10002 instead.
 */
using M3.Models.Registro;
using System.Data.SqlClient;
using System.Xml;
using WE8Persistencia;

namespace M3.Negocio.Acciones.RegistroTRX
{
    public class RegistroTRX
    {
        private readonly RNM3 goRNM3;
        private string gsIDDiario;
        private string gsIDKatios;
        
        public RegistroTRX(RNM3 oRNM3,string iIdDiario)
        {
            this.gsIDDiario = iIdDiario;
            this.goRNM3 = oRNM3;
        }
        /// <summary>
        /// The same lError and ssError variables are passed to every call, so their values carry
        /// from one record to the next.
        /// </summary>
        public XmlDocument M3AURegistroTRX(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref double idIDEncabezado)
        {
            try
            {
                XmlDocument respuesta = new XmlDocument();
                respuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");

                long lError = 0;
                string ssError = "";

                if (oM3Procesos.lM3RegistroTrx.Count > 0)
                {
                    foreach (M3RegistroTrx lM3RegistroTrx in oM3Procesos.lM3RegistroTrx)
                    {
                        goRNM3.M3_AURegistroTrx(lM3RegistroTrx, oM3Procesos, oCmdEjecutar, ref lError, ref ssError, loSQL);

                        if (lError != 0)
                        {
                            respuesta = new XmlDocument();
                            respuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ssError + "</DESCRIPCION></RESPUESTA>");
                        }
                    }
                }

                return respuesta;
            }
            catch
            {
                XmlDocument respuesta = new XmlDocument();
                respuesta.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO Recepcion</DESCRIPCION></RESPUESTA>");
                return respuesta;
            }

        }
    }
}
