/*
 * Holds a serializable model of a person: an abstract base with identity, contact and name data
 * plus lists of contacts, addresses, contracts and types, and two derived kinds. PJuridica adds
 * legal-entity data with nested struct lists of representatives and statutes. PNatural adds
 * natural-person data and declares its own fields under several base property names. Every
 * property carries both XmlSerializer and data contract attributes. A caller builds an instance,
 * sets properties, then calls serializar. serializar writes the instance's runtime type into an
 * XmlDocument, so the derived class decides the root element and the extra attributes.
 */
using Personas.Models.Tipos;
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Serialization;

namespace Personas.Models
{
    /// <summary>
    /// Every string field here starts as "" and every list as an empty instance. A fresh derived
    /// object therefore writes empty attributes rather than omitting them, and callers can Add to
    /// the lists without a null check. DataMember sits only on properties, so data contract
    /// serialization goes through the accessors, including the trimming in TipoDoc and NoDoc.
    /// </summary>
    [Serializable()]
    [DataContract]
    [XmlRoot("PERSONA")]
    public abstract class Persona
    {
        private string gsIdKatios = "";
        private string gsTipoDoc = "";
        private string gsNoDoc = "";
        private string gsNombre = "";
        private string gsClave = "";
        private string gsEmail = "";
        /// <summary>
        /// Two fields share this line. gsPerFechaExp backs the string PerFechaExp and is
        /// independent of the DateTime FechaExp that PNatural keeps in its own field.
        /// </summary>
        private string gsCelular = ""; private string gsPerFechaExp = "";
        //Inician Propiedades del Objeto - Informacion de Nuevos Campos
        private string gsPerEstadoCivil = "";
        private string gsPerTVivienda = "";
        private string gsPerLugarNacimiento = "";
        private string gsPerEstrato = "";
        private string gsPerNacionalidad = "";
        private string gsPerTDocCYG = "";
        private string gsPerNDocCYG = "";
        //Finalizan Propiedades de Informacion: Nuevos Campos
        private string gsEstado = "";
        private string gsDocDane = "";
        private string gsNombre1 = "";
        private string gsNombre2 = "";
        private string gsApellido1 = "";
        private string gsApellido2 = "";
        private string gsRazonSocial = "";
        private string gsFechaNac = "";
        private string gsSexo = "";
        private string gsIdKeyMail = "";
        /// <summary>
        /// Backs the base PERDocCiudad. PNatural declares its own gnPERDocCiudad and PERDocCiudad,
        /// so a PNatural read through a Persona reference and one read through a PNatural reference
        /// use different storage.
        /// </summary>
        private string gnPERDocCiudad = "";
        private string gsIdKeySMS = "";
        private string gsValidMail = "";
        private string gsValidSMS = "";
        private string gsNombreCorto = "";
        private string gsidTercero = "";
        /// <summary>
        /// Created at declaration and created again by the parameterless constructor. It is
        /// serialized as a nested UsuarioSistema element rather than as an attribute.
        /// </summary>
        WE8Generales.UsuarioSistema usuario_sistema = new WE8Generales.UsuarioSistema();
        private string gsNivelEducacion = "";
        /// <summary>
        /// Backs the PerXTipo list and starts empty, like the three lists below.
        /// </summary>
        List<PerXTipo> per_tipo = new List<PerXTipo>();

        /// <summary>
        /// Lista de objetos Contacto
        /// </summary>
        private List<PContacto> goPContactoList = new List<PContacto>();

        /// <summary>
        /// Lista de objetos PDirecciones
        /// </summary>
        private List<PDirecciones> goPDireccionesList = new List<PDirecciones>();

        /// <summary>
        /// Lista de objetos PSContratos
        /// </summary>
        private List<PSContrato> goPSContratosList = new List<PSContrato>();

        /// <summary>
        /// Metodo Constructor de la Clase
        /// </summary>
        public Persona(string sTdoc, string sNdoc, 
                                    string sNombre1, string sNombre2, 
                                    string sApellido1, string sApellido2, 
                                    string sFechaNac, string sCelular, string sEmail, string sValidMail, string sValidSMS,
                                    string sFechaExp, string sNivelEducacion, string sPERDocCiudad)
        {
            // Values go through the property setters, so the document type and number are stored
            // untrimmed and trimmed only when read. For example, sNdoc "  123 " is kept as given
            // and NoDoc returns "123". RazonSocial, Nombre, Clave and the civil-status group keep
            // their "" initializer.
            this.TipoDoc = sTdoc;
            this.NoDoc = sNdoc; 
            this.Nombre1 = sNombre1;
            this.Nombre2 = sNombre2;
            this.Apellido1 = sApellido1;
            this.Apellido2 = sApellido2;
            this.FechaNac = sFechaNac;
            this.Celular = sCelular;
            this.Email = sEmail;
            this.ValidMail = sValidMail;
            this.ValidSMS = sValidSMS;
            this.PerFechaExp = sFechaExp;
            this.NivelEducacion = sNivelEducacion;
            this.PERDocCiudad = sPERDocCiudad;

        }


