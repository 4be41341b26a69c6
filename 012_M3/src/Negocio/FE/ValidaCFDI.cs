/*
 * Checks grouped invoices or credit notes location by location and records arithmetic mismatches
 * in a Validacion XML that is saved to a file. validarFEAgrupado reads locations and dates from
 * the job's Data1 JSON, then gets the pending transaction list. For each location it opens a
 * transaction, groups pending sales into one M3Procesos, recalculates it, validates it and saves
 * the file, committing only when every step reports ERROR 0. The validators nest: process totals,
 * then each product, then each tax, all with a 0.04 tolerance. They append a node with the figures
 * wherever a check fails.
 */
using System;
using System.Xml;
using WE8Persistencia;
using System.Data.SqlClient;
using M3.Models.Maestro;
using System.Collections.Generic;
using M3.Models.Registro;
using WE8Generales;
using System.Linq;
using M3.Models.FE;
using System.Globalization;
using Newtonsoft.Json.Linq;
 

namespace M3.Negocio.FE
{
    public class ValidaCFDI

    {

        #region Atributos
        readonly string gsIdkatios;
        private conectBD goConectBD;
        readonly string gsConexion;

        /// <summary>
        /// Document type and number, passed unchanged to RNFacturaElectronica and RNM3 on every
        /// run.
        /// </summary>
        readonly string gsTdocActivo;
        readonly string gsNdocActivo;
        readonly string gsTMIdProceso = "M3AGRP";



        #endregion

        #region Constructor
        public ValidaCFDI(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            this.gsIdkatios = sIdLorrinix;
            this.gsNdocActivo = giNdocActivo;
            this.gsTdocActivo = giTdocActivo;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }




        #endregion


