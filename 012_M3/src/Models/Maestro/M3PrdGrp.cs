using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using M3.Models.Registro;

namespace M3.Models.Maestro
{
    /// <summary>
    /// Product family (M3GRP): the family row, its items (M3PGL) and its family-level extra records.
    /// </summary>
    [XmlRoot("M3GRP")]
    public class M3PrdGrp
    {
        [DataMember] [XmlAttribute("SKP1")] public string SKP1 { get; set; }
        [DataMember] [XmlAttribute("TIPO")] public string TIPO { get; set; }
        [DataMember] [XmlAttribute("NOMBRE")] public string NOMBRE { get; set; }
        [DataMember] [XmlAttribute("MARCA")] public string MARCA { get; set; }
        [DataMember] [XmlAttribute("FICHATECNICA")] public string FICHATECNICA { get; set; }
        [DataMember] [XmlAttribute("CLASIFICACION")] public string CLASIFICACION { get; set; }
        [DataMember] [XmlAttribute("RATING")] public decimal RATING { get; set; }
        [DataMember] [XmlAttribute("ESTADO")] public bool ESTADO { get; set; }

        [DataMember] [XmlElement("M3PGL")] public List<M3PrdGeneral> LoM3PrdGeneral { get; set; }
        [DataMember] [XmlElement("M3PrdAdicionales")] public List<M3PrdAdicionales> LoM3PrdAdicionales { get; set; }
        [DataMember] [XmlElement("IMAGENES")] public M3PrdImagenes Imagenes { get; set; }

        public M3PrdGrp()
        {
            LoM3PrdGeneral = new List<M3PrdGeneral>();
            LoM3PrdAdicionales = new List<M3PrdAdicionales>();
        }

        /// <summary>The document root must be M3GRP.</summary>
        public M3PrdGrp serializarFromXML(XmlDocument xM3PrdGrp)
        {
            return serializarFromString(xM3PrdGrp.OuterXml);
        }

