/*
 * Represents an incoming payment as XML: a header held in attributes plus repeated card lines,
 * applied invoices, applied credit notes and optional user fields. cargarDesdeXML builds a new
 * Payment from an XmlDocument whose root element is Payment, using XmlSerializer over the
 * document's UTF-8 text. It traces entry, the full XML and exit. Any parse error is traced and
 * rethrown, and the instance the method is called on is left unchanged.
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
    [XmlRoot("Payment")]
    public class Payment
    {
        /// <summary>
        /// DocDate and TaxDate are DateTime attributes, so their text must be in xs:dateTime form;
        /// a value such as "31/01/2024" makes deserialization throw.
        /// </summary>
        [DataMember]
        [XmlAttribute("DocDate")]
        public DateTime DocDate { get; set; }
        [DataMember]
        [XmlAttribute("FolioPOS")]
        public string FolioPOS { get; set; }
        [DataMember]
        [XmlAttribute("TaxDate")]
        public DateTime TaxDate { get; set; }
        [DataMember]
        [XmlAttribute("SecuenciaPOS")]
        public string SecuenciaPOS { get; set; }
        [DataMember]
        [XmlAttribute("CardCode")]
        public string CardCode { get; set; }
        [DataMember]
        [XmlAttribute("CardName")]
        public string CardName { get; set; }
        [DataMember]
        [XmlAttribute("DocCurrency")]
        public string DocCurrency { get; set; }
        [DataMember]
        [XmlAttribute("CashSum")]
        public double CashSum { get; set; }
        [DataMember]
        [XmlAttribute("DocRate")]
        public int DocRate { get; set; }
        [DataMember]
        [XmlAttribute("Reference1")]
        public string Reference1 { get; set; }
        [DataMember]
        [XmlAttribute("Reference2")]
        public string Reference2 { get; set; }
        [DataMember]
        [XmlAttribute("CounterReference")]
        public string CounterReference { get; set; }
        [DataMember]
        [XmlAttribute("Remarks")]
        public string Remarks { get; set; }
        [DataMember]
        [XmlAttribute("DocType")]
        public int DocType { get; set; }
        /// <summary>
        /// Each card payment appears as its own CreditCards element directly under Payment; with
        /// none present the list is null, not empty.
        /// </summary>
        [DataMember]
        [XmlElement("CreditCards")]
        public List<CreditCards> CreditCards { get; set; }
        [DataMember]
        [XmlElement("Invoices")]
        public List<Invoices> Invoices { get; set; }
        /// <summary>
        /// Credit notes reuse the Invoices shape (DocEntry and SumApplied) but are read from
        /// CreditNotes elements, so the two lists stay apart even though they share a type.
        /// </summary>
        [DataMember]
        [XmlElement("CreditNotes")]
        public List<Invoices> CreditNotes { get; set; }
        [DataMember]
        [XmlElement("UserFields")]
        public UserFields UserFields { get; set; }
        /// <summary>
        /// Returns the deserialized object; callers must use the return value, because the
        /// receiving instance keeps its default values.
        /// </summary>
        public Payment cargarDesdeXML(XmlDocument xData)
        {
            we7Trace.GetInstance.escribir(0, "Payment.cargarDesdeXML", "ENTRO");

            Payment oObject = new Payment();
            try
            {
                we7Trace.GetInstance.escribir(3, "Payment.cargarDesdeXML", "xml:" + xData.OuterXml);

                using (MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
                {
                    XmlSerializer xmlSerializer = new XmlSerializer(oObject.GetType());
                    oObject = (Payment)xmlSerializer.Deserialize(stream);
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "Payment.cargarDesdeXML", "Catch v3 " + ex.Message);
                throw;
            }

            we7Trace.GetInstance.escribir(0, "Payment.cargarDesdeXML", "SALIO");
            return oObject;
        }

    }
}