        /// <summary>
        /// Used by PJuridica for legal entities. It stores the business name instead of the name
        /// parts, so Nombre1 through Apellido2, FechaNac, PerFechaExp, NivelEducacion and
        /// PERDocCiudad stay "".
        /// </summary>
        public Persona(string sTdoc, string sNdoc,
                                    string sRazonSocial,
                                    string sCelular, string sEmail, string sValidMail, string sValidSMS)
        {
            this.TipoDoc = sTdoc;
            this.NoDoc = sNdoc;
            this.RazonSocial = sRazonSocial;
            this.Celular = sCelular;
            this.Email = sEmail;
            this.ValidMail = sValidMail;
            this.ValidSMS = sValidSMS;

        }

        /// <summary>
        /// XmlSerializer needs a public parameterless constructor on the concrete type, and the
        /// derived ones chain here. It reassigns the same "" values as the initializers and
        /// replaces the lists and UsuarioSistema with new instances. The civil-status, housing,
        /// birthplace, stratum, nationality, spouse-document and PERDocCiudad fields are not listed
        /// here and keep their initializer value.
        /// </summary>
        public Persona()
        {
            this.gsIdKatios = "";
            this.gsTipoDoc = "";
            this.gsNoDoc = "";
            this.gsNombre = "";
            this.gsClave = "";
            this.gsEmail = "";
            this.gsCelular = "";
            gsPerFechaExp = "";

            this.gsEstado = "";
            this.gsDocDane = "";
            this.gsNombre1 = "";
            this.gsNombre2 = "";
            this.gsApellido1 = "";
            this.gsApellido2 = "";
            this.gsRazonSocial = "";
            this.gsFechaNac = "";
            this.gsSexo = "";
            this.gsIdKeyMail = "";
            this.gsIdKeySMS = "";
            this.gsValidMail = "";
            this.gsValidSMS = "";
            this.gsNombreCorto = "";
            this.gsidTercero = "";
            this.gsNivelEducacion = "";
            //Valores Iniciales de la Lista
            goPContactoList = new List<PContacto>();
            goPDireccionesList = new List<PDirecciones>();
            goPSContratosList = new List<PSContrato>();
            usuario_sistema = new WE8Generales.UsuarioSistema();
            per_tipo = new List<PerXTipo>();
        }

        #region PROPIEDADES

        /// <summary>
        /// Plain pass-through. No code here derives the short name from Nombre1 or Apellido1, so it
        /// holds only what a caller sets.
        /// </summary>
        [DataMember]
        [XmlAttribute("NOMBRECORTO")]
        public string NOMBRECORTO
        {
            get { return gsNombreCorto; }
            set { gsNombreCorto = value; }
        }

        [DataMember]
        [XmlAttribute("Celular")]
        public string Celular
        {
            get { return gsCelular; }
            set { gsCelular = value; }
        }
        /// <summary>
        /// Free text with no date parsing. The first constructor copies sFechaExp here unchanged.
        /// </summary>
        [DataMember]
        [XmlAttribute("PerFechaExp")]
        public string PerFechaExp
        {
            get { return gsPerFechaExp; }
            set { gsPerFechaExp = value; }
        }
        /// <summary>
        /// EstadoCivil, TipoVivienda, LugarNacimiento, Nacionalidad, DocumentoConyuge and
        /// TipoDocumentoConyuge are non-virtual. PNatural redeclares each with its own field, so
        /// the static type of the reference picks the member. Setting EstadoCivil through a
        /// PNatural variable leaves the value seen through a Persona variable unchanged.
        /// </summary>
        [DataMember]
        [XmlAttribute("EstadoCivil")]
        public string EstadoCivil
        {
            get { return gsPerEstadoCivil; }
            set { gsPerEstadoCivil = value; }
        }
        [DataMember]
        [XmlAttribute("TipoVivienda")]
        public string TipoVivienda
        {
            get { return gsPerTVivienda; }
            set { gsPerTVivienda = value; }
        }
        [DataMember]
        [XmlAttribute("LugarNacimiento")]
        public string LugarNacimiento
        {
            get { return gsPerLugarNacimiento; }
            set { gsPerLugarNacimiento = value; }
        }

