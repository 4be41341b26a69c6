/*
 * Models a phone contact as plain classes. ContactoMobile holds ids, name strings and a thumbnail,
 * two lists of NumeroContacto entries for phone numbers and emails, and one NombreContacto for the
 * structured name. Strings are XML attributes and nested objects are XML elements, and each class
 * has both an empty constructor and a full one.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace Personas.Models
{
    public class ContactoMobile
    {
        /// <summary>
        /// Every string starts empty, and the lists and name object are created empty, so a default
        /// instance can be read or added to without null checks.
        /// </summary>
        public ContactoMobile()
        {
            this.id = "";
            this.firstName = "";
            this.middleName = "";
            this.displayName = "";
            this.thumbnail = "";
            this.phoneNumbers = new List<NumeroContacto>();
            this.emails = new List<NumeroContacto>();
            this.name = new NombreContacto();
        }

        /// <summary>
        /// The passed lists and name object are stored as the same references, so null arguments
        /// stay null and later changes to the caller's lists also appear here.
        /// </summary>
        public ContactoMobile(string sId, string sFirstName, string sMiddleName, string sDisplayName, string sThumbnail, List<NumeroContacto> olPhoneNumbers, List<NumeroContacto> olEmails, NombreContacto oName)
        {
            this.id = sId;
            this.firstName = sFirstName;
            this.middleName = sMiddleName;
            this.displayName = sDisplayName;
            this.thumbnail = sThumbnail;
            this.phoneNumbers = olPhoneNumbers;
            this.emails = olEmails;
            this.name = oName;
        }//constructor

        [DataMember()]
        [XmlAttribute("id")]
        public string id { get; set; }

        [DataMember()]
        [XmlAttribute("firstName")]
        public string firstName { get; set; }

        [DataMember()]
        [XmlAttribute("middleName ")]
        public string middleName { get; set; }

        [DataMember()]
        [XmlAttribute("displayName")]
        public string displayName { get; set; }

        [DataMember()]
        [XmlAttribute("thumbnail")]
        public string thumbnail { get; set; }

        [DataMember()]
        [XmlElement("phoneNumbers")]
        public List<NumeroContacto> phoneNumbers { get; set; }

        [DataMember()]
        [XmlElement("emails")]
        public List<NumeroContacto> emails { get; set; }

        [DataMember()]
        [XmlElement("name")]
        public NombreContacto name { get; set; }

    }//fin de class ContactoMobile

    /// <summary>
    /// One class serves both the phoneNumbers and the emails lists of ContactoMobile, and each
    /// entry carries an id, a value and a type.
    /// </summary>
    public class NumeroContacto
    {
        public NumeroContacto()
        {
            this.id = "";
            this.value = "";
            this.type = "";
        }

        public NumeroContacto(string sId, string sValue, string sType)
        {
            this.id = sId;
            // Strips every space from the value, so "12 34 56" becomes "123456". Tabs and other
            // whitespace stay, and a null value throws at this point.
            this.value = sValue.Replace(" ", "");
            this.type = sType;
        }

        [DataMember()]
        [XmlAttribute("id")]
        public string id { get; set; }

        [DataMember()]
        [XmlAttribute("value")]
        public string value { get; set; }

        [DataMember()]
        [XmlAttribute("type")]
        public string type { get; set; }
    }//fin de class NumeroContacto

    /// <summary>
    /// Holds a contact's name parts. The empty constructor sets all three to empty strings rather
    /// than null.
    /// </summary>
    public class NombreContacto
    {
        public NombreContacto()
        {
            this.familyName = "";
            this.formatted = "";
            this.givenName = "";
        }

        public NombreContacto(string sFamilyName, string sFormatted, string sGivenName)
        {
            this.familyName = sFamilyName;
            this.formatted = sFormatted;
            this.givenName = sGivenName;
        }

        [DataMember()]
        [XmlAttribute("familyName")]
        public string familyName { get; set; }

        [DataMember()]
        [XmlAttribute("formatted")]
        public string formatted { get; set; }

        [DataMember()]
        [XmlAttribute("givenName")]
        public string givenName { get; set; }

    }//fin de class NombreContacto
}//fin de Namespace Personas.Models
