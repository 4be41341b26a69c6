using System.Collections.Generic;

namespace ServGenerales.Negocio
{
    /// <summary>
    /// A factory-engine policy (MP_CRUDPoliticaEnc) with its conditions.
    /// </summary>
    public class PoliticasEncabezado
    {
        public string IdPolitica { get; set; }
        public string Descripcion { get; set; }
        public string Valor { get; set; }
        public List<PoliticasDetalle> Detalle { get; set; }
    }

    /// <summary>
    /// One condition of a policy (MP_CRUDPoliticaDetalle) with its values.
    /// </summary>
    public class PoliticasDetalle
    {
        public string IdCondicion { get; set; }
        public string Concepto { get; set; }
        public string Descripcion { get; set; }
        public string Operacion { get; set; }
        public string Valor { get; set; }
        public List<ValoresPolitica> Valores { get; set; }
    }

    /// <summary>
    /// One value of a policy condition (MP_CRUDPoliticaDetalleValores).
    /// </summary>
    public class ValoresPolitica
    {
        public string Valor { get; set; }
    }
}
