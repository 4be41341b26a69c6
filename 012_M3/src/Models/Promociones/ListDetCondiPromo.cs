/*
 * Maps promotion conditions to and from XML. A grouping (M3CONDIAGRUPACION) holds conditions, each
 * condition holds detail rows, and ListDetCondiPromo wraps detail rows under a RESPUESTA root. Its
 * two readers reach the same detail list by different paths: serializarFromXML hands the whole
 * document to XmlSerializer, while serializarFromXMLSinJson walks the nodes by hand and builds
 * each row's JAdicionales JSON text from the node's attributes. Both readers ignore the instance
 * they are called on and return a new object.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace M3.Models.Promociones
{
    [XmlRoot("M3CONDIAGRUPACION")]
    public class M3CONDIAGRUPACION
    {
        public M3CONDIAGRUPACION()
        {
            // Starting with an empty list means a grouping built in code, or read from XML with no
            // M3CONDIPROMO children, has a list ready to add to instead of null.
            this.M3CONDIPROMO = new List<M3CONDIPROMO>();
        }

        [DataMember]
        [XmlAttribute("IdPromocion")]
        public double IdPromocion { get; set; }

        [DataMember]
        [XmlAttribute("IdAgrupacion")]
        public double IdAgrupacion { get; set; }

        [DataMember]
        [XmlAttribute("IdCondiciones")]
        public string IdCondiciones { get; set; }

        [DataMember]
        [XmlAttribute("Operador")]
        public string Operador { get; set; }

        /// <summary>
        /// XmlElement on a list writes each condition as a repeated M3CONDIPROMO child directly
        /// under the grouping, with no wrapper element.
        /// </summary>
        [DataMember]
        [XmlElement("M3CONDIPROMO")]
        public List<M3CONDIPROMO> M3CONDIPROMO { get; set; }


    }

    [XmlRoot("M3CONDIPROMO")]
    public class M3CONDIPROMO
    {
        public M3CONDIPROMO()
        {
            this.M3DETCONDIPROMO = new List<M3DETCONDIPROMO>();
        }

        [DataMember]
        [XmlAttribute("IdPromocion")]
        public double IdPromocion { get; set; }

        [DataMember]
        [XmlAttribute("IdCondicion")]
        public double IdCondicion { get; set; }

        [DataMember]
        [XmlAttribute("Concepto")]
        public string Concepto { get; set; }

        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }

        [DataMember]
        [XmlAttribute("JAdicionales")]
        public string JAdicionales { get; set; }

        [DataMember]
        [XmlElement("M3DETCONDIPROMO")]
        public List<M3DETCONDIPROMO> M3DETCONDIPROMO { get; set; }
    }

    [XmlRoot("M3DETCONDIPROMO")]
    public class M3DETCONDIPROMO
    {
        [DataMember]
        [XmlAttribute("IdPromocion")]
        public double IdPromocion { get; set; }

        [DataMember]
        [XmlAttribute("IdCondicion")]
        public double IdCondicion { get; set; }

        [DataMember]
        [XmlAttribute("Concepto")]
        public string Concepto { get; set; }

        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }

        [DataMember]
        [XmlAttribute("JAdicionales")]
        public string JAdicionales { get; set; } 
    }

    [XmlRoot("RESPUESTA")]
    public class ListDetCondiPromo
    {
        [DataMember]
        [XmlElement("M3DETCONDIPROMO")]
        public List<M3DETCONDIPROMO> M3DETCONDIPROMO { get; set; }

        /// <summary>
        /// Turns the document back into UTF-8 bytes and lets XmlSerializer build the object. The
        /// root must be RESPUESTA or XmlSerializer throws InvalidOperationException, and nothing is
        /// caught here.
        /// </summary>
        public ListDetCondiPromo serializarFromXML(System.Xml.XmlDocument xDetCondiPromo)
        {
            ListDetCondiPromo oDetPromo = new ListDetCondiPromo();
            using (var stream = new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xDetCondiPromo.OuterXml)))
            {
                System.Xml.Serialization.XmlSerializer serializador = new System.Xml.Serialization.XmlSerializer(oDetPromo.GetType());
                oDetPromo = (ListDetCondiPromo)serializador.Deserialize(stream);
            }
            return oDetPromo;
        }

        public ListDetCondiPromo serializarFromXMLSinJson(System.Xml.XmlDocument xDetCondiPromo)
        {

            ListDetCondiPromo oDetPromo = new ListDetCondiPromo();
            
            // Only a RESPUESTA root matches. Any other root, or one with no children, returns an
            // object whose detail list is empty rather than null.
            System.Xml.XmlNode node = xDetCondiPromo.SelectSingleNode("RESPUESTA");
            oDetPromo.M3DETCONDIPROMO = new List<M3DETCONDIPROMO>();
            if (node != null && node.HasChildNodes)
            {
                // One try covers the whole loop. Each node needs IdPromocion, IdCondicion,
                // Concepto, Valor and JAdicionales, plus Tipo when JAdicionales is non-empty, and
                // the ids must be numeric. The first missing attribute or unparseable id replaces
                // the list with null, which drops the rows already read.
                try
                {
                    M3DETCONDIPROMO det;
                    foreach (System.Xml.XmlNode Nodo in node.SelectNodes("M3DETCONDIPROMO"))
                    {
                        det = new M3DETCONDIPROMO();
                        det.IdPromocion = double.Parse(Nodo.Attributes.GetNamedItem("IdPromocion").Value);
                        det.IdCondicion = double.Parse(Nodo.Attributes.GetNamedItem("IdCondicion").Value);
                        det.Concepto = Nodo.Attributes.GetNamedItem("Concepto").Value;
                        det.Valor = Nodo.Attributes.GetNamedItem("Valor").Value;
                        // Because || short-circuits, Tipo is not read when JAdicionales is empty.
                        // If either value is empty, the row gets the bare {"ROOT": {}} object.
                        if (Nodo.Attributes.GetNamedItem("JAdicionales").Value == "" || Nodo.Attributes.GetNamedItem("Tipo").Value == "")
                        {
                            det.JAdicionales = "{\"ROOT\": {}}";
                        }
                        else
                        {
                            // With JAdicionales="A", Tipo="B", FechaIni="F1" and FechaFin="F2",
                            // this yields {"ROOT": { "Accion": { "Valor":"A", "Tipo2":"B"},
                            // "VALIDACIONES":{ "TIPO":"VIGENCIA", "VAL1": "F1", "VAL2":"F2"} }}.
                            // Both dates must be present; otherwise the else branch leaves out
                            // VALIDACIONES.
                            if (Nodo.Attributes["FechaIni"] != null && Nodo.Attributes["FechaFin"] != null)
                                det.JAdicionales = "{\"ROOT\": { \"Accion\": { \"Valor\":\"" + Nodo.Attributes.GetNamedItem("JAdicionales").Value + "\", \"Tipo2\":\"" + Nodo.Attributes.GetNamedItem("Tipo").Value + "\"}, \"VALIDACIONES\":{ \"TIPO\":\"VIGENCIA\", \"VAL1\": \"" + Nodo.Attributes["FechaIni"].Value + "\", \"VAL2\":\"" + Nodo.Attributes["FechaFin"].Value + "\"} }}";
                            else
                                det.JAdicionales = "{\"ROOT\": { \"Accion\": { \"Valor\":\"" + Nodo.Attributes.GetNamedItem("JAdicionales").Value + "\", \"Tipo2\":\"" + Nodo.Attributes.GetNamedItem("Tipo").Value + "\"}}}";

                        }
                        oDetPromo.M3DETCONDIPROMO.Add(det);
                    }
                }
                catch (System.Exception)
                {
                    oDetPromo.M3DETCONDIPROMO = null;
                }
            }
            return oDetPromo;
        }
    }
}