        /// <summary>
        /// Filled by the first constructor from sPERDocCiudad. The legal-entity constructor leaves
        /// it "".
        /// </summary>
        [DataMember]
        [XmlAttribute("PERDocCiudad")]
        public string PERDocCiudad
        {
            get { return gnPERDocCiudad; }
            set { gnPERDocCiudad = value; }
        }

        /// <summary>
        /// Independent of PNatural's PEREstrato, which differs only in casing and has its own
        /// field. A value set on one is not visible through the other.
        /// </summary>
        [DataMember]
        [XmlAttribute("PerEstrato")]
        public string PerEstrato
        {
            get { return gsPerEstrato; }
            set { gsPerEstrato = value; }
        }
        [DataMember]
        [XmlAttribute("Nacionalidad")]
        public string Nacionalidad
        {
            get { return gsPerNacionalidad; }
            set { gsPerNacionalidad = value; }
        }
        [DataMember]
        [XmlAttribute("DocumentoConyuge")]
        public string DocumentoConyuge
        {
            get { return gsPerNDocCYG; }
            set { gsPerNDocCYG = value; }
        }
        [DataMember]
        [XmlAttribute("TipoDocumentoConyuge")]
        public string TipoDocumentoConyuge
        {
            get { return gsPerTDocCYG; }
            set { gsPerTDocCYG = value; }
        }
        [DataMember]
        [XmlAttribute("IdKatios")]
        public string IdKatios
        {
            get { return gsIdKatios; }
            set { gsIdKatios = value; }
        }

        /// <summary>
        /// Only the getter trims, and the setter stores the raw value. Null is returned as null,
        /// because Trim can be called only on a non-null string. Serializers read through this
        /// getter, so a stored "CC " goes out as "CC".
        /// </summary>
        [DataMember]
        [XmlAttribute("TipoDoc")]
        public string TipoDoc
        {
            get {
                    if (gsTipoDoc != null) return gsTipoDoc.Trim();
                    return gsTipoDoc;
            }
            set { gsTipoDoc = value; }
        }

        /// <summary>
        /// Same trimming rule as TipoDoc. The XML attribute name is NDoc, not the property name, so
        /// readers of the serialized document must look for NDoc.
        /// </summary>
        [DataMember]
        [XmlAttribute("NDoc")]
        public string NoDoc
        {
            get {
                    if (gsNoDoc != null) return gsNoDoc.Trim();
                    return gsNoDoc;
            }
            set { gsNoDoc = value; }
        }

        /// <summary>
        /// Written as attribute "Nombres". No constructor fills it, and it is not built from
        /// Nombre1 through Apellido2.
        /// </summary>
        [DataMember]
        [XmlAttribute("Nombres")]
        public string Nombre
        {
            get { return gsNombre; }
            set { gsNombre = value; }
        }

        /// <summary>
        /// Pass-through with no transformation. Like every other attributed property, its value is
        /// written into the XML produced by serializar.
        /// </summary>
        [DataMember]
        [XmlAttribute("Clave")]
        public string Clave
        {
            get { return gsClave; }
            set { gsClave = value; }
        }

        [DataMember]
        [XmlAttribute("Email")]
        public string Email
        {
            get { return gsEmail; }
            set { gsEmail = value; }
        }

        [DataMember]
        [XmlAttribute("Estado")]
        public string Estado
        {
            get { return gsEstado; }
            set { gsEstado = value; }
        }

        [DataMember]
        [XmlAttribute("Nombre1")]
        public string Nombre1
        {
            get { return gsNombre1; }
            set { gsNombre1 = value; }
        }

        [DataMember]
        [XmlAttribute("Nombre2")]
        public string Nombre2
        {
            get { return gsNombre2; }
            set { gsNombre2 = value; }
        }

        [DataMember]
        [XmlAttribute("Apellido1")]
        public string Apellido1
        {
            get { return gsApellido1; }
            set { gsApellido1 = value; }
        }

        [DataMember]
        [XmlAttribute("Apellido2")]
        public string Apellido2
        {
            get { return gsApellido2; }
            set { gsApellido2 = value; }
        }

        [DataMember]
        [XmlAttribute("RazonSocial")]
        public string RazonSocial
        {
            get { return gsRazonSocial; }
            set { gsRazonSocial = value; }
        }

        [DataMember]
        [XmlAttribute("FechaNac")]
        public string FechaNac
        {
            get { return gsFechaNac; }
            set { gsFechaNac = value; }
        }