        public M3PrdGrp serializarFromString(string sM3PrdGrp)
        {
            using (MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(sM3PrdGrp)))
            {
                return (M3PrdGrp)new XmlSerializer(typeof(M3PrdGrp)).Deserialize(stream);
            }
        }
    }

    /// <summary>
    /// One item (SKU and LOTE) of a family, with its price lists, extra fields, codes, stock,
    /// bundle lines and bundle rules.
    /// </summary>
    [XmlRoot("M3PGL")]
    public class M3PrdGeneral
    {
        [DataMember] [XmlAttribute("SKU")] public string SKU { get; set; }
        [DataMember] [XmlAttribute("LOTE")] public string LOTE { get; set; }
        [DataMember] [XmlAttribute("NOMBRE1")] public string NOMBRE1 { get; set; }
        [DataMember] [XmlAttribute("NOMBRELARGO")] public string NOMBRELARGO { get; set; }
        [DataMember] [XmlAttribute("TIPO")] public string TIPO { get; set; }
        [DataMember] [XmlAttribute("ACT1CTBL")] public string ACT1CTBL { get; set; }
        [DataMember] [XmlAttribute("ACT2CTBL")] public string ACT2CTBL { get; set; }
        [DataMember] [XmlAttribute("CTBLDPRD")] public string CTBLDPRD { get; set; }
        [DataMember] [XmlAttribute("CTBLDIMPPRD")] public string CTBLDIMPPRD { get; set; }
        [DataMember] [XmlAttribute("SKP1")] public string SKP1 { get; set; }
        [DataMember] [XmlAttribute("SKP2")] public string SKP2 { get; set; }
        [DataMember] [XmlAttribute("SKP3")] public string SKP3 { get; set; }
        [DataMember] [XmlAttribute("SKP4")] public string SKP4 { get; set; }
        [DataMember] [XmlAttribute("SKP5")] public string SKP5 { get; set; }

        /// <summary>The item's taxes; when present they replace CTBLDIMPPRD (see serializarImpuestos).</summary>
        [DataMember] [XmlElement("IMPUESTO")] public List<M3PImpuesto> Impuestos { get; set; }
        /// <summary>Default price list of the item.</summary>
        [DataMember] [XmlElement("M3PrdLista")] public M3PrdLista LoM3PrdLista { get; set; }
        [DataMember] [XmlElement("M3ListaPrecio")] public List<M3PrdLista> LoM3ListaPrecio { get; set; }
        [DataMember] [XmlElement("M3PGenAdicionales")] public List<M3PGenAdicionales> M3PGenAdic { get; set; }
        [DataMember] [XmlElement("M3CodsXPRD")] public List<M3CodsXPRD> M3Cods { get; set; }
        [DataMember] [XmlElement("Saldos")] public List<M3SaldosItemUb> loM3SaldosItemUb { get; set; }
        [DataMember] [XmlElement("M3PACK")] public List<M3PrdPackDet> M3PACK { get; set; }
        [DataMember] [XmlElement("M3PackReglas")] public List<M3PrdPackReglas> M3PackReglas { get; set; }
        [DataMember] [XmlElement("IMAGENES")] public M3PrdImagenes Imagenes { get; set; }

        public M3PrdGeneral()
        {
            LoM3PrdLista = new M3PrdLista();
            LoM3ListaPrecio = new List<M3PrdLista>();
            M3PGenAdic = new List<M3PGenAdicionales>();
            M3Cods = new List<M3CodsXPRD>();
            loM3SaldosItemUb = new List<M3SaldosItemUb>();
            M3PACK = new List<M3PrdPackDet>();
            M3PackReglas = new List<M3PrdPackReglas>();
        }

        /// <summary>
        /// The item's taxes as the IMPUESTOS document that tax settings use elsewhere:
        /// &lt;IMPUESTOS&gt;&lt;IMPUESTO CodImpuesto=".." Porcentaje=".."/&gt;...&lt;/IMPUESTOS&gt;.
        /// </summary>
        public string serializarImpuestos()
        {
            XmlDocument xImpuestos = new XmlDocument();
            XmlElement xRaiz = (XmlElement)xImpuestos.AppendChild(xImpuestos.CreateElement("IMPUESTOS"));
            foreach (M3PImpuesto oImpuesto in Impuestos)
            {
                XmlElement xImpuesto = (XmlElement)xRaiz.AppendChild(xImpuestos.CreateElement("IMPUESTO"));
                xImpuesto.SetAttribute("CodImpuesto", oImpuesto.CodImpuesto);
                xImpuesto.SetAttribute("Porcentaje", XmlConvert.ToString(oImpuesto.Porcentaje));
            }
            return xImpuestos.OuterXml;
        }
    }

    /// <summary>
    /// Price of an item in one list. LB, LC and LD are optional; M3Presentaciones is left null
    /// when the request carries none.
    /// </summary>
    [XmlRoot("M3PrdLista")]
    public class M3PrdLista
    {
        [DataMember] [XmlAttribute("IDLISTA")] public string IDLISTA { get; set; }
        [DataMember] [XmlAttribute("IDPAQUETE")] public string IDPAQUETE { get; set; }
        [DataMember] [XmlAttribute("SKU")] public string SKU { get; set; }
        [DataMember] [XmlAttribute("LOTE")] public string LOTE { get; set; }
        [DataMember] [XmlAttribute("PRECIO")] public decimal PRECIO { get; set; }
        [DataMember] [XmlIgnore] public decimal? LB { get; set; }
        [DataMember] [XmlIgnore] public decimal? LC { get; set; }
        [DataMember] [XmlIgnore] public decimal? LD { get; set; }
        [DataMember] [XmlElement("M3Presentaciones")] public List<M3Presentaciones> M3Presentaciones { get; set; }
    }

    /// <summary>Images of a family or an item.</summary>
    public class M3PrdImagenes
    {
        [DataMember] [XmlElement("IMAGEN")] public List<M3PrdImagen> Imagen { get; set; }
    }

    public class M3PrdImagen
    {
        [DataMember] [XmlAttribute("FULLPATH")] public string FullPath { get; set; }
        [DataMember] [XmlAttribute("FECHA")] public string Fecha { get; set; }
    }

    [XmlRoot("M3PGenAdicionales")]
    public class M3PGenAdicionales
    {
        [DataMember] [XmlAttribute("SKU")] public string SKU { get; set; }
        [DataMember] [XmlAttribute("LOTE")] public string LOTE { get; set; }
        [DataMember] [XmlAttribute("ATRIBUTO")] public string ATRIBUTO { get; set; }
        [DataMember] [XmlAttribute("VALOR")] public string VALOR { get; set; }
    }

    [XmlRoot("M3PrdAdicionales")]
    public class M3PrdAdicionales
    {
        [DataMember] [XmlAttribute("SKP1")] public string SKP1 { get; set; }
        [DataMember] [XmlAttribute("ATRIBUTO")] public string ATRIBUTO { get; set; }
        [DataMember] [XmlAttribute("VALOR")] public string VALOR { get; set; }
        [DataMember] [XmlAttribute("NIVEL1")] public int NIVEL1 { get; set; }
        [DataMember] [XmlAttribute("NIVEL2")] public int NIVEL2 { get; set; }
    }

    /// <summary>A bundle line: the child item and how many of it the parent SKU holds.</summary>
    [XmlRoot("M3PACK")]
    public class M3PrdPackDet
    {
        [DataMember] [XmlAttribute("LOTE")] public string LOTE { get; set; }
        [DataMember] [XmlAttribute("SKUHIJO")] public string SKUHIJO { get; set; }
        [DataMember] [XmlAttribute("LOTEHIJO")] public string LOTEHIJO { get; set; }
        [DataMember] [XmlAttribute("CANTIDAD")] public int Cantidad { get; set; }
        [DataMember] [XmlAttribute("TIPOPACK")] public string TipoPack { get; set; }
        [DataMember] [XmlAttribute("IDGRP")] public string IdGrp { get; set; }
        [DataMember] [XmlAttribute("ORDEN")] public int Orden { get; set; }
    }

    /// <summary>A bundle built by rules: the group and its JSON configuration.</summary>
    [XmlRoot("M3PackReglas")]
    public class M3PrdPackReglas
    {
        [DataMember] [XmlAttribute("IDGRP")] public string IdGrp { get; set; }
        [DataMember] [XmlAttribute("JCONFIGURACION")] public string JConfiguracion { get; set; }
    }

    [XmlRoot("RESPUESTA")]
    public class Listm3Prdgrp
    {
        [DataMember] [XmlElement("M3GRP")] public List<M3PrdGrp> M3GRP { get; set; }
    }

    /// <summary>The items of a process; the document root must be RESPUESTA.</summary>
    [XmlRoot("RESPUESTA")]
    public class Listm3PrdGeneral
    {
        [DataMember] [XmlElement("M3PGL")] public List<M3PrdGeneral> M3PGL { get; set; }

        public Listm3PrdGeneral serializarFromXML(XmlDocument xM3PrdGeneral)
        {
            using (MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(xM3PrdGeneral.OuterXml)))
            {
                return (Listm3PrdGeneral)new XmlSerializer(typeof(Listm3PrdGeneral)).Deserialize(stream);
            }
        }
    }

    /// <summary>A price list and its place in the order in which lists apply.</summary>
    public class M3PrecListPrecios
    {
        [DataMember] [XmlAttribute("IDLISTA")] public string IDLISTA { get; set; }
        [DataMember] [XmlAttribute("NOMBRE")] public string NOMBRE { get; set; }
        [DataMember] [XmlAttribute("PRECEDENCIA")] public int PRECEDENCIA { get; set; }
    }

    /// <summary>The tenant's price lists; the document root must be ROOT.</summary>
    [XmlRoot("ROOT")]
    public class ListM3PrecListPrecios
    {
        [DataMember] [XmlElement("PRECEDENCIA")] public List<M3PrecListPrecios> PRECEDENCIA { get; set; }

        public ListM3PrecListPrecios serializarFromXML(XmlDocument xListaPrecios)
        {
            using (MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(xListaPrecios.OuterXml)))
            {
                return (ListM3PrecListPrecios)new XmlSerializer(typeof(ListM3PrecListPrecios)).Deserialize(stream);
            }
        }
    }
}
