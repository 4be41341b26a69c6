/*
 * Maps one account balance record to and from an M3SaldosXCuenta XML element whose fields are all
 * attributes. ValCuenta is read as xs:double, so it must use a dot as decimal separator whatever
 * the server culture.
 */
using System.Web;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Xml;

namespace M3.Models.Acciones.Fidelizacion
{
    [XmlRoot("M3SaldosXCuenta")]
    public class M3SaldosXCuenta
    {
        [DataMember]
        [XmlAttribute("Documento")]
        public string Documento { get; set; }

        [DataMember]
        [XmlAttribute("TDocTitular")]
        public string TDocTitular { get; set; }

        [DataMember]
        [XmlAttribute("NDocTitular")]
        public string NDocTitular { get; set; }

        [DataMember]
        [XmlAttribute("NomCuenta")]
        public string NomCuenta { get; set; }

        [DataMember]
        [XmlAttribute("ValCuenta")]
        public double ValCuenta { get; set; }

    }
}
