/*
 * Turns a translation template into a response document. It reads the source data file path from
 * the template's PARAMETROS/PathArchivoDataOrigen node and loads that file. It then passes the
 * data, the caller's ref file name and the optional JSON to ProcesaPlantillaTrd.GeneraTraduccion.
 * Any exception becomes an XmlError document with code "10".
 */
using System;
using System.Xml;
using Newtonsoft.Json.Linq;
using Trace;

namespace TraductorEngine.Clases
{
    class TraducirXml
    {
        /// <summary>
        /// Created once in the constructor and used only on the failure path of ProcesaArchivoXml.
        /// </summary>
        XmlError oXmlError;

        public TraducirXml()
        {
            we7Trace.GetInstance.escribir((0), "TraEngine - TraducirXml", "Entra, instancia clase");
            oXmlError = new XmlError();
            we7Trace.GetInstance.escribir((0), "TraEngine - TraducirXml", "Sale OK");
        }

        public XmlDocument ProcesaArchivoXml(XmlDocument xDocArchivoPlantilla, ref string sArchivoRespuesta, JObject json = null)
        {
            XmlDocument xDocRespuesta = new XmlDocument();
            XmlDocument xDocArchivoDataOrig = new XmlDocument();
            try
            {
                we7Trace.GetInstance.escribir((0), "TraEngine - ProcesaArchivoXml", "Entra");

                ProcesaPlantillaTrd oProcesaPlantillaTrd = new ProcesaPlantillaTrd(xDocArchivoPlantilla);
                // The XPath is relative to the template's root element. If the node is missing,
                // SelectSingleNode yields null and the InnerText access throws, so the caller gets
                // the code "10" error document.
                xDocArchivoDataOrig.Load(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PathArchivoDataOrigen").InnerText.Trim());
                
                xDocRespuesta = oProcesaPlantillaTrd.GeneraTraduccion(xDocArchivoDataOrig, ref sArchivoRespuesta, json);
                
                we7Trace.GetInstance.escribir((0), "TraEngine - ProcesaArchivoXml", "Sale OK");
            }
            catch (Exception Ex)
            {
                we7Trace.GetInstance.escribir((0), "TraEngine - ProcesaArchivoXml", "RTE Error: " + Ex.Message);
                // Because the code is not "0", the description comes back prefixed with "TraEngine
                // - ".
                xDocRespuesta = oXmlError.GetXmlError("10", "RTE Error: " + Ex.Message);
            }
            return xDocRespuesta;
        }
     }
}
