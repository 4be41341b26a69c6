using System;
using Microsoft.PointOfService;
using Newtonsoft.Json.Linq;

namespace WinSocket.Clases
{
    /// <summary>
    /// Reads the weight on the shop's scale (POS for .NET). The scale is the one already opened, or
    /// else the default scale the POS explorer knows of.
    /// </summary>
    class MPos
    {
        private readonly Servicio servicio;

        public MPos(Servicio servicio)
        {
            this.servicio = servicio;
        }

        /// <summary>Answers {"operacion","estado":"OK","peso"}, or "ERROR" with a "mensaje".</summary>
        public JObject GetInformacion(PosCommon posCommon)
        {
            JObject respuesta = new JObject { ["operacion"] = servicio.operacion };
            try
            {
                Scale scale = posCommon as Scale;
                if (scale == null)
                {
                    PosExplorer posExplorer = new PosExplorer();
                    DeviceInfo device = posExplorer.GetDevice(DeviceType.Scale);
                    if (device == null)
                    {
                        respuesta["estado"] = "ERROR";
                        respuesta["mensaje"] = "No hay bascula conectada";
                        return respuesta;
                    }
                    scale = (Scale)posExplorer.CreateInstance(device);
                    scale.Open();
                    scale.Claim(1000);
                    scale.DeviceEnabled = true;
                }
                Parametro timeout = servicio.encontrarParametro("timeout");
                respuesta["peso"] = scale.ReadWeight(timeout != null ? int.Parse(timeout.valor) : 3000);
                respuesta["estado"] = "OK";
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(1, "MPos", e.Message);
                respuesta["estado"] = "ERROR";
                respuesta["mensaje"] = e.Message;
            }
            return respuesta;
        }
    }
}
