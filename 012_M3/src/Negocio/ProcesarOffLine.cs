using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using M3.Models.Registro;

namespace M3.Negocio
{
    /// <summary>One configured state transition of the offline replay: from Estado/SubEstado to the destination pair.</summary>
    public class Estados
    {
        public string Estado { get; set; }
        public string SubEstado { get; set; }
        public string EstadoDestino { get; set; }
        public string SubEstadoDestino { get; set; }

        public Estados(string sEstado, string sSubEstado, string sEstadoDestino, string sSubEstadoDestino)
        {
            Estado = sEstado;
            SubEstado = sSubEstado;
            EstadoDestino = sEstadoDestino;
            SubEstadoDestino = sSubEstadoDestino;
        }
    }

    /// <summary>The batch that RegistroEventoM3OffLine hands to the AddProcesoAsync thread.</summary>
    public class ProcesarOffLine
    {
        public List<string> IdProceso { get; set; }
        public List<M3Procesos> loM3Procesos { get; set; }
        public JObject JConfigOffLine { get; set; }
        public List<Estados> oListEstados { get; set; }
    }
}
