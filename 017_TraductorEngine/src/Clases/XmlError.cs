/*
 * Builds a RESPUESTA document with an ERROR child holding the code and a DESCRIPCION child holding
 * the message. Code "0" keeps the message unchanged; any other code prefixes "TraEngine - ". If
 * building throws, the same shape is parsed from a concatenated string without the prefix.
 */
using System;
using System.Xml;

using Trace;

namespace TraductorEngine.Clases
{
    class XmlError
    {
        public XmlDocument GetXmlError(string sErrorCodigo, string sErrorDescripcion)
        {
            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                we7Trace.GetInstance.escribir((0), "TraEngine - GetXmlError", "Entra");
                xmlDoc.AppendChild(xmlDoc.CreateElement("RESPUESTA"));
                XmlNode nodo = xmlDoc.DocumentElement.AppendChild(xmlDoc.CreateElement("ERROR"));

                nodo.InnerText = sErrorCodigo;
                XmlNode nodo2 = xmlDoc.DocumentElement.AppendChild(xmlDoc.CreateElement("DESCRIPCION"));

                // A null code fails no later than this comparison, which sends control to the
                // catch block.
                if (sErrorCodigo.Equals("0"))
                    nodo2.InnerText = sErrorDescripcion;
                else
                    nodo2.InnerText = "TraEngine - " + sErrorDescripcion;
                we7Trace.GetInstance.escribir((0), "TraEngine - GetXmlError", "Sale OK");
            }
            catch (Exception Ex)
            {
                we7Trace.GetInstance.escribir((0), "TraEngine - GetXmlError", "RTE Error: " + Ex.Message);
                // LoadXml replaces whatever nodes were already appended, so a partly built
                // document does not remain.
                xmlDoc.LoadXml("<RESPUESTA><ERROR>" + sErrorCodigo + "</ERROR><DESCRIPCION>" + sErrorDescripcion + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlDoc;
        }
    }
}
