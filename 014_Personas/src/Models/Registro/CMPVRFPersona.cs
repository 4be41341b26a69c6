/*
 * Holds a column name and its value, written as XML attributes. The parameterless constructor,
 * which XmlSerializer needs, starts both as empty strings. The two-argument constructor stores the
 * given values as they are.
 */
using System;
using System.Web;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace Personas.Models.Registro
{
    [Serializable]
    [DataContract]
    [XmlRoot("CMPVRFPersona")]
    public class CMPVRFPersona
    {
        public CMPVRFPersona() { 
            Columna = "";
            Valor = "";
        }

        public CMPVRFPersona(string sColumna, string sValor)
        {         
            Columna = sColumna;
            Valor = sValor;
        }

        [DataMember]
        [XmlAttribute("Columna")]
        public string Columna { get; set; }
        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }



    }
}
