/*
 * Holds a per-hub notification setup as string attributes plus a list of location and hub pairs,
 * and builds its Condiciones text as JSON. armarCondiciones takes a state transition from a
 * process matrix entry and a process ID from an activity. It appends them to a JSON document of
 * the form {"Estados":[...]}. ValidarSiYaExiste blocks duplicates, and ValidarAtr compares one key
 * at a time. Each call returns new JSON text and leaves the passed-in object unmodified.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Models.BPM;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ServGenerales.Models.ConfReportes
{
    [XmlRoot("M3NotificacionesXHub")]
    public class M3NotificacionesXHub
    {
        /// <summary>
        /// Starts the list empty rather than null, so items can be added at once.
        /// </summary>
        public M3NotificacionesXHub()
        {
            this.lEstructUbicYHub = new List<EstructUbicYHub>();
        }

        [XmlAttribute("IdRep")]
        [JsonProperty(PropertyName = "IdRep")]
        public String IdRep { get; set; }

        [XmlAttribute("Tipo")]
        [JsonProperty(PropertyName = "Tipo")]
        public String Tipo { get; set; }

        [XmlAttribute("Condiciones")]
        [JsonProperty(PropertyName = "Condiciones")]
        public String Condiciones { get; set; }

        [XmlAttribute("Correr")]
        [JsonProperty(PropertyName = "Correr")]
        public String Correr { get; set; }

        [XmlAttribute("Data")]
        [JsonProperty(PropertyName = "Data")]
        public String Data { get; set; }

        [XmlAttribute("ConfImp")]
        [JsonProperty(PropertyName = "ConfImp")]
        public String ConfImp { get; set; }

        [XmlElement("lEstructUbicYHub")]
        [JsonProperty(PropertyName = "lEstructUbicYHub")]
        public List<EstructUbicYHub> lEstructUbicYHub { get; set; }

        /// <summary>
        /// Builds a key from the matrix entry's origin and destination states and the activity's
        /// process ID. If an entry with the same five values already exists, it returns the
        /// existing JSON unchanged. Otherwise it returns a new Estados document with the key
        /// appended. Example: null jExistentes gives {"Estados":[key]}, and one existing different
        /// entry gives a two-item array.
        /// </summary>
        public string armarCondiciones(M3TActividadesProcesos oM3TActividadProceso, MatrizProcesos oMatrizProcesos, M3NotificacionesXHub oM3NotificacionesXHub, JObject jExistentes)
        {
            JObject Objeto = new JObject(
                   new JProperty("Estado", oMatrizProcesos.Estado),
                   new JProperty("SubEstado", oMatrizProcesos.SubEstado),
                   new JProperty("EstadoDest", oMatrizProcesos.EstadoDes),
                   new JProperty("SubEstadoDest", oMatrizProcesos.SubEstadoDes),
                   new JProperty("IdProceso", oM3TActividadProceso.IdProceso)
                   );
            if (ValidarSiYaExiste(jExistentes, Objeto))
            {
                return jExistentes.ToString();
            }
            else
            {
                JObject jAccionesTotales;
                if (jExistentes == null)
                {
                    jAccionesTotales = new JObject(
                    new JProperty("Estados", new JArray(Objeto)));
                }
                else
                {
                    // Parsing the text gives a new array, so the addition never touches
                    // jExistentes. If Estados is missing, the duplicate check returns false and
                    // this line then throws.
                    JArray jEstadosExistentes = JArray.Parse(jExistentes["Estados"].ToString());
                    jEstadosExistentes.Add(Objeto);
                    jAccionesTotales = new JObject(
                    new JProperty("Estados", jEstadosExistentes));
                }
                return jAccionesTotales.ToString();
            }

        }

        /// <summary>
        /// Returns true only when jExistentes has an Estados array holding an object whose five
        /// keys all match jConf. A null input, a missing or unparsable Estados, or a non-object
        /// item all end in the catch and return false.
        /// </summary>
        public bool ValidarSiYaExiste(JObject jExistentes, JObject jConf)
        {
            try
            {
                if (jExistentes != null)
                {

                    JArray jAccionesExistentes = JArray.Parse(jExistentes["Estados"].ToString());
                    foreach (JObject item in jAccionesExistentes)
                    {
                        if (this.ValidarAtr(item, jConf, "Estado") && this.ValidarAtr(item, jConf, "SubEstado")
                          && this.ValidarAtr(item, jConf, "EstadoDest") && this.ValidarAtr(item, jConf, "SubEstadoDest")
                          && this.ValidarAtr(item, jConf, "IdProceso"))
                        {

                            return true;
                        }
                    }


                }
            }
            catch
            {

            }
            return false;
        }


        /// <summary>
        /// Compares one key by its ToString text, so the number 5 and the string "5" match. A key
        /// missing on either side throws inside the try and counts as no match.
        /// </summary>
        private bool ValidarAtr(JObject jExistentes, JObject jConf, string sAtt)
        {
            try
            {
                if (jExistentes[sAtt].ToString() == jConf[sAtt].ToString())
                {
                    return true;
                }
                return false;
            }
            catch
            {
                return false;
            }
        }
    }
}
