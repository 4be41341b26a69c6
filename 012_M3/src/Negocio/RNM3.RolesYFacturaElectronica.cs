/*
 * Updates M3 process rows, assigns a role to a person, rewrites a process's in-memory payment
 * method from another M3, and resolves journal (diario) transactions and FE file paths. Most
 * methods run their SQL on a SqlCommand and GSQL that the caller passes in. getIdDiarioTrx,
 * limpiarPrdsTrxs and AumentarCtivoM3 instead open their own GSQL on gsConexion and close it after
 * the call. Results come back as RESPUESTA XML, where ERROR 0 means success, or as a JObject, or
 * as a bool with ref error values. getPathFEFromDiario chains validarDiarioFEPadreHijas,
 * GetIdM3ByIdDiario or getProcesoAgrupadoByDiarioIndividual, and armarPathArchivoFilesFE to build
 * the ZIP, PDF and XML paths.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Xml;
using System.Data;
using Newtonsoft.Json.Linq;
using System.Configuration;
using Personas.Negocio;
using System.Diagnostics;



using Newtonsoft.Json;
using M3.Models.Procesamiento;
using M3.Models.Registro;
using ServGenerales.Models.BPM;

using M3.Negocio.ConectCouch;
using M3.Negocio.Notificaciones;

namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Sets one column of the M3Procesos row matched by gsIdkatios, sIdM3 and sIdProceso to
        /// valorColumna, using the caller's command. It returns true only when GSQL leaves lError
        /// at 0. An exception yields false, and lError and sError then hold only what GSQL set
        /// before it.
        /// </summary>
        public bool ActualizarColumnaM3Procesos(string sIdM3, string sIdProceso, string columnaProceso, string valorColumna, ref long lError, ref string sError, WE8Persistencia.GSQL loSQL, SqlCommand oCmdEjecutar, bool aplIdSeguimiento = true)
        {
            bool retorno = false;
            try
            {
                // QuoteIdentifier wraps the column name in brackets and doubles any ']', so
                // "Estado" becomes "[Estado]". Values pass through EscaparValorSql and are placed
                // inside quoted literals.
                string sSQL = "update M3Procesos set " + new SqlCommandBuilder().QuoteIdentifier(columnaProceso) + "='" + EscaparValorSql(valorColumna) + "' where idkatios ='" + EscaparValorSql(gsIdkatios) + "' and idm3 ='" + EscaparValorSql(sIdM3) + "' and tmidproceso ='" + EscaparValorSql(sIdProceso) + "'";
                loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    retorno = true;
                }
                else
                {
                    retorno = false;
                }
            }
            catch (Exception ex)
            {
                // The exception is swallowed, so the caller sees only the false result and cannot
                // read the exception message.
                retorno = false;
            }

            return retorno;
        }

        /// <summary>
        /// Calls insertCrearRolPersona. When its ERROR is "0", it appends one CAMBIARROL header
        /// item with a single ACT detail to olM3PEncItems and advances iIDEncabezado. For example,
        /// iIDEncabezado 3 gives the item header id 3 and comes back as 4. On any other ERROR the
        /// list and the counter are left as they were, and the XML is returned unchanged.
        /// </summary>
        public XmlDocument crearRolPersona(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, ref List<M3_ProcEncItems> olM3PEncItems, ref double iIDEncabezado, string sIdDiario, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            XmlDocument oXRespuesta = new XmlDocument();
            M3_ProcEncItems oM3EncItem = new M3_ProcEncItems();
            double iIDItem = 1;
            long lError = 0;
            string sError = "";

            Trace.we7Trace.GetInstance.escribir(2, "crearRolPersona", "ENTRO");

            oXRespuesta = insertCrearRolPersona(oM3Procesos, oAdicionales, oCmdEjecutar, loSQL);

            // Every branch of insertCrearRolPersona loads a RESPUESTA with an ERROR element, so
            // this lookup finds a node unless that call throws.
            if (oXRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                oM3EncItem.IdEncabezado = iIDEncabezado;
                oM3EncItem.IdDiario = sIdDiario;
                oM3EncItem.Referencia = "CAMBIARROL";
                // The entity key is TDoc and NDoc joined by a hyphen, so TDoc "CC" and NDoc "123"
                // give "CC-123".
                oM3EncItem.IdEntidad = oM3Procesos.TDoc + "-" + oM3Procesos.NDoc;
                oM3EncItem.IdM3 = oM3Procesos.IdM3;
                oM3EncItem.IdProceso = oM3Procesos.TMIdProceso;

                M3_ProcDetalle oM3PDetalle = new M3_ProcDetalle();
                oM3PDetalle.Valor = "-1";
                oM3PDetalle.NombreConcepto = "CAMBIARROL";
                oM3PDetalle.IdDetalle = iIDItem;
                oM3PDetalle.Memo = "";
                oM3PDetalle.Debito = "";
                oM3PDetalle.Credito = "";
                oM3PDetalle.Accion = "ACT";

                iIDItem = iIDItem + 1;
                oM3EncItem.Detalles.Add(oM3PDetalle);

                olM3PEncItems.Add(oM3EncItem);

                iIDEncabezado = iIDEncabezado + 1;
            }

            return oXRespuesta;
        }

        /// <summary>
        /// Requires a NEW_ROLE entry in oAdicionales and returns 7006 without it. If PerXTipo
        /// already has any row for this TDoc and NDoc, it returns 7007 whatever role that row
        /// holds. Otherwise it inserts the role, then the optional NEW_ROLE_ADIC values. When every
        /// insert succeeds, it reloads the persons through CouchPRDV2.
        /// </summary>
        public XmlDocument insertCrearRolPersona(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            long lError = 0;
            string sError = "";
            string sSQL = "";
            XmlDocument oXRespuesta = new XmlDocument();

            // The command is shared with the caller, so parameters left from earlier use are
            // cleared before the text query runs.
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = System.Data.CommandType.Text;

            var oAdicRol = oAdicionales.Find(x => x.Atributo == "NEW_ROLE");
            if (oAdicRol != null)
            {
                var roleEntrada = oAdicRol.Valor;
                // FOR XML AUTO, TYPE returns matching rows as one XML value, and the code treats
                // an empty string as "no PerXTipo row for this person".
                sSQL = "SELECT NDOC FROM PerXTipo WITH(NOLOCK) WHERE IdLorrinix = '" + EscaparValorSql(gsIdkatios) + "' AND NDOC ='" + EscaparValorSql(oM3Procesos.NDoc) + "' AND TDOC ='" + EscaparValorSql(oM3Procesos.TDoc) + "' for xml auto, TYPE";
                string sRespQuery = loSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ref lError, ref sError);

                //si no tiene el rol vamoooooosssss
                if (sRespQuery == "")
                {
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = System.Data.CommandType.Text;
                    // The VALUES list has no column names, so it fills PerXTipo positionally: the
                    // id, TDoc, NDoc, the role, then NULL for the next three columns.
                    sSQL = "INSERT INTO PerXTipo VALUES('" + EscaparValorSql(gsIdkatios) + "','" + EscaparValorSql(oM3Procesos.TDoc) + "','" + EscaparValorSql(oM3Procesos.NDoc) + "','" + EscaparValorSql(roleEntrada) + "',NULL,NULL,NULL)";
                    loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);

                    // NEW_ROLE_ADIC is applied only after the PerXTipo insert left lError at 0.
                    var adicionales = oAdicionales.Find(x => x.Atributo == "NEW_ROLE_ADIC");
                    if (lError == 0 && adicionales != null)
                    {
                        // Each comma-separated value becomes one numbered row, starting at 1. For
                        // example, "A,@FECHA,B" gives row 1 "A", row 2 today's date as yyyy-MM-dd,
                        // and row 3 "B". Split keeps empty entries, so "A,,B" stores an empty
                        // value at position 2.
                        String[] roleEntradaAdics = adicionales.Valor.Split(',');
                        int contLinRol = 1;
                        foreach (String lin in roleEntradaAdics)
                        {
                            oCmdEjecutar.Parameters.Clear();
                            oCmdEjecutar.CommandType = System.Data.CommandType.Text;

                            if (lin == "@FECHA")
                            {
                                sSQL = "INSERT INTO PerXTipoAdicionales VALUES('" + EscaparValorSql(gsIdkatios) + "','" + EscaparValorSql(oM3Procesos.TDoc) + "','" + EscaparValorSql(oM3Procesos.NDoc) + "','" + EscaparValorSql(roleEntrada) + "','" + contLinRol + "','" + DateTime.Today.ToString("yyyy-MM-dd") + "')";
                            }
                            else
                            {
                                sSQL = "INSERT INTO PerXTipoAdicionales VALUES('" + EscaparValorSql(gsIdkatios) + "','" + EscaparValorSql(oM3Procesos.TDoc) + "','" + EscaparValorSql(oM3Procesos.NDoc) + "','" + EscaparValorSql(roleEntrada) + "','" + contLinRol + "','" + EscaparValorSql(lin) + "')";
                            }
                            loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);
                            // The first failing insert stops the loop and leaves the counter where
                            // it was. The non-zero lError then drives the error response below,
                            // and rows inserted before the failure are not removed here.
                            if (lError != 0)
                                break;
                            contLinRol++;
                        }
                    }
                    // The OK response and the person reload are set only when every insert
                    // reports lError 0; otherwise the SQL error is returned.
                    if (lError == 0)
                    {
                        oXRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");

                        string urlCouch = ConfigurationManager.AppSettings["STRCOUCH"].ToString();
                        ConectCouch.CouchPRDV2 oCouch = new ConectCouch.CouchPRDV2(gsIdkatios, urlCouch);
                        // sError takes the result of CargarPersonas, but the OK response is
                        // already loaded, so that result does not change what is returned.
                        sError = oCouch.CargarPersonas(true, loSQL, oCmdEjecutar);
                    }
                    else
                    {
                        // SecurityElement.Escape turns characters such as < and & into entities,
                        // so the SQL message can sit inside the XML text.
                        oXRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + System.Security.SecurityElement.Escape(sError) + "</DESCRIPCION></RESPUESTA>");
                    }
                }
                else
                {
                    oXRespuesta.LoadXml("<RESPUESTA><ERROR>7007</ERROR><DESCRIPCION>EL USUARIO " + oM3Procesos.NDoc + " YA TIENE ROL</DESCRIPCION></RESPUESTA>");
                }
            }
            else
            {
                oXRespuesta.LoadXml("<RESPUESTA><ERROR>7006</ERROR><DESCRIPCION>CONFIGURAR NEW_ROLE EN ADICIONALES</DESCRIPCION></RESPUESTA>");
            }

            return oXRespuesta;
        }


        /// <summary>
        /// Works only when TIPO is "DINAMICA-IDM3" and BUSQUEDA names a dinamica. That dinamica's
        /// Valor is read as the source IdM3. The source's payment row, "IDTIPOPAGO-DESCRIPCION", is
        /// copied onto the ANTICIPOS entry of oM3Procesos.lM3PEncFP. Nothing is written to the
        /// database, so the change lives only in the passed object.
        /// </summary>
        public XmlDocument actualizarFormaPago(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            long lError = 0;
            string sError = "";
            string sSQL = "";
            XmlDocument oXRespuesta = new XmlDocument();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = System.Data.CommandType.Text;

            var tipoBusqCampo = oAdicionales.Find(x => x.Atributo == "TIPO");
            var valorABuscar = oAdicionales.Find(x => x.Atributo == "BUSQUEDA");
            if (tipoBusqCampo != null)
            {
                if (tipoBusqCampo.Valor.Equals("DINAMICA-IDM3"))
                {
                    // Only the first payment entry's dinamicas are searched, and the match on
                    // Nombre is exact and case-sensitive.
                    var dinBuscada = oM3Procesos.lM3PEncFP[0].M3PDinamByActividad.Find(x => x.Nombre.Equals(valorABuscar.Valor));
                    if (dinBuscada != null && !dinBuscada.Valor.Equals(""))
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "actualizarFormaPago", "IdM3 origen: " + dinBuscada.Valor);

                        // Sorting the concatenated text descending compares characters, not
                        // numbers, so "9-EFECTIVO" ranks above "10-CHEQUE" and TOP 1 picks type 9.
                        sSQL = "SELECT TOP 1 CONCAT(IDTIPOPAGO,'-',DESCRIPCION) as VALOR FROM M3PENCFP WITH(NOLOCK) WHERE IdLorrinix = '" + EscaparValorSql(gsIdkatios) + "' AND IDM3 ='" + EscaparValorSql(dinBuscada.Valor) + "' ORDER BY VALOR DESC";
                        string sRespQuery = loSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ref lError, ref sError);
                        Trace.we7Trace.GetInstance.escribir(1, "actualizarFormaPago", "resp pago origen " + sError + " - sRespQuery: " + sRespQuery);

                        if (!sRespQuery.Equals(""))
                        {
                            // Split cuts at every hyphen, so "3-TARJETA-CREDITO" gives IdTipoPago
                            // 3 and Descripcion "TARJETA". Any text after the description's own
                            // hyphen is dropped.
                            var valPagoFiltrado = sRespQuery.Split('-');

                            M3PEncFP filtroE = oM3Procesos.lM3PEncFP.Find(x => x.Descripcion.Equals("ANTICIPOS"));

                            // Both assignments act on the ANTICIPOS entry found above.
                            filtroE.Descripcion = valPagoFiltrado[1];
                            filtroE.IdTipoPago = int.Parse(valPagoFiltrado[0]);

                        }

                        // OK is returned whether or not the source M3 had a payment row. With no
                        // row, the ANTICIPOS entry keeps its values.
                        oXRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "actualizarFormaPago", "no encontre dinamica: " + valorABuscar.Valor);
                        oXRespuesta.LoadXml("<RESPUESTA><ERROR>7005</ERROR><DESCRIPCION>actualizarFormaPago no encontre dinamica: " + valorABuscar.Valor + "</DESCRIPCION></RESPUESTA>");
                    }
                }
                else
                {
                    // Reached for any TIPO value other than DINAMICA-IDM3. The trace and the 7004
                    // message name the value that is expected.
                    Trace.we7Trace.GetInstance.escribir(1, "actualizarFormaPago", "TIPO en taccproc: DINAMICA-IDM3");
                    oXRespuesta.LoadXml("<RESPUESTA><ERROR>7004</ERROR><DESCRIPCION>actualizarFormaPago TIPO en taccproc: DINAMICA-IDM3</DESCRIPCION></RESPUESTA>");
                }
            }
            else
            {
                Trace.we7Trace.GetInstance.escribir(1, "actualizarFormaPago", "configurar TIPO y BUSQUEDA");
                // 7006 is returned only when TIPO is absent. BUSQUEDA is not checked at this
                // level.
                oXRespuesta.LoadXml("<RESPUESTA><ERROR>7006</ERROR><DESCRIPCION>actualizarFormaPago configurar TIPO y BUSQUEDA</DESCRIPCION></RESPUESTA>");
            }

            return oXRespuesta;
        }



        /// <summary>
        /// Writes sCtivoOff into the valor column of Detallectivosxfondo for this gsIdkatios, code,
        /// location and hub, on the caller's command. It returns true only when lError stays 0, and
        /// false on a reported SQL error or an exception.
        /// </summary>
        public bool ActualizarDetalleCtivo(string sCtivoOff, string sCtivoLinea, string sIdDiario, string sUbicacion, string sHub, string sCodCtivo, ref long lError, ref string sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            bool retorno = false;
            try
            {

                string sSQL = " update Detallectivosxfondo set valor='" + EscaparValorSql(sCtivoOff) + "' where idkatios='" + EscaparValorSql(gsIdkatios) + "' and codctivo ='" + EscaparValorSql(sCodCtivo) + "' and idubicacion='" + EscaparValorSql(sUbicacion) + "' and idhub='" + EscaparValorSql(sHub) + "' ";
                loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    retorno = true;
                }
                else
                {
                    retorno = false;
                }
            }
            catch (Exception ex)
            {
                retorno = false;
            }

            return retorno;
        }

        /// <summary>
        /// Maps tipoGeneracion to its principal transaction id. If idTrx equals that id, the
        /// journal itself is the one sought, and ERROR 0 with idDiario is returned. Otherwise it
        /// scans the rows from getIdDiarioTrx and returns ERROR 0 at the first row whose IDTRX
        /// matches while DATO2 or DATO3 has a value. An error from getIdDiarioTrx is passed
        /// through. When no row matches, it returns ERROR 1.
        /// </summary>
        public XmlDocument validarDiarioFEPadreHijas(RNM3Trx oRNM3Trx, string idTrx, string idDiario, string tipoGeneracion)
        {

            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xDiario = new XmlDocument();
            // An unrecognised tipoGeneracion maps to an empty name, and GetIdTrxPPalByName is
            // still called with it.
            string sTipoComprobante = getNombreTrxFromTipoComprobanteFE(tipoGeneracion);
            string sTipoComprobanteTrx = GetIdTrxPPalByName("DEFAULT", sTipoComprobante);
            string sCampoFEDato2 = "";
            string sCampoFEDato3 = "";

            Trace.we7Trace.GetInstance.escribir(1, "validarDiarioFEPadreHijas", "idTrxPPal: " + sTipoComprobanteTrx + " - nombreTRX: " + sTipoComprobante);

            // Both ids are trimmed and upper-cased, so " gfe1" and "GFE1" count as equal.
            if (idTrx.ToUpper().Trim() == sTipoComprobanteTrx.ToUpper().Trim())
            {
                Trace.we7Trace.GetInstance.escribir(1, "validarDiarioFEPadreHijas", "idTrx == idTrxPPal");
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + idDiario + "</DESCRIPCION></RESPUESTA>");
            }
            else
            {
                Trace.we7Trace.GetInstance.escribir(1, "validarDiarioFEPadreHijas", "idTrx != idTrxPPal");
                xDiario = getIdDiarioTrx(idDiario);
                Trace.we7Trace.GetInstance.escribir(1, "validarDiarioFEPadreHijas", "xDiario: " + xDiario.OuterXml);

                if (xDiario != null && xDiario.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    foreach (XmlNode rowTrx in xDiario.SelectNodes("RESPUESTA/C1"))
                    {
                        // The idTrx parameter is overwritten with each row's IDTRX. After the loop
                        // it holds the last row's value.
                        idTrx = rowTrx.Attributes["IDTRX"].Value;

                        // The DATO2 and DATO3 holders are not reset between rows. A value seen on
                        // an earlier row therefore still satisfies the check when a later row has
                        // the matching IDTRX.
                        if (rowTrx.Attributes["DATO2"] != null && !rowTrx.Attributes["DATO2"].Value.Equals(""))
                            sCampoFEDato2 = rowTrx.Attributes["DATO2"].Value;

                        if (rowTrx.Attributes["DATO3"] != null && !rowTrx.Attributes["DATO3"].Value.Equals(""))
                            sCampoFEDato3 = rowTrx.Attributes["DATO3"].Value;

                        if (idTrx.ToUpper().Trim() == sTipoComprobanteTrx.ToUpper().Trim()
                           && (sCampoFEDato2 != "" || sCampoFEDato3 != ""))
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + idDiario + "</DESCRIPCION></RESPUESTA>");
                            return xRespuesta;
                        }
                    }
                }
                else
                {
                    // An error document, such as 1001 when the procedure returned no rows, becomes
                    // the response with its own code and text.
                    xRespuesta = xDiario;
                }
                // After an unmatched loop, xRespuesta is still the empty document and has no ERROR
                // node, so ERROR 1 is loaded. A passed-through error already has ERROR and is
                // kept.
                if (xRespuesta.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>No tiene factura electronica asociada</DESCRIPCION></RESPUESTA>");
                    return xRespuesta;
                }
            }

            return xRespuesta;
        }

        #region Sql M3

        /// <summary>
        /// Runs getIdDiarioTrxByIdDiario with the id and the journal id on its own connection. On
        /// success, the document is replaced by the inner XML of its root RESPUESTA element, which
        /// validarDiarioFEPadreHijas then searches for RESPUESTA/C1 rows. A SQL error gives ERROR
        /// lError with sError. An empty result gives 1001. Any exception gives 9999.
        /// </summary>
        public XmlDocument getIdDiarioTrx(String sIdDiario)
        {
            XmlDocument oRespuesta;
            try
            {
                WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getIdDiarioTrxByIdDiario";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loParam.Value = gsIdkatios;
                loParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar);
                loParam.Value = sIdDiario;

                oRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();

                // Both failure cases start a fresh document, so the raw procedure output is not
                // returned alongside the error.
                if (lError != 0 || !oRespuesta.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    oRespuesta = new XmlDocument();
                    if (lError != 0)
                    {
                        oRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        oRespuesta.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - m3_getProcesoM3ByIdDiario</DESCRIPCION></RESPUESTA>");
                    }
                }
                else
                {
                    // LoadXml needs the inner XML to have a single root element; otherwise it
                    // throws and the catch returns 9999.
                    oRespuesta.LoadXml(oRespuesta.SelectSingleNode("/RESPUESTA").InnerXml);
                }
            }
            catch
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return oRespuesta;
            }
            return oRespuesta;
        }

        /// <summary>
        /// Runs M3DELPRDSTRX for one IdM3 on its own connection. SQL errors and exceptions are only
        /// traced and nothing is returned, so callers cannot tell whether it ran.
        /// </summary>
        public void limpiarPrdsTrxs(string sIdM3)
        {
            Trace.we7Trace.GetInstance.escribir(1, "limpiarPrdsTrxs", "Entro");
            try
            {
                WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();
                
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3DELPRDSTRX";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loParam.Value = gsIdkatios;
                loParam = oCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar);
                loParam.Value = sIdM3;

                // The XML result is ignored; only lError is checked afterwards.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();

                if (lError != 0)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "limpiarPrdsTrxs", "Error sql: " + sError);
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "limpiarPrdsTrxs", "Error catch: " + ex.Message);
            }
            Trace.we7Trace.GetInstance.escribir(1, "limpiarPrdsTrxs", "Salio");
        }

        /// <summary>
        /// Runs the AumentarCtivoM3 stored procedure for a transaction, location and hub on its own
        /// connection. RTA is "OK" when lError is 0, and otherwise "Error: " plus the SQL or
        /// exception message.
        /// </summary>
        public JObject AumentarCtivoM3(string idTrx, string ubic1, string idHub)
        {
            JObject oRespuesta = new JObject();
            Trace.we7Trace.GetInstance.escribir(1, "AumentarCtivoM3", "Entro");
            try
            {
                WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "AumentarCtivoM3";

                loParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar);
                loParam.Value = gsIdkatios;
                loParam = oCmdEjecutar.Parameters.Add("@IdTrx", System.Data.SqlDbType.VarChar);
                loParam.Value = idTrx;
                loParam = oCmdEjecutar.Parameters.Add("@Ubic", System.Data.SqlDbType.VarChar);
                loParam.Value = ubic1;
                loParam = oCmdEjecutar.Parameters.Add("@Hub", System.Data.SqlDbType.VarChar);
                loParam.Value = idHub;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();

                if (lError !=0)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "AumentarCtivoM3", "Error: " + sError);
                    oRespuesta["RTA"] = "Error: " + sError;
                }
                else
                {
                    oRespuesta["RTA"] = "OK";
                }
                // The success path returns here, so the "Salio" trace below is written only after
                // an exception.
                return oRespuesta;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "AumentarCtivoM3", "Error Cacth: " + ex.Message);
                oRespuesta["RTA"] = "Error: " + ex.Message;
            }
            Trace.we7Trace.GetInstance.escribir(1, "AumentarCtivoM3", "Salio");
            return oRespuesta;
        }

        #endregion

        #region "Factura Electronica"

        /// <summary>
        /// Builds the FE file paths for a journal. It fills {idkatios} in the PathArchivoFE
        /// template, resolves an IdM3, then fills {idm3} and adds the zip name. For example,
        /// "/fe/{idkatios}/{idm3}" with K1 and 55 and tipo "I" gives "/fe/K1/55/FETimbrado-55.zip".
        /// With tipo "E" the name is NCTimbrado-55.zip. When no IdM3 is found, it returns ERROR 0
        /// with an empty DESCRIPCION.
        /// </summary>
        public XmlDocument getPathFEFromDiario(string idTrx, string idDiario, string idSeguimiento, string tipoGeneracion)
        {
            Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "Entro: " + idTrx + ", " + idDiario + ", " 
                + idSeguimiento + ", " + tipoGeneracion);
            
            RNM3Trx oRNM3Trx = new RNM3Trx(gsIdkatios, "", "");
            XmlDocument xRespuesta = new XmlDocument();
            string pathFEReturn;
            string pathPDFFE = "";
            string pathXMLFE = "";
            string idM3 = "";

            try
            { 
                if (ConfigurationManager.AppSettings["PathArchivoFE"] != null)
                {
                    pathFEReturn = ConfigurationManager.AppSettings["PathArchivoFE"].ToString().Replace("{idkatios}", gsIdkatios);

                    XmlDocument validarFEPadreHija = validarDiarioFEPadreHijas(oRNM3Trx, idTrx, idDiario, tipoGeneracion);
                    Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "validarDiarioFEPadreHijas: " + validarFEPadreHija.OuterXml);
                    if (validarFEPadreHija.SelectSingleNode("RESPUESTA/ERROR") != null
                        && validarFEPadreHija.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    {
                        // The journal id is tried first, and the tracking id is used only when the
                        // first lookup returns an empty IdM3.
                        idM3 = GetIdM3ByIdDiario(idDiario);
                        Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "m3_getProcesoM3ByIdDiario: " + validarFEPadreHija.OuterXml);
                        if (idM3.Equals(""))
                        {
                            idM3 = GetIdM3ByIdDiario(idSeguimiento);
                            Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "m3_getProcesoM3ByIdDiario 2: " + validarFEPadreHija.OuterXml);
                        }
                    }
                    else if (tipoGeneracion == "I")
                    {
                        // The grouped-process lookup is used only for tipo "I" and only when
                        // validation did not return ERROR 0. The tracking id is retried when the
                        // journal id gives an error.
                        validarFEPadreHija = getProcesoAgrupadoByDiarioIndividual(idDiario);
                        Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "getProcesoAgrupadoByDiarioIndividual: " + validarFEPadreHija.OuterXml);
                        if (validarFEPadreHija.SelectSingleNode("RESPUESTA/ERROR") != null)
                        {
                            validarFEPadreHija = getProcesoAgrupadoByDiarioIndividual(idSeguimiento);
                        }
                        if (validarFEPadreHija.SelectSingleNode("RESPUESTA/ERROR") == null
                            && validarFEPadreHija.SelectSingleNode("M3P") != null
                            && validarFEPadreHija.SelectSingleNode("M3P").Attributes["IdM3"] != null)
                        {
                            // IdM3 is taken from the IdM3 attribute of the root M3P element. If
                            // any check fails, idM3 stays empty and the empty-result branch runs.
                            idM3 = validarFEPadreHija.SelectSingleNode("M3P").Attributes["IdM3"].Value;
                        }
                    }

                    if (!idM3.Equals(""))
                    {
                        if (tipoGeneracion != "E")
                        {
                            pathFEReturn = pathFEReturn.Replace("{idm3}", idM3) + "/FETimbrado-" + idM3 + ".zip";
                        }
                        else
                        {
                            pathFEReturn = pathFEReturn.Replace("{idm3}", idM3) + "/NCTimbrado-" + idM3 + ".zip";
                        }

                        Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "Entro armarPathArchivoFilesFE");
                        // PDF and XML stay empty strings when PathArchivoFilesFE is unset or no
                        // Timbrado file exists. A missing directory throws, and that lands in the
                        // catch below as 9999.
                        armarPathArchivoFilesFE(idM3, ref pathXMLFE, ref pathPDFFE);

                        xRespuesta = new XmlDocument();
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION><ZIP>" + pathFEReturn + "</ZIP><PDF>" +
                            pathPDFFE + "</PDF><XML>" + pathXMLFE + "</XML></DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xRespuesta = new XmlDocument();
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                        Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "No encontro proceso");
                    }
                }
                else
                {
                    xRespuesta = new XmlDocument();
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>PathArchivoFE no configurado</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(0, "getPathFEFromDiario", "PathArchivoFE no configurado");
                }
            }
            catch (Exception ex)
            {
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>Catch: "+ ex.Message + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(0, "getPathFEFromDiario", "Salio error: " + ex.Message);
                // Frame 0 is where the exception was thrown. Its file line number reads as 0 when
                // no debug symbols are available.
                Trace.we7Trace.GetInstance.escribir(0, "getPathFEFromDiario ", "Linea error: " 
                    + new StackTrace(ex, true).GetFrame(0).GetFileLineNumber());
            }
            Trace.we7Trace.GetInstance.escribir(1, "getPathFEFromDiario", "Resp: " + xRespuesta.OuterXml);

            return xRespuesta;
        }

        /// <summary>
        /// Lists the directory from PathArchivoFilesFE with both placeholders filled. It takes the
        /// first file whose name without extension contains "Timbrado-" and sets both outputs to
        /// that base name plus .pdf and .xml. For example, a file "FETimbrado-55.xml" gives
        /// ".../FETimbrado-55.pdf" and ".../FETimbrado-55.xml". The outputs are left untouched when
        /// the setting is missing or nothing matches.
        /// </summary>
        public void armarPathArchivoFilesFE(string idM3, ref string pathXml, ref string pathPdf)
        {
            string pathFilesFE;
            string fileConSufijoTimbrado = "";
            
            if (ConfigurationManager.AppSettings["PathArchivoFilesFE"] != null)
            {
                pathFilesFE = ConfigurationManager.AppSettings["PathArchivoFilesFE"].ToString().Replace("{idkatios}", gsIdkatios)
                    .Replace("{idm3}", idM3);

                string[] nombresArchivos = System.IO.Directory.GetFiles(pathFilesFE);

                // Directory.GetFiles does not guarantee an order, so with several Timbrado files,
                // which one is picked is not fixed.
                foreach (string archivo in nombresArchivos)
                {

                    if (System.IO.Path.GetFileNameWithoutExtension(archivo).Contains("Timbrado-"))
                    {
                        fileConSufijoTimbrado = System.IO.Path.GetFileNameWithoutExtension(archivo);
                        break;
                    }
                }

                if (fileConSufijoTimbrado != "")
                {
                    // Only the base name was found, so neither the .pdf nor the .xml path is
                    // checked for existence.
                    pathFilesFE = pathFilesFE + "/" + fileConSufijoTimbrado;
                    pathPdf = pathFilesFE + ".pdf";
                    pathXml = pathFilesFE + ".xml";
                }
            }
        }

        /// <summary>
        /// Returns the full text of the first .html file in the FE files directory, or an empty
        /// string when the setting is missing or there is no such file.
        /// </summary>
        public string getHtmlFromFE(string idM3)
        {
            string html = "";
            string pathHtml = "";
            
            armarPathArchivoFileHtmlFE(idM3, ref pathHtml);

            if (pathHtml != "")
            {
                html = System.IO.File.ReadAllText(pathHtml);
            }

            return html;
        }

        /// <summary>
        /// Sets pathHtml to the first file whose extension, upper-cased, is exactly ".HTML". So
        /// ".html" matches but ".htm" does not, and pathHtml is left untouched when nothing
        /// matches.
        /// </summary>
        public void armarPathArchivoFileHtmlFE(string idM3, ref string pathHtml)
        {
            string pathFilesFE;
           
            if (ConfigurationManager.AppSettings["PathArchivoFilesFE"] != null)
            {
                pathFilesFE = ConfigurationManager.AppSettings["PathArchivoFilesFE"].ToString().Replace("{idkatios}", gsIdkatios)
                    .Replace("{idm3}", idM3);

                string[] nombresArchivos = System.IO.Directory.GetFiles(pathFilesFE);

                foreach (string archivo in nombresArchivos)
                {

                    if (System.IO.Path.GetExtension(archivo).ToUpper() == ".HTML")
                    {
                        pathHtml = archivo;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Maps the comprobante letter, after trimming and upper-casing, to a principal transaction
        /// name, so " i " maps like "I". Any other letter returns an empty string.
        /// </summary>
        public string getNombreTrxFromTipoComprobanteFE(string tipoComprobante)
        {
            string sTipoComprobante = "";
            switch (tipoComprobante.Trim().ToUpper())
            {
                case "I": sTipoComprobante = "Gen Factura Electronica"; break;
                case "E": sTipoComprobante = "Gen NotaCredito Electronica"; break;
                case "C": sTipoComprobante = "Gen Cancelacion Electronica"; break;
                case "P": sTipoComprobante = "Gen ComprobPago Electronico"; break;
            }
            return sTipoComprobante;
        }

        /// <summary>
        /// Creates a journal transaction on the caller's command. The transaction id comes from the
        /// comprobante letter, and it carries ValorNeto, the TDoc-NDoc entity, sIdDiario, the UUID
        /// and the process location and hub. The response document goes back through xRespDiario.
        /// If an exception is thrown, xRespDiario keeps whatever it held before the call.
        /// </summary>
        public bool GenerarTrxDiarioFacturaE(M3Procesos oM3Procesos, string sIdDiario, SqlCommand oCmdEjecutar, string sTipoComprobante, string sUUID, ref XmlDocument xRespDiario)
        {
            string sNombreTrx = "GENERARFE";
            string sIdTrx = "";
            bool exitoCreacionTrxDiario = false;

            try
            {
                // The "GENERARFE" starting value is always replaced here; an unknown letter leaves
                // an empty name.
                sNombreTrx = getNombreTrxFromTipoComprobanteFE(sTipoComprobante);
                sIdTrx = GetIdTrxPPalByName("DEFAULT", sNombreTrx);

                WE8Generales.RNDiario oRNDiario = new WE8Generales.RNDiario(gsIdkatios);

                xRespDiario = oRNDiario.crearTransaccionDiario(sIdTrx, oM3Procesos.ValorNeto,
                   oM3Procesos.TDoc + "-" + oM3Procesos.NDoc, "M3-Generacion FE " + oM3Procesos.TMIdProceso, "6901", "", "", oCmdEjecutar, "H", sIdDiario, sTipoComprobante, "", gsTdocActivo, gsNdocActivo, "",
                   "", sUUID, "<CATEGORIAS></CATEGORIAS>", oM3Procesos.Ubic1.ToString(), oM3Procesos.IDHub.ToString(), "", null);
                
                // Success needs ERROR 0 plus both Ctivo and IdDiario attributes on TRANSACCION. An
                // ERROR 0 response missing either attribute still counts as a failure.
                if (xRespDiario.SelectSingleNode("/RESPUESTA/ERROR")!=null 
                    && xRespDiario.SelectSingleNode("/RESPUESTA/ERROR").InnerText== "0"
                    && xRespDiario.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null
                    && xRespDiario.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario")!=null )
                {
                    exitoCreacionTrxDiario = true;
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(1, "GenerarTrxDiarioFacturaE", "Error crearTransaccionDiario: " + xRespDiario.OuterXml);
                    exitoCreacionTrxDiario = false;
                }
            }
            catch(Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "GenerarTrxDiarioFacturaE", "Error CATCH: "+ ex.Message);
                exitoCreacionTrxDiario = false;
            }

            return exitoCreacionTrxDiario;
        }

        /// <summary>
        /// Creates a CANCFE journal transaction with amount 0, keyed to the active
        /// gsTdocActivo-gsNdocActivo and linked to idDiarioPadre. It returns true under the same
        /// four-part check as GenerarTrxDiarioFacturaE. Failures and exceptions here are not
        /// traced.
        /// </summary>
        public bool GenerarTrxDiarioCancelacionFE(string idDiarioPadre, SqlCommand oCmdEjecutar, ref XmlDocument xRespDiario)
        {
            string sIdTrx = "";
            bool exitoCreacionTrxDiario = false;

            try
            {
                WE8Generales.RNDiario oRNDiario = new WE8Generales.RNDiario(gsIdkatios);

                sIdTrx = GetIdTrxPPalByName("DEFAULT", "CANCFE");

                xRespDiario = oRNDiario.crearTransaccionDiario(sIdTrx, 0,
                   gsTdocActivo + "-" + gsNdocActivo, "Cancelación de FE por Diario", "6901", "", "", oCmdEjecutar, "H", idDiarioPadre
                   , "", "", gsTdocActivo, gsNdocActivo, "",
                   "", "", "<CATEGORIAS></CATEGORIAS>", "", "", "", null);

                if (xRespDiario.SelectSingleNode("/RESPUESTA/ERROR") != null
                    && xRespDiario.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0"
                    && xRespDiario.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null
                    && xRespDiario.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                {
                    exitoCreacionTrxDiario = true;
                }
                else
                {
                    exitoCreacionTrxDiario = false;
                }
            }
            catch
            {
                exitoCreacionTrxDiario = false;
            }

            return exitoCreacionTrxDiario;
        }

        #endregion

        /// <summary>
        /// Doubles each single quote so the value stays inside a quoted SQL literal; for example
        /// "it's" becomes "it''s". A null input returns null, which string concatenation then
        /// treats as empty.
        /// </summary>
        private static string EscaparValorSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