        [DataMember]
        [XmlAttribute("Sexo")]
        public string Sexo
        {
            get { return gsSexo; }
            set { gsSexo = value; }
        }

        [DataMember]
        [XmlAttribute("KeyMail")]
        public string KeyMail
        {
            get { return gsIdKeyMail; }
            set { gsIdKeyMail = value; }
        }

        [DataMember]
        [XmlAttribute("KeySMS")]
        public string KeySMS
        {
            get { return gsIdKeySMS; }
            set { gsIdKeySMS = value; }
        }

        /// <summary>
        /// ValidMail and ValidSMS are strings, not booleans. Whatever text the caller supplies is
        /// stored and serialized as given.
        /// </summary>
        [DataMember]
        [XmlAttribute("ValidMail")]
        public string ValidMail
        {
            get { return gsValidMail; }
            set { gsValidMail = value; }
        }

        [DataMember]
        [XmlAttribute("ValidSMS")]
        public string ValidSMS
        {
            get { return gsValidSMS; }
            set { gsValidSMS = value; }
        }

        /// <summary>
        /// XmlElement on a list makes XmlSerializer write each item as its own PContactoList
        /// element directly under the root, with no wrapping element. The same applies to the next
        /// two lists. Assigning null makes later Add calls throw.
        /// </summary>
        [DataMember]
        [XmlElement("PContactoList")]
        public List<PContacto> PContactoList
        {
            get { return goPContactoList; }
            set { goPContactoList = value; }
        }

        [DataMember]
        [XmlElement("PDireccionesList")]
        public List<PDirecciones> PDireccionesList
        {
            get { return goPDireccionesList; }
            set { goPDireccionesList = value; }
        }

        [DataMember]
        [XmlElement("PSContratosList")]
        public List<PSContrato> PSContratosList
        {
            get { return goPSContratosList; }
            set { goPSContratosList = value; }
        }
        /// <summary>
        /// Get & set de gsDocDane
        /// </summary>
        [DataMember]
        [XmlAttribute("dPERDocDane")]
        public string DDocDane
        {
            // The wire name dPERDocDane differs from the property name DDocDane. Both constructors
            // leave it "".
            get => gsDocDane;
            set => gsDocDane = value;
        }
        [DataMember]
        [XmlAttribute("IdTercero")]
        public string IdTercero
        {
            get { return gsidTercero; }
            set { gsidTercero = value; }
        }
        /// <summary>
        /// Serialized as a child element containing whatever members UsuarioSistema exposes to
        /// XmlSerializer.
        /// </summary>
        [DataMember]
        [XmlElement("UsuarioSistema")]
        public WE8Generales.UsuarioSistema UsuarioSistema
        {
            get { return usuario_sistema; }
            set { usuario_sistema = value; }
        }

        /// <summary>
        /// Each PerXTipo item becomes a repeated PerXTipo element under the root. The list starts
        /// empty.
        /// </summary>
        [DataMember]
        [XmlElement("PerXTipo")]
        public List<PerXTipo> PerXTipo
        {
            get { return per_tipo; }
            set { per_tipo = value; }
        }
        /// <summary>
        /// Unlike the other scalar strings of this class, it is written as a child element, not an
        /// attribute. XML readers must look for a NivelEducacion element.
        /// </summary>
        [DataMember]
        [XmlElement("NivelEducacion")]
        public string NivelEducacion
        {
            get { return gsNivelEducacion; }
            set { gsNivelEducacion = value; }
        }
        #endregion


        #region METODOS

        /// <summary>
        /// Serializa la información de un objeto Persona
        /// </summary>
        /// <returns></returns>
        public XmlDocument serializar()
        {
            XmlSerializer ser;
            XmlDocument xdoc;
            xdoc = new XmlDocument();
            // GetType returns the runtime type, never the abstract Persona. A PJuridica therefore
            // produces a PJGENERAL root and a PNatural a PNGENERAL root, each with its own extra
            // members.
            ser = new XmlSerializer(this.GetType());

            using (MemoryStream memStm = new MemoryStream())
            {
                ser.Serialize(memStm, this);
                // After Serialize the stream position is at the end. Seeking back to 0 is required
                // because XmlDocument.Load reads from the current position and would otherwise
                // find no root element and throw. Flush has no effect on a MemoryStream.
                memStm.Flush(); memStm.Seek(0, SeekOrigin.Begin);
                // Load copies the content into the DOM, so the returned document stays usable
                // after the using block disposes the stream.
                xdoc.Load(memStm);
            }
            return xdoc;
        }

