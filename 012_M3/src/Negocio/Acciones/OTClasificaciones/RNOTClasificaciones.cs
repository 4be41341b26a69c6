/*
 * Registers a process and then each of its classification details through the shared RNM3 object,
 * all on the caller's SqlCommand. It reports the outcome as a RESPUESTA XML document with ERROR
 * and DESCRIPCION nodes. Details are added only after the process succeeds.
 */
using System;
using System.Xml;
using System.Data.SqlClient;
using M3.Models.Registro;
using WE8Persistencia;

namespace M3.Negocio.Acciones.OTClasificaciones
{
    public class RNOTClasificaciones
    {
        private readonly RNM3 goRNM3;
        private readonly string gsIdLorrinix;

        public RNOTClasificaciones(RNM3 ioRnM3, string idLorrinix)
        {
            this.gsIdLorrinix = idLorrinix;
            this.goRNM3 = ioRnM3;
        }
        public XmlDocument RegistroOT(
            M3Procesos oM3Procesos,
            SqlCommand oCmdEjecutar,
            ref Int64 lError,
            ref string sError,
            GSQL loSQL)
        {
            XmlDocument loRetorno = new XmlDocument();
            // Añadimos el proceso
            loRetorno = goRNM3.M3_AddM3Proceso(ref oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);
            // Success needs both an ERROR node reading 0 and lError still 0. With an empty detail
            // list, the process response is returned as it came.
            if (loRetorno.SelectSingleNode("/RESPUESTA/ERROR") != null && loRetorno.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0)
            {
                // Añadimos los detalles
                foreach (M3OtClasificaciones oM3OtClasificaciones in oM3Procesos.M3OtClasificaciones)
                {
                    loRetorno = goRNM3.M3_AddM3OtClasificaciones(oM3Procesos, oM3OtClasificaciones, oCmdEjecutar, ref lError, ref sError, loSQL);
                    if (loRetorno.SelectSingleNode("/RESPUESTA/ERROR") != null && loRetorno.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0)
                    {
                        // Actualizamos la respuesta de ok
                        loRetorno = new XmlDocument();
                        loRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        // Stops at the first failed detail and returns that detail's response
                        // unchanged.
                        return loRetorno;
                    }
                }
            }
            else if (loRetorno.SelectSingleNode("/RESPUESTA/ERROR") == null || loRetorno.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                // Reached when the XML reports no error but lError does, so the reply is rebuilt
                // from lError and sError. A nonzero ERROR node skips this and is returned as it
                // came.
                loRetorno = new XmlDocument();
                loRetorno.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }
            return loRetorno;
        }
    }
}
