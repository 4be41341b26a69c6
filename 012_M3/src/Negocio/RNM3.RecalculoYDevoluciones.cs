/*
 * Recalculates the line items of a process from a price list, spreads a process-wide discount over
 * those items, merges a stored process template with incoming process data, and turns JSON into
 * XML through a template. The recalculation edits the passed process in place. It rewrites named
 * concept strings in each item's DetalleItems and then sets the process totals. Loading a template
 * goes through fillM3ProcesosFromBDPlantilla, then mergeProcesos, then a state merge, and then the
 * listed merge actions such as RECEP. Failures come back as XML error documents with code "9999",
 * and success uses code "0".
 */
using M3.Models.Registro;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml;
using System.Xml.Serialization;


namespace M3.Negocio
{
    public partial class RNM3
    {
        #region Métodos RNM3

        /// <summary>
        /// Makes up to three passes over M3ENC: a list-price pass (one of two variants, chosen by
        /// calcularValorNeto), then a discount pass when a discount exists, then the process
        /// totals. Each pass catches exceptions per item, logs them and goes on to the next item,
        /// so an item that fails partway can be left half rewritten. Values are stored as strings
        /// and parsed again, so the passes share state only through DetalleItems and the local
        /// totals.
        /// </summary>
        private void procesarACRecalculo(ref M3Procesos oM3Procesos, bool calcularValorNeto = false, bool calcularFP = false)
        {
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);
            XmlDocument xListaProd;
            double valorTotal = 0;
            double valorNeto = 0;
            double descuento = 0;
            double valorNetoConDescuento = 0;
            double valorConDescuento = 0;
            double precioTotalSinDtoProceso = 0;
            // These defaults are overridden by the process dynamics APLICARLP (the price list id)
            // and APLICARLISTAINTERNA (the XML attribute that holds the price).
            string idListaPrecios = "1";
            string atributoPrecio = "PRECIO";
            M3PDinamicas dinAplicarLP = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre.Equals("APLICARLP"));
            M3PDinamicas dinAplicarListaInterna = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre.Equals("APLICARLISTAINTERNA"));
            if (dinAplicarLP != null)
            {
                idListaPrecios = dinAplicarLP.Valor;
            }
            if (dinAplicarListaInterna != null)
            {
                atributoPrecio = dinAplicarListaInterna.Valor;
            }
            // Contains matches any dynamic whose name includes DESCUENTO, such as "DESCUENTO:1". A
            // dynamic named PRECIOTOTALSINDTO must also exist, or the parse at the end of this
            // block throws outside any catch.
            if (oM3Procesos.lM3PDinamicas.Exists(din => din.Nombre.Contains("DESCUENTO")))
            {
                // The discount source depends on Ndoc of the first M3PerXProceso entry. RAPPI and
                // the default branch both need a dynamic named exactly DESCUENTO.
                if (oM3Procesos.M3PerXProceso[0].Ndoc.Equals("RAPPI"))
                {
                    descuento = double.Parse(oM3Procesos.lM3PDinamicas.Find(din => din.Nombre == "DESCUENTO").Valor);
                }
                else if (oM3Procesos.M3PerXProceso[0].Ndoc.Equals("DIDI FOOD"))
                {
                    foreach (M3PDinamicas dinamica in oM3Procesos.lM3PDinamicas)
                    {
                        if (dinamica.Nombre.Contains("DESCUENTO"))
                        {
                            // Every matching name here needs a ':' so that index 1 exists. Type
                            // "2" is left out and all other types are summed. Example:
                            // DESCUENTO:1=10 and DESCUENTO:2=5 give a discount of 10.
                            string tipoDescuento = dinamica.Nombre.Split(':')[1];
                            if (!tipoDescuento.Equals("2"))
                                descuento += double.Parse(dinamica.Valor);
                        }
                    }
                }
                else
                {
                    descuento = double.Parse(oM3Procesos.lM3PDinamicas.Find(din => din.Nombre == "DESCUENTO").Valor);
                }
                // This process-wide undiscounted total is the denominator that the discount pass
                // uses to share out the discount by item weight.
                precioTotalSinDtoProceso = double.Parse(oM3Procesos.lM3PDinamicas.Find(din => din.Nombre == "PRECIOTOTALSINDTO").Valor);
                Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Descuento de " + descuento);
            }
            if (!calcularValorNeto)
            {
                // An item is skipped, and adds nothing to valorTotal, when the price list has no
                // M3PRDLISTA node or when the price attribute is missing or empty.
                foreach (M3PEncItems item in oM3Procesos.M3ENC)
                {
                    try
                    {
                        double precioLista, precioTotal, cantidad, precioTotalBase;
                        double totalImpuestos = 0;
                        double totalPromo = 0;
                        xListaProd = oRNM3Maestro.M3GetListaProdBySKU(item.IdProducto, idListaPrecios);
                        if (xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA") != null && xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA").Attributes[atributoPrecio] != null && xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA").Attributes[atributoPrecio].InnerText != "")
                        {
                            precioLista = double.Parse(xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA").Attributes[atributoPrecio].InnerText);
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", precioLista.ToString());
                            precioTotal = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor);
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", precioTotal.ToString());
                            precioTotalBase = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALBASE").Valor);
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", precioTotalBase.ToString());
                            cantidad = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor);
                            // Product 90050 keeps its own price: PUNIT and TOTALPROMO are not
                            // touched, totalPromo stays 0, and PRECIOTOTALSINDTO copies
                            // PRECIOTOTAL.
                            if (item.IdProducto != "90050")
                            {
                                item.DetalleItems.Find(x => x.NombreConcepto == "PUNIT").Valor = precioLista.ToString();
                                // totalPromo is the gap between the list price and the charged
                                // total. Example: list price 100, quantity 2 and PRECIOTOTAL 180
                                // give TOTALPROMO 20 and PRECIOTOTALSINDTO 200.
                                totalPromo = precioLista * cantidad - precioTotal;
                                item.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO").Valor = totalPromo.ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALSINDTO").Valor = (precioLista * cantidad).ToString();
                            }
                            else
                            {
                                item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALSINDTO").Valor = precioTotal.ToString();
                            }
                            // Division by a quantity of 0 gives Infinity or NaN for doubles rather
                            // than an exception, and that text is stored as the value.
                            item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOUNITBASE").Valor = (precioTotalBase / cantidad).ToString();
                            totalImpuestos = precioTotal - precioTotalBase;
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUESTOS").Valor = totalImpuestos.ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUNIT").Valor = (totalImpuestos / cantidad).ToString();
                            // SUBTOTAL works out to the tax base plus the promotion. Example:
                            // total 180 and base 150 give taxes of 30, a unit tax of 15 with
                            // quantity 2, and a SUBTOTAL of 150 + 20 = 170.
                            item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor = (precioTotal - totalImpuestos + totalPromo).ToString();
                            // Only the first tax entry is updated, so each item needs at least one
                            // M3PImpuestos entry.
                            item.M3PImpuestos[0].Base = precioTotalBase;
                            item.M3PImpuestos[0].Valor = totalImpuestos;
                            valorTotal += double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor);
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", valorNeto.ToString());
                        }
                    }
                    catch (Exception ex)
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Error recorriendo productos " + ex.Message);
                    }
                }
            }
            if (calcularValorNeto)
            {
                // Unlike the first pass, this one also handles child items (IdEncPadre != 0) and
                // adds PRECIOTOTAL into valorNeto. It has no exception for product 90050.
                foreach (M3PEncItems item in oM3Procesos.M3ENC)
                {
                    try
                    {
                        double precioLista, precioTotal, cantidad, precioTotalBase;
                        double totalImpuestos = 0;
                        double totalPromo = 0;
                        xListaProd = oRNM3Maestro.M3GetListaProdBySKU(item.IdProducto, idListaPrecios);
                        if (xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA") != null && xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA").Attributes[atributoPrecio] != null && xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA").Attributes[atributoPrecio].InnerText != "")
                        {
                            precioLista = double.Parse(xListaProd.SelectSingleNode("RESPUESTA/M3PRDLISTA").Attributes[atributoPrecio].InnerText);
                            // For a child, the parent's quantity multiplies its own quantity, and
                            // its PRECIOTOTAL is then treated as a unit price and scaled by the
                            // new quantity. Example: parent 3 and child 2 give quantity 6, and a
                            // stored PRECIOTOTAL of 5 becomes 30. Running this a second time would
                            // compound both values.
                            if (item.IdEncPadre != 0)
                            {
                                cantidad = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor);
                                item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor = (double.Parse(oM3Procesos.M3ENC.Find(x => x.ID == item.IdEncPadre).DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor) * cantidad).ToString();
                                precioTotal = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor);
                                item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor = (double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor) * precioTotal).ToString();
                            }
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", precioLista.ToString());
                            precioTotal = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor);
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", precioTotal.ToString());
                            precioTotalBase = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALBASE").Valor);
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", precioTotalBase.ToString());
                            cantidad = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor);
                            // Parent items get the same arithmetic as the first pass.
                            if (item.IdEncPadre == 0)
                            {
                                item.DetalleItems.Find(x => x.NombreConcepto == "PUNIT").Valor = precioLista.ToString();
                                totalPromo = precioLista * cantidad - precioTotal;
                                item.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO").Valor = totalPromo.ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALSINDTO").Valor = (precioLista * cantidad).ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOUNITBASE").Valor = (precioTotalBase / cantidad).ToString();
                                totalImpuestos = precioTotal - precioTotalBase;
                                item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUESTOS").Valor = totalImpuestos.ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUNIT").Valor = (totalImpuestos / cantidad).ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor = (precioTotal - totalImpuestos + totalPromo).ToString();
                                item.M3PImpuestos[0].Base = precioTotalBase;
                                item.M3PImpuestos[0].Valor = totalImpuestos;
                            }
                            else
                            {
                                // For a child, PRECIOTOTALBASE is read as a unit base. Example:
                                // quantity 6, total 30 and base 4 give taxes of 30 - 24 = 6, a
                                // unit tax of 1 and a tax base of 24.
                                item.DetalleItems.Find(x => x.NombreConcepto == "PUNIT").Valor = precioLista.ToString();
                                totalPromo = precioLista * cantidad - precioTotal;
                                item.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO").Valor = totalPromo.ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALSINDTO").Valor = (precioLista * cantidad).ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOUNITBASE").Valor = precioTotalBase.ToString();
                                totalImpuestos = precioTotal - precioTotalBase * cantidad;
                                item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUESTOS").Valor = totalImpuestos.ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUNIT").Valor = (totalImpuestos / cantidad).ToString();
                                item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor = (precioTotal - totalImpuestos + totalPromo).ToString();
                                item.M3PImpuestos[0].Base = precioTotalBase * cantidad;
                                item.M3PImpuestos[0].Valor = totalImpuestos;
                            }
                            // valorTotal sums the subtotals and valorNeto sums the final gross
                            // totals, both parsed back from the stored strings.
                            valorTotal += double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor);
                            valorNeto += double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor);
                            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", valorNeto.ToString());
                        }
                    }
                    catch (Exception ex)
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Error recorriendo productos " + ex.Message);
                    }
                }
            }
            if (descuento != 0)
            {
                // Each item takes a share of the discount in proportion to its undiscounted total.
                // Example: an item at 200 out of a process total of 400, with a discount of 50,
                // gets 25. A PRECIOTOTAL of 180 then becomes 155.
                foreach (M3PEncItems item in oM3Procesos.M3ENC)
                {
                    try
                    {
                        double precioConDescuento, precioTotalPrd, precioTotalSinDto, impuestos, precioBase, cantidad, totalPromo;
                        // Porcentaje is used as a fraction, so 0.19 gives a factor of 1.19.
                        double factorImpuesto = item.M3PImpuestos[0].Porcentaje + 1;
                        if (item.IdEncPadre != 0)
                        {
                            // A child's quantity is set back to the parent's quantity. This
                            // overwrites the product of the two quantities that the net-value pass
                            // stored.
                            item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor = oM3Procesos.M3ENC.Find(x => x.ID == item.IdEncPadre).DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor;
                        }
                        cantidad = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor);
                        precioTotalSinDto = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALSINDTO").Valor);
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales - precioTotalSinDto", precioTotalSinDto.ToString());
                        precioTotalPrd = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor);
                        // An item-level DESCUENTOS dynamic is taken off the item total before the
                        // process-wide share is applied.
                        if (item.M3PDinamByActividad.Exists(x => x.IdDinamica.Equals("DESCUENTOS")))
                            precioTotalPrd -= double.Parse(item.M3PDinamByActividad.Find(din => din.IdDinamica.Equals("DESCUENTOS")).Valor);
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales - precioTotalPrd", precioTotalPrd.ToString());
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales - cantidad", cantidad.ToString());
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales - total", valorNeto.ToString());
                        precioConDescuento = Math.Round(precioTotalPrd - precioTotalSinDto / precioTotalSinDtoProceso * descuento, 2);
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales - precioConDescuen", precioConDescuento.ToString());
                        // Continuing the example: 155 / 1.19 rounds to a base of 130.25, the taxes
                        // are 24.75, and TOTALPROMO is 200 - 155 = 45.
                        precioBase = Math.Round(precioConDescuento / factorImpuesto, 2);
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "precio con Desc: " + precioConDescuento.ToString() + " - precio base: " + precioBase.ToString());
                        totalPromo = precioTotalSinDto - precioConDescuento;
                        impuestos = precioConDescuento - precioBase;
                        // Parent items store the discounted figures as totals. For children they
                        // are treated as unit values and multiplied by the quantity, and
                        // TOTALIMPUNIT keeps the unit tax.
                        if (item.IdEncPadre == 0)
                        {
                            item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor = precioConDescuento.ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALBASE").Valor = precioBase.ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor = precioBase.ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO").Valor = totalPromo.ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUESTOS").Valor = impuestos.ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUNIT").Valor = (impuestos / cantidad).ToString();
                            item.M3PImpuestos[0].Base = precioBase;
                            item.M3PImpuestos[0].Valor = impuestos;
                        }
                        else
                        {
                            item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor = (precioConDescuento * cantidad).ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALBASE").Valor = (precioBase * cantidad).ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor = (precioBase * cantidad).ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO").Valor = (totalPromo * cantidad).ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUESTOS").Valor = (impuestos * cantidad).ToString();
                            item.DetalleItems.Find(x => x.NombreConcepto == "TOTALIMPUNIT").Valor = impuestos.ToString();
                            item.M3PImpuestos[0].Base = precioBase * cantidad;
                            item.M3PImpuestos[0].Valor = impuestos * cantidad;
                        }
                        // The discounted subtotal equals the rounded base. The gross total is
                        // summed only when calcularValorNeto is true.
                        valorConDescuento += double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor);
                        if (calcularValorNeto)
                        {
                            valorNetoConDescuento += double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor);
                        }
                    }
                    catch (Exception ex)
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Error recorriendo productos " + ex.Message);
                    }
                }
            }
            // Valor starts from the list-price pass and is replaced further down when a discount
            // was applied.
            oM3Procesos.Valor = valorTotal;
            if (calcularValorNeto)
            {
                oM3Procesos.ValorNeto = valorNeto;
            }
            if (calcularFP)
            {
                // valorNeto is summed only in the net-value pass, so with calcularValorNeto false
                // this writes 0. Either way, the process needs at least one lM3PEncFP entry.
                oM3Procesos.lM3PEncFP[0].Valor = valorNeto.ToString();
            }
            if (descuento != 0)
            {
                // When a discount exists, Valor, ValorNeto and the first payment entry are
                // overwritten with the discounted totals. ValorNeto becomes 0 if calcularValorNeto
                // was false.
                oM3Procesos.Valor = valorConDescuento;
                oM3Procesos.ValorNeto = valorNetoConDescuento;
                oM3Procesos.lM3PEncFP[0].Valor = valorNetoConDescuento.ToString();
                Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Valor neto " + oM3Procesos.ValorNeto.ToString());
            }
            Trace.we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Terminó  case RECALCULO");
        }

        #region métodos para procesar DEVOLUCIONES
        /// <summary>
        /// Loads the stored process by IdM3, using TMIdProceso or "*" when that is empty, and
        /// builds a template from it through cargarDesdeXML. It then merges the incoming data into
        /// the template. The merge result goes back through xResp, and the template is returned
        /// even when xResp holds a merge error, so callers must check xResp. Only an exception
        /// gives null together with a 9999 error.
        /// </summary>
        public  M3Procesos fillM3ProcesosFromBDPlantilla(string accionesMerge, M3Procesos oM3ProcesoDeserializado, ref XmlDocument xResp)
        {
            M3Procesos oM3ProcesosPlantilla = oM3ProcesoDeserializado;
            try
            {
                Trace.we7Trace.GetInstance.escribir(1, "RNM3.fillM3ProcesosFromBDPlantilla", "Entro");
                XmlDocument xRespPlantilla = GetProcesoM3ByIdM3(oM3ProcesoDeserializado.IdM3, oM3ProcesoDeserializado.TMIdProceso != "" ? oM3ProcesoDeserializado.TMIdProceso : "*",false);
                oM3ProcesosPlantilla=oM3ProcesoDeserializado.cargarDesdeXML(xRespPlantilla);
                xResp = mergeProcesos(ref oM3ProcesosPlantilla, oM3ProcesoDeserializado, accionesMerge);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.fillM3ProcesosFromBDPlantilla", "Exception:" + ex.Message);
                xResp = oError.GetXmlError("9999", ex.Message);
                oM3ProcesosPlantilla = null;
            }
            Trace.we7Trace.GetInstance.escribir(1, "RNM3.fillM3ProcesosFromBDPlantilla", "Salio");
            return oM3ProcesosPlantilla;
        }

        /// <summary>
        /// State fields are merged first, and the listed actions run only if the ERROR node of that
        /// result is "0". accionesMerge is split on commas with no trimming, so " RECEP" would not
        /// match. A null string throws and is turned into a 9999 error.
        /// </summary>
        public XmlDocument mergeProcesos(ref M3Procesos procesoPrincipal,M3Procesos procesoComplemento, string accionesMerge)
        {
            try
            {
                XmlDocument xResp = procesarAccionMergeCambioEstados(ref procesoPrincipal, procesoComplemento);
                if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    xResp = procesarAccionesMerge(ref procesoPrincipal, procesoComplemento,accionesMerge.Split(','));
                }
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.mergeProcesos", "Sale");  
                return xResp;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.mergeProcesos", "Exception:" + ex.Message);
                return oError.GetXmlError("9999", ex.Message);
            }
        }

        /// <summary>
        /// Names without a case are ignored, and an empty list returns the success document. Only
        /// the last action's result is returned, so a later success can replace an earlier error.
        /// </summary>
        public XmlDocument procesarAccionesMerge(ref M3Procesos procesoPrincipal, M3Procesos procesoComplemento, string[] acciones)
        {
            XmlDocument xResp = oError.GetXmlError("0", "");
            foreach (string accion in acciones)
            {
                switch (accion)
                {
                    case "RECEP":
                        xResp = procesarAccionMergeRecep(ref procesoPrincipal, procesoComplemento);
                        break;
                }
            }
            return xResp;
        }

        public XmlDocument procesarAccionMergeCambioEstados(ref M3Procesos procesoPrincipal, M3Procesos procesoComplemento)
        {
            XmlDocument xResp = oError.GetXmlError("0", "");
            try
            {
                // The text "NULL" in the incoming process means keep the principal's value. Any
                // other value, including an actual null reference, overwrites it.
                procesoPrincipal.EstadoAnt = procesoComplemento.EstadoAnt == "NULL" ? procesoPrincipal.EstadoAnt : procesoComplemento.EstadoAnt;
                procesoPrincipal.SubEstadoAnt = procesoComplemento.SubEstadoAnt == "NULL" ? procesoPrincipal.SubEstadoAnt : procesoComplemento.SubEstadoAnt;
                procesoPrincipal.EstadoDes = procesoComplemento.EstadoDes == "NULL" ? procesoPrincipal.EstadoDes : procesoComplemento.EstadoDes;
                procesoPrincipal.SubEstadoDes = procesoComplemento.SubEstadoDes == "NULL" ? procesoPrincipal.SubEstadoDes : procesoComplemento.SubEstadoDes;
                // These two lines read only the principal: a location or hub of 0 is filled from
                // its matching Pre field.
                procesoPrincipal.M3FTrabajo.IdUbic = procesoPrincipal.M3FTrabajo.IdUbic == 0 ? procesoPrincipal.M3FTrabajo.IdUbicPre : procesoPrincipal.M3FTrabajo.IdUbic;
                procesoPrincipal.M3FTrabajo.IdHub = procesoPrincipal.M3FTrabajo.IdHub == 0 ? procesoPrincipal.M3FTrabajo.IdHubPre : procesoPrincipal.M3FTrabajo.IdHub;

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarAccionMergeCambioEstados", "Exception:" + ex.Message);
                return oError.GetXmlError("9999", ex.Message);
            }
            return xResp;
        }

        public XmlDocument procesarAccionMergeRecep(ref M3Procesos procesoPrincipal, M3Procesos procesoComplemento)
        {
            XmlDocument xResp = oError.GetXmlError("0", "");
            try
            {
                // The incoming reception objects themselves get renumbered and are added, so both
                // processes share them afterwards. Receptions added before an exception stay in
                // the list.
                foreach (M3PRecepcion recepcion in procesoComplemento.M3PRecepcion)
                {
                    // Each appended reception receives the current maximum IdRecepcion plus one.
                    // Appending to the same list inside the loop means later items see the earlier
                    // ones.
                    recepcion.IdRecepcion = procesoPrincipal.M3PRecepcion.Count == 0 ? 0 : procesoPrincipal.M3PRecepcion.Max(x => x.IdRecepcion) + 1;
                    procesoPrincipal.M3PRecepcion.Add(recepcion);
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarAccionMergeRecep", "Exception:" + ex.Message);
                return oError.GetXmlError("9999", ex.Message);
            }
            return xResp;
        }
        #endregion
        #region PROCESAR JSON COMPLETAMENTE
        /// <summary>
        /// A new MigrarJson is created for each call, and the XML it builds from the JSON and the
        /// template is returned as it comes. Any exception becomes a 9999 error document.
        /// </summary>
        public XmlDocument ProcesaArchivoJsonConPlantilla(XmlDocument xDocArchivoPlantilla, JToken oDataJson)
        {
            ImportarEngine.Clases.MigrarJson oMigrarJson = new ImportarEngine.Clases.MigrarJson();
            try
            {
                return oMigrarJson.generaXmlImportado(oDataJson, xDocArchivoPlantilla);                
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.ProcesaArchivoJsonConPlantilla", "Exception:" + ex.Message);
                return oError.GetXmlError("9999", ex.Message);
            }
        }  
        #endregion
        
        #endregion
    }
}