        #endregion

    }
    #region Personas_Juridicas
    /// <summary>
    /// Legal-entity person. Its own fields have no initializers, so its strings and both lists
    /// start null and its dates at DateTime.MinValue. XmlSerializer omits null string attributes,
    /// while the inherited ones appear with empty values.
    /// </summary>
    [Serializable()]
    [DataContract]
    [XmlRoot("PJGENERAL")]
    public class PJuridica : Persona
    {
        private string gnTipoEntidad;
        private string gnActividaEconomica;
        private string gnNacionalidad;
        private string gnTdocRL;
        private string gnNdocRL;
        private string gnInfTributaria;
        /// <summary>
        /// An int with default 0. Because it is a value-type attribute with no opt-out, "0" is
        /// always written even when never set.
        /// </summary>
        private int gsCodigoEscalafon;
        private string gnPERCodigoLector;
        private string gnCiudadDom;
        private string gnCiudadCamComercio;
        private string gnMatriculaMerc;
        /// <summary>
        /// Defaults to 0001-01-01. As an attribute it is written in xs:dateTime form, so an unset
        /// value still appears, as 0001-01-01T00:00:00.
        /// </summary>
        private DateTime gnFIniActPrincipal;
        private string gnActividadEconomicaSec;
        private DateTime gnFIniActSecundaria;
        private List<Representante> gnRepresentantes;
        private List<EstatYReformas> gnEstatutosReformas;
        private string gsEscrituraPublica;

        /// <summary>
        /// The implicit base() call gives the inherited members "" and empty lists. Representantes
        /// and EstatutosReformas stay null here, so assign a list before adding items.
        /// </summary>
        public PJuridica()
        {

        }
        /// <summary>
        /// Forwards to the legal-entity base constructor. Every field declared in PJuridica keeps
        /// its default, such as null strings and MinValue dates.
        /// </summary>
        public PJuridica(string sTdoc, string sNdoc,
                                    string sRazonSocial,
                                    string sCelular, string sEmail, string sValidMail, string sValidSMS):base(sTdoc, sNdoc, sRazonSocial, sCelular, sEmail, sValidMail, sValidSMS)
        {
        }

        /// <summary>
        /// PNatural declares a separate PERCodigoLector with its own field. The two classes share
        /// no storage for it.
        /// </summary>
        [DataMember]
        [XmlAttribute("PERCodigoLector")]
        public string PERCodigoLector
        {
            get { return gnPERCodigoLector; }
            set { gnPERCodigoLector = value; }
        }

        [DataMember]
        [XmlAttribute("CodigoEscalafon")]
        public int CodigoEscalafon
        {
            get { return gsCodigoEscalafon; }
            set { gsCodigoEscalafon = value; }
        }
        [DataMember]
        [XmlAttribute("TipoEntidad")]
        public string TipoEntidad
        {
            get { return gnTipoEntidad; }
            set { gnTipoEntidad = value; }
        }

        [DataMember]
        [XmlAttribute("ActividaEconomica")]
        public string ActividaEconomica
        {
            get { return gnActividaEconomica; }
            set { gnActividaEconomica = value; }
        }

        /// <summary>
        /// The wire name TdocRL differs from the property name, and likewise NdocRL below.
        /// </summary>
        [DataMember]
        [XmlAttribute("TdocRL")]
        public string TipoDocRepresentanteLegal
        {
            get { return gnTdocRL; }
            set { gnTdocRL = value; }
        }

        [DataMember]
        [XmlAttribute("NdocRL")]
        public string NumeroDocRepresentanteLegal
        {
            get { return gnNdocRL; }
            set { gnNdocRL = value; }
        }

        [DataMember]
        [XmlAttribute("InfTributaria")]
        public string InfomacionTributaria
        {
            get { return gnInfTributaria; }
            set { gnInfTributaria = value; }
        }

        /// <summary>
        /// Each Representante becomes a REPLEGALES element directly under the root. A null list
        /// writes nothing, and an empty one also writes nothing.
        /// </summary>
        [DataMember]
        [XmlElement("REPLEGALES")]
        public List<Representante> Representantes
        {
            get { return gnRepresentantes; }
            set { gnRepresentantes = value; }
        }

        /// <summary>
        /// Each EstatYReformas item becomes an ESTYREF element under the root, following the same
        /// null and empty rules as Representantes.
        /// </summary>
        [DataMember]
        [XmlElement("ESTYREF")]
        public List<EstatYReformas> EstatutosReformas
        {
            get { return gnEstatutosReformas; }
            set { gnEstatutosReformas = value; }
        }
        