        public XmlDocument validarFEAgrupado(string sTipoComprobante, ProcesosEA oProcesosEA)
        {
            XmlDocument xResult = new XmlDocument();


            XmlDocument xValidacion;
            GSQL oGSQL = null;
            long lOrganizacion = 0;
            string sMensaje = "";
            string sNroRef = "";
            string sTrxOrdenEnt = "";
            string sFechaInicial = null;
            string sFechaFinal = null;
            string sFechaFactura = null;

            //LISTAS OBJECTOS

            List<M3Ubicacion> listaMubicaciones = new List<M3Ubicacion>();
            M3Procesos oM3procesos = new M3Procesos();
            SqlCommand oDBCommand = null;
            XmlDocument xDocM3Proceso = new XmlDocument();

            #region obj
            FacturaEMX oValidacion = new FacturaEMX(gsIdkatios);
            RNFacturaElectronica oRNFacturaElectronica = new RNFacturaElectronica(gsIdkatios, gsTdocActivo, gsNdocActivo);
            RNM3 oRNM3 = new RNM3(gsIdkatios, gsTdocActivo, gsNdocActivo);
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);
            #endregion
            string[] arrUbicaciones = null;
            try
            {
                string sProceso = "";
                string sNodoError = "";

                if (sTipoComprobante == "I")
                {
                    sProceso = "@APLFE";
                    sNodoError = "FEGENERADA";
                }
                else if (sTipoComprobante == "E")
                {
                    sProceso = "@APLNC";
                    sNodoError = "NCGENERADA";
                }


                // Data1 must be JSON with Ubicaciones (comma-separated ids), FechaInicial and
                // FechaFinal. If Data1 is blank, arrUbicaciones and the dates stay null. A null
                // Data1 throws on Trim and ends in the 20003 catch.
                if (oProcesosEA.Data1.Trim() != string.Empty)
                {
                    JObject jData = JObject.Parse(oProcesosEA.Data1);
                    arrUbicaciones = (jData["Ubicaciones"]).ToString().Split(',');
                    sFechaInicial = (jData["FechaInicial"]).ToString();
                    sFechaFinal = (jData["FechaFinal"]).ToString();
                    if ((jData["FechaFactura"]).ToString().Trim() != string.Empty)
                    {
                        sFechaFactura = (jData["FechaFactura"]).ToString();
                    }
                }

                // Fills sTrxOrdenEnt by ref. A present ERROR other than 0 is returned as is,
                // before any location is touched.
                xResult = oRNFacturaElectronica.GetListaTrxAPLFacturaE(ref oRNM3, ref sTrxOrdenEnt, sProceso);


                if (xResult.DocumentElement.SelectSingleNode("ERROR") != null && (xResult.DocumentElement.SelectSingleNode("ERROR").InnerText != "0"))
                {                    
                    return xResult;
                }
                else
                {

                    // A null list puts a 20003 error in xResult, but execution continues. Later
                    // steps overwrite that document whenever a location is processed.
                    listaMubicaciones = oRNM3Maestro.M3_GetAllUbicacionesByFEObject();
                    if (listaMubicaciones == null)
                    {
                        xResult = new XmlDocument();
                        xResult.LoadXml("<RESPUESTA><ERROR>20003</ERROR><DESCRIPCION>NO DEVUELVE NINGUNA UBICACION EN M3_GetAllUbicacionesByFEObject</DESCRIPCION></RESPUESTA>");
                    }

                    listaMubicaciones = oRNM3Maestro.M3_GetAllUbicacionesByFEObject();

                    if (listaMubicaciones == null)
                    {
                        xResult = new XmlDocument();
                        xResult.LoadXml("<RESPUESTA><ERROR>20003</ERROR><DESCRIPCION>NO DEVUELVE NINGUNA UBICACION EN M3_GetAllUbicacionesByFEObject</DESCRIPCION></RESPUESTA>");
                    }

                    // Narrows the full list to the ids taken from Data1.
                    listaMubicaciones = oRNFacturaElectronica.getUbicacionesXProcesar(listaMubicaciones, arrUbicaciones);


                    foreach (var ubicacion in listaMubicaciones)
                    {

                        xDocM3Proceso = new XmlDocument();

                        #region Transaccion
 
                        // Each location has its own GSQL and transaction, so rolling back one
                        // location leaves earlier commits in place.
                        oGSQL = new GSQL(gsConexion);
                        oDBCommand = oGSQL.crearTransaccion(ref lOrganizacion, ref sMensaje);
                        #endregion

                        // The configuration is taken from the FESeries entry with TRX "I", even
                        // for credit notes. If no entry matches, Find returns null and the
                        // exception reaches the outer catch, which ends the whole run rather than
                        // just this location.
                        xDocM3Proceso.LoadXml((ubicacion.FESeries.Find(x => x.TRX == "I")).FEIdXEmpresa.XMLConfig.Trim());
                        sNroRef = "";
                        xValidacion = new XmlDocument();
                        xValidacion.LoadXml("<Validacion></Validacion>");
                        // Groups this location's pending sales between the dates into oM3procesos
                        // and sNroRef (both by ref). Mismatch details go into the fresh Validacion
                        // root created just above.
                        xResult = oRNFacturaElectronica.AgruparM3ProcesosSinFacturaE(sTrxOrdenEnt, ubicacion.IDUbicacion, ref oM3procesos, ref sNroRef, sNodoError, sFechaInicial, sFechaFinal, ref xValidacion, "");

                        if (xResult.DocumentElement.SelectSingleNode("ERROR") != null && (xResult.DocumentElement.SelectSingleNode("ERROR").InnerText != "0"))
                        {
                            oDBCommand.Transaction.Rollback();
                            oGSQL.closeConnection();
                            continue; //este continue, que regrese a la lista de ubicaciones y vuelva a tomar la siguiente ubicacion
                        }
                        else
                        {
                            #region journal
                            // When oM3procesos is null (no pending sales), the transaction is
                            // rolled back and the connection closed.
                            if (oM3procesos != null)
                            {

                                // Reached when ERROR is 0 or absent. An absent ERROR node throws
                                // on InnerText and control goes to the catch, which rolls back.
                                if (xResult.DocumentElement.SelectSingleNode("ERROR").InnerText.Trim().Equals("0"))
                                {

                                    xResult = oRNFacturaElectronica.RecalculoProcesoAgrupado(ref oM3procesos);

                                    // Code 12 from the recalculation is accepted like 0, and
                                    // validation proceeds.
                                    if (xResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0" && xResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "12")
                                    {
                                        oDBCommand.Transaction.Rollback();
                                        oGSQL.closeConnection();
                                        continue; //este continue, que regrese a la lista de ubicaciones y vuelva a tomar la siguiente ubicacion
                                    }
                                    // Arithmetic mismatches do not change the returned code. Only
                                    // an exception inside validarProcesoCFDI gives a non-zero
                                    // ERROR, so mismatches appear only in xValidacion.
                                    xResult = validarProcesoCFDI(oM3procesos,ref xValidacion);

                                    // The file is saved before the validation result is checked,
                                    // so it is written even when validation threw partway through.
                                    string sPathvalidacion = oRNFacturaElectronica.guardarArchivoValidacion(oProcesosEA, xValidacion, ubicacion);

                                    if (xResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                                    {
                                        oDBCommand.Transaction.Rollback();
                                        oGSQL.closeConnection();
                                        continue; //este continue, que regrese a la lista de ubicaciones y vuelva a tomar la siguiente ubicacion
                                    }
                                    else
                                    {
                                        xResult = new XmlDocument();
                                        xResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><PATHFILE>" + sPathvalidacion + "</PATHFILE></RESPUESTA>");
                                        // Commit happens only after recalculation, validation and
                                        // file saving all succeeded for this location.
                                        oDBCommand.Transaction.Commit();
                                        oGSQL.closeConnection();
                                    }
                                }
                            }
                            else
                            {
                                oDBCommand.Transaction.Rollback();
                                oGSQL.closeConnection();
                            }
                            #endregion
                        }

                    }
                }

            }
            catch (Exception e)
            {
                // An exception here rolls back any open transaction and closes the connection for
                // the current location.
                try
                {
                    // Checking Connection skips a transaction already committed or rolled back,
                    // since SqlTransaction.Connection is null after either.
                    if (oDBCommand != null && oDBCommand.Transaction != null && oDBCommand.Transaction.Connection != null)
                    {
                        oDBCommand.Transaction.Rollback();
                        oGSQL.closeConnection();
                    }
                }
                catch (Exception)
                {
                }
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>20003</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>"); 
            }
       
            return xResult;

        }

        public XmlDocument validarProcesoCFDI(M3Procesos oM3Procesos, ref XmlDocument xValidacion)
        {
            XmlDocument xReturn;
            FacturaEMX oFacturaEMX = new FacturaEMX(gsIdkatios);
            int iDecimales = 2;
            // 4 / 10^2 = 0.04, the tolerance used by all three validation levels.
            double iRedondeo = 4 / (Math.Pow(10, iDecimales));
            // These totals are computed outside the try, so exceptions from them propagate to the
            // caller instead of becoming error 9999.
            double dToPayAcc = oFacturaEMX.GetSumaSubTotales(oM3Procesos);
            double dDto = oFacturaEMX.GetDto(oM3Procesos);
            double dVImps = oFacturaEMX.GetTotalImpuestos(oM3Procesos);

            try
            {
                //Obteniendo la suma de los valores del subTotal de cada producto
 
                XmlNode xNodeProceso = xValidacion.SelectSingleNode("Validacion").AppendChild(xValidacion.CreateElement("M3Proceso"));
                validarProductosCFDI(oM3Procesos, oFacturaEMX, ref xValidacion, ref xNodeProceso);
                // Check 1 compares Valor against the sum of product subtotals. For example, Valor
                // 100.00 against a sum of 99.95 gives Diferencia 0.05, which exceeds 0.04 and adds
                // a SumaImportes node.
                double dDiferencia = oM3Procesos.Valor - dToPayAcc;

                if (Math.Abs(dDiferencia) > iRedondeo)
                {
                    XmlNode xNodeBadTotal = xNodeProceso.AppendChild(xValidacion.CreateElement("SumaImportes"));
                    XmlAttribute xAttributeSUMTotales = xValidacion.CreateAttribute("TotalSumaImportes");
                    // double.ToString uses the current culture, so the decimal separator in these
                    // attributes depends on the server's settings.
                    xAttributeSUMTotales.InnerText = dToPayAcc.ToString();
                    xNodeBadTotal.Attributes.Append(xAttributeSUMTotales);
                    xAttributeSUMTotales = xValidacion.CreateAttribute("Diferencia");
                    xAttributeSUMTotales.InnerText = dDiferencia.ToString();
                    xNodeBadTotal.Attributes.Append(xAttributeSUMTotales);
                }

                // Check 2 expects ValorNeto = Valor + taxes − discounts. With 100 + 16 − 5 = 111,
                // a ValorNeto of 111.03 passes and 111.05 is reported.
                dDiferencia = oM3Procesos.ValorNeto - (oM3Procesos.Valor + dVImps - dDto);
                if (Math.Abs(dDiferencia) > iRedondeo)
                {
                    XmlNode xNodeBadTotal = xNodeProceso.AppendChild(xValidacion.CreateElement("DiferenciaConTotal"));
                    XmlAttribute xAttributeSUMTotales = xValidacion.CreateAttribute("Diferencia");
                    xAttributeSUMTotales.InnerText = dDiferencia.ToString();
                    xNodeBadTotal.Attributes.Append(xAttributeSUMTotales);
                }

                //Atributos que van en el padre del grupo
                XmlAttribute xAttribute = xValidacion.CreateAttribute("IdM3");
                xAttribute.InnerText = oM3Procesos.IdM3.ToString();
                xNodeProceso.Attributes.Append(xAttribute);

                xAttribute = xValidacion.CreateAttribute("Total");
                xAttribute.InnerText = oM3Procesos.ValorNeto.ToString();
                xNodeProceso.Attributes.Append(xAttribute);

                xAttribute = xValidacion.CreateAttribute("SubTotal");
                xAttribute.InnerText = oM3Procesos.Valor.ToString();
                xNodeProceso.Attributes.Append(xAttribute);

                xAttribute = xValidacion.CreateAttribute("TotalImpuestos");
                xAttribute.InnerText = dVImps.ToString();
                xNodeProceso.Attributes.Append(xAttribute);

                xAttribute = xValidacion.CreateAttribute("TotalDescuentos");
                xAttribute.InnerText = dDto.ToString();
                xNodeProceso.Attributes.Append(xAttribute);

                xReturn = new XmlDocument();
                xReturn.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            }
            catch (Exception e)
            {
                xReturn = new XmlDocument();
                xReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR validando proceso--" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xReturn;
        }
        
        /// <summary>
        /// Adds a Producto node for each M3ENC item, which stays empty unless a check fails. That
        /// node is passed to validarImpuestosCFDI, so tax mismatches nest under their product.
        /// </summary>
        public void validarProductosCFDI(M3Procesos oM3Procesos, FacturaEMX facturaEMX, ref XmlDocument xValidacion, ref XmlNode xNodeProceso)
        {
            int iDecimales = 2;
            double iRedondeo = 4 / (Math.Pow(10, iDecimales));
            
            foreach (M3PEncItems oReferencia in oM3Procesos.M3ENC)
            {

                double dValorUnitarioPrd = facturaEMX.getValorUnitarioPrd(oReferencia);
                // Each item needs CANTIDAD, SUBTOTAL and PRECIOTOTAL entries in invariant format,
                // with a dot as the decimal separator. A missing entry makes Find return null.
                // Reading Valor then throws, and validarProcesoCFDI turns that into error 9999.
                double dCantidadPrd = double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor, System.Globalization.CultureInfo.InvariantCulture);
                double dSubTotalPrd = double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor, System.Globalization.CultureInfo.InvariantCulture);
                double dTotalPrd = double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL").Valor, System.Globalization.CultureInfo.InvariantCulture);


                // For example, unit price 12.50 × 3 = 37.50 against a SUBTOTAL of 37.45 gives
                // 0.05, which is beyond the tolerance.
                double dDiferencia = dValorUnitarioPrd * dCantidadPrd - dSubTotalPrd;

                //validando cantidad por precio = subTotal
                XmlNode xNodeReferencia = xNodeProceso.AppendChild(xValidacion.CreateElement("Producto"));
                double dTotalImpuestos = validarImpuestosCFDI(oReferencia, ref xValidacion, ref xNodeReferencia); 
                double dDto = facturaEMX.GetDtoPrd(oReferencia);

                if (Math.Abs(dDiferencia) > iRedondeo)
                {
                    // Id and IdProducto go on Producto only when the quantity check fails. A
                    // product failing only the total check carries them on its
                    // DiferenciaConTotalPrd child instead.
                    XmlAttribute xAttribute = xValidacion.CreateAttribute("Id");
                    xAttribute.InnerText = oReferencia.ID.ToString();
                    xNodeReferencia.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("IdProducto");
                    xAttribute.InnerText = oReferencia.IdProducto;
                    xNodeReferencia.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("ValorUnitario");
                    xAttribute.InnerText = dValorUnitarioPrd.ToString();
                    xNodeReferencia.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Cantidad");
                    xAttribute.InnerText = dCantidadPrd.ToString();
                    xNodeReferencia.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Diferencia");
                    xAttribute.InnerText = dDiferencia.ToString();
                    xNodeReferencia.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Importe");
                    xAttribute.InnerText = dSubTotalPrd.ToString();
                    xNodeReferencia.Attributes.Append(xAttribute);
                }

                // Expects PRECIOTOTAL = SUBTOTAL − discount + taxes. For example, 100 − 10 + 14.40
                // = 104.40, so a PRECIOTOTAL of 104.40 passes.
                dDiferencia = dTotalPrd - (dSubTotalPrd - dDto + dTotalImpuestos);

                //validando referencia total
                if (Math.Abs(dDiferencia) > iRedondeo)
                {

                    XmlNode xNodeDetalle = xNodeReferencia.AppendChild(xValidacion.CreateElement("DiferenciaConTotalPrd"));
                    XmlAttribute xAttribute = xValidacion.CreateAttribute("Id");
                    xAttribute.InnerText = oReferencia.ID.ToString();
                    xNodeDetalle.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("IdProducto");
                    xAttribute.InnerText = oReferencia.IdProducto;
                    xNodeDetalle.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Total");
                    xAttribute.InnerText = dTotalPrd.ToString();
                    xNodeDetalle.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("SubTotal");
                    xAttribute.InnerText = dSubTotalPrd.ToString();
                    xNodeDetalle.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Descuentos");
                    xAttribute.InnerText = dDto.ToString();
                    xNodeDetalle.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Impuestos");
                    xAttribute.InnerText = dTotalImpuestos.ToString();
                    xNodeDetalle.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Diferencia");
                    xAttribute.InnerText = dDiferencia.ToString();
                    xNodeDetalle.Attributes.Append(xAttribute);
                }
            }
        }

