/*
 * Holds a string identifier paired with an XmlNode, both set by the constructor.
 */
using System.Xml;

using System.Xml.XPath;

namespace M3.Negocio
{
    public class ListaDiario
    {
        public string IdDiario { get; set; }
        /// <summary>
        /// The constructor does not set this, so it stays null until assigned.
        /// </summary>
        public string IdDiarioRV { get; set; }
        public XmlNode XMLDiario { get; set; }
        public ListaDiario(string iIdDiario, XmlNode iXMLDiario)
        {
            IdDiario = iIdDiario;
            XMLDiario = iXMLDiario;
        }
    }
}
