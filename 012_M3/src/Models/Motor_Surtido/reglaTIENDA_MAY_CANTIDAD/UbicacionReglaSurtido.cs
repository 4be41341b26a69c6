using M3.Models.Maestro;
using M3.Models.Promociones;
using M3.Models.Registro;
using System.Collections.Generic;
using System.Xml.Serialization;


namespace M3.Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD
{
    /// <summary>
    /// Groups the prototype documents a replenishment run needs for one location.
    /// </summary>
    public class UbicacionReglaSurtido
    {
        public string idUbicacion { get; set; } //la ubicación para la que se genera el surtido
        public List<M3PEncItems> olM3PEncItems { get; set; } //lista de documentos prototipo con la información requerida para la ubicación

        /// <summary>
        /// The list starts empty so callers can add documents without a null check.
        /// </summary>
        public UbicacionReglaSurtido()
        {
            this.olM3PEncItems = new List<M3PEncItems>();
        }

    }


}
