/*
 * Reads a list of persons from a response document and deserializes each Persona node on its own
 * with XmlSerializer. Each person's fields are XML attributes held as strings, so no numeric or
 * date parsing takes place. Tracing records entry, the full input XML and exit, and any failure is
 * traced and rethrown.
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
    [XmlRoot("Persona")]
    public class Persona
    {
        [DataMember]
        [XmlAttribute("CardCode")]
        public string CardCode { get; set; }
        [DataMember]
        [XmlAttribute("CardName")]
        public string CardName { get; set; }
        [DataMember]
        [XmlAttribute("GroupCode")]
        public string GroupCode { get; set; }
        [DataMember]
        [XmlAttribute("ZipCode")]
        public string ZipCode { get; set; }
        [DataMember]
        [XmlAttribute("Phone1")]
        public string Phone1 { get; set; }
        [DataMember]
        [XmlAttribute("EmailAddress")]
        public string EmailAddress { get; set; }
        [DataMember]
        [XmlAttribute("FederalTaxID")]
        public string FederalTaxID { get; set; }

        public List<Persona> cargarDesdeXML(XmlDocument xData)
        {
            we7Trace.GetInstance.escribir(0, "Persona.cargarDesdeXML", "ENTRO");

            List<Persona> resp = new List<Persona>();
            try
            {
                we7Trace.GetInstance.escribir(3, "Persona.cargarDesdeXML", "xml:" + xData.OuterXml);
                Persona oObject;

                // Only Persona elements directly under a RESPUESTA root are read; a document with
                // none returns an empty list, not null.
                foreach (XmlNode oNode in xData.SelectNodes("/RESPUESTA/Persona"))
                {
                    oObject = new Persona();
                    using (MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(oNode.OuterXml)))
                    {
                        // Each node is deserialized separately from its own OuterXml, so the
                        // Persona element acts as the root for the serializer.
                        XmlSerializer xmlSerializer = new XmlSerializer(oObject.GetType());
                        oObject = (Persona)xmlSerializer.Deserialize(stream);
                        resp.Add(oObject);
                    }
                }

            }
            catch (Exception ex)
            {
                // An error on any node discards the whole list, including persons already read,
                // because the exception leaves the method.
                we7Trace.GetInstance.escribir(1, "Persona.cargarDesdeXML", "Catch v3 " + ex.Message);
                throw;
            }

            we7Trace.GetInstance.escribir(0, "Persona.cargarDesdeXML", "SALIO");
            return resp;
        }
    }
}
