using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using ServGenerales.Models.BPM;

namespace ServGenerales.Negocio.Procesos
{
    /// <summary>
    /// Reads a process configuration written as XML into its state-transition rows.
    /// </summary>
    public class RNConfProcesos
    {
        /// <summary>
        /// Each MatrizProcesos element of the document (the root itself, or its children) becomes one
        /// row; xError gets RESPUESTA/ERROR 0, or 1 with the reason when the XML does not fit.
        /// </summary>
        public List<MatrizProcesos> ConvertXMLToEstructGetList(XmlDocument xDocumento, ref XmlDocument xError)
        {
            List<MatrizProcesos> lMatriz = new List<MatrizProcesos>();
            XmlSerializer oSerializer = new XmlSerializer(typeof(MatrizProcesos));
            xError = new XmlDocument();
            xError.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION/></RESPUESTA>");
            try
            {
                XmlNodeList xFilas = xDocumento.DocumentElement.Name == "MatrizProcesos"
                    ? xDocumento.SelectNodes("MatrizProcesos")
                    : xDocumento.DocumentElement.SelectNodes("MatrizProcesos");
                foreach (XmlNode xFila in xFilas)
                {
                    lMatriz.Add((MatrizProcesos)oSerializer.Deserialize(new StringReader(xFila.OuterXml)));
                }
            }
            catch (Exception ex)
            {
                xError.SelectSingleNode("RESPUESTA/ERROR").InnerText = "1";
                xError.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText = ex.InnerException == null ? ex.Message : ex.InnerException.Message;
            }
            return lMatriz;
        }
    }
}