        [DataMember]
        [XmlAttribute("CiudadDom")]
        public string CiudadDomicilio
        {
            get { return gnCiudadDom; }
            set { gnCiudadDom = value; }
        }
        [DataMember]
        [XmlAttribute("CiudadCamComercio")]
        public string CiudadCamComercio
        {
            get { return gnCiudadCamComercio; }
            set { gnCiudadCamComercio = value; }
        }
        [DataMember]
        [XmlAttribute("MatriculaMerc")]
        public string MatriculaMercantil
        {
            get { return gnMatriculaMerc; }
            set { gnMatriculaMerc = value; }
        }
        /// <summary>
        /// Serialized even when unset, as 0001-01-01T00:00:00. The same applies to
        /// FIniActSecundaria.
        /// </summary>
        [DataMember]
        [XmlAttribute("FIniActPrincipal")]
        public DateTime FIniActPrincipal
        {
            get { return gnFIniActPrincipal; }
            set { gnFIniActPrincipal = value; }
        }
        [DataMember]
        [XmlAttribute("ActividadEconomicaSec")]
        public string ActividadEconomicaSec
        {
            get { return gnActividadEconomicaSec; }
            set { gnActividadEconomicaSec = value; }
        }
        [DataMember]
        [XmlAttribute("FIniActSecundaria")]
        public DateTime FIniActSecundaria
        {
            get { return gnFIniActSecundaria; }
            set { gnFIniActSecundaria = value; }
        }
        [DataMember]
        [XmlAttribute("EscrituraPublica")]
        public string EscrituraPublica
        {
            get { return gsEscrituraPublica; }
            set { gsEscrituraPublica = value; }
        }

        /// <summary>
        /// A struct, so each element of Representantes is a copy. An expression like
        /// list[i].pCargoRep = x does not compile; read the item, change it, and store it back at
        /// the same index. Its XmlRoot applies only when a Representante is serialized on its own.
        /// Inside PJuridica the element name comes from the Representantes property.
        /// </summary>
        [Serializable()]
        [XmlRoot("REPLEGALES")]
        public struct Representante
        {
            string TDocRep;
            string NDocRep;
            string Cargo;
            /// <summary>
            /// NAcciones is 64-bit while NParticipacion is 32-bit. Both default to 0 and are always
            /// written as attributes.
            /// </summary>
            Int64 NAcciones;
            int NParticipacion;

            [DataMember]
            [XmlAttribute("TDocRep")]
            public string pTDocRep
            {
                get { return TDocRep; }
                set { TDocRep = value; }
            }
            [DataMember]
            [XmlAttribute("NDocRep")]
            public string pNDocRep
            {
                get { return NDocRep; }
                set { NDocRep = value; }
            }
            [DataMember]
            [XmlAttribute("Cargo")]
            public string pCargoRep
            {
                get { return Cargo; }
                set { Cargo = value; }
            }

            [DataMember]
            [XmlAttribute("NAcciones")]
            public Int64 pNAcciones
            {
                get { return NAcciones; }
                set { NAcciones = value; }
            }

            [DataMember]
            [XmlAttribute("NParticipacion")]
            public int pNParticipacion
            {
                get { return NParticipacion; }
                set { NParticipacion = value; }
            }
        }
        /// <summary>
        /// Also a struct, with the same copy-on-read rule as Representante when edited inside
        /// EstatutosReformas. Its XmlRoot is likewise used only at top level.
        /// </summary>
        [Serializable()]
        [XmlRoot("ESTYREF")]
        public struct EstatYReformas
        {
            string NDocEYR;
            string TCert;
            Int64 NumNotaria;
            string CiudNotaria;
            string NomNotario; 
            string TEmpresa;
            /// <summary>
            /// Both dates default to 0001-01-01 and are written in that form when a caller leaves
            /// them unset.
            /// </summary>
            DateTime FDocEYR;
            DateTime FInsDocEYR;
            /// <summary>
            /// The two Int64 numbers default to 0 and are always written as attributes.
            /// </summary>
            Int64 NumInsDocEYR;
            Int64 NumLibDocEYR;
            string ResDocEYR;

            [DataMember]
            [XmlAttribute("NDocEYR")]
            public string pNDocEYR
            {
                get { return NDocEYR; }
                set { NDocEYR = value; }
            }
            [DataMember]
            [XmlAttribute("TCert")]
            public string pTCert
            {
                get { return TCert; }
                set { TCert = value; }
            }

