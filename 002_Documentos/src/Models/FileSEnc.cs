/*
 * Models a header entry with IdDiario, IdFileSystem, a date and a memo, serialized by
 * XmlSerializer as a FileSEnc element whose properties are attributes.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System;

namespace Documentos.Models
{
    [XmlRoot("FileSEnc")]
    public class FileSEnc
    {
        /// <summary>
        /// Memo starts as an empty string instead of null, so XmlSerializer still writes the Memo
        /// attribute; XmlSerializer also needs this parameterless constructor to build instances.
        /// </summary>
        public FileSEnc()
        {
            this.Memo = "";
        }

        /// <summary>
        /// IdFileSystem stays null and Fecha stays DateTime.MinValue unless they are set
        /// afterwards.
        /// </summary>
        public FileSEnc(decimal id_diario, string memo)
        {
            this.IdDiario = id_diario;
            this.Memo = memo;
        }

        [DataMember]
        [XmlAttribute("IdDiario")]
        public decimal IdDiario { get; set; }

        [DataMember]
        [XmlAttribute("IdFileSystem")]
        public string IdFileSystem { get; set; }

        [DataMember]
        [XmlAttribute("Fecha")]
        public System.DateTime Fecha { get; set; }

        [DataMember]
        [XmlAttribute("Memo")]
        public string Memo { get; set; }
    }

}
