/*
 * Runs the business-rule checks and follow-up actions that a process event triggers: payment
 * percentage, stock at the work location, payment forms and credit, child-process completion,
 * monthly sale limit, and registering paid invoices as process items. Most methods take the
 * caller's SqlCommand and GSQL, clear the command's parameters, bind their own with gsIdkatios as
 * @idLorrinix, and run a FOR XML query through sql_SeleccionValor, so several checks can share one
 * command in turn. validarInventarioNegativoProducto and actualizarProcesoPadreConHijos instead
 * open their own GSQL on gsConexion and close it themselves. Each method reports through an
 * oError.GetXmlError document whose code "0" means OK, and most turn a thrown exception into code
 * "999" prefixed with the action name.
 */
namespace M3.Negocio
{
    using M3.Models.Registro;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using Personas.Negocio;
    using RestSharp;
    using ServGenerales.Models.BPM;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Xml;
    using Trace;
    using WE8Persistencia;

	public partial class RNM3
	{
		/// <summary>
		/// Enforces a minimum paid share of a document's total. The PORCENTAJE and NOM_DIN settings
		/// come from oAdicionales, and the document id is the value of the process dynamic named by
		/// NOM_DIN. The result is ERROR 0, 3 (VAL_MIN), 4 (balance query failed), 2 (no such
		/// dynamic) or 999.
		/// </summary>
		public XmlDocument procesarAccionPorcentaje(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			long lError = 0;
			string lsError = "";
			var respuesta = new XmlDocument();
			var doc = new XmlDocument();
			try
			{
				// If PORCENTAJE or NOM_DIN is missing, Find returns null and the .Valor access
				// throws, which ends in the 999 branch.
				var porcentaje = Convert.ToDouble(oAdicionales.Find(x => x.Atributo == "PORCENTAJE").Valor);
				var d = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == oAdicionales.Find(y => y.Atributo == "NOM_DIN").Valor);
				if (d != null)
				{
					oCmdEjecutar.Parameters.Clear();
					oCmdEjecutar.CommandType = CommandType.Text;
					oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
					oCmdEjecutar.Parameters.AddWithValue("@documento", d.Valor ?? "");
					// Joins the document's balance row to the M3Procesos row whose IDM3 is that
					// document, so one row carries both ValCuenta and the document's ValorNeto;
					// only the first row is read below.
					var sql = @"SELECT M3S.ValCuenta,M3P.ValorNeto FROM M3SaldosXCuenta M3S WITH(NOLOCK) INNER JOIN M3Procesos M3P ON M3P.IDKATIOS = M3S.IDKATIOS AND M3S.Documento = M3P.IDM3 WHERE M3S.IdLorrinix = @idLorrinix AND M3S.Documento = @documento for xml raw('M3S'),ROOT('RESPUESTA'), TYPE";
					var lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref lsError);
					if (lError == 0)
					{
						doc.LoadXml(lsRespuesta);
						var valCuenta = Convert.ToDouble(doc.SelectSingleNode("RESPUESTA/M3S").Attributes["ValCuenta"].Value);
						var valorTotal = Convert.ToDouble(doc.SelectSingleNode("RESPUESTA/M3S").Attributes["ValorNeto"].Value);
						var valorPagado = 0.0;

						// valorPagado is the sum of the payment forms of the current process, not
						// of the document being checked.
						foreach (var fp in oM3Procesos.lM3PEncFP)
						{
							valorPagado += Convert.ToDouble(fp.Valor);
						}

						// The minimum applies only when the balance plus this payment equals the
						// total, or the balance equals the total; otherwise the answer is OK.
						// Converting to decimal rounds each double to 15 significant digits, so a
						// sum such as 0.1 + 0.2 still compares equal to 0.3.
						if (Convert.ToDecimal(valCuenta) + Convert.ToDecimal(valorPagado) == Convert.ToDecimal(valorTotal) || Convert.ToDecimal(valCuenta) == Convert.ToDecimal(valorTotal))
						{
							// Example: ValorNeto 1000 and PORCENTAJE 30 give a minimum of 300; a
							// payment of 250 returns VAL_MIN, and 300 or more returns OK.
							var valorMinimo = valorTotal * (porcentaje / 100);
							if (valorPagado >= valorMinimo)
							{
								respuesta = oError.GetXmlError("0", "OK");	
							}
							else
							{
								respuesta = oError.GetXmlError("3", "VAL_MIN");
							}	
						}
						else
						{
							respuesta = oError.GetXmlError("0", "OK");
						}
					}
					else
					{
						respuesta = oError.GetXmlError("4", "ERROR Select saldos");
					}
				}
				else
				{
					respuesta = oError.GetXmlError("2", "No hay dinamica en el proceso con el nombre de " + oAdicionales.Find(x => x.Atributo == "NOM_DIN").Valor);
				}
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarAccionPorcentaje", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", accion + ": " + ex.Message);
			}

			return respuesta;
		}

		/// <summary>
		/// Compares each product's requested CANTIDAD with its CANTIDAD stock at the process work
		/// location. It returns ERROR 0 when all fit, ERROR 1 "V-INVECC," followed by id:name:stock
		/// entries for those that do not, 2 on a failed query, and 999 on an exception.
		/// </summary>
		public XmlDocument procesarValidacionInventarioEcc(M3Procesos oM3Procesos, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			long lError = 0;
			string lsError = "";
			var respuesta = new XmlDocument();
			var resultado = new XmlDocument();
			var conPuntos = "";
			var productoMatriz = "";

			try
			{
				// Builds a comma list of product ids for the IN filter, leaving product 90050 out,
				// so that product is never checked.
				foreach (var producto in oM3Procesos.M3ENC)
				{
					if (producto.IdProducto != "90050")
						conPuntos += producto.IdProducto + ",";
				}

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = CommandType.Text;
				oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
				oCmdEjecutar.Parameters.AddWithValue("@items", conPuntos.TrimEnd(','));
				oCmdEjecutar.Parameters.AddWithValue("@idUbic", Convert.ToString(oM3Procesos.M3FTrabajo.IdUbic) ?? "");
				// A stock row counts for the location when its inventory location maps to @idUbic
				// through M3UbiInventario, or when its own Ubicacion is @idUbic. SPLIT turns the
				// comma list into rows.
				var sql = @"SELECT M3SIU.Item,M3SIU.Valor FROM M3SaldosItemUb M3SIU WITH(NOLOCK) LEFT JOIN M3UbiInventario M3UIN WITH(NOLOCK) ON M3UIN.IDKATIOS=M3SIU.IDKATIOS AND M3UIN.IDUbiInventario=M3SIU.UBICACION WHERE M3SIU.IdLorrinix = @idLorrinix AND M3SIU.Item IN(SELECT value FROM SPLIT(',', @items)) AND M3SIU.Concepto='CANTIDAD' AND (M3UIN.IDUbicacion=@idUbic OR M3SIU.Ubicacion=@idUbic) for xml raw('M3SIU'),ROOT('RESPUESTA'), TYPE";
				var lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref lsError);
				if (lError == 0)
				{
					resultado.LoadXml(lsRespuesta);

					// Only products that have a stock row are compared. A product with no row at
					// the location is not listed.
					foreach (XmlNode rpta in resultado.SelectNodes("/RESPUESTA/M3SIU"))
					{
						M3PEncItems primerProducto;
						primerProducto = oM3Procesos.M3ENC.Find(x => x.IdProducto == rpta.Attributes["Item"].InnerText);
						// Example: requested 5 with stock 3 adds "id:name:3,"; requested 3 with
						// stock 3 passes.
						if (float.Parse(primerProducto.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor.ToString()) > float.Parse(rpta.Attributes["Valor"].InnerText))
						{
							productoMatriz = productoMatriz + primerProducto.IdProducto + ":" + primerProducto.Nombre + ":" + rpta.Attributes["Valor"].InnerText + ",";
						}
					}
					if (productoMatriz == "")
					{
						respuesta = oError.GetXmlError("0", "OK");
					}
					else
					{
						// The trailing comma is trimmed, so the message reads
						// "V-INVECC,A:x:3,B:y:0" for two short products.
						respuesta = oError.GetXmlError("1", "V-INVECC," + productoMatriz.TrimEnd(','));
					}	
				}
				else
				{
					respuesta = oError.GetXmlError("2", "Error en consulta: " + lsError);
				}
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarValidacionInventarioEcc", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", accion + ": " + ex.Message);
			}

			return respuesta;
		}

		/// <summary>
		/// Action VALINV: the process must not leave any product with negative stock at the work
		/// location. Every product whose requested quantity is above its stock there is listed as
		/// id:name:available, and lError is set so the event is not applied.
		/// </summary>
		private XmlDocument validarInventarioNegativo(M3Procesos oM3Procesos, ref long lError, ref string sError, GSQL loSQL, SqlCommand oCmdEjecutar)
		{
			var productos = "";
			foreach (var producto in oM3Procesos.M3ENC)
			{
				// Products are checked one at a time, and the first failed query returns at once
				// with that error code and "VALINV: " before the message.
				XmlNode saldo = consultarSaldoCantidad(producto.IdProducto, Convert.ToString(oM3Procesos.M3FTrabajo.IdUbic), loSQL, oCmdEjecutar, ref lError, ref sError);
				if (lError != 0)
					return oError.GetXmlError(lError.ToString(), "VALINV: " + sError);
				// A product with no stock row at the location counts as 0 available, so any
				// positive request lists it.
				double disponible = saldo == null ? 0 : double.Parse(saldo.Attributes["Valor"].InnerText);
				if (double.Parse(producto.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor) > disponible)
					productos += producto.IdProducto + ":" + producto.Nombre + ":" + disponible + ",";
			}
			if (productos == "")
				return oError.GetXmlError("0", "OK");
			// Setting lError and sError as well as returning the document lets a caller that only
			// looks at the ref values see the rejection.
			lError = 1;
			sError = "VALINV," + productos.TrimEnd(',');
			return oError.GetXmlError("1", sError);
		}

		/// <summary>
		/// Checks that one product's stock at a location is not negative: ERROR 0 when it is zero
		/// or more (or the product has no stock row there), ERROR 1 with the stock otherwise.
		/// </summary>
		public XmlDocument validarInventarioNegativoProducto(string idProducto, string ubicacion)
		{
			long lError = 0;
			string sError = "";
			// This entry point opens its own connection, and the finally block closes it on every
			// return path, including the early returns.
			var loSQL = new GSQL(gsConexion);
			try
			{
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				XmlNode saldo = consultarSaldoCantidad(idProducto, ubicacion, loSQL, oCmdEjecutar, ref lError, ref sError);
				if (lError != 0)
					return oError.GetXmlError(lError.ToString(), sError);
				// A missing stock row counts as not negative, and zero also passes; only a value
				// below 0 fails.
				if (saldo != null && double.Parse(saldo.Attributes["Valor"].InnerText) < 0)
					return oError.GetXmlError("1", "Inventario negativo " + idProducto + ": " + saldo.Attributes["Valor"].InnerText);
				return oError.GetXmlError("0", "OK");
			}
			catch (Exception ex)
			{
				return oError.GetXmlError("999", "validarInventarioNegativoProducto: " + ex.Message);
			}
			finally
			{
				loSQL.closeConnection();
			}
		}

		/// <summary>
		/// The CANTIDAD stock row (M3SIU, attributes Item and Valor) of a product at a location, as
		/// procesarValidacionInventarioEcc reads it, or null when there is none.
		/// </summary>
		private XmlNode consultarSaldoCantidad(string idProducto, string idUbic, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
		{
			oCmdEjecutar.Parameters.Clear();
			oCmdEjecutar.CommandType = CommandType.Text;
			oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
			oCmdEjecutar.Parameters.AddWithValue("@item", idProducto ?? "");
			oCmdEjecutar.Parameters.AddWithValue("@idUbic", idUbic ?? "");
			// Same location rule as procesarValidacionInventarioEcc, but for a single item bound
			// as @item.
			var sql = @"SELECT M3SIU.Item,M3SIU.Valor FROM M3SaldosItemUb M3SIU WITH(NOLOCK) LEFT JOIN M3UbiInventario M3UIN WITH(NOLOCK) ON M3UIN.IDKATIOS=M3SIU.IDKATIOS AND M3UIN.IDUbiInventario=M3SIU.UBICACION WHERE M3SIU.IdLorrinix = @idLorrinix AND M3SIU.Item = @item AND M3SIU.Concepto='CANTIDAD' AND (M3UIN.IDUbicacion=@idUbic OR M3SIU.Ubicacion=@idUbic) for xml raw('M3SIU'),ROOT('RESPUESTA'), TYPE";
			var lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref sError);
			// Null stands for both a failed query and an empty answer; callers tell the two apart
			// by checking lError first.
			if (lError != 0 || string.IsNullOrEmpty(lsRespuesta))
				return null;
			var resultado = new XmlDocument();
			resultado.LoadXml(lsRespuesta);
			// If several rows match, for example one by mapped location and one by direct
			// Ubicacion, only the first is returned.
			return resultado.SelectSingleNode("/RESPUESTA/M3SIU");
		}

		/// <summary>
		/// Runs two checks at close. The first rejects restricted payment forms for a customer
		/// whose PERXTIPO rows include ID 6. The second rejects a credit payment above the
		/// authorized amount. The response starts as OK, and either check can overwrite it with
		/// ERROR 1.
		/// </summary>
		public XmlDocument procesarValidacionCierreTorvalio(M3Procesos oM3Procesos, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			Trace.we7Trace.GetInstance.escribir(0, "procesarValidacionCierreTorvalio", "Entro");
			long lError = 0;
			string lsError = "";
			var respuesta = new XmlDocument();
			var resultado = new XmlDocument();

			try
			{
				respuesta = oError.GetXmlError("0", "OK");
				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = CommandType.Text;
				oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
				oCmdEjecutar.Parameters.AddWithValue("@nDoc", oM3Procesos.NDoc ?? "");
				var sql = @"SELECT PXT.ID FROM PERXTIPO PXT WITH(NOLOCK) WHERE PXT.IDKATIOS=@idLorrinix AND PXT.NDOC=@nDoc for xml raw('PXT'),ROOT('RESPUESTA'), TYPE";
				var lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref lsError);
				Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionCierreTorvalio", "Select a PERXTIPO: " + lsRespuesta);
				if (lError == 0)
				{
					var pagosPermitidos = new int[] { 13, 14, 27 };
					// Only the first payment form whose IdTipoPago is 13, 14 or 27 is looked at,
					// and its presence alone triggers the profile check.
					var fpProceso = oM3Procesos.lM3PEncFP.Find(x => pagosPermitidos.Contains(x.IdTipoPago));
					resultado.LoadXml(lsRespuesta);
					if (fpProceso != null)
					{
						Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionCierreTorvalio", "fpProceso encontrada: " + fpProceso.IdTipoPago);
						// Any PERXTIPO row with ID 6 for the customer's NDoc rejects the payment
						// form; other rows are ignored.
						foreach (XmlNode perfPago in resultado.SelectNodes("/RESPUESTA/PXT"))
						{
							if (perfPago.Attributes["ID"].InnerText == "6")
							{
								Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionCierreTorvalio", "fpProceso coincide: " + fpProceso.IdTipoPago);
								respuesta = oError.GetXmlError("1", "Forma de pago no disponible para el cliente");
								break;
							}
						}
					}
				}
				// The credit check uses the first payment form of type 27 and the
				// V_MONTO_CREDITO_AUTORIZADO dynamic, and runs only when both exist.
				var fpCredito = oM3Procesos.lM3PEncFP.Find(x => x.IdTipoPago == 27);
				var contAutorizado = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "V_MONTO_CREDITO_AUTORIZADO");
				if (contAutorizado != null)
				{
					Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionCierreTorvalio", "Aprobado: " + contAutorizado.Valor);
				}
				if (fpCredito != null)
				{
					Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionCierreTorvalio", "CrediTorvalio: " + fpCredito.Valor);
				}
				// The amount check runs only while the answer is still ERROR 0, so a payment-form
				// rejection is never replaced by "Monto excedido".
				if (respuesta.SelectSingleNode("RESPUESTA/ERROR") != null && respuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
				{
					if (fpCredito != null && contAutorizado != null)
					{
						Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionCierreTorvalio", "Es mayor: " + (double.Parse(fpCredito.Valor) <= double.Parse(contAutorizado.Valor)));
						// Example: a credit payment of 1500 against 1000 authorized gives "Monto
						// excedido", while 1000 against 1000 passes.
						if (double.Parse(fpCredito.Valor) > double.Parse(contAutorizado.Valor))
						{
							respuesta = oError.GetXmlError("1", "Monto excedido");
							Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionCierreTorvalio", "Monto Excedido");
						}
					}
				}
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarValidacionCierreTorvalio", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", accion + ": " + ex.Message);
			}
			Trace.we7Trace.GetInstance.escribir(0, "procesarValidacionCierreTorvalio", "Salio");
			return respuesta;
		}

		/// <summary>
		/// Blocks the event while any child process is not in state Terminado. Children are the
		/// processes whose PROCESO_ORIG dynamic holds this process's IdM3. A process without a
		/// PROCESOS_HIJOS dynamic is not checked and gets OK.
		/// </summary>
		public XmlDocument procesarValidacionHijosProcesados(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			Trace.we7Trace.GetInstance.escribir(0, "procesarValidacionHijosProcesados", "Entro");
			var respuesta = new XmlDocument();
            try
            {
                // Only the presence of PROCESOS_HIJOS matters; its value is not read, and the
                // children are found through PROCESO_ORIG.
                var dinamicaProcHijos = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre.Equals("PROCESOS_HIJOS"));
                if (dinamicaProcHijos != null)
				{
					var adicionalNoIncluir = oAdicionales.Find(x => x.Atributo == "NoIncluir");
					var contenidoNoIncluir = adicionalNoIncluir == null ? "" : adicionalNoIncluir.Valor;
					Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", "Encontre dinamica PROCESOS_HIJOS");
					oCmdEjecutar.Parameters.Clear();
					oCmdEjecutar.CommandType = CommandType.Text;
					oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
					oCmdEjecutar.Parameters.AddWithValue("@idM3", oM3Procesos.IdM3 ?? "");
					long lError = 0;
					string lsError = "";
					var sql = "SELECT DIN.IDM3,TP.ESTADO FROM M3PROCESOS M3P WITH(NOLOCK) ";
					sql += "INNER JOIN M3PDINAMICAS DIN WITH(NOLOCK) ON M3P.IDKATIOS = DIN.IDKATIOS AND M3P.IDM3 = DIN.VALOR AND DIN.Nombre = 'PROCESO_ORIG' ";
					sql += "INNER JOIN TPROCESOS TP WITH(NOLOCK) ON M3P.IDKATIOS = TP.IDKATIOS AND TP.CTIVO = DIN.IDM3 ";
					// With a NoIncluir setting, children whose TPROCESOS CTIVO starts with that
					// prefix are left out. The clause joins the ON condition, so excluded children
					// produce no row.
					if (contenidoNoIncluir != "")
					{
						sql += "AND TP.CTIVO NOT LIKE @noIncluir + '%'";
						oCmdEjecutar.Parameters.AddWithValue("@noIncluir", contenidoNoIncluir ?? "");
					}
					sql += " WHERE M3P.IdLorrinix = @idLorrinix AND M3P.IDM3 = @idM3 for xml raw('PROCESOS'), ROOT('RESPUESTA'), TYPE";
					string lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref lsError);
					Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", lsRespuesta);
					if (lError != 0)
					{
						respuesta = oError.GetXmlError("2", "Error en consulta");
					}
					else
					{
						bool todosProcesados = true;
						string idProcesoNoProcesado = "";
						XmlDocument documentoRes = new XmlDocument();
						documentoRes.LoadXml(lsRespuesta);
						// The loop stops at the first child not Terminado, and only that child's
						// IDM3 is reported. With no child rows, the answer is OK.
						foreach (XmlNode item in documentoRes.SelectNodes("RESPUESTA/PROCESOS"))
						{
							if (!item.Attributes["ESTADO"].Value.Equals("Terminado"))
							{
								idProcesoNoProcesado = item.Attributes["IDM3"].Value;
								Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", "No terminado: " + idProcesoNoProcesado);
								todosProcesados = false;
								break;
							}
						}
						if (!todosProcesados)
						{
							respuesta = oError.GetXmlError("1", "Faltan procesos por terminar: " + idProcesoNoProcesado);
						}
						else
						{
							respuesta = oError.GetXmlError("0", "OK");
						}	
					}	
				}
				else
				{
					Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", "No encontre dinamica PROCESOS_HIJOS");
					respuesta = oError.GetXmlError("0", "OK");
				}
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarValidacionHijosProcesados", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", accion + ": " + ex.Message);
			}
			Trace.we7Trace.GetInstance.escribir(0, "procesarValidacionHijosProcesados", "Salio");
			return respuesta;
		}

		/// <summary>
		/// Checks that the customer's finalized sales this calendar month for the same TMIdProceso,
		/// plus this process's ValorNeto, stay within a limit. The limit is the Limite setting, or,
		/// when that setting is NDOC, the customer's LIMITE_VENTA account balance.
		/// </summary>
		public XmlDocument procesarValidacionLimiteVenta(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			long lError = 0;
			string lsError = "";
			var respuesta = new XmlDocument();
			try
            {
				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = CommandType.Text;
				oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
				oCmdEjecutar.Parameters.AddWithValue("@nDoc", oM3Procesos.NDoc ?? "");
				oCmdEjecutar.Parameters.AddWithValue("@tmIdProceso", oM3Procesos.TMIdProceso ?? "");
				// ISNULL keeps the sum at 0 when the customer has no finalized process in the
				// current month and year, so the parse below still gets a number.
				var sql = @"SELECT ISNULL(SUM(M3P.ValorNeto),0) FROM M3Procesos M3P WITH(NOLOCK) ";
					sql += @" INNER JOIN TPROCESOS TP WITH(NOLOCK) ON TP.IDKATIOS=M3P.IDKATIOS AND TP.CTIVO=M3P.IDM3 AND TP.SubEstado='Finalizar' ";
					sql += @" WHERE M3P.IdLorrinix = @idLorrinix AND M3P.NDoc = @nDoc AND DATEPART(MONTH, GETDATE())= DATEPART(MONTH, M3P.Fecha) AND DATEPART(year, GETDATE())= DATEPART(year, M3P.Fecha) AND M3P.TMIdProceso = @tmIdProceso ";
				string lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref lsError);
				
				if (lError == 0)
                {
					string consultaVentaMensualCli = lsRespuesta;
					var adicionalLimite = oAdicionales.Find(x => x.Atributo == "Limite");
					var contenidoLimite = adicionalLimite == null ? "" : adicionalLimite.Valor;
					// The literal NDOC switches the limit to the LIMITE_VENTA row in
					// M3SaldosXCuenta for the same document. If that query fails, contenidoLimite
					// stays "NDOC".
					if (contenidoLimite.Equals("NDOC"))
                    {
						oCmdEjecutar.Parameters.Clear();
						oCmdEjecutar.CommandType = CommandType.Text;
						oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
						oCmdEjecutar.Parameters.AddWithValue("@nDoc", oM3Procesos.NDoc ?? "");
						sql = @"SELECT ValCuenta FROM M3SaldosXCuenta WITH(NOLOCK) WHERE IdLorrinix=@idLorrinix AND Documento=@nDoc AND NomCuenta='LIMITE_VENTA' ";
						lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref lsError);
						if (lError == 0)
							contenidoLimite = lsRespuesta;
					}
					// Example: month sales of 700 plus a ValorNeto of 200 make 900; this passes
					// against a limit of 1000 and fails against 800 with "NDoc limite credito:
					// 800".
					if ((double.Parse(consultaVentaMensualCli) + oM3Procesos.ValorNeto) <= double.Parse(contenidoLimite))
                    {
						respuesta = oError.GetXmlError("0", "OK");
					}
                    else
                    {
						respuesta = oError.GetXmlError("1", oM3Procesos.NDoc + " limite credito: "+ contenidoLimite);
					}	
                }
                else
                {
					respuesta = oError.GetXmlError("2", "Error en consulta: " + lsError);
				}		
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarValidacionInventarioEcc", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", accion + ": " + ex.Message);
			}
			return respuesta;
		}

		/// <summary>
		/// When every child of the parent process has finished, moves the parent to new states. The
		/// parent is named by this process's PROCESO_ORIG dynamic, and the move goes through
		/// RegistroEventoM3. The CambiosEstado setting is JSON carrying IDProceso, used to load the
		/// parent, and EstadosDestino. If some child is still open, the answer stays OK and the
		/// parent is left unchanged.
		/// </summary>
		public XmlDocument procesarTrxPapaSiHijosFinalizados(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			Trace.we7Trace.GetInstance.escribir(0, "procesarTrxPapaSiHijosFinalizados", "Entro");
			var respuesta = new XmlDocument();
			try
			{
				var dinamicaProcOrig = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre.Equals("PROCESO_ORIG"));
				var procTrxPapa = new XmlDocument();
				// An empty PROCESO_ORIG, or one containing "CUP", skips the whole action and
				// answers OK.
				if (dinamicaProcOrig != null && dinamicaProcOrig.Valor != "" && !dinamicaProcOrig.Valor.Contains("CUP"))
				{
					Trace.we7Trace.GetInstance.escribir(1, "procesarTrxPapaSiHijosFinalizados", "Encontre dinamica PROCESO_ORIG");
					var adicionalCambioEstados = oAdicionales.Find(x => x.Atributo == "CambiosEstado");
					var contenidoCambioEstados = adicionalCambioEstados == null ? "" : adicionalCambioEstados.Valor;
					var adicionalHijosApl = oAdicionales.Find(x => x.Atributo == "ProcHijosApl");
					var contenidoHijosApl = adicionalHijosApl == null ? "" : adicionalHijosApl.Valor;
					respuesta = oError.GetXmlError("0", "OK");
					if (contenidoCambioEstados != null)
					{
						JObject o = JObject.Parse(contenidoCambioEstados);
						Trace.we7Trace.GetInstance.escribir(1, "procesarTrxPapaSiHijosFinalizados", contenidoCambioEstados);
						// The parent is loaded as XML by its IdM3 and the IDProceso from the JSON,
						// then turned into an M3Procesos through cargarDesdeXML.
						procTrxPapa = GetProcesoM3ByIdM3(dinamicaProcOrig.Valor, o["IDProceso"].ToString());
						M3Procesos oProcesoPapa = new M3Procesos();
						oProcesoPapa = oProcesoPapa.cargarDesdeXML(procTrxPapa.InnerXml);
						oCmdEjecutar.Parameters.Clear();
						oCmdEjecutar.CommandType = CommandType.Text;
						oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
						oCmdEjecutar.Parameters.AddWithValue("@idM3", oProcesoPapa.IdM3 ?? "");
						long lError = 0;
						string lsError = "";
						var sql = "SELECT DIN.IDM3,TP.ESTADO FROM M3PROCESOS M3P WITH(NOLOCK) ";
						sql += "INNER JOIN M3PDINAMICAS DIN WITH(NOLOCK) ON M3P.IDKATIOS = DIN.IDKATIOS AND M3P.IDM3 = DIN.VALOR AND DIN.Nombre = 'PROCESO_ORIG' ";
						sql += @"INNER JOIN TPROCESOS TP WITH(NOLOCK) ON M3P.IDKATIOS = TP.IDKATIOS AND TP.CTIVO = DIN.IDM3 ";
						// With ProcHijosApl set, only children whose TPROCESOS IDPROCESO equals it
						// are counted, so children of other process types do not hold the parent
						// back.
						if (contenidoHijosApl != "")
						{
							sql += "AND TP.IDPROCESO = @idProcesoHijos";
							oCmdEjecutar.Parameters.AddWithValue("@idProcesoHijos", contenidoHijosApl ?? "");
						}
						sql += " WHERE M3P.IdLorrinix = @idLorrinix AND M3P.IDM3 = @idM3 for xml raw('PROCESOS'), ROOT('RESPUESTA'), TYPE";
						string lsRespuesta = loSQL.sql_SeleccionValor(sql, oCmdEjecutar, ref lError, ref lsError);
						Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", lsRespuesta);
						if (lError != 0)
						{
							respuesta = oError.GetXmlError("2", "Error en consulta");
						}
						else
						{
							bool todosProcesados = true;
							string idProcesoNoProcesado = "";
							XmlDocument documentoRes = new XmlDocument();
							documentoRes.LoadXml(lsRespuesta);
							foreach (XmlNode item in documentoRes.SelectNodes("RESPUESTA/PROCESOS"))
							{
								if (!item.Attributes["ESTADO"].Value.Equals("Terminado"))
								{
									idProcesoNoProcesado = item.Attributes["IDM3"].Value;
									Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", "No terminado: " + idProcesoNoProcesado);
									todosProcesados = false;
									break;
								}
							}
							if (todosProcesados)
							{
								// EstadosDestino is "estado,subestado". For example, "A,B" sets
								// EstadoDes to A and SubEstadoDes to B. With fewer than two parts,
								// estados[1] throws and the catch answers 999.
								string[] estados = o["EstadosDestino"].ToString().Split(',');
								oProcesoPapa.SubEstadoDes = estados[1];
								oProcesoPapa.EstadoDes = estados[0];
								// The parent's event is registered on the caller's command, and
								// its result document becomes this action's answer.
								respuesta = RegistroEventoM3(oProcesoPapa, oCmdEjecutar);
							}	
						}
					}
				}
				else
				{
					Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", "No encontre dinamica PROCESOS_HIJOS");
					respuesta = oError.GetXmlError("0", "OK");
				}
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarValidacionHijosProcesados", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", accion + ": " + ex.Message);
			}
			Trace.we7Trace.GetInstance.escribir(0, "procesarValidacionHijosProcesados", "Salio");
			return respuesta;
		}

		/// <summary>
		/// Adds IdM3 and a comma to the PROCESOS_HIJOS dynamic of the parent named by this
		/// process's PROCESO_ORIG dynamic. For example, "M3A1," becomes "M3A1,M3A2,". It uses its
		/// own connection and answers 0 or 2, or 999 on an exception.
		/// </summary>
		public XmlDocument actualizarProcesoPadreConHijos(string IdM3)
		{
			Trace.we7Trace.GetInstance.escribir(0, "actualizarProcesoPadreConHijos", "Entro");
			var respuesta = new XmlDocument();
			string lsSQL;
			string lsError = "";
			long lError = 0;

			GSQL loSQL = new GSQL(gsConexion);
			SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);

			try
			{
				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = CommandType.Text;
				oCmdEjecutar.Parameters.AddWithValue("@idLorrinix", gsIdkatios ?? "");
				oCmdEjecutar.Parameters.AddWithValue("@idM3", IdM3 ?? "");
				// The update goes through the child's PROCESO_ORIG row to reach the parent's
				// PROCESOS_HIJOS row. If the parent has no such dynamic, no row changes and the
				// answer is still OK.
				lsSQL = "UPDATE DIN2 ";
				lsSQL = lsSQL + "SET DIN2.Valor = DIN2.Valor + @idM3 + ',' ";
				lsSQL = lsSQL + "FROM M3PROCESOS M3P WITH(NOLOCK) ";
				lsSQL = lsSQL + "INNER JOIN M3PDINAMICAS DIN WITH(NOLOCK) ON M3P.IDKATIOS = DIN.IDKATIOS AND M3P.IDM3 = DIN.IdM3 AND DIN.Nombre = 'PROCESO_ORIG' ";
				lsSQL = lsSQL + "INNER JOIN M3PDINAMICAS DIN2 ON DIN2.IDKATIOS = DIN.IDKATIOS AND DIN.VALOR = DIN2.IDM3 AND DIN2.Nombre = 'PROCESOS_HIJOS' ";
				lsSQL = lsSQL + "WHERE M3P.IdLorrinix = @idLorrinix AND M3P.IDM3 = @idM3";
				loSQL.SQL_EjecutaSentencia(lsSQL, oCmdEjecutar, ref lError, ref lsError);
				Trace.we7Trace.GetInstance.escribir(1, "procesarValidacionHijosProcesados", lsError);
				if (lError != 0)
				{
					respuesta = oError.GetXmlError("2", "Error en actualizacion");
				}
				else
				{
					respuesta = oError.GetXmlError("0", "OK");
				}
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarValidacionHijosProcesados", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", "procesarValidacionHijosProcesados: " + ex.Message);
			}
			Trace.we7Trace.GetInstance.escribir(0, "procesarValidacionHijosProcesados", "Salio");
			// The connection is closed after the catch, so it is released on both the success path
			// and the exception path.
			loSQL.closeConnection();
			return respuesta;
		}

		/// <summary>
		/// Routes an FE action by the text after the first '-' in accion; for example,
		/// "FE-CPXFECHA" runs the invoice-payment registration.
		/// </summary>
		public XmlDocument procesarAccionesFE(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			var respuesta = new XmlDocument();
			var ls = accion.Split('-');
			try
			{
				// An accion without '-' has no ls[1], and the resulting exception is answered with
				// 999.
				switch (ls[1])
				{
					case "CPXFECHA":
						respuesta = procesarAccionPagarFacturasPorFechas(oM3Procesos, oAdicionales, accion, oCmdEjecutar, loSQL);
						break;
					default:
						Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarAccionesValidacion", "No se encontro accion: " + accion);
						// An unknown sub-action answers ERROR 0 with an empty message, so it does
						// not stop the event.
						respuesta = oError.GetXmlError("0", "");
						break;
				}
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "RNM3.procesarAccionesValidacion", "Excepcion: " + ex.Message);
				respuesta = oError.GetXmlError("999", accion + ": " + ex.Message);
			}
			return respuesta;
		}

		public XmlDocument procesarAccionPagarFacturasPorFechas(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
		{
			Trace.we7Trace.GetInstance.escribir(2, "RNM3.procesarAccionPagarFacturasPorFechas", "Entro");
			var respuesta = new XmlDocument();
			var docFactFe = new XmlDocument();
			XmlDocument docM3;
			M3PEncItems oIProceso;
			double iContLote = 0;
			try
			{
				// The invoice list is built here as XML. Each FE node carries IDM3, UUID, FOLIO,
				// VALORANTERIOR, VALORPAGADO, VALORACTUAL and NUMPAGO.
				string sFPsMarcadas = "<RESPUESTA>";
				sFPsMarcadas += "<FE IDM3=\"M3A003000147\" UUID=\"ASDF-QWER-GHJK-TYUI\" FOLIO=\"61\" VALORANTERIOR=\"100\" VALORPAGADO=\"100\" VALORACTUAL=\"0\" NUMPAGO=\"2\" />";
				sFPsMarcadas += "<FE IDM3=\"M3A003000148\" UUID=\"ASDF-QWER GHJK-1234\" FOLIO=\"62\" VALORANTERIOR=\"1000\" VALORPAGADO=\"1000\" VALORACTUAL=\"0\" NUMPAGO=\"2\" />";
				sFPsMarcadas += "<FE IDM3=\"M3A003000149\" UUID=\"ASDF-QWER 5678-1234\" FOLIO=\"63\" VALORANTERIOR=\"2000\" VALORPAGADO=\"300\" VALORACTUAL=\"1700\" NUMPAGO=\"1\" />";
				sFPsMarcadas += "</RESPUESTA>";
				docFactFe.LoadXml(sFPsMarcadas);
				// The process is serialized once before the loop, so items added in the loop do
				// not change what the REG settings read.
				docM3 = oM3Procesos.serializar(oM3Procesos);
				foreach (XmlNode oFact in docFactFe.SelectSingleNode("RESPUESTA"))
				{
					iContLote++;
					oIProceso = new M3PEncItems();
					oIProceso.IdProducto = GetValorAdicionales(oAdicionales, "REGIdProducto", docM3);
					oIProceso.Lote = GetValorAdicionales(oAdicionales, "REGLote", docM3);
					// Items are numbered from 1 in list order, so three invoices get ID 1, 2 and 3
					// whatever the process already holds.
					oIProceso.ID = iContLote;
					oIProceso.Nombre = GetValorAdicionales(oAdicionales, "REGNombre", docM3);
					oIProceso.DetalleItems = CrearDetalleRegistroCP(oFact, oAdicionales, docM3);
					oIProceso.M3PDinamByActividad = CrearDinamicasCP(oFact);
					oM3Procesos.M3ENC.Add(oIProceso);
				}
				respuesta = oError.GetXmlError("0", "OK");
			}
			catch (Exception ex)
			{
				// Unlike the other actions, an exception here answers ERROR 1 with the bare
				// message, and items added before the failure stay in M3ENC.
				respuesta = oError.GetXmlError("1", ex.Message);
			}
			return respuesta;
		}

		/// <summary>
		/// Value of one REG setting read against the process, as the registration action reads it.
		/// </summary>
		private string GetValorAdicionales(List<AdicAccionesProc> oAdicionales, string sNombreAtr, XmlDocument xProceso)
		{
			// A new M3RegistroRN is built on this instance for each call, so the registration
			// logic sees the same connection settings.
			return new Registro.M3RegistroRN(this).GetValorAdicionales(oAdicionales, sNombreAtr, xProceso);
		}

		/// <summary>
		/// Detail lines of one paid invoice: the @DET_ settings, as in the registration action, but
		/// with their XPaths read against the invoice node (FE) instead of the process.
		/// </summary>
		private List<M3PDetalleItems> CrearDetalleRegistroCP(XmlNode oFact, List<AdicAccionesProc> oAdicionales, XmlDocument docM3)
		{
			var docFact = new XmlDocument();
			// Importing the invoice node as the document root makes the @DET_ XPaths resolve
			// against the FE attributes.
			docFact.AppendChild(docFact.ImportNode(oFact, true));
			return new Registro.M3RegistroRN(this).CrearDetalleRegistro(oAdicionales, docFact);
		}

		/// <summary>
		/// One dynamic per attribute of the paid invoice node (IDM3, UUID, FOLIO, amounts, payment
		/// number), named after the attribute.
		/// </summary>
		private List<M3PDinamByActividad> CrearDinamicasCP(XmlNode oFact)
		{
			var lDinamicas = new List<M3PDinamByActividad>();
			// Each attribute becomes a dynamic whose IdDinamica and Nombre are both the attribute
			// name; for example, FOLIO="61" gives a dynamic FOLIO with value 61.
			foreach (XmlAttribute xAtributo in oFact.Attributes)
			{
				lDinamicas.Add(new M3PDinamByActividad { IdDinamica = xAtributo.Name, Nombre = xAtributo.Name, Valor = xAtributo.Value });
			}
			return lDinamicas;
		}
	}
}
