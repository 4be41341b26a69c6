/*
 * Describes a reference contact written as attributes of a REFERENCIA element. Both constructors
 * set every string field to "" unless a value is given. The int codes are never set by them and
 * stay 0. contactoMobileToReferencia builds a Referencia from a phone contact: it picks a number
 * and strips it to digits, takes the first email, and falls back through several name sources. It
 * traces entry and exit and returns null when anything throws.
 */
using Personas.Models.Tipos;
using System;
using System.Linq;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Web;
using System.Xml;

namespace Personas.Models
{
    [Serializable]
    [DataContract]
    [XmlRoot("REFERENCIA")]
    public class Referencia
    {
        [DataMember]
        [XmlAttribute("IdLorrinix")]
        public string IdLorrinix { get; set; }
        [DataMember]
        [XmlAttribute("TDoc")]
        public int TDoc { get; set; }
        [DataMember]
        [XmlAttribute("NDoc")]
        public string NDoc { get; set; }
        [DataMember]
        [XmlAttribute("IdReferencia")]
        public string IdReferencia { get; set; }
        [DataMember]
        [XmlAttribute("CelularReferencia")]
        public string CelularReferencia { get; set; }
        [DataMember]
        [XmlAttribute("IdRefValidado")]
        public string IdRefValidado { get; set; }
        [DataMember]
        [XmlAttribute("IdKey")]
        public string IdKey { get; set; }
        [DataMember]
        [XmlAttribute("FechaSolicitud")]
        public string FechaSolicitud { get; set; }
        [DataMember]
        [XmlAttribute("Nombre")]
        public string Nombre { get; set; }
        [DataMember]
        [XmlAttribute("Obsv1")]
        public string Obsv1 { get; set; }
        [DataMember]
        [XmlAttribute("Obsv2")]
        public string Obsv2 { get; set; }
        [DataMember]
        [XmlAttribute("Telefono")]
        public string Telefono { get; set; }
        [DataMember]
        [XmlAttribute("Direccion")]
        public string Direccion { get; set; }
        /// <summary>
        /// Parentezco, TiempoConocer, Actividad and TipoReferencia are not set by either
        /// constructor, so a new instance serializes them as 0.
        /// </summary>
        [DataMember]
        [XmlAttribute("Parentezco")]
        public int Parentezco { get; set; }
        [DataMember]
        [XmlAttribute("TiempoConocer")]
        public int TiempoConocer { get; set; }
        [DataMember]
        [XmlAttribute("Actividad")]
        public int Actividad { get; set; }
        [DataMember]
        [XmlAttribute("Email")]
        public string Email { get; set; }
        [DataMember]
        [XmlAttribute("TipoReferencia")]
        public int TipoReferencia { get; set; }
        [DataMember]
        [XmlAttribute("Ciudad")]
        public string Ciudad { get; set; }
        [DataMember]
        [XmlAttribute("HorarioReferenciacion")]
        public string HorarioReferenciacion { get; set; }

        //Constructor inicializando las variables de texto en ""
        public Referencia()
        {
            // Only the string fields are filled here; TDoc and the other int fields keep their
            // default of 0.
            IdLorrinix = "";
            NDoc = "";
            IdReferencia = "";
            CelularReferencia = "";
            IdRefValidado = "";
            IdKey = "";
            FechaSolicitud = "";
            Nombre = "";
            Obsv1 = "";
            Obsv2 = "";
            Telefono = "";
            Direccion = "";
            Email = "";
            Ciudad = "";
            HorarioReferenciacion = "";
        }


        public Referencia(string sIdLorrinix, string sTDoc, string sNDoc, string sNombre, string sTelefono, string sEmail) {
            short sTDocNum = 0;
            // The document type is parsed as a short, so "13" gives 13 while "CC", an empty string
            // or a value above 32767 gives 0. The result is then stored in the int TDoc.
            short.TryParse(sTDoc, out sTDocNum);
            IdLorrinix = sIdLorrinix;
            TDoc = sTDocNum;
            NDoc = sNDoc;
            IdReferencia = "";
            CelularReferencia = "";
            IdRefValidado = "";
            IdKey = "";
            FechaSolicitud = "";
            Nombre = sNombre;
            Obsv1 = "";
            Obsv2 = "";
            Telefono = sTelefono;
            Direccion = "";
            Email = sEmail;
            Ciudad = "";
            HorarioReferenciacion = "";

        }

        public Referencia contactoMobileToReferencia(ContactoMobile oContacto, string sIdLorrinix, string sTDoc, string sNDoc) {
            // Phone types are compared after ToUpper, so "Mobile" or "móvil" match, while "home"
            // does not.
            string[] sAvalibleNumbers = {"MOBILE","MÓVIL", "CELULAR","IPHONE"};    
            string sEmail = "";
            string sNumber = "";
            string sNombre = "";
            Trace.we7Trace.GetInstance.escribir(1, "contactoMobileToReferencia", "Entró" );
            try{        
                // Find returns the first matching number in list order. An exception here, such as
                // a missing phoneNumbers list or an entry with a null type, goes to the catch and
                // the method returns null.
                Personas.Models.NumeroContacto oTelefono = oContacto.phoneNumbers.Find(x => sAvalibleNumbers.Contains(x.type.ToUpper()));
                if( oTelefono == null)
                {
                    // With no matching type, the first number is used. An empty list makes First
                    // throw, so a contact with no phone numbers ends up as null.
                    oTelefono = oContacto.phoneNumbers.First();
                }
                if (oTelefono != null  && oTelefono.value != null)
                {                    
                    // Keeps only the digit characters, so "+57 (300) 123-4567" becomes
                    // "573001234567".
                    sNumber = new string(oTelefono.value.Where(c => Char.IsDigit(c)).ToArray());
                }

                if (oContacto.emails != null && oContacto.emails.Count > 0)
                {
                    // Only the first email is kept; any others are ignored.
                    sEmail = oContacto.emails[0].value;
                }

                // Name order: displayName, then name.formatted, then "NN" plus the digits. For
                // example, a contact with no names and number 3001234567 becomes "NN3001234567".
                if (oContacto.displayName != "" && oContacto.displayName != null)
                {
                    sNombre = oContacto.displayName;
                }
                else
                {
                    if(oContacto.name != null && oContacto.name.formatted != null && oContacto.name.formatted != "")
                    {
                        sNombre = oContacto.name.formatted;
                    }
                    else
                    {
                        sNombre = "NN" + sNumber;
                    }
                }
                Trace.we7Trace.GetInstance.escribir(1, "contactoMobileToReferencia", "Agregó:"+ sNombre +","+ sNumber +","+ sEmail);

                Trace.we7Trace.GetInstance.escribir(1, "contactoMobileToReferencia", "Salió,OK");
                // The document type stays a string here so the six-argument constructor can parse
                // it.
                return new Referencia( sIdLorrinix,  sTDoc,  sNDoc,  sNombre,  sNumber, sEmail);
            }catch(System.Exception e){
                // Errors are logged and turned into null rather than rethrown, so callers must
                // check for null.
                Trace.we7Trace.GetInstance.escribir(1, "contactoMobileToReferencia", "Salió,Error: " + e.Message);
                return null;
            }
        }
    }
}
