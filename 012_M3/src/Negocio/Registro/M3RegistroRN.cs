/*
 * Registers an M3 process and its header items through the RNM3 layer, and builds header items for
 * a direct registration from configured additional attributes. Registro saves the process, then
 * saves each header together with its detail items, processing detail, coupons and taxes. It stops
 * at the first step whose response ERROR node is not "0" or whose lError is nonzero, and returns
 * that response. The steps share the caller's SqlCommand and GSQL objects and report success as a
 * RESPUESTA XML document with ERROR 0. CrearRegistroDirecto and its helpers resolve each attribute
 * value as a literal, a single XPath read, or arithmetic over summed XPath node sets of the
 * serialized process.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using System.Collections.Generic;
using System.Linq;
using M3.Models.Registro;
using WE8Persistencia;
using ServGenerales.Models.BPM;
using M3.Models.Procesamiento;
using M3.Negocio.Acciones.Cupones;

namespace M3.Negocio.Registro
{
    public class M3RegistroRN
    {
        /// <summary>
        /// Journal ID copied into built headers and coupon objects; it stays null when the
        /// single-argument constructor is used.
        /// </summary>
        private readonly string gsIdDiario;
        /// <summary>
        /// Balance transactions handed to cargarInfoADetalle for every detail item; null with the
        /// single-argument constructor.
        /// </summary>
        private readonly List<M3TrxSaldos> olM3TrxSaldos;
        private readonly RNM3 goRNM3;
        /// <summary>
        /// Passed only to M3CuponesRN when coupons are generated.
        /// </summary>
        private readonly string gsIdLorrinix;

        public M3RegistroRN(string sIDDiario, List<M3TrxSaldos> iolM3TrxSaldos, RNM3 ioRnM3, string idLorrinix)
        {
            this.gsIdLorrinix = idLorrinix;
            this.gsIdDiario = sIDDiario;
            this.olM3TrxSaldos = iolM3TrxSaldos;
            this.goRNM3 = ioRnM3;
        }
        /// <summary>
        /// Sets only the RNM3 dependency, which is enough for GetM3Proceso, the difference helpers
        /// and the attribute resolvers, but leaves the journal and the other ID null.
        /// </summary>
        public M3RegistroRN(RNM3 ioRnM3)
        {
            this.goRNM3 = ioRnM3;
            this.olM3TrxSaldos = null;
        }

        /// <summary>
        /// Returns the response of the last step run; lError and sError carry database errors, and
        /// dIdEncabezado is advanced once per header that completes all its steps.
        /// </summary>
        public XmlDocument Registro(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL, ref double dIdEncabezado)
        {
            XmlDocument oResultado;
            M3_ProcEncItems oProcEnc;
            double dIdDetalle = 0;
            double dIdEnc = 0;
            List<M3_ProcDetalle> oListDetalle = new List<M3_ProcDetalle>();
            M3CuponesRN oCuponRn;

            // Read before M3_AddM3Proceso runs, so the comparison state given to
            // cargarInfoADetalle is what was stored before this registration; it is null when the
            // lookup answers with an ERROR node.
            M3Procesos oM3ProcesoAnt = this.GetM3Proceso(oM3Procesos);
            try
            {
                oResultado = this.goRNM3.M3_AddM3Proceso(ref oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);
                // If saving the process fails, the header loop is skipped and that failing
                // response is returned below.
                if (oResultado.SelectSingleNode("/RESPUESTA/ERROR") != null && oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0)
                {
                    //Encabezado
                    oProcEnc = new M3_ProcEncItems();

                    // Max throws on an empty sequence, so new IDs start from zero only when there
                    // are no headers.
                    if (oM3Procesos.M3ENC.Count > 0)
                        dIdEnc = oM3Procesos.M3ENC.Max(x => x.ID);

                    foreach (M3PEncItems oM3EncItems in oM3Procesos.M3ENC)
                    {
                        // Headers without an ID are numbered after the current maximum: with IDs
                        // 5, 0, 0 the maximum is 5 and the zeros become 6 and 7; if all are 0 they
                        // become 1, 2, 3.
                        if (oM3EncItems.ID == 0)
                        {
                            dIdEnc++;
                            oM3EncItems.ID = dIdEnc;
                        }

                        oResultado = this.goRNM3.M3_AddM3ProcesoEncItems(oM3Procesos, oM3EncItems, oCmdEjecutar, ref lError, ref sError, loSQL);
                        if (oResultado.SelectSingleNode("/RESPUESTA/ERROR") != null && oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0)
                        {
                            {
                                if (oResultado.SelectSingleNode("/RESPUESTA/ERROR") != null && oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                                {
                                    // The detail list and its counter restart for every header, so
                                    // detail numbering begins at 1 per header.
                                    oListDetalle = new List<M3_ProcDetalle>();
                                    dIdDetalle = 1;
                                    bool bAccion = true;
                                    // A detail named ADC_APLINVENTARIO with value "0" turns
                                    // bAccion off for all details of this header; without that
                                    // detail, or with any other value, it stays true.
                                    M3PDetalleItems oDetalle = oM3EncItems.DetalleItems.Find(x => x.NombreConcepto == "ADC_APLINVENTARIO");
                                    if (oDetalle != null && oDetalle.Valor.Equals("0"))
                                        bAccion = false;

                                    foreach (M3PDetalleItems oM3DetalleItems in oM3EncItems.DetalleItems)
                                    {
                                        oResultado = this.goRNM3.M3_AddProcesoDetalleItems(oM3Procesos, oM3EncItems, oM3DetalleItems, oCmdEjecutar, ref lError, ref sError, loSQL);
                                        if (oResultado.SelectSingleNode("/RESPUESTA/ERROR") != null && oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0)
                                        {
                                            //Detalle Procesamiento
                                            oResultado = this.goRNM3.cargarInfoADetalle(oM3DetalleItems, oM3EncItems, oM3ProcesoAnt, this.olM3TrxSaldos, ref oListDetalle, ref dIdDetalle, "REG", false, oM3Procesos,bAccion);
                                            oProcEnc.Detalles = oListDetalle;
                                            if (oResultado.SelectSingleNode("/RESPUESTA/ERROR") != null && oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                                            {
                                                // A success from cargarInfoADetalle is normalized to
                                                // a plain ERROR 0 response before the next detail.
                                                oResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                                            }
                                            else
                                            {
                                                oResultado.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>ERROR AL ADICIONAR DETALLE DE PROCESAMIENTO.</DESCRIPCION></RESPUESTA>");
                                                return oResultado;
                                            }
                                        }
                                        else
                                            return oResultado;
                                    }
                                }
                                else
                                {
                                    oResultado.LoadXml("<RESPUESTA><ERROR>1002</ERROR><DESCRIPCION>ERROR AL ADICIONAR ENCABEZADO DE PROCESAMIENTO.</DESCRIPCION></RESPUESTA>");
                                    return oResultado;
                                }

                                //Cupones insertados
                                foreach (M3PDetalleCupon oM3DetalleCupon in oM3EncItems.M3DetCupones)
                                {
                                    // A new coupon business object is built per coupon, carrying
                                    // the journal ID, the other stored ID and the shared RNM3
                                    // instance.
                                    oCuponRn = new M3CuponesRN(gsIdDiario, this.gsIdLorrinix, goRNM3);
                                    oResultado = oCuponRn.m3_generate_cupon(oM3Procesos, oM3DetalleCupon, oCmdEjecutar, ref lError, ref sError, loSQL);
                                    if (oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0" || lError != 0)
                                        return oResultado;
                                }

                                //Verificar Impuestos
                                if (oM3EncItems.M3PImpuestos.Count > 0)
                                {
                                    foreach (M3PImpuesto oImpuesto in oM3EncItems.M3PImpuestos)
                                    {
                                        // Taxes with a positive base go to M3AU_PImpuestos; a zero
                                        // or negative base is passed to VerificarImpuestos
                                        // instead.
                                        if (oImpuesto.Base > 0)
                                        {
                                            oResultado = this.goRNM3.M3AU_PImpuestos(oM3Procesos, oM3EncItems, oImpuesto, oCmdEjecutar, ref lError, ref sError, loSQL);
                                            if (!(oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0))
                                                return oResultado;
                                        }
                                        else
                                        {
                                            oResultado = this.goRNM3.VerificarImpuestos(oM3Procesos, oM3EncItems, oCmdEjecutar, ref lError, ref sError, loSQL, oImpuesto);
                                            if (!(oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0))
                                                return oResultado;
                                        }

                                    }
                                }
                                else
                                {
                                    // A header with no taxes still gets VerificarImpuestos, called
                                    // with a null tax.
                                    oResultado = this.goRNM3.VerificarImpuestos(oM3Procesos, oM3EncItems, oCmdEjecutar, ref lError, ref sError, loSQL, null);
                                    if (!(oResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && lError == 0))
                                        return oResultado;
                                }
                            }

                            //Aumentar Id Encabezado
                            dIdEncabezado++;
                        }
                        else
                            return oResultado;
                    }
                }

                return oResultado;
            }
            catch
            {
                // Any exception thrown by a step ends registration with code 9999; the earlier
                // responses and the partial work are not reported.
                oResultado = new XmlDocument();

                oResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN VENDER</DESCRIPCION></RESPUESTA>");
                return oResultado;
            }
        }

        /// <summary>
        /// Builds a fixed detail line from the change in one numeric property between the stored
        /// and current process. For example, with a stored value of 100 and a current one of 80 the
        /// difference is -20, giving Accion "-", Credito "-20", Debito "0" and a concept of "FIJO_"
        /// plus the upper-cased property name.
        /// </summary>
        public M3_ProcDetalle M3_ProcDetalle(M3Procesos oM3Procesos, M3Procesos oM3ProcesoAnt, double dIdDetalle, string sProperty)
        {
            M3_ProcDetalle oProcDet = new M3_ProcDetalle();
            double dValor;

            // The property is found by name through reflection and unboxed to double, so it must
            // exist and be of type double on M3Procesos, or an exception escapes to the caller.
            if (oM3ProcesoAnt != null)
                dValor = this.Diferencia((double)oM3ProcesoAnt.GetType().GetProperty(sProperty).GetValue(oM3ProcesoAnt, null), (double)oM3Procesos.GetType().GetProperty(sProperty).GetValue(oM3Procesos, null));
            else
                dValor = this.Diferencia(0, (double)oM3Procesos.GetType().GetProperty(sProperty).GetValue(oM3Procesos, null));

            oProcDet.Valor = dValor.ToString();
            // A zero difference takes the "-" branch, with Credito "0"; credits keep their
            // negative sign in the string.
            if (dValor > 0)
            {
                oProcDet.Accion = "+";
                oProcDet.Debito = dValor.ToString();
                oProcDet.Credito = "0";
            }
            else
            {
                oProcDet.Accion = "-";
                oProcDet.Credito = dValor.ToString();
                oProcDet.Debito = "0";
            }
            oProcDet.NombreConcepto = "FIJO_"+sProperty.ToUpper();
            oProcDet.IdDetalle = dIdDetalle;
            oProcDet.Memo = "";
            return oProcDet;
        }

        /// <summary>
        /// Current minus previous, so growth is positive.
        /// </summary>
        public double Diferencia(double valorAnt, double valorAct)
        {
            return valorAct - valorAnt;
        }
        /// <summary>
        /// Replaces the caller's header object through the ref parameter and fills it from the
        /// journal, the header name and product, and the process IDs; dIdEncabezado is read but not
        /// advanced here.
        /// </summary>
        public XmlDocument addEncabezadoProcesamiento(ref M3_ProcEncItems oProcEnc, ref double dIdEncabezado, M3PEncItems oM3EncItems, M3Procesos oM3Procesos)
        {
            XmlDocument oResultado = new XmlDocument();
            try
            {
                oProcEnc = new M3_ProcEncItems();
                oProcEnc.IdEncabezado = dIdEncabezado;
                oProcEnc.IdDiario = this.gsIdDiario;
                oProcEnc.Referencia = oM3EncItems.Nombre;
                oProcEnc.IdEntidad = oM3EncItems.IdProducto;
                oProcEnc.IdM3 = oM3Procesos.IdM3;
                oProcEnc.IdProceso = oM3Procesos.TMIdProceso;

                oResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
            }
            catch
            {
                oResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN addEncabezadoProcesamiento</DESCRIPCION></RESPUESTA>");
            }
            return oResultado;
        }

        /// <summary>
        /// Looks up the stored process by IdM3 and TMIdProceso. A response without an ERROR node is
        /// treated as the process document and parsed; any response with one yields null.
        /// </summary>
        public M3Procesos GetM3Proceso(M3Procesos oM3Procesos)
        {
            XmlDocument oResultado;
            M3Procesos oM3ProcesoAnt = new M3Procesos();
         
            oResultado = this.goRNM3.GetProcesoM3ByIdM3(oM3Procesos.IdM3, oM3Procesos.TMIdProceso,false);
            if (oResultado.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                oM3ProcesoAnt = oM3ProcesoAnt.cargarDesdeXML(oResultado);
                return oM3ProcesoAnt;
            }

            return null;
        }

        public bool CrearRegistroDirecto(List<AdicAccionesProc> oAdicionales, M3Procesos oM3Procesos)
        {
            try
            {
                XmlDocument xProcesos = oM3Procesos.serializar(oM3Procesos);
                M3PEncItems oEnc = new M3PEncItems();
                oEnc.IdProducto = this.GetValorAdicionales(oAdicionales, "REGIdProducto", xProcesos);
                oEnc.Lote = this.GetValorAdicionales(oAdicionales, "REGLote", xProcesos);
                // A missing REGID attribute resolves to "0" and parses to 0, which Registro later
                // renumbers; a non-numeric value throws and makes the method return false.
                oEnc.ID = double.Parse(this.GetValorAdicionales(oAdicionales, "REGID", xProcesos));
                oEnc.Nombre = this.GetValorAdicionales(oAdicionales, "REGNombre", xProcesos);
                oEnc.DetalleItems = this.CrearDetalleRegistro(oAdicionales, xProcesos);

                // Added only after every value resolved, so a failure leaves M3ENC unchanged.
                oM3Procesos.M3ENC.Add(oEnc);

                return true;
            }
            catch
            {
                return false;
            }
        }

        public List<M3PDetalleItems> CrearDetalleRegistro(List<AdicAccionesProc> oAdicionales, XmlDocument xProcesos)
        {
            List<M3PDetalleItems> oM3PDetalle = new List<M3PDetalleItems>();
            M3PDetalleItems oItems;

            foreach (AdicAccionesProc oAdicional in oAdicionales.FindAll(x => x.Atributo.StartsWith("@DET_")))
            {
                oItems = new M3PDetalleItems();
                // The concept is the segment after the first underscore: "@DET_CANTIDAD" gives
                // "CANTIDAD", while "@DET_A_B" gives only "A".
                oItems.NombreConcepto = oAdicional.Atributo.Split('_')[1];
                // Looked up again by name, so when two attributes share a name both items receive
                // the first one's value.
                oItems.Valor = this.GetValorAdicionales(oAdicionales, oAdicional.Atributo, xProcesos);

                oM3PDetalle.Add(oItems);
            }

            return oM3PDetalle;
        }

        /// <summary>
        /// Resolves the first attribute with the given name by its Estructura: XML_M3 reads one
        /// XPath, OP_XML_M3 evaluates arithmetic, and anything else returns Valor as a literal. A
        /// missing attribute or any exception gives "0".
        /// </summary>
        public string GetValorAdicionales(List<AdicAccionesProc> oAdicionales, string sNombreAtr, XmlDocument xProceso)
        {
            string sValor;

            AdicAccionesProc oAdicAccProc;
            try
            {
                sValor = "0";

                oAdicAccProc = oAdicionales.Find(x => x.Atributo == sNombreAtr);
                if (oAdicAccProc != null)
                {
                    switch (oAdicAccProc.Estructura)
                    {
                        case "XML_M3"://Xpath
                            // Uses the node's Value, so the XPath must select an attribute or text
                            // node; if nothing matches, the resulting exception is caught and "0"
                            // is returned.
                            sValor = xProceso.SelectSingleNode(oAdicAccProc.Valor).Value;
                            break;
                        case "OP_XML_M3":
                            sValor = this.getValorAdicionalesFuncionArit(oAdicAccProc.Valor, xProceso);
                            break;
                        default:
                            sValor = oAdicAccProc.Valor;
                            break;
                    }

                    return sValor;
                }

                return "0";
            }
            catch
            {
                return "0";
            }
        }
        /* Se hacen operaciones aritmeticas programaticamente con la siguiente sintaxis en BD:
         * op_xml@[+ //M3/TrxRef/@IDTRX //M3/@EsReversion], donde la expresion se separa:
           *  @[+ : es la operacion aritmetica, suma en el ejemplo
         *  //M3/TrxRef/@IDTRX:  xpath que trae el nodo
         *  //M3/@EsReversion] xpath que trae el nodo (son varios lo que se suman) 
            */
        public string getValorAdicionalesFuncionArit(string expresion, XmlDocument xProceso)
        {
            // Expression format: the first token carries the operator as its last character,
            // then one or more XPaths separated by single spaces. For example, "@[+ //A //B" gives
            // the operator '+', and the result is sum(//A) + sum(//B). An XPath containing a space
            // would split into separate tokens.
            string[] expSplit = expresion.Split(' ');
            // Only the last character of the first token is taken as the operator; the rest of
            // that token is ignored.
            char sOperadorArit = expSplit[0][expSplit[0].Length - 1];
            // The first XPath seeds the result, so an expression with one XPath returns its sum
            // unchanged; with no XPath token the index fails and GetValorAdicionales returns "0".
            double dValorOpAri = this.getValorAdicionalesNodeList(expSplit[1], xProceso);

            // Operands are applied left to right with the same operator: "@[- //A //B //C" gives
            // sum(//A) - sum(//B) - sum(//C).
            for (int i = 2; i < expSplit.Length; i++)
            {
                switch (sOperadorArit)
                {
                    case '+':
                        dValorOpAri += this.getValorAdicionalesNodeList(expSplit[i], xProceso);
                        break;
                    case '-':
                        dValorOpAri -= this.getValorAdicionalesNodeList(expSplit[i], xProceso);
                        break;
                    case '*':
                        dValorOpAri *= this.getValorAdicionalesNodeList(expSplit[i], xProceso);
                        break;
                    case '/':
                        // Double division does not throw, so a zero divisor yields infinity or NaN
                        // as text.
                        dValorOpAri /= this.getValorAdicionalesNodeList(expSplit[i], xProceso);
                        break;
                    // An unrecognized operator leaves the first XPath's sum as the result.
                    default:
                        break;
                }

            }
            // Formatted with the current culture, as double.Parse reads the node values.
            return dValorOpAri.ToString();
        }

        /// <summary>
        /// Sums every node the XPath selects; no match gives 0.
        /// </summary>
        public double getValorAdicionalesNodeList(string expresion, XmlDocument xProceso)
        {
            double dTotalNodeListValor = 0;
            XmlNodeList nl = xProceso.SelectNodes(expresion);
            foreach (XmlNode xn in nl)
            {
                // Each selected node must be an attribute or text node holding a number; an
                // element's Value is null, and null or non-numeric text makes the parse throw.
                dTotalNodeListValor += double.Parse(xn.Value);
            }
            return dTotalNodeListValor;
        }
    }
}