            [DataMember]
            [XmlAttribute("NumNotaria")]
            public Int64 pNumNotaria
            {
                get { return NumNotaria; }
                set { NumNotaria = value; }
            }
            [DataMember]
            [XmlAttribute("CiudNotaria")]
            public string pCiudNotaria
            {
                get { return CiudNotaria; }
                set { CiudNotaria = value; }
            }

            [DataMember]
            [XmlAttribute("NomNotario")]
            public string pNomNotario
            {
                get { return NomNotario; }
                set { NomNotario = value; }
            }
            [DataMember]
            [XmlAttribute("TEmpresa")]
            public string pTEmpresa
            {
                get { return TEmpresa; }
                set { TEmpresa = value; }
            }
            [DataMember]
            [XmlAttribute("FDocEYR")]
            public DateTime pFDocEYR
            {
                get { return FDocEYR; }
                set { FDocEYR = value; }
            }
            [DataMember]
            [XmlAttribute("FInsDocEYR")]
            public DateTime pFInsDocEYR
            {
                get { return FInsDocEYR; }
                set { FInsDocEYR = value; }
            }
            [DataMember]
            [XmlAttribute("NumInsDocEYR")]
            public Int64 pNumInsDocEYR
            {
                get { return NumInsDocEYR; }
                set { NumInsDocEYR = value; }
            }
            [DataMember]
            [XmlAttribute("NumLibDocEYR")]
            public Int64 pNumLibDocEYR
            {
                get { return NumLibDocEYR; }
                set { NumLibDocEYR = value; }
            }
            [DataMember]
            [XmlAttribute("ResDocEYR")]
            public string pResDocEYR
            {
                get { return ResDocEYR; }
                set { ResDocEYR = value; }
            }
        }

    }
    #endregion
    #region Personas_Naturales

    /// <summary>
    /// Natural-person type. Its fields start as "" or the default DateTime. Several properties
    /// reuse base names with their own storage, and because the base members are not virtual they
    /// hide rather than override. Date-like data appears twice: as base strings (FechaNac,
    /// PerFechaExp) and as DateTime values here.
    /// </summary>
    [Serializable()]
    [DataContract]
    [XmlRoot("PNGENERAL")]
    public class PNatural : Persona
    {
        //informacion: Naturales
        private DateTime gnFechaNacimiento;
        private string gnNacionalidad = "";
        private string gnEstadoCivil = "";
        private string gnLugarNacimiento = "";
        private string gnEmailConyuge = "";
        private string gnNDocConyuge = "";
        private string gnTDocConyuge = "";
        private string gnTVivienda = "";
        private string gnPEREstrato = "";
        private string gnPERDocCiudad = "";
        private string gnPERNombres = "";
        private string gnPERApellidos = "";
        private string gnOcupacionDesc = "";
        private DateTime gnPerFechaExp;
        private string gnPERCodigoLector = "";

        private string gnPerNombre1 = "";
        private string gnPerNombre2 = "";
        private string gnPerApellido1 = "";
        private string gnPerApellido2 = "";
        private string gnPerLugarExp = "";

        /// <summary>
        /// The base constructor runs first, then each field here is reassigned the same value as
        /// its initializer. Both DateTime fields become new DateTime(), which is 0001-01-01.
        /// </summary>
        public PNatural()
        {
            gnFechaNacimiento = new DateTime();
            gnNacionalidad = "";
            gnEstadoCivil = "";
            gnLugarNacimiento = "";
            gnEmailConyuge = "";
            gnNDocConyuge = "";
            gnTDocConyuge = "";
            gnTVivienda = "";
            gnPEREstrato = "";
            gnPERDocCiudad = "";
            gnPERNombres = "";
            gnPERApellidos = "";
            gnOcupacionDesc = "";
            gnPERCodigoLector = "";
            gnPerNombre1 = "";
            gnPerNombre2 = "";
            gnPerApellido1 = "";
            gnPerApellido2 = "";
            gnPerFechaExp = new DateTime();
            gnPerLugarExp = "";

        }

        /// <summary>
        /// The last three parameters default to "", so callers may pass only the first eleven. All
        /// arguments go to the base constructor, which stores sPERDocCiudad in the base field.
        /// </summary>
        public PNatural(string sTdoc, string sNdoc,
                                    string sNombre1, string sNombre2,
                                    string sApellido1, string sApellido2,
                                    string sFechaNac, string sCelular, string sEmail, string sValidMail, string sValidSMS,
                                    string sFechaExp = "", string sNivelEducacion = "", string sPERDocCiudad = ""
        ) : base(sTdoc, sNdoc, sNombre1, sNombre2, sApellido1, sApellido2, sFechaNac, sCelular, sEmail, sValidMail, sValidSMS, sFechaExp, sNivelEducacion, sPERDocCiudad)
        {
            // Here this.PERDocCiudad resolves to PNatural's own property, so the value also lands
            // in gnPERDocCiudad of this class. After construction both copies match, but a later
            // set through one reference type changes only one of them.
            this.PERDocCiudad = sPERDocCiudad;

        }

