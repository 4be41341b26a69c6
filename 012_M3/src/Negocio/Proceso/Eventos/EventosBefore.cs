/*
 * Sets the location id M3FTrabajo.IdUbic of an M3Procesos, using either event XML or a list of
 * additional actions. ProcesarEventsBefore runs the CHGFIRSTUBIC check before the CHGUBIC check,
 * so when both actions are present the dynamic named under CHGUBIC overwrites the Ubic1 value.
 * Every method catches any exception and returns. IdUbic then stays as it was when a node, dynamic
 * or number is missing or malformed.
 */
using M3.Models.Registro;
using System;
using System.Collections.Generic;
using System.Xml;

namespace M3.Negocio.Proceso.Eventos
{
    public class EventosBefore
    {
        public void ProcesarEventsBefore(ref M3Procesos oM3Procesos, XmlDocument xEvents)
        {
            this.CHGFIRSTUBICEvents(ref oM3Procesos, xEvents);
            this.CHGUBICEvents(ref oM3Procesos, xEvents);
        }

        private void CHGFIRSTUBICEvents(ref M3Procesos oM3Procesos, XmlDocument xEvents)
        {
            try
            {
                if (xEvents.SelectSingleNode("/Respuesta/ACCION[TIPO ='CHGFIRSTUBIC']") != null)
                {

                    //cambia la ubicacion inicial
                    oM3Procesos.M3FTrabajo.IdUbic = oM3Procesos.Ubic1;

                }
            }
            catch (Exception ex)
            {

            }
        }

        private void CHGUBICEvents(ref M3Procesos oM3Procesos, XmlDocument xEvents)
        {
            try
            {
                if (xEvents.SelectSingleNode("/Respuesta/ACCION[TIPO ='CHGUBIC']/DINAMICA") != null)
                {
                    //Se guarda la dinámica correspondiente.
                    string sDinamica = xEvents.SelectSingleNode("/Respuesta/ACCION[TIPO ='CHGUBIC']/DINAMICA").InnerText;
                    // Names match ignoring case and outer spaces, so ' Bodega ' finds BODEGA. With
                    // no match, Find returns null and reading Valor throws, which the catch
                    // absorbs.
                    oM3Procesos.M3FTrabajo.IdUbic = double.Parse(oM3Procesos.lM3PDinamicas.Find(din => din.Nombre.Trim().ToUpper() == sDinamica.Trim().ToUpper()).Valor);
                }
            }
            catch (Exception ex)
            {

            }
        }

        public void CambioUbicacion(ref M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> oListAdicionales)
        {
            try
            {
                // Only the first entry with Atributo DIN_CAMBIOUBIC is used, and its Valor names
                // the dynamic to look up.
                ServGenerales.Models.BPM.AdicAccionesProc oAdicAccionesProc = oListAdicionales.Find(x => x.Atributo == "DIN_CAMBIOUBIC");
                if (oAdicAccionesProc != null)
                {
                    oM3Procesos.M3FTrabajo.IdUbic = double.Parse(oM3Procesos.lM3PDinamicas.Find(din => din.Nombre.Trim().ToUpper() == oAdicAccionesProc.Valor.Trim().ToUpper()).Valor);
                }
            }
            catch (Exception ex)
            {

            }
        }
    }
}