        /// <summary>
        /// Returns the sum of every tax's reported Valor, including taxes that fail the check. It
        /// appends an Impuestos node under the product for each failing tax.
        /// </summary>
        public double validarImpuestosCFDI(M3PEncItems oReferencia, ref XmlDocument xValidacion, ref XmlNode xNodeProducto)
        {
            XmlNode xNodeImpuesto;
            XmlAttribute xAttribute;
            double dDiferencia;
            double dAcumuladoImpuestos = 0;

            int iDecimales = 2;
            double iRedondeo = 4 / (Math.Pow(10, iDecimales));

            foreach (M3PImpuesto oImpuesto in oReferencia.M3PImpuestos)
            {
                // Porcentaje acts as a fraction. For example, Base 100 with Porcentaje 0.16
                // expects Valor 16, so a Valor of 16.05 exceeds 0.04 and is reported.
                dDiferencia = oImpuesto.Valor - oImpuesto.Porcentaje * oImpuesto.Base;
                dAcumuladoImpuestos += oImpuesto.Valor;
                if (Math.Abs(dDiferencia) > iRedondeo)
                {
                    xNodeImpuesto = xNodeProducto.AppendChild(xValidacion.CreateElement("Impuestos"));

                    xAttribute = xValidacion.CreateAttribute("CodImpuesto");
                    xAttribute.InnerText = oImpuesto.CodImpuesto;
                    xNodeImpuesto.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Valor");
                    xAttribute.InnerText = oImpuesto.Valor.ToString();
                    xNodeImpuesto.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Porcentaje");
                    xAttribute.InnerText = oImpuesto.Porcentaje.ToString();
                    xNodeImpuesto.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Base");
                    xAttribute.InnerText = oImpuesto.Base.ToString();
                    xNodeImpuesto.Attributes.Append(xAttribute);

                    xAttribute = xValidacion.CreateAttribute("Diferencia");
                    xAttribute.InnerText = dDiferencia.ToString();
                    xNodeImpuesto.Attributes.Append(xAttribute);
                }
            }

            return dAcumuladoImpuestos;
        }

            


    }
}
