/*
 * Routes store and order operations for one company key to per-connection integration classes,
 * chosen by the upper-cased sConexion label. Most methods open a GSQL on the company database, run
 * a switch that hands that GSQL to the chosen class, close it and return a JObject. An unknown
 * label yields {"RESPUESTA": "NO SE ENCONTRO IDCONEXION"}. CrearProducto and actualizarOferta
 * first expand wildcard product requests through SQL into a PRDS list. GenerarHelisa fetches a
 * transaction over REST, flattens its items into 17-column rows and appends them through
 * generarExcelFromJson to a fresh copy of a template .xls file.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Web;
using System.Xml;
using Trace;
using WE8Persistencia;
using Newtonsoft.Json.Linq;
using M3.Negocio;
using M3.Models.Registro;
using WE8Generales;
using M3.Models;
using M3.Negocio.Integraciones;
using System.Configuration;
using System.IO;
using RestSharp;
using System.Net;
using Newtonsoft.Json;
using System.Data.SqlClient;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace Websites.Negocio
{
    /// <summary>
    /// One instance serves one company key. Every method builds its integration object anew from
    /// that key, so integration objects are never shared between calls.
    /// </summary>
    public class RNWebsites
    {
        #region "Constructor Miembros y Destructor"
        /// <summary>
        /// Company key received by the constructor. It is passed to every integration constructor
        /// and, escaped with EscaparSql, used as the IDKATIOS/IdLorrinix filter in the SQL built
        /// here.
        /// </summary>
        private readonly String gsIdkatios;
        private conectBD goConectBD;
        /// <summary>
        /// Shared result slot that CrearProducto, actualizarOferta and several dispatch methods
        /// reassign at their start. getLinkPago and relacionarProductos declare a local of the same
        /// name that hides it.
        /// </summary>
        private XmlDocument RptaQuery;
        private String gsConexion;

        /// <summary>
        /// The conectBD built from the key is kept in goConectBD. Each method calls getEmpresaBDat
        /// on it again to open its own GSQL, instead of reusing the value stored in gsConexion.
        /// </summary>
        public RNWebsites(string IdLorrinix)
        {
            gsIdkatios = IdLorrinix;
            goConectBD = new conectBD(gsIdkatios);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Escapa las comillas simples de un valor que se concatena en una sentencia SQL
        /// </summary>
        private static string EscaparSql(string sValor)
        {
            // Doubles every single quote so the value stays one SQL string literal, e.g. O'Neil
            // becomes O''Neil. A null input returns null, and C# concatenates null as empty text,
            // so the literal becomes ''.
            return sValor == null ? null : sValor.Replace("'", "''");
        }
        #endregion

        #region "Subir productos"
        /// <summary>
        /// Crear producto implementado en WOO desde T.S y de configuraciones en promociones. 
        /// </summary>
        /// <param name="jParams">
        /// "SKP1": [ "SK1P"] 
        /// </param>
        /// <returns></returns>
        public JObject CrearProducto(string sIdConexion, string sConexion, JObject jParams)
        {
            // o starts empty and is replaced either by an early "No hay productos marcados" reply
            // or by the integration's result.
            JObject o = new JObject();
            RptaQuery = new XmlDocument();
            string sSql;
            String sBaseDatos = goConectBD.getEmpresaBDat();
            // This single GSQL is used for the expansion queries and then passed into the
            // integration's CrearProducto. It is closed once at the end, or on an early return.
            GSQL en = new GSQL(sBaseDatos);
            #region Variables para el manejo de las bd y errores
            long ilError = 0;
            string sErrorDescripcion = "";
            #endregion
            // Opening of the PRDS array. Each product is appended as {"SKP1":"..."}, with a
            // trailing comma that is cut off before the array is closed.
            String sJson = "{\"PRDS\": [";
            // jParams must contain PRDS with a first element that has SKP1. "*" and "**" expand
            // into marked products, and any other value is passed on unchanged to the integration.
            Trace.we7Trace.GetInstance.escribir(1, "CrearProducto", "Entro IdConexion:" + sIdConexion + " Conexion "+sConexion+" Empresa :"+ gsIdkatios);
            // Primero valido si se debe crear uno o varios,
            // si es igual a * se consultan los marcados para subir a paginas
            if (jParams["PRDS"][0]["SKP1"].ToString() == "*")
            {
                // Keeps its own quotes because it is pasted directly into an SQL IN list. It is
                // only reassigned in the "MTS" branch, after the default query has already been
                // built.
                string SkPBDGN = "'1'"; // Bodega para consultar el saldo, se deja 1 por defecto
                string sPRDS = "";

                // METODO must be present whenever SKP1 is "*". Calling ToString on a missing
                // property fails before any query runs.
                Trace.we7Trace.GetInstance.escribir(1, "CrearProducto", "METODO:" + jParams["METODO"].ToString());
                if (jParams["METODO"].ToString().Equals("SKP1"))
                {
                    // SQL Server builds the whole reply as one JSON object: METODO 'SKP1' plus a
                    // RESPUESTA array of {SKP1, TIPO}. It lists groups whose parent attribute
                    // SHPF_PB equals '*' and that have no SHPF_IDV row, and the stock condition is
                    // commented out. These attribute names are fixed here rather than built from
                    // sIdConexion.
                    sSql = @"SELECT(
	                                        SELECT 
	                                        'SKP1' AS [METODO],
	                                        JSON_QUERY((SELECT DISTINCT 
		                                        GEN.SKP1 AS SKP1,
		                                        PAPA.TIPO AS TIPO
	                                        FROM M3PRDGRP GRP WITH(NOLOCK) 
	                                        INNER JOIN M3PRDGENERAL GEN WITH(NOLOCK) 
		                                        ON GRP.IDKATIOS = GEN.IDKATIOS 
		                                        AND GRP.SKP1 = GEN.SKP1 
	                                        LEFT JOIN M3PRDADICIONALES PAPA WITH(NOLOCK) 
		                                        ON GRP.IDKATIOS = PAPA.IDKATIOS 
		                                        AND GRP.SKP1 = PAPA.SKP1 
		                                        AND PAPA.ATRIBUTO = 'SHPF_PB' 
	                                        LEFT JOIN M3PGENADICIONALES HIJO WITH(NOLOCK) 
		                                        ON GRP.IDKATIOS = HIJO.IDKATIOS 
		                                        AND GEN.SKP1 = HIJO.SKU
		                                        AND HIJO.ATRIBUTO = 'SHPF_IDV'
	                                        LEFT JOIN M3SaldosItemUb SIU WITH(NOLOCK) 
		                                        ON SIU.IDKATIOS = GEN.IDKATIOS 
		                                        AND SIU.ITEM = GEN.SKU 
		                                        AND SIU.UBICACION IN ('1') 
		                                        AND SIU.CONCEPTO = 'CANTIDAD' 
	                                        WHERE GRP.IDKATIOS = '" + EscaparSql(gsIdkatios) + @"' 
		                                        and HIJO.VALOR is null 
		                                        and PAPA.VALOR = '*' 
		                                        --and cast(SIU.VALOR as numeric) > 0 
	                                        FOR JSON PATH)) AS [RESPUESTA]
	                                        FOR JSON PATH, WITHOUT_ARRAY_WRAPPER
                                        ) AS JSON";
                    // The returned JSON string replaces jParams outright. The integration
                    // therefore receives METODO and RESPUESTA keys instead of PRDS.
                    string json = en.sql_SeleccionValor(sSql, ref ilError, ref sErrorDescripcion);
                    en.closeConnection();
                    jParams = JObject.Parse(json);
                }
                else if (jParams["METODO"].ToString().Equals("UPC"))
                {
                    // Lists unlinked products that have a UPC code, positive stock at location '1'
                    // and a price in list '1'. SKU joins SKP1, SKP2 and SKP3 with no separator, so
                    // "100", "20" and "3" give "100203". Attribute names are sIdConexion plus
                    // "_PB" and "_IDV".
                    sSql = @"SELECT(
                                             SELECT 
                                            'UPC' AS [METODO],
                                            JSON_QUERY((SELECT DISTINCT 
	                                            CONCAT(GEN.SKP1, GEN.SKP2, GEN.SKP3) AS SKU,
	                                            CODS.VALOR AS UPC,
	                                            PRECIOS.PRECIO AS PRECIO,
	                                            SIU.VALOR AS CANTIDAD,
	                                            PAPA.TIPO AS TIPO
                                            FROM M3PRDGRP GRP WITH(NOLOCK) 
                                            INNER JOIN M3PRDGENERAL GEN WITH(NOLOCK) 
	                                            ON GRP.IDKATIOS = GEN.IDKATIOS 
	                                            AND GRP.SKP1 = GEN.SKP1 
                                            INNER JOIN M3CodsXPRD CODS WITH(NOLOCK) 
	                                            ON CODS.IDKATIOS = GEN.IDKATIOS 
	                                            AND CODS.SKU = GEN.SKU 
	                                            AND CODS.IdCodigo = 'UPC'
                                            INNER JOIN M3SaldosItemUb SIU WITH(NOLOCK) 
	                                            ON SIU.IDKATIOS = GEN.IDKATIOS 
	                                            AND SIU.ITEM = GEN.SKU 
	                                            AND SIU.UBICACION IN ('1') 
	                                            AND SIU.CONCEPTO = 'CANTIDAD'
	                                            and cast(SIU.VALOR as numeric) > 0 
                                            INNER JOIN M3PRDLISTA PRECIOS WITH(NOLOCK) 
	                                            ON PRECIOS.IDKATIOS = GEN.IDKATIOS 
	                                            AND PRECIOS.SKU = GEN.SKU 
	                                            AND PRECIOS.IDLISTA IN ('1')
                                            LEFT JOIN M3PRDADICIONALES PAPA WITH(NOLOCK) 
	                                            ON GRP.IDKATIOS = PAPA.IDKATIOS 
	                                            AND GRP.SKP1 = PAPA.SKP1 
	                                            AND PAPA.ATRIBUTO = '" + EscaparSql(sIdConexion) + @"_PB' 
                                            LEFT JOIN M3PGENADICIONALES HIJO WITH(NOLOCK) 
	                                            ON GRP.IDKATIOS = HIJO.IDKATIOS 
	                                            AND GEN.SKU = HIJO.SKU
	                                            AND HIJO.ATRIBUTO = '" + EscaparSql(sIdConexion) + @"_IDV' 
                                            WHERE GRP.IDKATIOS = '" + EscaparSql(gsIdkatios) + @"' 
	                                            and HIJO.VALOR is null 
	                                            and PAPA.VALOR = '*' 
                                            FOR JSON PATH)) AS [RESPUESTA]
                                            FOR JSON PATH, WITHOUT_ARRAY_WRAPPER)
                                        AS JSON";
                    string json = en.sql_SeleccionValor(sSql, ref ilError, ref sErrorDescripcion);
                    en.closeConnection();
                    // As with the SKP1 method, jParams becomes {METODO:'UPC', RESPUESTA:[...]} and
                    // PRDS is no longer present.
                    jParams = JObject.Parse(json);
                }
                else
                {
                    // Se consultan todos las los marcados para tienda 'IdConexion'
                    sSql = "SELECT distinct " +
                        "GEN.SKP1 AS SKP1, GEN.Tipo As TIPO, PAPA.VALOR " +
                        "FROM M3PRDGRP GRP WITH(NOLOCK) " +
                        "INNER JOIN M3PRDGENERAL GEN WITH(NOLOCK) " +
                            "ON GRP.IDKATIOS = GEN.IDKATIOS " +
                            "AND GRP.SKP1 = GEN.SKP1 " +
                        "LEFT JOIN M3PRDADICIONALES PAPA WITH(NOLOCK) " +
                            "ON GRP.IDKATIOS = PAPA.IDKATIOS " +
                            "AND GRP.SKP1 = PAPA.SKP1 " +
                            "AND PAPA.ATRIBUTO = '" + EscaparSql(sIdConexion) + "_PB' " +
                        "LEFT JOIN M3PGenAdicionales HIJO WITH(NOLOCK) " +
                            "ON HIJO.IDKATIOS = GEN.IDKATIOS " +
                            "AND HIJO.SKU = GEN.SKU " +
                            "AND HIJO.ATRIBUTO = '" + EscaparSql(sIdConexion) + "_IDV'" +
                        "LEFT JOIN M3SaldosItemUb SIU WITH(NOLOCK) " +
                            "ON SIU.IDKATIOS = GEN.IDKATIOS " +
                            "AND SIU.ITEM = GEN.SKU " +
                            "AND SIU.UBICACION IN (" + SkPBDGN + ") " +
                            "AND SIU.CONCEPTO = 'CANTIDAD' " +
                        "LEFT JOIN FILESYSTEM F WITH(NOLOCK) " +
                            "ON GEN.IDKATIOS = F.IDKATIOS " +
                            "AND F.PATH = CONCAT(GEN.TIPO, '/', GEN.SKP1, '/', GEN.SKP2) " +
                            "AND F.ESTADO = 'ACT' " +
                        "WHERE GRP.IDKATIOS = '" + EscaparSql(gsIdkatios) + "' " +
                            "and HIJO.VALOR is null " +
                            "and PAPA.VALOR = '*' " +
                            "and cast(SIU.VALOR as numeric) > 0 " +
                            "and F.IDKATIOS IS NOT NULL " +
                        "FOR XML RAW('SKP1'), ROOT('RESPUESTA'), TYPE;";

                    // For SKP1SKP2, only the JSON opening changes so that METODO reaches the
                    // integration. The query itself stays the default one unless the key is "MTS".
                    if (jParams["METODO"].ToString().Equals("SKP1SKP2"))
                    {
                        sJson = "{\"METODO\": \"SKP1SKP2\", \"PRDS\": [";
                    }

                    // For key "MTS" the query is rebuilt. It returns "SKP1;SKP2" as SKP1 (e.g.
                    // "100;20"), reads stock in locations '24' and '9', and accepts zero stock (>=
                    // 0).
                    if (gsIdkatios == "MTS")
                    {
                        SkPBDGN = "'24','9'";
                        sSql = "SELECT distinct " +
                        "CONCAT(GEN.SKP1,';',GEN.SKP2) AS SKP1, PAPA.VALOR " +
                        "FROM M3PRDGRP GRP WITH(NOLOCK) " +
                        "INNER JOIN M3PRDGENERAL GEN WITH(NOLOCK) " +
                            "ON GRP.IDKATIOS = GEN.IDKATIOS " +
                            "AND GRP.SKP1 = GEN.SKP1 " +
                        "LEFT JOIN M3PRDADICIONALES PAPA WITH(NOLOCK) " +
                            "ON GRP.IDKATIOS = PAPA.IDKATIOS " +
                            "AND GRP.SKP1 = PAPA.SKP1 " +
                            "AND PAPA.ATRIBUTO = '" + EscaparSql(sIdConexion) + "_PB' " +
                        "LEFT JOIN M3PGenAdicionales HIJO WITH(NOLOCK) " +
                            "ON HIJO.IDKATIOS = GEN.IDKATIOS " +
                            "AND HIJO.SKU = GEN.SKU " +
                            "AND HIJO.ATRIBUTO = '" + EscaparSql(sIdConexion) + "_IDV'" +
                        "LEFT JOIN M3SaldosItemUb SIU WITH(NOLOCK) " +
                            "ON SIU.IDKATIOS = GEN.IDKATIOS " +
                            "AND SIU.ITEM = GEN.SKU " +
                            "AND SIU.UBICACION IN (" + SkPBDGN + ") " +
                            "AND SIU.CONCEPTO = 'CANTIDAD' " +
                        "LEFT JOIN FILESYSTEM F WITH(NOLOCK) " +
                            "ON GEN.IDKATIOS = F.IDKATIOS " +
                            "AND F.PATH = CONCAT(GEN.TIPO, '/', GEN.SKP1, '/', GEN.SKP2) " +
                            "AND F.ESTADO = 'ACT' " +
                        "WHERE GRP.IDKATIOS = '" + EscaparSql(gsIdkatios) + "' " +
                            "and HIJO.VALOR is null " +
                            "and PAPA.VALOR = '*' " +
                            "and cast(SIU.VALOR as numeric) >= 0 " +
                            "and F.IDKATIOS IS NOT NULL " +
                        "FOR XML RAW('SKP1'), ROOT('RESPUESTA'), TYPE;";
                    }
                    Trace.we7Trace.GetInstance.escribir(4, "CrearProducto", "(*) Nuevos :" + sSql);
                    // An empty document means the query produced no rows. In that case the method
                    // closes the connection and replies without calling any integration.
                    RptaQuery = en.sql_SeleccionRegistrosXMLV2(sSql, ref ilError, ref sErrorDescripcion);

                    if (RptaQuery.InnerXml == "")
                    {
                        o = new JObject(new JProperty("RTA", "No hay productos marcados"));
                        en.closeConnection();
                        return o;
                    }
                    foreach (XmlNode Prd in RptaQuery.SelectNodes("RESPUESTA/SKP1"))
                    {
                        // Each row's SKP1 attribute becomes one array element. Under "MTS" that
                        // value already holds the "SKP1;SKP2" pair.
                        sPRDS = "{\"SKP1\":\"" + Prd.Attributes["SKP1"].InnerText + "\"},";
                        sJson += sPRDS;
                    }
                    // Removes the last comma and closes the array. For example, {"PRDS":
                    // [{"SKP1":"A"},{"SKP1":"B"}, becomes {"PRDS": [{"SKP1":"A"},{"SKP1":"B"}]}.
                    String sJsonFix = sJson.Substring(0, sJson.Length - 1);
                    sJson = sJsonFix + "]}";
                    Trace.we7Trace.GetInstance.escribir(2, "CrearProducto", "(*)Nuevos :" + sJson);
                    jParams = JObject.Parse(sJson);
                }
            }
            else if (jParams["PRDS"][0]["SKP1"].ToString() == "**")
            {
                // "**" takes every SKP1 that carries this connection's _PB attribute for the
                // company, ignoring stock and existing links. VALOR is returned so it can be split
                // below.
                sSql = "SELECT DISTINCT A.SKP1, A.VALOR FROM M3PRDADICIONALES A WITH(NOLOCK) " +
                    "WHERE A.SKP1 in (SELECT DISTINCT skp1 from M3PRDADICIONALES with(nolock) where ATRIBUTO = '" + EscaparSql(sIdConexion) + "_PB') " + 
                    " AND ATRIBUTO = '" + EscaparSql(sIdConexion) +
                    "_PB' and A.IDKATIOS = '" + EscaparSql(gsIdkatios) +
                    "' " +
                    " FOR XML RAW('SKP1'), ROOT('RESPUESTA'), TYPE;";
                Trace.we7Trace.GetInstance.escribir(2, "CrearProducto", "(**) Todos :" + sSql);
                RptaQuery = en.sql_SeleccionRegistrosXMLV2(sSql, ref ilError, ref sErrorDescripcion);

                if (RptaQuery.InnerXml == "")
                {
                    o = new JObject(new JProperty("RTA", "No hay productos marcados"));
                    en.closeConnection();
                    return o;
                }
                string sPRDS = "";
                // For SKP1SKP2, VALOR is read as a comma list of SKP2 values, and each value
                // yields its own element. SKP1 "A" with VALOR "10,20" gives "A;10" and "A;20".
                // METODO was not added to sJson on this path.
                if (jParams["METODO"].ToString().Equals("SKP1SKP2"))
                {
                    foreach (XmlNode Prd in RptaQuery.SelectNodes("RESPUESTA/SKP1"))
                    {

                        string[] aSkp2 = Prd.Attributes["VALOR"].InnerText.Split(',');
                        string sSkp1 = Prd.Attributes["SKP1"].InnerText;
                        foreach (string skp2 in aSkp2)
                        {
                            sPRDS = "{\"SKP1\":\"" + sSkp1 + ";"+skp2+"\"},";
                        sJson += sPRDS;
                        }
                    }
                }
                else
                {
                    foreach (XmlNode Prd in RptaQuery.SelectNodes("RESPUESTA/SKP1"))
                    {
                        sPRDS = "{\"SKP1\":\"" + Prd.Attributes["SKP1"].InnerText + "\"},";
                        sJson += sPRDS;
                    }
                }
                // Same trailing-comma trim as in the "*" path. The rebuilt list replaces jParams
                // for the dispatch below.
                String sJsonFix = sJson.Substring(0, sJson.Length - 1);
                sJson = sJsonFix + "]}";
                Trace.we7Trace.GetInstance.escribir(2, "CrearProducto", "(**)Todos :" + sJson);
                jParams = JObject.Parse(sJson);
            }


            // "SHIFY" and "SHOPIFY" both create RNShopify, and "SPML" and "ML" both create RNML.
            // Each integration receives the same open GSQL, which is closed after it returns.
            switch (sConexion.ToUpper())
            {
                case "WOO":
                    RNWoo RNWOO_CPRD = new RNWoo(gsIdkatios);
                    o = RNWOO_CPRD.CrearProducto(sIdConexion, jParams, en);
                    break;
                case "SHIFY":
                    RNShopify RNSHIFY_CPRD = new RNShopify(gsIdkatios, sIdConexion);
                    o = RNSHIFY_CPRD.CrearProducto(sIdConexion, jParams, en);
                    break;
                case "SPML":
                    RNML RNML_CPRD = new RNML(gsIdkatios);
                    o = RNML_CPRD.CrearProducto(sIdConexion, jParams, en);
                    break;
                case "ML":
                    RNML RNML_CPRD_ML = new RNML(gsIdkatios);
                    o = RNML_CPRD_ML.CrearProducto(sIdConexion, jParams, en);
                    break;
                case "VTEX":
                    RNVTex RNVTEX_CPRD = new RNVTex(gsIdkatios);
                    o = RNVTEX_CPRD.CrearProducto(sIdConexion, jParams, en);
                    break;
                case "SHOPIFY":
                    RNShopify RNSHOPIFY_CPRD_ML = new RNShopify(gsIdkatios, sIdConexion);
                    o = RNSHOPIFY_CPRD_ML.CrearProducto(sIdConexion, jParams, en);
                    break;
                default:
                    // Newtonsoft accepts the single-quoted JSON here, so this yields a RESPUESTA
                    // property.
                    o = JObject.Parse("{'RESPUESTA': 'NO SE ENCONTRO IDCONEXION'}");
                    break;
            }
            Trace.we7Trace.GetInstance.escribir(1, "CrearProducto", "Salio ");
            en.closeConnection();
            return o;
        }

        /// <summary>
        /// Only "WOO" is handled. No database connection is opened, and the integration receives
        /// only the connection id and jParams.
        /// </summary>
        public JObject limpiarProducto(string sIdConexion, string sConexion, JObject jParams)
        {
            JObject o = new JObject();
            switch (sConexion.ToUpper())
            {
                case "WOO":
                    RNWoo RNWOO_LPRD = new RNWoo(gsIdkatios);
                    o = RNWOO_LPRD.limpiarProducto(sIdConexion, jParams);
                    break;
                default:
                    o = JObject.Parse("{'RESPUESTA': 'NO SE ENCONTRO IDCONEXION'}");
                    break;
            }
            return o;
        }
        #endregion

        #region "Pedidos"

        /// <summary>
        /// Recibe los pedidos en la tienda
        /// </summary>
        public JObject traerProductos(string sIdConexion, string sConexion)
        {
            // Only the "WOO" branch assigns o. The "SHIFY" and "SPML" branches just construct an
            // object, and "IFOOD" runs TraerOrdenes without keeping a result, so those labels
            // return an empty JObject.
            RptaQuery = new XmlDocument();
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL en = new GSQL(sBaseDatos);
            JObject o = new JObject();

            switch (sConexion.ToUpper())
            {
                case "WOO":
                    RNWoo RNWOO_CPRD = new RNWoo(gsIdkatios);
                    o = RNWOO_CPRD.traerProductos(sIdConexion);
                    break;
                case "SHIFY":
                    RNShopify RNSHIFY_CPRD = new RNShopify(gsIdkatios, sIdConexion);
                    break;
                case "SPML":
                    RNML RNML_CPRD = new RNML(gsIdkatios);
                    break;
                case "IFOOD":
                    RNIfood RNIfood_TPD = new RNIfood(gsIdkatios,sIdConexion);
                    RNIfood_TPD.TraerOrdenes(sIdConexion,en);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            en.closeConnection();
            return o;
        }
        #endregion

        #region "Token"

        /// <summary>
        /// "RAPPI" and "IFOOD" call getToken, while "DIDI" and "UBER" call refreshToken. Each
        /// receives the GSQL, which is closed after the switch. RNDidi is constructed with null
        /// here, whereas the order methods pass the order JObject.
        /// </summary>
        public JObject token(string sIdConexion, string sConexion)
        {
            RptaQuery = new XmlDocument();
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL en = new GSQL(sBaseDatos);
            JObject o = new JObject();

            switch (sConexion.ToUpper())
            {
                case "RAPPI":
                    RNRapppi RNRapppi_TPD = new RNRapppi(gsIdkatios, sIdConexion);
                    o = RNRapppi_TPD.getToken(sIdConexion, en);
                    break;
                case "IFOOD":
                    RNIfood RNIfood_TPD = new RNIfood(gsIdkatios, sIdConexion);
                    o = RNIfood_TPD.getToken(sIdConexion, en);
                    break;
                case "DIDI":
                    RNDidi RNDD_TPD = new RNDidi(gsIdkatios,null);
                    o = RNDD_TPD.refreshToken(sIdConexion, en);
                    break;
                case "UBER":
                    RNUber RNUber = new RNUber(gsIdkatios);
                    o = RNUber.refreshToken(sIdConexion, en);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            en.closeConnection();
            return o;
        }
        #endregion
        #region "Cancelar Pedido"

        /// <summary>
        /// Only "IFOOD" is handled. The order JObject is passed through unchanged together with the
        /// open GSQL.
        /// </summary>
        public JObject cancelarOrden(string sIdConexion, string sConexion, JObject idOrden)
        {
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL en = new GSQL(sBaseDatos);
            JObject o = new JObject();

            switch (sConexion.ToUpper())
            {
                
                case "IFOOD":
                    RNIfood RNIfood_TPD = new RNIfood(gsIdkatios, sIdConexion);
                    o = RNIfood_TPD.cancelOrder(sIdConexion, idOrden, en);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            en.closeConnection();
            return o;
        }
        #endregion
        #region "Status de la tienda"

        /// <summary>
        /// Only "IFOOD" is handled. sIdUbi selects the location whose store status is requested.
        /// </summary>
        public JObject storeStatus(string sIdConexion, string sConexion, string sIdUbi)
        {
            RptaQuery = new XmlDocument();
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL en = new GSQL(sBaseDatos);
            JObject o = new JObject();

            switch (sConexion.ToUpper())
            {
                case "IFOOD":
                    RNIfood RNIfood_TPD = new RNIfood(gsIdkatios, sIdConexion);
                    o = RNIfood_TPD.storeStatus(sIdConexion, en, sIdUbi);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            en.closeConnection();
            return o;
        }
        #endregion
        #region "Informacion tienda"

        /// <summary>
        /// Only "IFOOD" is handled. It asks TraerInforMerchant for the location given by sIdUbi.
        /// </summary>
        public JObject infoMerchant(string sIdConexion, string sConexion, string sIdUbi)
        {
            RptaQuery = new XmlDocument();
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL en = new GSQL(sBaseDatos);
            JObject o = new JObject();

            switch (sConexion.ToUpper())
            {
                case "IFOOD":
                    RNIfood RNIfood_TPD = new RNIfood(gsIdkatios, sIdConexion);
                    o = RNIfood_TPD.TraerInforMerchant(sIdConexion, en, sIdUbi);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            en.closeConnection();
            return o;
        }
        #endregion

        #region "Confimar Pedido"
        /// <summary>
        /// Confirmation maps to a different method per label. For "IFOOD" it is EmpezarPreparacion,
        /// and RNDidi also receives the order JObject in its constructor.
        /// </summary>
        public JObject confirmarPedido(string sIdConexion, string sConexion, JObject idOrden)
        {
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL en = new GSQL(sBaseDatos);
            JObject o = new JObject();

            switch (sConexion.ToUpper())
            {
                case "RAPPI":
                    RNRapppi RNRapppi_TPD = new RNRapppi(gsIdkatios, sIdConexion);
                    o = RNRapppi_TPD.ConfirmarPedido(sIdConexion, idOrden, en);
                    break;
                case "IFOOD":
                    RNIfood RNIfood_TPD = new RNIfood(gsIdkatios, sIdConexion);
                    o = RNIfood_TPD.EmpezarPreparacion(sIdConexion, idOrden, en);
                    break;
                case "DIDI":
                    RNDidi RNDidi_TPD = new RNDidi(gsIdkatios, idOrden);
                    o = RNDidi_TPD.ConfirmarPedido(sIdConexion, idOrden, en);
                    break;
                case "UBER":
                    RNUber RNUber = new RNUber(gsIdkatios);
                    o = RNUber.ConfirmarPedido(sIdConexion, idOrden, en);
                    break;
                case "JUSTO":
                    RNJusto RNJusto = new RNJusto(gsIdkatios);
                    o = RNJusto.ConfirmarPedido(sIdConexion, idOrden, en);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            en.closeConnection();
            return o;
        }
        #endregion
        #region "Enviar Menu"
        /// <summary>
        /// Only "RAPPI" is handled. The marca JObject goes straight to the integration, and no
        /// database connection is opened.
        /// </summary>
        public JObject enviarMenu(string sIdConexion, string sConexion, JObject marca)
        {
            JObject o = new JObject();
            switch (sConexion.ToUpper())
            {
                case "RAPPI":
                    RNRapppi RNRapppi_TPD = new RNRapppi(gsIdkatios, sIdConexion);
                    o = RNRapppi_TPD.enviarMenu(sIdConexion, marca);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            return o;
        }
        #endregion
        #region "Entregar Pedido"
        /// <summary>
        /// Delivery is supported for "RAPPI", "IFOOD", "DIDI" and "JUSTO". Every other label,
        /// including "UBER", gets the not-found reply.
        /// </summary>
        public JObject entregarPedido(string sIdConexion, string sConexion, JObject idOrden)
        {
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL en = new GSQL(sBaseDatos);
            JObject o = new JObject();

            switch (sConexion.ToUpper())
            {
                case "RAPPI":
                    RNRapppi RNRapppi_TPD = new RNRapppi(gsIdkatios, sIdConexion);
                    o = RNRapppi_TPD.EntregarPedido(sIdConexion, idOrden, en);
                    break;
                case "IFOOD":
                    RNIfood RNIfood_TPD = new RNIfood(gsIdkatios, sIdConexion);
                    o = RNIfood_TPD.EntregarPedido(sIdConexion, idOrden, en);
                    break;
                case "DIDI":
                    RNDidi RNDidi_TPD = new RNDidi(gsIdkatios, idOrden);
                    o = RNDidi_TPD.EntregarPedido(sIdConexion, idOrden, en);
                    break;
                case "JUSTO":
                    RNJusto RNJusto_TPD = new RNJusto(gsIdkatios);
                    o = RNJusto_TPD.EntregarPedido(sIdConexion, idOrden, en);
                    break;
                default:
                    o = JObject.Parse("{\"RESPUESTA\": \"NO SE ENCONTRO IDCONEXION\"}");
                    break;
            }
            en.closeConnection();
            return o;
        }
        #endregion

        #region "Actualizar Productos"
        public JObject actualizarOferta(string sIdConexion, string sConexion, JObject jParams)
        {
            RptaQuery = new XmlDocument();
            // Declared as object, so each query text is passed on through ToString().
            object sSql;
            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL mtsql = new GSQL(sBaseDatos);
            #region Variables para el manejo de las bd y errores
            long ilError = 0;
            string sErrorDescripcion = "";
            #endregion

            String sJson = "{\"PRDS\": [";
            Boolean bUpdate = false;
            JObject o = new JObject();
            object sql;

            // Cleared only when a "FECHA" query returns a root with no RTA rows. The method then
            // skips dispatch and replies "Nada que actualizar".
            bool bHayProductos = true;

            XmlDocument wsrpta = new XmlDocument();

            Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", sBaseDatos + jParams.ToString());
            // The first SKU decides the mode, so jParams must hold PRDS with a SKU on its first
            // element.
            if (jParams["PRDS"][0]["SKU"].ToString() == "FECHA")
            {
                #region caso todos
                if (jParams["METODO"] != null && jParams["METODO"].ToString().Equals("SKP1SKP2"))
                {
                    // Identities are "SKP1;SKP2;SKP3" for items that appear in journal entries
                    // dated after FUltActualizacion or in products whose FECHAACT is later. The
                    // payment, loyalty and return-voucher references are excluded, and identidad
                    // needs at least 7 characters.
                    sSql = @"SELECT DISTINCT 
                                    CONCAT(M3P.SKP1, ';',M3P.SKP2,';',M3P.SKP3) AS identidad 
                                FROM DIARIO D WITH(NOLOCK)
                                INNER JOIN M3_ENCITEMS IT WITH(NOLOCK) ON 
                                    IT.IDKATIOS = D.IDKATIOS AND
                                    IT.IDDIARIO = D.IDDIARIO
                                INNER JOIN M3PRDGENERAL M3P WITH(NOLOCK) ON 
                                    IT.IDKATIOS = M3P.IDKATIOS AND IT.identidad =M3P.SKU
                                WHERE
                                    (D.FECHADIA > (SELECT 
                                                        FULTACTUALIZACION 
                                                    FROM TRXINTEGRACIONES WHERE
                                                        TRX LIKE '%ACTOFER' AND
                                                        IDKATIOS ='" + EscaparSql(gsIdkatios) + @"' AND
                                                        IDCONEXION = '" + EscaparSql(sIdConexion) + @"') OR
	                                M3P.FECHAACT > (SELECT 
                                                        FULTACTUALIZACION 
                                                    FROM TRXINTEGRACIONES WHERE
                                                        TRX LIKE '%ACTOFER' AND
                                                        IDKATIOS ='" + EscaparSql(gsIdkatios) + @"' AND
                                                        IDCONEXION = '" + EscaparSql(sIdConexion) + @"')) AND
                                    IT.REFERENCIA NOT IN ('PAGO', 'FIDELIZACION', 'Generacion bono devolucion') AND
                                    LEN(IT.identidad) >= 7
                                FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE";
                    sJson = "{\"METODO\": \"SKP1SKP2\", \"PRDS\": [";
                }
                else
                {
                    // Key "TS" uses LEFT JOINs, so products with no journal rows (d.idkatios null)
                    // are included too. The identity puts no separator between SKP2 and SKP3, e.g.
                    // "100;2030".
                    if (gsIdkatios.Equals("TS"))
                    {
                        sSql = "SELECT DISTINCT CONCAT(M3P.SKP1,';',M3P.SKP2,M3P.SKP3) as identidad " +
                        " FROM M3PRDGENERAL M3P with(nolock) " +
                        " LEFT JOIN M3_EncItems IT with(nolock) on IT.IdLorrinix = M3P.IDKATIOS AND IT.IdEntidad = M3P.SKU" +
                        " LEFT JOIN DIARIO D WITH(NOLOCK) ON it.IdLorrinix = d.idkatios and it.IdDiario = d.IdDiario " +
                        "where(d.idkatios is null or (d.FechaDia > (SELECT FUltActualizacion FROM TRXINTEGRACIONES WHERE TRX like '%ACTOFER' AND IdLorrinix = '" + EscaparSql(gsIdkatios) + "' AND IdConexion = '" + EscaparSql(sIdConexion) + "')) " +
                        " OR M3P.FECHAACT > (SELECT FUltActualizacion FROM TRXINTEGRACIONES WHERE TRX like '%ACTOFER' AND IdLorrinix = '" + EscaparSql(gsIdkatios) + "' AND IdConexion = '" + EscaparSql(sIdConexion) + "')) " +
                        " and (it.IdLorrinix is null or (it.Referencia NOT IN('PAGO', 'FIDELIZACION', 'Generacion bono devolucion') and LEN(it.identidad) >= 7)) " +
                        "FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE;";
                        sJson = "{\"PRDS\": [";
                    }
                    else if (gsIdkatios.Equals("VE"))
                    {
                        // Key "VE" returns plain item identities and keeps only journals with
                        // KAsociada '99'.
                        sSql = "SELECT DISTINCT it.identidad" +
                 " FROM DIARIO D  with(nolock) INNER JOIN M3_EncItems IT  with(nolock)  on it.IdLorrinix = d.idkatios and it.IdDiario = d.IdDiario" +
                 " INNER JOIN M3PRDGENERAL M3P WITH(NOLOCK) ON IT.IdLorrinix=M3P.IDKATIOS AND IT.IdEntidad=M3P.SKU" +
                 " where d.FechaDia > (SELECT FUltActualizacion FROM TRXINTEGRACIONES WHERE TRX like '%ACTOFER' AND IdLorrinix = '" + EscaparSql(gsIdkatios) + "' AND IdConexion = '" + EscaparSql(sIdConexion) + "')" +
                 " and it.Referencia NOT IN ('PAGO','FIDELIZACION','Generacion bono devolucion') and LEN(it.identidad) >= 7 AND D.KAsociada in('99')" +
                 " FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE;";
                    }
                    else
                    {
                        // Every other key gets the same date filter as "VE" without the KAsociada
                        // restriction.
                        sSql = "SELECT DISTINCT it.identidad" +
                 " FROM DIARIO D  with(nolock) INNER JOIN M3_EncItems IT  with(nolock)  on it.IdLorrinix = d.idkatios and it.IdDiario = d.IdDiario" +
                 " INNER JOIN M3PRDGENERAL M3P WITH(NOLOCK) ON IT.IdLorrinix=M3P.IDKATIOS AND IT.IdEntidad=M3P.SKU" +
                 " where d.FechaDia > (SELECT FUltActualizacion FROM TRXINTEGRACIONES WHERE TRX like '%ACTOFER' AND IdLorrinix = '" + EscaparSql(gsIdkatios) + "' AND IdConexion = '" + EscaparSql(sIdConexion) + "')" +
                 " and it.Referencia NOT IN ('PAGO','FIDELIZACION','Generacion bono devolucion') and LEN(it.identidad) >= 7" +
                 " FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE;";
                    }

                }

                RptaQuery = mtsql.sql_SeleccionRegistrosXMLV2(sSql.ToString(), ref ilError, ref sErrorDescripcion);
                Trace.we7Trace.GetInstance.escribir(4, "actualizarOferta", sSql.ToString());
                Trace.we7Trace.GetInstance.escribir(4, "actualizarOferta", RptaQuery.OuterXml + "Error: " + sErrorDescripcion + ilError.ToString());
                // An empty document means nothing moved since FUltActualizacion. The reply points
                // to that table and the timestamp is left unchanged.
                if (RptaQuery.InnerXml == "")
                {
                    o = new JObject(new JProperty("RTA", "No se han movido prductos desde la ultima fecha, por favor verifique la fecha en TRXINTEGRACIONES"));
                    mtsql.closeConnection();
                    return o;
                }

                if (RptaQuery.SelectNodes("RESPUESTA/RTA").Count == 0)
                {
                    bHayProductos = false;
                }

                if (bHayProductos)
                {
                    foreach (XmlNode Prd in RptaQuery.SelectNodes("RESPUESTA/RTA"))
                    {
                        // Each identity becomes a {"SKU":...} element of the new PRDS list.
                        sJson += "{\"SKU\":\"" + Prd.Attributes["identidad"].InnerText + "\"},";
                        Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", Prd.Attributes["identidad"].InnerText);
                    }

                    String sJsonFix = sJson.Substring(0, sJson.Length - 1);
                    sJson = sJsonFix + "]}";


                    jParams = JObject.Parse(sJson);
                    bUpdate = true;
                }

                #endregion
            }
            else if (jParams["PRDS"][0]["SKU"].ToString() == "PROMOS")
            {
                #region Promo 102
                // Takes products whose concatenated SKP1+SKP2 equals a detail VALOR of promotion
                // '102' under concept 'PRD_SKP1+2' (e.g. "100" + "20" matches "10020"). The inner
                // join on the _IDV attribute keeps only products already linked to this
                // connection.
                sSql = "SELECT PRD.SKU " +
                    "FROM M3DETCONDIPROMO DET WITH(NOLOCK) " +
                    "INNER JOIN M3PRDGENERAL PRD WITH(NOLOCK) " +
                    "ON DET.IDKATIOS = PRD.IDKATIOS " +
                    "AND PRD.SKP1 + PRD.SKP2 = DET.VALOR " +
                    "INNER JOIN m3pgenadicionales ADI WITH(NOLOCK) " +
                    "ON ADI.IDKATIOS = PRD.IDKATIOS " +
                    "AND PRD.SKU = ADI.SKU " +
                    "AND ADI.ATRIBUTO = '" + EscaparSql(sIdConexion) + "_IDV' " +
                    "WHERE DET.IDKATIOS = '" + EscaparSql(gsIdkatios) + "' " +
                    "AND DET.IDPROMOCION = '102' " +
                    "AND DET.CONCEPTO = 'PRD_SKP1+2' " +
                    "FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE";

                RptaQuery = mtsql.sql_SeleccionRegistrosXMLV2(sSql.ToString(), ref ilError, ref sErrorDescripcion);
                Trace.we7Trace.GetInstance.escribir(4, "actualizarOferta", sSql.ToString());
                if (RptaQuery.InnerXml == "")
                {
                    o = new JObject(new JProperty("RTA",
                        "No productos en la promocion 102"));
                    mtsql.closeConnection();
                    return o;
                }

                foreach (XmlNode Prd in RptaQuery.SelectNodes("RESPUESTA/RTA"))
                {
                    sJson += "{\"SKU\":\"" + Prd.Attributes["SKU"].InnerText + "\"},";
                    Trace.we7Trace.GetInstance.escribir(3, "actualizarOferta", Prd.Attributes["SKU"].InnerText);
                }

                String sJsonFix = sJson.Substring(0, sJson.Length - 1);
                sJson = sJsonFix + "]}";
                jParams = JObject.Parse(sJson);
                bUpdate = true;

                #endregion
            }
            else if (jParams["PRDS"][0]["SKU"].ToString() == "FECHAPROD")
            {
                #region caso fecha
                // Same query as the default "FECHA" case, without the per-key variants. It is
                // built in the separate variable sql.
                sql = "SELECT DISTINCT it.identidad" +
                    " FROM DIARIO D  with(nolock) INNER JOIN M3_EncItems IT  with(nolock)  on it.IdLorrinix = d.idkatios and it.IdDiario = d.IdDiario" +
                    " INNER JOIN M3PRDGENERAL M3P WITH(NOLOCK) ON IT.IdLorrinix=M3P.IDKATIOS AND IT.IdEntidad=M3P.SKU" +
                    " where d.FechaDia > (SELECT FUltActualizacion FROM TRXINTEGRACIONES WHERE "+
                    "TRX like '%ACTOFER' AND IdLorrinix = '" + EscaparSql(gsIdkatios) +"' AND IdConexion = '" + EscaparSql(sIdConexion) +"')" +
                    " and it.Referencia NOT IN ('PAGO','FIDELIZACION','Generacion bono devolucion') and LEN(it.identidad) >= 7" +
                    " FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE;";
                
                RptaQuery = mtsql.sql_SeleccionRegistrosXMLV2(sql.ToString(), ref ilError, ref sErrorDescripcion);
                Trace.we7Trace.GetInstance.escribir(4, "actualizarOferta", sql.ToString());
                if (RptaQuery.InnerXml == "")
                {
                    o = new JObject(new JProperty("RTA",
                        "No se han movido prductos desde la ultima fecha, por favor verifique la fecha en TRXINTEGRACIONES"));
                    mtsql.closeConnection();
                    return o;
                }

                foreach (XmlNode Prd in RptaQuery.SelectNodes("RESPUESTA/RTA"))
                {
                    sJson += "{\"SKU\":\"" + Prd.Attributes["identidad"].InnerText + "\"},";
                    Trace.we7Trace.GetInstance.escribir(3, "actualizarOferta", Prd.Attributes["identidad"].InnerText);
                }

                String sJsonFix = sJson.Substring(0, sJson.Length - 1);
                sJson = sJsonFix + "]}";
                jParams = JObject.Parse(sJson);
                bUpdate = true;
                #endregion
            }
            else if (jParams["PRDS"][0]["SKU"].ToString() == "TODO")
            {
                #region caso todos
                sSql = "SELECT DISTINCT CONCAT(M3P.SKP1,';',M3P.SKP2,M3P.SKP3) as identidad " +
                " FROM M3PRDGENERAL M3P with(nolock) " +
                "WHERE LEN(M3P.SKU)>4 " +
                "FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE;";
                sJson = "{\"PRDS\": [";

                RptaQuery = mtsql.sql_SeleccionRegistrosXMLV2(sSql.ToString(), ref ilError, ref sErrorDescripcion);

                foreach (XmlNode Prd in RptaQuery.SelectNodes("RESPUESTA/RTA"))
                {
                    sJson += "{\"SKU\":\"" + Prd.Attributes["identidad"].InnerText + "\"},";
                    Trace.we7Trace.GetInstance.escribir(3, "actualizarOferta", Prd.Attributes["identidad"].InnerText);
                }

                String sJsonFix = sJson.Substring(0, sJson.Length - 1);
                sJson = sJsonFix + "]}";
                jParams = JObject.Parse(sJson);

                #endregion
            }

            if (bHayProductos)
            {
                #region Actualizacion de productos

                // The expanded or original jParams goes to the chosen integration along with the
                // open GSQL. "COUCH" gets only jParams, and its RNCouch is named with the literal
                // "COUCH".
                switch (sConexion.ToUpper())
                {
                    case "COUCH":
                        RNCouch RNCH_CPRD = new RNCouch(gsIdkatios, "COUCH");
                        o = RNCH_CPRD.actualizarProductos(jParams); // De tipo listaskp 
                        break;
                    case "WOO":
                        RNWoo RNWOO_CPRD = new RNWoo(gsIdkatios);
                        o = RNWOO_CPRD.actualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    case "SHIFY":
                        RNShopify RNSHIFY_CPRD = new RNShopify(gsIdkatios, sIdConexion);
                        o = RNSHIFY_CPRD.actualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    case "SPML":
                        RNML RNML_CPRD = new RNML(gsIdkatios);
                        o = RNML_CPRD.actualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    case "VTEX":
                        RNVTex RNVTEX_CPRD = new RNVTex(gsIdkatios);
                        o = RNVTEX_CPRD.actualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    case "RAPPI":
                        RNRapppi RNRapppi_ACTOF = new RNRapppi(gsIdkatios, sIdConexion);
                        o = RNRapppi_ACTOF.actualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    case "IFOOD":
                        RNIfood RNIfood_ACTOF = new RNIfood(gsIdkatios, sIdConexion);
                        o = RNIfood_ACTOF.actualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    case "AMAZON":
                        RNAmz RNAmz_ACTOF = new RNAmz(gsIdkatios, sIdConexion);
                        o = RNAmz_ACTOF.ActualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    case "SHOPIFY":
                        RNShopify RNSHF_ACTOF = new RNShopify(gsIdkatios, sIdConexion);
                        o = RNSHF_ACTOF.actualizarOferta(sIdConexion, jParams, mtsql);
                        break;
                    default:
                        o = JObject.Parse("{'RESPUESTA': 'NO SE ENCONTRO IDCONEXION'}");
                        break;
                }
                Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", "Update al TRXINTEGRACIONES: " + bUpdate + " - " + o["RESPUESTA"].ToString());
                #endregion

                // The timestamp advances only when the list came from a dated or promotion query
                // and the integration replied with RESPUESTA "OK". A failed push is therefore
                // picked up again on the next run.
                if (bUpdate && o["RESPUESTA"] != null)
                {
                    if (o["RESPUESTA"].ToString() == "OK")
                    {
                        #region Se actualiza la tabla TRXINTEGRACIONES
                        
                        // Setting FUltActualizacion to GETDATE() makes the next
                        // "FECHA"/"FECHAPROD" run see only movements after this moment. The WHERE
                        // clause matches TRX exactly 'ACTOFER'.
                        sql = "UPDATE TRXINTEGRACIONES SET FUltActualizacion = GETDATE() " +
                            "WHERE TRX = 'ACTOFER' AND IdConexion = '" +
                            EscaparSql(sIdConexion) +
                            "' AND IdLorrinix = '" + EscaparSql(gsIdkatios) + "'";

                        wsrpta = mtsql.sql_SeleccionRegistrosXML(sql.ToString(), ref ilError, ref sErrorDescripcion);
                        #endregion

                    }
                }
            }
            else
            {
                #region Actualizado
                Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", "Actualizado");
                o = JObject.Parse("{'RESPUESTA': 'Nada que actualizar'}");
                #endregion
            }

            mtsql.closeConnection();
            return o;
        }
        #endregion
        #region Auditoria

        /// <summary>
        /// Crea un contenedor con los productos no encontrados en tienda
        /// </summary>
        /// <param name="jParams"></param>
        /// <returns></returns>
        public JObject auditPrds(JObject jParams, string sIdConexion)
        {
            // Delegates to RNCouch built with the connection id. Any exception is turned into
            // {"error":999,"descripcion":message} instead of being propagated.
            try
            {
                JObject oByte;
                RNCouch RNCH_CPRD = new RNCouch(gsIdkatios, sIdConexion);
                oByte = RNCH_CPRD.auditPrds(jParams); // De tipo listaskp 
                return oByte;
            }
            catch (Exception e)
            {
                //Respuesta de error
                string strJson = "{\"error\":999," +
                    "\"descripcion\":\"" + e.Message
                    + "\"}";
                JObject jError = JObject.Parse(strJson);
                return jError;
            }
        }

        #endregion
        #region "Pago Links"
        /// <summary>
        /// Genera un link de pago
        /// </summary>
        public String getLinkPago(string sIdConexion, String sIdTRX, String sMonto, String sCelular)
        {
            Trace.we7Trace.GetInstance.escribir(1, "getLinkPago", "Entro");

            XmlDocument RptaQuery = new XmlDocument();
            XmlDocument Respuesta = new XmlDocument();
            XmlDocument wsrpta = new XmlDocument();

            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL mtsql = new GSQL(sBaseDatos);
            JObject jo = new JObject();
            ConvertJson cj = new ConvertJson();

            // Only the pair "NIETO"/"BANORTE" produces a link. Every other pair closes the
            // connection and returns an empty string.
            if (gsIdkatios == "NIETO" && sIdConexion == "BANORTE")
            {
                #region Variables
                string sSql, strJson;

                long ilError = 0;
                string sErrorDescripcion = "";

                // Reads the input frame stored in Integraciones for the M3FPInte entry with ID
                // '26' of this company, returned as XML under RESPUESTA/TramaEntrada.
                sSql = "SELECT it.TramaEntrada FROM M3FPInte fpi WITH(NOLOCK) " +
                " INNER JOIN Integraciones it WITH(NOLOCK) ON it.IdLorrinix=fpi.IdLorrinix " +
                "AND it.Conexion=fpi.Conexion AND it.Trx=fpi.Trx " +
                "WHERE fpi.IdLorrinix='" + gsIdkatios + "' " +
                " AND fpi.ID='26' FOR XML PATH('RESPUESTA'), TYPE";

                RptaQuery = mtsql.sql_SeleccionRegistrosXMLV2(sSql.ToString(), ref ilError, ref sErrorDescripcion);

                strJson = RptaQuery.SelectSingleNode("RESPUESTA/TramaEntrada").InnerText;

                // The stored JSON frame is turned into XML with root "Respuesta" and handed to the
                // payment processor as its configuration.
                Respuesta = cj.convertJsonToXML(strJson, "Respuesta");

                // The process record carries the amount and an id built from the transaction.
                // sMonto goes through double.Parse with the current culture, and " 77 " becomes
                // IdM3 "M3E99900177" after Trim.
                M3Procesos regM3Procesos = new M3Procesos();
                regM3Procesos.TMIdProceso = "M3ECC";
                regM3Procesos.ValorNeto = double.Parse(sMonto);
                regM3Procesos.Ubic1 = 999;
                regM3Procesos.IdM3 = "M3E999001" + sIdTRX.Trim();
                RNM3 goM3 = new RNM3(gsIdkatios, "", "");
                PagoIntegraciones clPag = new PagoIntegraciones(goM3, gsIdkatios);
                // The reply must contain RESPUESTA/URL. The regM3Procesos record is passed by ref,
                // as are the error code and description.
                XmlDocument xmlRta = clPag.ProcesarPagoOnLineTipo2(ref regM3Procesos, ref ilError, ref sErrorDescripcion, null, null, Respuesta);
                XmlNode titleNodes = xmlRta.SelectSingleNode("RESPUESTA/URL");
                // The last path segment of the URL becomes IDNHUBEX, so ".../pay/abc123" yields
                // "abc123". The result is returned as a JSON string, not a JObject.
                String[] urltop = titleNodes.InnerText.Split('/');
                strJson = "{\"RESPUESTA\":\"OK\", \"LINK\":\"" + titleNodes.InnerText +"\",\"IDNHUBEX\":\"" + urltop[urltop.Length-1] + "\"}";
                Trace.we7Trace.GetInstance.escribir(1, "getLinkPago", "Salio OK");
                #endregion

                mtsql.closeConnection();
                return strJson;
            }
            else
            {
                mtsql.closeConnection();
                return "";
            }
        }

        /// <summary>
        /// Only "WOO" and "VTEX" are handled. Both receive the open GSQL, which is closed after the
        /// switch.
        /// </summary>
        public JObject relacionarProductos(string sIdConexion, string sConexion, JObject jParams)
        {
            Trace.we7Trace.GetInstance.escribir(1, "relacionarProductos", "Entro");

            XmlDocument RptaQuery = new XmlDocument();
            XmlDocument Respuesta = new XmlDocument();
            XmlDocument wsrpta = new XmlDocument();

            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL mtsql = new GSQL(sBaseDatos);
            JObject o = new JObject();
            ConvertJson cj = new ConvertJson();

            #region Variables
            string sSql, strJson;

            long ilError = 0;
            string sErrorDescripcion = "";

            switch (sConexion.ToUpper())
            {
                case "WOO":
                    RNWoo RNWOO_CPRD = new RNWoo(gsIdkatios);
                    o = RNWOO_CPRD.relacionarProductos(sIdConexion, jParams, mtsql);
                    break;
                case "VTEX":
                    RNVTex RNVTEX_CPRD = new RNVTex(gsIdkatios);
                    o = RNVTEX_CPRD.relacionarProductos(sIdConexion, jParams, mtsql);
                    break;
                default:
                    o = JObject.Parse("{'RESPUESTA': 'NO SE ENCONTRO IDCONEXION'}");
                    break;
            }
            Trace.we7Trace.GetInstance.escribir(1, "relacionarProductos", "Salio");
            mtsql.closeConnection();
            return o;
            #endregion
        }

        /// <summary>
        /// Ignores sConexion and always calls RNVTex.Multistore. Its trace entries are written
        /// under the name relacionarProductos.
        /// </summary>
        public JObject Multistore(string sIdConexion, string sConexion, JObject jParams)
        {
            Trace.we7Trace.GetInstance.escribir(1, "relacionarProductos", "Entro");

            String sBaseDatos = goConectBD.getEmpresaBDat();
            GSQL mtsql = new GSQL(sBaseDatos);
            JObject o;


            RNVTex RNVTEX_CPRD = new RNVTex(gsIdkatios);
                    o = RNVTEX_CPRD.Multistore(sIdConexion, jParams, mtsql);
            
            Trace.we7Trace.GetInstance.escribir(1, "relacionarProductos", "Salio");
            mtsql.closeConnection();
            
            return o;
        }

        public void GenerarHelisa(string idLorrinix, string trx)
        {
            Trace.we7Trace.GetInstance.escribir(1, "GenerarHelisa", "Entro");

            // Endpoint comes from the URLTransaccionesApi setting. trx and the query string are
            // appended as the request resource below.
            string endpointApi = ConfigurationManager.AppSettings["URLTransaccionesApi"] + "/Transactions/Helisa/";

            // This assignment is process-wide, so it applies to every later connection made
            // through ServicePointManager, not just this request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            var client = new RestClient(endpointApi);

            // trx and idLorrinix are inserted into the URL without encoding.
            var request = new RestRequest($"{trx}?IDKATIOS={idLorrinix}&parameters=DETIMP,DETPER", Method.GET);

            // The request is synchronous. Any status other than OK is only traced as "Fallo
            // peticion", and no file is written.
            IRestResponse response = client.Execute(request);

            Trace.we7Trace.GetInstance.escribir(1, "GenerarHelisa", $"{ response.StatusCode.ToString()}"+"-"+response.Content);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                #region Variables Desarrollo -G
                string jStr = response.Content;
                List<List<string>> lFilas= new List<List<string>>();
                #endregion

                #region variables Helisa
                // The content is deserialized and reparsed into a JObject. It must contain number,
                // date_calendar, persons[0].id and name, id, idLocation, an items array and a data
                // array.
                JObject j = JObject.Parse(JsonConvert.DeserializeObject(jStr).ToString());
                JArray jData = (JArray)j["data"];
                List <string>itm= new List<string>();

                                // These header values repeat on every row. dFecha goes through
                                // DateTime.Parse with the current culture and is rewritten as
                                // dd/MM/yyyy.
                                string CtipoRgto = "PN";
                                string Snumdoc = j["number"].ToString();
                                string dFecha = DateTime.Parse(j["date_calendar"].ToString()).ToString("dd/MM/yyyy"); 
                                string GidCliente = j["persons"][0]["id"].ToString();
                                string Snomcli = j["persons"][0]["name"].ToString();
                                string Sreferencia = j["id"].ToString();
                                string Subic = j["idLocation"].ToString();
                                string transaccion = "1";
                            string idMetodoPago = "0100";

                #endregion

                foreach (JObject o in j["items"])
                {

                    // Items with total zero or below produce no row.
                    if (o["total"].Value<double>() > 0)
                    {
                                    // Item id "90050" gets code "10", item "2", unchanged amounts,
                                    // a blank product code and the name "TRANSPORTE". Any other
                                    // item gets code "6", item "1" and amounts divided by 1.19
                                    // unless tax is "0", rounded to 2. For example, punit 119 with
                                    // tax "19" becomes 100.
                                    string sCodHelisaArt = o["id"].ToString().Equals("90050")? "10" : "6";
                                    string item = o["id"].ToString().Equals("90050") ? "2" : "1";
                                    double dValorUnitario = o["id"].ToString().Equals("90050") ? o["punit"].Value<double>() : Math.Round(o["punit"].Value<double>() / (o["tax"].ToString().Equals("0") ? 1 : 1.19), 2);
                                    double dTotalLinea = o["id"].ToString().Equals("90050") ? o["total"].Value<double>() : Math.Round(o["total"].Value<double>() / (o["tax"].ToString().Equals("0") ? 1 : 1.19), 2);
                                    string sNomProdServ = o["name"].ToString();
                                    // The product code is the text before the first '-' in the
                                    // name, so "AB12-Camisa" gives "AB12". A name without '-'
                                    // gives the whole name.
                                    string[] Snom = sNomProdServ.Split('-');
                                    string SregHelisaArt = o["helCod"].ToString();
                                    string CprdCodigo = o["id"].ToString().Equals("90050") ? "" : Snom[0];
                                    string SnomArtPrefactura = o["id"].ToString().Equals("90050") ? "TRANSPORTE" : o["name"].ToString();
                                    string Cant = o["quantity"].ToString(); 
                                    // The doubles are written with the current culture's decimal
                                    // separator, because ToString is called without a format
                                    // provider.
                                    string dValorUnitarioStr = dValorUnitario.ToString();
                                    string dTotalLineaStr = dTotalLinea.ToString();
                                    string Cmon = "1";
                     // Column order is fixed at 17 cells and must match the template. In order
                     // they are: type, number, date, client, reference, item, Helisa code, article
                     // code, product code, name, location, quantity, unit value, line total,
                     // transaction, currency, payment method.
                     itm = new List<string>();
                                    itm.Add(CtipoRgto);
                                    itm.Add(Snumdoc);
                                    itm.Add(dFecha);
                                    itm.Add(GidCliente);
                                    itm.Add(Sreferencia);
                                    itm.Add(item);
                                    itm.Add(SregHelisaArt);
                                    itm.Add(sCodHelisaArt);
                                    itm.Add(CprdCodigo);
                                    itm.Add(SnomArtPrefactura);
                                    itm.Add(Subic);
                                    itm.Add(Cant);
                                    itm.Add(dValorUnitarioStr);
                                    itm.Add(dTotalLineaStr);
                                    itm.Add(transaccion);
                                    itm.Add(Cmon);
                                    itm.Add(idMetodoPago);
                                     

                                    lFilas.Add(itm);
                    }

                }
                // data is a list of objects with name/value pairs and is searched by name below.
                List<JObject> infoExtra = jData.ToObject<List<JObject>>();
                #region JSON excel
                // When a "Comentarios" entry exists, one extra row is added with item "3" and code
                // "6". Its name column reads "UbicDestino value - Comentarios value", and its
                // quantity, value and currency cells are left blank. A "UbicDestino" entry must
                // then also exist.
                if (infoExtra.Find(x => x["name"].ToString().Equals("Comentarios")) != null)
                {
                    string item = "1";
                    string sCodHelisaArt = "6";
                    string CentroCosto = infoExtra.Find(x => x["name"].ToString().Equals("UbicDestino"))["value"].ToString();
                    string Sgenerales = infoExtra.Find(x => x["name"].ToString().Equals("Comentarios"))["value"].ToString();


                    item = "3";
                                    itm = new List<string>();
                    itm.Add(CtipoRgto);
                    itm.Add(Snumdoc);
                    itm.Add(dFecha);
                    itm.Add(GidCliente);
                    itm.Add(Sreferencia);
                    itm.Add(item);
                    itm.Add("");
                    itm.Add(sCodHelisaArt);
                    itm.Add("");
                    itm.Add($"{CentroCosto} - {Sgenerales}");
                    itm.Add(Subic);
                    itm.Add("");
                    itm.Add("");
                    itm.Add("");
                    itm.Add(transaccion);
                    itm.Add("");
                    itm.Add(idMetodoPago);
                    lFilas.Add(itm);


                }
                #endregion

                // Target folder is pathBase plus "helisa". The file is named "{trx}-{client
                // name}.xls", so trx "55" for client "X" gives "55-X.xls".
                string sDirHelisa = Path.Combine(ConfigurationManager.AppSettings["pathBase"].ToString(), "helisa") + Path.DirectorySeparatorChar;
                string filepath = sDirHelisa + String.Format("{0}-{1}.xls",trx, Snomcli);
                // The full path must stay inside the helisa folder. A name that resolves
                // elsewhere, such as one containing "..\", stops the export with a trace and no
                // file.
                if (!Path.GetFullPath(filepath).StartsWith(Path.GetFullPath(sDirHelisa), StringComparison.OrdinalIgnoreCase))
                {
                    Trace.we7Trace.GetInstance.escribir(1, "GenerarHelisa", "Ruta de archivo invalida");
                    return;
                }
                // isNew is true, so each export starts from a fresh copy of the template rather
                // than appending to an older file.
                generarExcelFromJson(lFilas, filepath, true);

                Trace.we7Trace.GetInstance.escribir(1, "GenerarHelisa", "Salio");
            }
            else
            {
                Trace.we7Trace.GetInstance.escribir(1, "GenerarHelisa", "Fallo peticion");
            }

        }


        /// <summary>
        /// Appends each inner list as one row of text cells in the first sheet and saves the
        /// workbook back to sPath. With isNew false, rows are appended to the existing file
        /// instead.
        /// </summary>
        public HSSFWorkbook generarExcelFromJson(List<List<string>> json, string sPath,bool isNew = true)
        {
            Trace.we7Trace.GetInstance.escribir(1, "generarExcelFromJson", "Entro");
            HSSFWorkbook hssfwb = null;

            // Creates the destination folder if needed, so the template copy below has somewhere
            // to go.
            if (!Directory.Exists(Path.GetDirectoryName(sPath)))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(sPath));
            }

            if (isNew)
            {

                // File.Delete does nothing when the file is absent. The copy then starts from the
                // PathTemplateHelisa template, which must exist.
                File.Delete(sPath);
                File.Copy(ConfigurationManager.AppSettings["PathTemplateHelisa"], sPath);
                
            }
            
            ICellStyle styleMoney;
            ICellStyle styleNumber;
            ICellStyle percentageStyle;
            ICellStyle defaultStyle;
            #region exceloperaciones
            // The workbook is loaded into memory and the stream is closed on leaving the using
            // block. The file can then be reopened with FileMode.Create for the final write.
            using (FileStream file = new FileStream(sPath, FileMode.Open, FileAccess.ReadWrite))
            {
                hssfwb = new HSSFWorkbook(file);

                styleMoney = hssfwb.CreateCellStyle();
                styleMoney.DataFormat = hssfwb.GetCreationHelper().CreateDataFormat().GetFormat("\"$\"#,##0.00");

                styleNumber = hssfwb.CreateCellStyle();
                styleNumber.DataFormat = hssfwb.GetCreationHelper().CreateDataFormat().GetFormat("0");

                percentageStyle = hssfwb.CreateCellStyle();
                percentageStyle.DataFormat = hssfwb.GetCreationHelper().CreateDataFormat().GetFormat("0%");

                defaultStyle = hssfwb.CreateCellStyle();
                // "@" is the text format. Every written cell gets this style, so numbers and dates
                // are stored as strings.
                defaultStyle.DataFormat = hssfwb.GetCreationHelper().CreateDataFormat().GetFormat("@");
            }
            #endregion

            IRow row = hssfwb.GetSheetAt(0).GetRow(0);
            // Writing starts after the template's existing rows. With rows 0 and 1 filled, the
            // count is 2 and data starts at index 2, and an existing row at that index is reused,
            // not replaced.
            int newRowIndex = hssfwb.GetSheetAt(0).PhysicalNumberOfRows;
            foreach (List<string> dataRow in json)
            {
                
                IRow newRow = hssfwb.GetSheetAt(0).GetRow(newRowIndex) ?? hssfwb.GetSheetAt(0).CreateRow(newRowIndex);
                // A failure inside one row is traced and the loop continues. newRowIndex still
                // advances, so that row's slot stays partly filled.
                try
                {
                                         
                    for (int i = 0; i < dataRow.Count; i++)
                    {
                        ICell cell = newRow.GetCell(i) ?? newRow.CreateCell(i);
                       string cellValue = dataRow[i];
                        cell.SetCellValue(cellValue);
                        cell.CellStyle = defaultStyle;
                    }
                }
                catch (Exception e)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "generarExcelFromJson", e.Message);
                }

                newRowIndex++;
            }

            // FileMode.Create truncates sPath and writes the whole in-memory workbook over it. The
            // same workbook is then returned to the caller.
            using (FileStream fs = new FileStream(sPath, FileMode.Create, FileAccess.ReadWrite))
                hssfwb.Write(fs); //write the excel 
            Trace.we7Trace.GetInstance.escribir(1, "generarExcelFromJson", "Salio");
            return hssfwb;
        }
        #endregion
    }
}
