/*
 * Wraps stored procedures for location configuration, invoicing data, product lookups, promotions
 * and the web catalogue. Each method builds its own stored-procedure command on a
 * WE8Persistencia.GSQL created from gsConexion; the exception is M3_UPDATEFEGENERADA, which uses
 * the command and GSQL the caller passes in. Every command built here sends gsIdkatios as its
 * first parameter, under one of four names. Failure is reported in three ways: some methods return
 * null, most return a RESPUESTA document with ERROR and DESCRIPCION nodes, and
 * upd_JConf_M3Ubicaciones returns the error code as text. updatJConfigByUbicacion merges one JSON
 * record into each chosen location's configuration and saves it through upd_JConf_M3Ubicaciones,
 * while Get_M3ProductoEspecByCode and getXmlProductosHijos call each other to expand child
 * products inside a product document.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using WE8Persistencia;
using M3.Models.Maestro;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace M3.Negocio
{
	public partial class RNM3Maestro
	{
		/// <summary>
		/// Runs get_XmlConfig_x_IdUbicacion, takes its result as one string through
		/// sql_valorSPQuery and parses it with LoadXml. The parse happens before lError is checked,
		/// so a reply that is not well-formed XML makes LoadXml throw, and the catch returns null.
		/// A nonzero lError also returns null. On both paths the connection is closed before
		/// returning.
		/// </summary>
		public XmlDocument get_XmlConfig_x_IdUbicacion(string id_ubicacion)
		{
			XmlDocument xmlDoc = new XmlDocument();
			string sRespuesta;
			XmlDocument xmlRecords = new XmlDocument();
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				M3Ubicacion oUbicacion = new M3Ubicacion();
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "get_XmlConfig_x_IdUbicacion";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
				oParam.Value = id_ubicacion;

				sRespuesta = loSQL.sql_valorSPQuery(oCmdEjecutar, ref lError, ref sError);
				xmlDoc.LoadXml(sRespuesta);

				// The connection is closed before the error check so that the null return and the
				// document return both leave it closed.
				loSQL.closeConnection();
				if(lError != 0 || xmlDoc == null)
				{
					return null;
				}
				return xmlDoc;
			}
			catch (Exception)
			{
				if (loSQL != null) { loSQL.closeConnection(); }
				return null;
			}
		}

		/// <summary>
		/// Returns the document from getCFDIsXProceso for idProceso. It returns null when lError is
		/// set or anything throws, and it builds no RESPUESTA/ERROR node, so callers must treat
		/// null as the failure signal.
		/// </summary>
		public XmlDocument getCFDIsXProceso(string idProceso)
		{
			XmlDocument xmlDoc = new XmlDocument();
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				M3Ubicacion oUbicacion = new M3Ubicacion();
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "getCFDIsXProceso";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
				oParam.Value = idProceso;

				xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

				loSQL.closeConnection();
				if (lError != 0)
				{
					return null;
				}
				return xmlDoc;
			}
			catch (Exception)
			{
				if (loSQL != null) { loSQL.closeConnection(); }
				return null;
			}
		}

		/// <summary>
		/// Same pattern as getCFDIsXProceso, keyed on the RFC: it returns the procedure's document,
		/// or null on a nonzero lError or an exception.
		/// </summary>
		public XmlDocument getDatosFacturacionFromRFC(string rfc)
		{
			XmlDocument xmlDoc = new XmlDocument();
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				M3Ubicacion oUbicacion = new M3Ubicacion();
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "getDatosFacturacionFromRFC";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@RFC", System.Data.SqlDbType.VarChar);
				oParam.Value = rfc;

				xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

				loSQL.closeConnection();
				if (lError != 0)
				{
					return null;
				}
				return xmlDoc;
			}
			catch (Exception)
			{
				if (loSQL != null) { loSQL.closeConnection(); }
				return null;
			}
		}

		/// <summary>
		/// Unlike the lookups above, this method does not return null or the procedure's own
		/// document. It replies with a RESPUESTA whose ERROR is 0 on success, 104 when lError is
		/// set (sError goes into DESCRIPCION), or 1005 when an exception is thrown (its message
		/// goes into DESCRIPCION). The 104 and 1005 cases are also written to we7Trace with the
		/// RFC.
		/// </summary>
		public XmlDocument actualizarRFC(string sRFC, string sRegFiscal, string sCodArea, string sRazonSocial)
		{
			XmlDocument xmlDoc = new XmlDocument();
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				M3Ubicacion oUbicacion = new M3Ubicacion();
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "actualizarRFC";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@RFC", System.Data.SqlDbType.VarChar);
				oParam.Value = sRFC;

				// sCodArea is bound to @CODPOSTAL. Stored-procedure parameters are matched by
				// name, so the order of these Add calls does not matter to the procedure.
				oParam = oCmdEjecutar.Parameters.Add("@CODPOSTAL", System.Data.SqlDbType.VarChar);
				oParam.Value = sCodArea;

				oParam = oCmdEjecutar.Parameters.Add("@REGFISCAL", System.Data.SqlDbType.VarChar);
				oParam.Value = sRegFiscal;

				oParam = oCmdEjecutar.Parameters.Add("@RAZONSOCIAL", System.Data.SqlDbType.VarChar);
				oParam.Value = sRazonSocial;

				// The document returned here only matters through lError; it is replaced below by
				// a fixed status reply in both branches.
				xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

				loSQL.closeConnection();
				if (lError != 0)
				{
					xmlDoc = new XmlDocument();
					xmlDoc.LoadXml("<RESPUESTA><ERROR>104</ERROR><DESCRIPCION>Error actualizarRFC - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
					Trace.we7Trace.GetInstance.escribir(1, "actualizarRFC", "Error en RFC: " + sRFC + " -- " + sError);
				}
				else
				{
					xmlDoc = new XmlDocument();
					xmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
				}
			}
			catch (Exception oEx)
			{
				// This closes the connection even when the failure happened before the command
				// ran, because loSQL is created outside the try.
				if (loSQL != null) { loSQL.closeConnection(); }

				xmlDoc = new XmlDocument();
				xmlDoc.LoadXml("<RESPUESTA><ERROR>1005</ERROR><DESCRIPCION>Error actualizarRFC - CATCH:" + oEx.Message + "</DESCRIPCION></RESPUESTA>");
				Trace.we7Trace.GetInstance.escribir(1, "actualizarRFC", "Error en CATCH: " + sRFC + " -- " + oEx.Message);
			}
			return xmlDoc;
		}

		/// <summary>
		/// Actualiza el JCONFIG de una ubicacion. 
		/// Si id_ubicacion = "*" entonces actualiza todas.
		/// </summary>
		/// <param name="jParams"></param>
		/// <param name="sEstructura"></param>
		public string updatJConfigByUbicacion(JObject jParams, string sEstructura)
		{
			List<M3Ubicacion> lstUbicaciones;
			String sRespuesta = "";
			// jParams must carry IdUbicacion and Registro. Registro is read as text and parsed
			// into an object, and its "id" becomes the matching key. These reads are outside the
			// try, so a missing key or a bad Registro throws to the caller instead of producing
			// the "Error no controlado" text.
			string idUbicacion = jParams["IdUbicacion"].ToString();
			JArray jArrayConfEstructura;
			JObject jLoadUbicacion;
			JObject jParamRegistroCompleto = JObject.Parse(jParams["Registro"].ToString());
			string ordenamiento = jParamRegistroCompleto["id"].Value<string>();
			bool bRegistroActualizado = false;

			try
			{
				//Escoge las ubicaciones a actualizar
				if (idUbicacion == "*") { lstUbicaciones = this.getAll_M3Ubicaciones().M3UBICACION; }
				else
				{
					lstUbicaciones = new List<M3Ubicacion>();
					lstUbicaciones.Add(this.get_M3Ubicaciones(idUbicacion));
				}

				// An empty location list skips the loop, so the method returns the empty string it
				// started with.
				foreach (M3Ubicacion oUbicacion in lstUbicaciones)
				{
					//Regenera el json completo con la nueva configuracion
					jArrayConfEstructura = new JArray();
					// The flag is reset for each location so that a match in one location cannot
					// suppress the append in the next.
					bRegistroActualizado = false;
					jLoadUbicacion = JObject.Parse(oUbicacion.JConfiguracion);
					// sRespuesta briefly holds the text of the array stored under sEstructura; it
					// is overwritten by the update result at the end of this iteration. A
					// configuration without that key makes the indexer yield null, and ToString on
					// it throws into the catch.
					sRespuesta = JObject.Parse(oUbicacion.JConfiguracion)[sEstructura].ToString();

					// Rebuilds the array. Every entry whose "id" equals the incoming id is
					// replaced by the whole incoming record, and other entries are copied
					// unchanged. Example: [{id:"1"},{id:"2"}] with record {id:"2",x:5} becomes
					// [{id:"1"},{id:"2",x:5}], while record {id:"3"} is not matched and is
					// appended, giving three entries. Positions are kept, and an entry with no
					// "id" would throw on Value.
					foreach (var json in JArray.Parse(sRespuesta))
					{
						if (json["id"].Value<string>() == ordenamiento) { bRegistroActualizado = true; jArrayConfEstructura.Add(jParamRegistroCompleto); }
						else { jArrayConfEstructura.Add(json); }
					}
					if (!bRegistroActualizado) { jArrayConfEstructura.Add(jParamRegistroCompleto); }

					// Only the sEstructura key is replaced; every other part of the location's
					// configuration is written back as it was parsed.
					jLoadUbicacion[sEstructura] = jArrayConfEstructura;

					// Each location is saved as soon as it is rebuilt. An exception in a later
					// location therefore leaves the earlier ones already written, and only the
					// result for the last location processed is returned.
					sRespuesta = this.upd_JConf_M3Ubicaciones(oUbicacion.IDUbicacion, jLoadUbicacion.ToString());
				}

			}
			catch (System.Exception oEx)
			{
				sRespuesta = "Error no controlado: " + oEx.Message;
			}
			return sRespuesta;
		}

		/// <summary>
		/// Actualiza el JCONFIG de la ubicacion indicada
		/// </summary>
		/// <param name="sIdUbicacion"></param>
		/// <param name="sJConf"></param>
		/// <returns></returns>
		private string upd_JConf_M3Ubicaciones(string sIdUbicacion, string sJConf)
		{
			XmlDocument xmlRecords;
			String sError = "";

			try
			{
				// loSQL is created inside the try here, so the catch cannot close it; the catch
				// just returns null.
				WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
				Int64 lError = 0;
				string vError = "";
				M3Ubicacion oUbicacion = new M3Ubicacion();
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref vError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "upd_JConf_M3Ubicaciones";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
				oParam.Value = sIdUbicacion;

				oParam = oCmdEjecutar.Parameters.Add("@JCONF", System.Data.SqlDbType.Text);
				oParam.Value = sJConf;

				// JCONF is sent as SqlDbType.Text so that a whole configuration JSON fits. The
				// returned document is not read; only lError decides the reply.
				xmlRecords = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref vError, false, false);

				// Replies "0" on success, or the decimal text of lError otherwise (for example
				// "104"), which updatJConfigByUbicacion passes on to its caller.
				if (lError == 0)
				{
					sError = "0";
				}
				else
				{
					sError = lError.ToString();
				}
				loSQL.closeConnection();
				return sError;

			}
			catch (Exception)
			{
				return null;
			}
		}

		/// <summary>
		/// Obtiene el path del server de imagenes desde el server de base de datos
		/// </summary>
		public string get_PathServidorImagenes()
		{
			XmlDocument xmlRecords;
			String sError = "";

			try
			{
				WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
				Int64 lError = 0;
				string vError = "";
				M3Ubicacion oUbicacion = new M3Ubicacion();
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref vError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "Get_PathServidorImagenes";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				// The XML result is only read for one attribute. sError is reused to hold that
				// path value, not an error.
				xmlRecords = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref vError, false, false);

				// Each step of the path is checked in turn: the document, the
				// RESPUESTA/TVERSIONAPL node, and its PATHSERV attribute. A missing piece returns
				// null instead of throwing.
				if (lError == 0 && xmlRecords != null && xmlRecords.SelectSingleNode("RESPUESTA/TVERSIONAPL") != null && xmlRecords.SelectSingleNode("RESPUESTA/TVERSIONAPL").Attributes["PATHSERV"] != null)
				{
					sError = xmlRecords.SelectSingleNode("RESPUESTA/TVERSIONAPL").Attributes["PATHSERV"].Value;
				}
				else
				{
					sError = null;
				}
				loSQL.closeConnection();
				return sError;

			}
			catch (Exception)
			{
				return null;
			}
		}

		/// <summary>
		/// Looks up one product by code, location and an optional price-list date; fechaLPrecio
		/// defaults to "" and is passed on unchanged. On success the document is expanded in place
		/// by getXmlProductosHijos. It is then rejected with ERROR 100 if RESPUESTA holds more than
		/// one child, and any exception yields ERROR 9999. In every case the caller gets a
		/// RESPUESTA document.
		/// </summary>
		public XmlDocument Get_M3ProductoEspecByCode(string sCode, string id_ubicacion, string fechaLPrecio = "")
		{

			XmlDocument xmlRespuesta;
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "Get_M3ProductoEspecByCode";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@CODIGO", System.Data.SqlDbType.VarChar);
				oParam.Value = sCode;

				oParam = oCmdEjecutar.Parameters.Add("@ID_UBICACION", System.Data.SqlDbType.VarChar);
				oParam.Value = id_ubicacion;

				oParam = oCmdEjecutar.Parameters.Add("@FechaLPrecio", System.Data.SqlDbType.VarChar);
				oParam.Value = fechaLPrecio;

				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				else
				{
					// The return value is ignored because getXmlProductosHijos edits and returns
					// this same document instance.
					getXmlProductosHijos(xmlRespuesta, id_ubicacion);
				}
				// Applies only when no ERROR node exists, which covers the success branch. Two
				// rows for the same code (two children under RESPUESTA) become ERROR 100 and are
				// logged. A result with no RESPUESTA root throws on ChildNodes and ends as 9999.
				if (xmlRespuesta.SelectSingleNode("RESPUESTA/ERROR") == null && xmlRespuesta.SelectSingleNode("RESPUESTA").ChildNodes.Count > 1)
				{ // SI VA MAS ALLA DE 1 REGISTRO HAY ERROR
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>100</ERROR><DESCRIPCION>El producto está maL configurado</DESCRIPCION></RESPUESTA>");
					Trace.we7Trace.GetInstance.escribir(1, "Get_M3ProductoEspecByCode", "Error en producto=" + sCode + " -- Puede que exista multiples veces en M3PRDGRP");
				}
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			// Placed after the try/catch so that the connection is closed on the success, error
			// and exception paths alike.
			loSQL.closeConnection();
			return xmlRespuesta;
		}

		/// <summary>
		/// Fills three kinds of placeholder nodes with the RESPUESTA children of a fresh lookup,
		/// editing xmlOriginal in place and returning the same object. M3PACK nodes are filled by
		/// SKUHIJO through Get_M3ProductoEspecByCode, M3PrdAsociado nodes by SKUHIJO through
		/// M3GetProductoBySKU, and M3PrdGrpAsociado nodes by SKP1HIJO and TIPOHIJO through
		/// M3GetProductoBySKP1. Because Get_M3ProductoEspecByCode calls back into this method, a
		/// pack inside a pack is expanded too, one level per call.
		/// </summary>
		public XmlDocument getXmlProductosHijos(XmlDocument xmlOriginal, string sUbicacion)
		{
			XmlDocument xmlNetoAux;
			foreach (XmlNode xmlPack in xmlOriginal.SelectNodes("RESPUESTA/M3GRP/M3PGL/M3PACK"))
			{
				// fechaLPrecio is passed as "", so child packs do not receive the parent's
				// price-list date. A failed child lookup returns a RESPUESTA with ERROR and
				// DESCRIPCION, and those become the pack's content.
				xmlNetoAux = Get_M3ProductoEspecByCode(xmlPack.Attributes["SKUHIJO"].Value, sUbicacion, "");
				// Setting InnerXml replaces the node's children but keeps its attributes, so
				// SKUHIJO remains on the expanded node. A missing SKUHIJO attribute throws a
				// NullReferenceException when .Value is read.
				xmlPack.InnerXml = xmlNetoAux.SelectSingleNode("RESPUESTA").InnerXml;
			}

			foreach (XmlNode xmlPrdAsociado in xmlOriginal.SelectNodes("RESPUESTA/M3GRP/M3PGL/M3PrdAsociado"))
			{
				xmlNetoAux = M3GetProductoBySKU(xmlPrdAsociado.Attributes["SKUHIJO"].Value, sUbicacion, "1", "-1", "");
				xmlPrdAsociado.InnerXml = xmlNetoAux.SelectSingleNode("RESPUESTA").InnerXml;
			}

			foreach (XmlNode xmlPrdGrpAsociado in xmlOriginal.SelectNodes("RESPUESTA/M3GRP/M3PrdGrpAsociado"))
			{
				xmlNetoAux = M3GetProductoBySKP1(xmlPrdGrpAsociado.Attributes["SKP1HIJO"].Value, xmlPrdGrpAsociado.Attributes["TIPOHIJO"].Value, sUbicacion, "1", false);
				xmlPrdGrpAsociado.InnerXml = xmlNetoAux.SelectSingleNode("RESPUESTA").InnerXml;
			}
			return xmlOriginal;
		}

		#region PROMOCIONES
		public XmlDocument M3_GetPromocionesMaestro()
		{
			XmlDocument xmlRespuesta;
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "M3_GetPromocionesMaestro";

				oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				
				loSQL.closeConnection();
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}
		#endregion
		#region CATALOGO WEB
		/// <summary>
		/// Retorna todos los productos con datos de virtuemart
		/// </summary>
		/// <returns></returns>
		public XmlDocument M3_GetAllProductos()
		{
			XmlDocument xmlRespuesta;
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "M3_GetAllProductos";

				oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

				// On success the procedure's document is returned right away, after closing. On
				// failure the built RESPUESTA/ERROR falls through to the second close and is
				// returned at the end.
				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				else
				{
					loSQL.closeConnection();
					return xmlRespuesta;
				}
				loSQL.closeConnection();
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}

		/// <summary>
		/// Retorna todas las ubicaciones que tengan informacion suficiente para ser conectados a un satelite de m3central
		/// </summary>
		/// <returns></returns>
		public XmlDocument M3_GetAllUbicacionesByFE()
		{
			XmlDocument xmlRespuesta;
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "M3_GetAllUbicacionesByFE";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				// Uses sql_SeleccionRegistrosXMLExplicit rather than the V2 variant. This is the
				// document that M3_GetAllUbicacionesByFEObject deserializes, so its M3UBICACION
				// nodes must keep the shape ListUbicaciones expects.
				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				else
				{
					loSQL.closeConnection();
					return xmlRespuesta;
				}
				loSQL.closeConnection();
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}

		/// <summary>
		/// Retorna las ubicaciones activas para mostrar disponibilidad
		/// </summary>
		/// <returns></returns>
		public XmlDocument getUbicacionesWeb()
		{
			XmlDocument xmlRespuesta;
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "m3_getUbicacionesWeb";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				// Same success and error flow as M3_GetAllProductos, with only gsIdkatios as
				// input.
				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				else
				{
					loSQL.closeConnection();
					return xmlRespuesta;
				}
				loSQL.closeConnection();
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}
		#endregion

		#region M3 INVENTARIOS WEB
		/// <summary>
		/// Retorna los datos de la ubicacion al que pertenece el IDUBICACION y IDHUB
		/// </summary>
		/// <param name="sIdUbic"></param>
		/// <param name="sIdHub"></param>
		/// <returns></returns>
		public XmlDocument getUbicacionesYHub(string sIdUbic, string sIdHub)
		{
			XmlDocument xmlRespuesta;
			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "M3_GETUBICACIONYHUB";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
				oParam.Value = sIdUbic;

				// @IDHUB is typed Decimal but receives the string sIdHub. The string is converted
				// when the command runs, so sIdHub must hold numeric text.
				oParam = oCmdEjecutar.Parameters.Add("@IDHUB", System.Data.SqlDbType.Decimal);
				oParam.Value = sIdHub;

				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				// Closes on both the success and the lError paths; only an exception skips this
				// close.
				loSQL.closeConnection();
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}

		/// <summary>
		/// Busca si el codigo postal se enceuntra en alguna ubicacion
		/// </summary>
		/// <param name="codPostal"></param>
		/// <returns></returns>
		public XmlDocument getUbicacionesByCodPostal(string codPostal)
		{
			XmlDocument xmlRespuesta;

			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "m3_getUbicacionesByCodPostal";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@CODPOSTAL", System.Data.SqlDbType.VarChar);
				oParam.Value = codPostal;

				// Same flow as getUbicacionesWeb, with the postal code added as a VarChar
				// parameter.
				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				else
				{
					loSQL.closeConnection();
					return xmlRespuesta;
				}
				loSQL.closeConnection();
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}
		#endregion

		/// <summary>
		/// Obtiene las configuraciones de la ubicacion que solicita sincronizacion de Virtemart
		/// </summary>
		/// <param name="dIdUbicacion"></param>
		/// <returns></returns>
		public XmlDocument M3_GetUbicacionByFE(double dIdUbicacion)
		{
			XmlDocument xmlRespuesta;

			WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "M3_GetUbicacionByFE";

				oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
				// The double is turned into text with the current culture. For example, 15.0
				// becomes "15", and a fractional value would use that culture's decimal separator.
				oParam.Value = dIdUbicacion.ToString();

				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				else
				{
					loSQL.closeConnection();
					return xmlRespuesta;
				}
				loSQL.closeConnection();
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}

		/// <summary>
		/// Actualiza que ya se encuentra generado el CFDI en M3_DIARIOS
		/// </summary>
		/// <param name="sIDDiarios"></param>
		/// <param name="oCmdEjecutar"></param>
		/// <param name="loSQL"></param>
		/// <param name="sUUIDentificador"></param>
		/// <param name="dato2"></param>
		/// <param name="folio"></param>
		/// <returns></returns>
		public XmlDocument M3_UPDATEFEGENERADA(string sIDDiarios, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, string sUUIDentificador, string dato2, string folio = null)
		{
			// Runs on the caller's SqlCommand and GSQL, so it neither opens nor closes a
			// connection; the caller keeps ownership of both. Parameters.Clear wipes anything the
			// caller left on the command, so the command must be rebuilt before it is reused.
			XmlDocument xmlRespuesta;
			try
			{
				Int64 lError = 0;
				string sError = "";
				SqlParameter oParam = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "M3_UPDATEFEGENERADA";

				oParam = oCmdEjecutar.Parameters.Add("@iIdLorrinix", System.Data.SqlDbType.VarChar);
				oParam.Value = gsIdkatios;

				oParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar);
				oParam.Value = sIDDiarios;

				oParam = oCmdEjecutar.Parameters.Add("@sUUIDentificador", System.Data.SqlDbType.VarChar);
				oParam.Value = sUUIDentificador;

				oParam = oCmdEjecutar.Parameters.Add("@DATO2", System.Data.SqlDbType.VarChar);
				oParam.Value = dato2;

				oParam = oCmdEjecutar.Parameters.Add("@FOLIO", System.Data.SqlDbType.BigInt);
				// An empty folio is turned into null, the same as the parameter's default. Any
				// other text must parse as a whole number for the BigInt parameter.
				oParam.Value = folio == "" ? null : folio;

				xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

				if (lError != 0)
				{
					xmlRespuesta = new XmlDocument();
					xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
				}
				else
				{
					// The success path returns the procedure's document without closing anything.
					// The error paths also leave closing to the caller.
					return xmlRespuesta;
				}
			}
			catch (Exception oEx)
			{
				xmlRespuesta = new XmlDocument();
				xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION></RESPUESTA>");
			}
			return xmlRespuesta;
		}
		/// <summary>
		/// Obtiene todas las ubicaciones que tienen los datos necesarios para mandar l información a la central
		/// </summary>
		public List<M3Ubicacion> M3_GetAllUbicacionesByFEObject()
		{
			XmlDocument xmlRespuesta = new XmlDocument();
			ListUbicaciones ubicaciones = new ListUbicaciones();

			// Builds on the XML version. It returns null both when the reply has an ERROR node and
			// when it has no M3UBICACION rows, so an empty list and a failure look the same to
			// callers.
			xmlRespuesta = this.M3_GetAllUbicacionesByFE();
			if (xmlRespuesta.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlRespuesta.SelectNodes("/RESPUESTA/M3UBICACION").Count > 0)
			{
				// Deserialization runs only after at least one M3UBICACION node is confirmed. The
				// list returned is the M3UBICACION member of the deserialized ListUbicaciones.
				ubicaciones = ubicaciones.desSerializarM3Ubicacion(xmlRespuesta);
				return ubicaciones.M3UBICACION;
			}
			else
			{
				return null;
			}
        }
	}

}