        [DataMember]
        [XmlAttribute("PERCodigoLector")]
        public string PERCodigoLector
        {
            get { return gnPERCodigoLector; }
            set { gnPERCodigoLector = value; }
        }
        /// <summary>
        /// PERNombres and PERApellidos are independent of Nombre1 through Apellido2. The
        /// constructor does not fill them, so they stay "" until set.
        /// </summary>
        [DataMember]
        [XmlAttribute("PERNombres")]
        public string PERNombres
        {
            get { return gnPERNombres; }
            set { gnPERNombres = value; }
        }
        [DataMember]
        [XmlAttribute("PERApellidos")]
        public string PERApellidos
        {
            get { return gnPERApellidos; }
            set { gnPERApellidos = value; }
        }
        [DataMember]
        [XmlAttribute("OcupacionDesc")]
        public string OcupacionDesc
        {
            get { return gnOcupacionDesc; }
            set { gnOcupacionDesc = value; }
        }
        [XmlAttribute("PERDocCiudad")]
        public string PERDocCiudad
        {
            get { return gnPERDocCiudad; }
            set { gnPERDocCiudad = value; }
        }

        /// <summary>
        /// Separate from the base string FechaNac, which the constructor fills. No parsing links
        /// the two: passing "1990-05-01" as sFechaNac leaves FechaNac "1990-05-01" and
        /// FechaNacimiento at 0001-01-01.
        /// </summary>
        [DataMember]
        [XmlAttribute("PERFechaNacimiento")]
        public DateTime FechaNacimiento
        {
            get { return gnFechaNacimiento; }
            set { gnFechaNacimiento = value; }
        }
        /// <summary>
        /// Hides the base Nacionalidad with its own field. Values set through a Persona reference
        /// are not seen here.
        /// </summary>
        [DataMember]
        [XmlAttribute("Nacionalidad")]
        public string Nacionalidad
        {
            get { return gnNacionalidad; }
            set { gnNacionalidad = value; }
        }
        [DataMember]
        [XmlAttribute("EstadoCivil")]
        public string EstadoCivil
        {
            get { return gnEstadoCivil; }
            set { gnEstadoCivil = value; }
        }
        [DataMember]
        [XmlAttribute("LugarNacimiento")]
        public string LugarNacimiento
        {
            get { return gnLugarNacimiento; }
            set { gnLugarNacimiento = value; }
        }
        [DataMember]
        [XmlAttribute("EmailConyige")]
        public string EmailConyge
        {
            get { return gnEmailConyuge; }
            set { gnEmailConyuge = value; }
        }
        [DataMember]
        [XmlAttribute("DocumentoConyuge")]
        public string DocumentoConyuge
        {
            get { return gnNDocConyuge; }
            set { gnNDocConyuge = value; }
        }
        [DataMember]
        [XmlAttribute("TipoDocumentoConyuge")]
        public string TipoDocumentoConyuge
        {
            get { return gnTDocConyuge; }
            set { gnTDocConyuge = value; }
        }
        [DataMember]
        [XmlAttribute("TipoVivienda")]
        public string TipoVivienda
        {
            get { return gnTVivienda; }
            set { gnTVivienda = value; }
        }
        /// <summary>
        /// Independent of the base PerEstrato, which has its own field and a different attribute
        /// name.
        /// </summary>
        [DataMember]
        [XmlAttribute("PEREstrato")]
        public string PEREstrato
        {
            get { return gnPEREstrato; }
            set { gnPEREstrato = value; }
        }
        /// <summary>
        /// A DateTime kept apart from the base string PerFechaExp. The constructor fills only the
        /// string from sFechaExp, so this stays 0001-01-01 until set directly.
        /// </summary>
        [DataMember]
        [XmlAttribute("PERFechaExpedicion")]
        public DateTime FechaExp
        {
            get { return gnPerFechaExp; }
            set { gnPerFechaExp = value; }
        }
        [DataMember]
        [XmlAttribute("PERLugarExp")]
        public string PerLugarExp
        {
            get { return gnPerLugarExp; }
            set { gnPerLugarExp = value; }
        }


    }
}
    #endregion
