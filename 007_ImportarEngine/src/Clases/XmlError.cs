using System;
using System.Xml;

namespace ImportarEngine.Clases
{
    class XmlError
    {
        /// <summary>
        /// Funcion que recibe el codigo y la descripcion de un error y retorna un Xml formado
        /// </summary>
        public XmlDocument GetXmlError(string sErrorCodigo, string sErrorDescripcion)
        {
            // Created outside the try so the catch block can still fill and return the same
            // document.
            XmlDocument xmlRespuesta = new XmlDocument();
            try
            {
                Trace.we7Trace.GetInstance.escribir(5, "ImpEngine - GetXmlError", "Entra");                 

                //Agrego la etiqueta raiz RESPUESTA al xmlRespuesta
                xmlRespuesta.AppendChild(xmlRespuesta.CreateElement("RESPUESTA"));

                //Agrego la etiqueta ERROR al xmlRespuesta.DocumentElement
                XmlNode xmlErrorNode = xmlRespuesta.DocumentElement.AppendChild(xmlRespuesta.CreateElement("ERROR"));
                // InnerText escapes markup characters, so a code holding '<' or '&' is stored as
                // text.
                xmlErrorNode.InnerText = sErrorCodigo;

                // Agrego la etiqueta DESCRIPCION al xmlRespuesta.DocumentElement
                XmlNode DesNode = xmlRespuesta.DocumentElement.AppendChild(xmlRespuesta.CreateElement("DESCRIPCION"));
                DesNode.InnerText = "ImpEngine - "+ sErrorDescripcion;

                Trace.we7Trace.GetInstance.escribir(5, "ImpEngine - GetXmlError", "Sale OK");

            }
            catch(Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlError", "RTE Error: "+ex.Message);
                // LoadXml replaces whatever was appended before the failure; this reply carries no
                // "ImpEngine - " prefix, and an exception thrown here reaches the caller.
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + sErrorCodigo + "</ERROR><DESCRIPCION>" + sErrorDescripcion + "</DESCRIPCION></RESPUESTA>");
            }


            // Only the catch path can leave this method by an exception.
            return xmlRespuesta;
        }


    }
}
