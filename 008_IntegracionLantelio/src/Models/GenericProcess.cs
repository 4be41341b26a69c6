/*
 * Holds the header of a generic business document, such as an invoice, credit note or transfer,
 * together with its repeated line elements and one optional UserFields element. cargarDesdeXML
 * turns an XmlDocument into a new instance through XmlSerializer and writes trace entries on
 * entry, with the full input XML, and on exit. The instance it is called on is left untouched.
 * Header values are XML attributes, so DocDate and DocDueDate must be in xs:dateTime form, and
 * DocRate and SalesPersonCode must be whole numbers, or deserialization fails.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using Trace;
using System.Runtime.Serialization;

namespace IntegracionLantelio.Models
{
    [XmlRoot("GenericProcess")]
    public class GenericProcess
    {
        [DataMember]
        [XmlAttribute("DocDate")]
        public DateTime DocDate { get; set; }
        [DataMember]
        [XmlAttribute("DocDueDate")]
        public DateTime DocDueDate { get; set; }
        [DataMember]
        [XmlAttribute("CardCode")]
        public string CardCode { get; set; }
        [DataMember]
        [XmlAttribute("CardName")]
        public string CardName { get; set; }
        [DataMember]
        [XmlAttribute("NumAtCard")]
        public string NumAtCard { get; set; }
        [DataMember]
        [XmlAttribute("DocCurrency")]
        public string DocCurrency { get; set; }
        [DataMember]
        [XmlAttribute("DocRate")]
        public int DocRate { get; set; }
        [DataMember]
        [XmlAttribute("Comments")]
        public string Comments { get; set; }
        [DataMember]
        [XmlAttribute("JournalMemo")]
        public string JournalMemo { get; set; }
        [DataMember]
        [XmlAttribute("FolioPOS")]
        public string FolioPOS { get; set; }
        [DataMember]
        [XmlAttribute("SecuenciaPOS")]
        public string SecuenciaPOS { get; set; }
        [DataMember]
        [XmlAttribute("SalesPersonCode")]
        public int SalesPersonCode { get; set; }
        [DataMember]
        [XmlAttribute("FromWarehouse")]
        public string FromWarehouse { get; set; }
        [DataMember]
        [XmlAttribute("ToWarehouse")]
        public string ToWarehouse { get; set; }
        [DataMember]
        [XmlAttribute("DocType")]
        public int DocType { get; set; }
        [DataMember]
        [XmlAttribute("ReserveInvoice")]
        public bool ReserveInvoice { get; set; }
        /// <summary>
        /// XmlElement on a list means each line is a direct sibling Lines element under
        /// GenericProcess, with no wrapper; when no Lines element is present the list stays null.
        /// </summary>
        [DataMember]
        [XmlElement("Lines")]
        public List<Lines> Lines { get; set; }
        [DataMember]
        [XmlElement("UserFields")]
        public UserFields UserFields { get; set; }
        /// <summary>
        /// Returns a new object built from xData and does not fill the instance it is called on;
        /// the document's root must be a GenericProcess element or the serializer throws.
        /// </summary>
        public GenericProcess cargarDesdeXML(XmlDocument xData)
        {
            we7Trace.GetInstance.escribir(0, "GenericProcess.cargarDesdeXML", "ENTRO");

            // The serializer replaces this placeholder with its own instance; it is created first
            // only so GetType can supply the type.
            GenericProcess oObject = new GenericProcess();
            try
            {
                we7Trace.GetInstance.escribir(3, "GenericProcess.cargarDesdeXML", "xml:" + xData.OuterXml);

                // Round-trips through the document's XML text encoded as UTF-8, because
                // XmlSerializer reads streams and readers, not an XmlDocument.
                using (MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
                {
                    XmlSerializer xmlSerializer = new XmlSerializer(oObject.GetType());
                    oObject = (GenericProcess)xmlSerializer.Deserialize(stream);
                }
            }
            catch (Exception ex)
            {
                // The failure is traced with its message and then rethrown unchanged, so callers
                // still see the original exception.
                we7Trace.GetInstance.escribir(1, "GenericProcess.cargarDesdeXML", "Catch v3 " + ex.Message);
                throw;
            }

            we7Trace.GetInstance.escribir(0, "GenericProcess.cargarDesdeXML", "SALIO");
            return oObject;
        }

    }
}
