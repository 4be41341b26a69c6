/*
 * Reads and updates the M3 product catalog tables for one tenant, identified by the IDKATIOS value
 * given to the constructor, and returns most results as XML documents. The constructor resolves a
 * connection string once. Each method then builds its own GSQL on that string and runs either a
 * stored procedure with typed parameters or a SQL string whose embedded values pass through
 * EscaparValorSql. Failures are reported in the returned data, not thrown: most methods return a
 * RESPUESTA document with ERROR and DESCRIPCION (9999 for caught exceptions), the two string
 * lookups return an empty string, and getM3PRDLISTAwithFecha returns a JObject with an Error key.
 * getM3PRDGENERALwithFecha and updateFechaUltTrxInte share the FUltActualizacion value of the
 * COUCHDB/ACTPRDS row in TRXINTEGRACIONES: the first lists products changed after it, and the
 * second moves it to the current server time.
 */
using ImportarEngine;
using M3.Models.Maestro;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml;
using Trace;
using WE8Generales;
using WE8Persistencia;

namespace M3.Negocio
{
    public partial class RNM3Maestro
    {
        readonly string gsIdkatios;
        private conectBD goConectBD;
        /// <summary>
        /// Connection string that every method hands to a new GSQL, so no connection is shared
        /// between calls.
        /// </summary>
        private readonly string gsConexion;
        private ClassError oError = new ClassError();

        /// <summary>
        /// Resolves the tenant's database through conectBD once, so later methods need only
        /// gsConexion; the id is kept separately because the queries filter by it.
        /// </summary>
        public RNM3Maestro(string sIdKatios)
        {
            this.gsIdkatios = sIdKatios;
            this.goConectBD = new conectBD(sIdKatios);
            this.gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Runs GET_M3PrdListaByClasificacion with the tenant and the given classification and
        /// returns the procedure's XML as is; a nonzero GSQL error code replaces it with a
        /// RESPUESTA error document.
        /// </summary>
        public XmlDocument M3GetListaProdByClasificacion(string sClasificacion)
        {
            XmlDocument oRespuesta;
            GSQL goSQL;
            Int64 giError;
            string gsMensaje;
            SqlCommand oComando;
            SqlParameter sqlParam;
            try
            {
                goSQL = new GSQL(gsConexion);
                giError = 0;
                gsMensaje = "";
                // crearComando reports problems through giError and gsMensaje rather than by
                // throwing, so the same two variables also collect the status of the later select.
                oComando = goSQL.crearComando(ref giError, ref gsMensaje);
                sqlParam = new SqlParameter();
                oComando.Parameters.Clear();
                oComando.CommandType = System.Data.CommandType.StoredProcedure;
                oComando.CommandText = "GET_M3PrdListaByClasificacion";
                sqlParam = oComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios; //ID Katios
                sqlParam = oComando.Parameters.Add("@CLASIFICACION", System.Data.SqlDbType.VarChar);
                sqlParam.Value = sClasificacion;
                // The procedure result is read as explicit XML; the two false flags are passed
                // unchanged to GSQL, whose meaning is not visible here.
                oRespuesta = goSQL.sql_SeleccionRegistrosXMLExplicit(oComando, ref giError, ref gsMensaje, false, false);
                if (giError != 0)
                {
                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                }
                // The connection is closed only on this path; when an exception jumps to the
                // catch, the method returns the 9999 document without this call.
                goSQL.closeConnection();
                return oRespuesta;
            }
            catch
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetListaProdByClasificacion</DESCRIPCION></RESPUESTA>");
            }
            return oRespuesta;
        }

        /// <summary>
        /// Builds one dynamic grouped query listing active product groups (M3PRDGRP) that match
        /// every attribute filter, with price range, image path and extra attributes, and returns
        /// it as FOR XML AUTO output. id_ubicacion drives the exclusion list and, for
        /// filtrarInvUbic "1", the stock check; sIDLista "-1" means any price list; topLimit "0"
        /// means no TOP; filtrarInvUbic "0" skips stock checks. With aplUtimoFiltro false the last
        /// filter's value is left open and returned as a grouping column instead.
        /// </summary>
        public XmlDocument M3Get_ListPRDFiltros(List<M3Filtro> ilFiltro, string sIDLista, string id_ubicacion = "-1", bool aplUtimoFiltro = true, string topLimit = "0", string filtrarInvUbic = "0")
        {
            string sQuery;

            XmlDocument oRespuesta;
            Int64 giError = 0;
            string gsMensaje = "";
            int numF = 0;
            bool bHuboFiltros = false;

            try
            {
                // An empty filter list returns error 1001 without opening a connection, so callers
                // always receive at least one join condition.
                if (ilFiltro.Count > 0)
                {

                    GSQL goSQL = new GSQL(gsConexion);

                    // The preamble declares @IDKATIOS and @SERVERIMAGENES so the image subqueries
                    // can build full paths; @SERVERIMAGENES comes from the tversionapl row with
                    // APL 'CUNAIMGS', and CONCAT yields TipoConexion + '://' + FTPDescarga +
                    // '\Imagenes\' + IDKATIOS + '\'.
                    sQuery = string.Concat("DECLARE @IDKATIOS VARCHAR(20)" +
                                            "SET @IDKATIOS = '"+ EscaparValorSql(gsIdkatios) + "' " +
                                            "DECLARE @SERVERIMAGENES VARCHAR(100) " +
                                            "select @SERVERIMAGENES = CONCAT(TipoConexion, '://', FTPDescarga, '\\Imagenes\\', IDKATIOS, '\\')  from tversionapl WITH(NOLOCK) where IDKATIOS= @IDKATIOS AND APL='CUNAIMGS' "+
                                            "SELECT "); // inicio del query

                    // topLimit is parsed as an invariant-culture integer before use, so only a
                    // number reaches the SQL text: "25" adds " TOP 25 ". A non-numeric value makes
                    // long.Parse throw, and the catch returns 9999.
                    if (!topLimit.Equals("0"))
                    {
                        long iTop = long.Parse(topLimit, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture);
                        sQuery += string.Concat(" TOP ", iTop.ToString(System.Globalization.CultureInfo.InvariantCulture), " ");
                    }
                    sQuery += " M3GRP.SKP1 AS SKP1, M3GRP.NOMBRE AS NAME, M3GRP.TIPO AS TIPO, M3GRP.MARCA AS MARCA, ";

                    // When the last filter is left open, its value becomes a grouping key, and
                    // RANK() numbers the groups within each value of that attribute by SKP1
                    // descending, exposed as REKT.
                    if (!aplUtimoFiltro)
                    {
                        // The alias index is ilFiltro.Count - 1, which names the last join alias
                        // only when every filter has a non-empty Atributo, because numF counts
                        // only those filters.
                        sQuery += string.Concat("Rank() over(Partition BY M3A", (ilFiltro.Count - 1), ".VALOR ORDER BY M3GRP.SKP1 DESC) AS REKT,");
                    }

                    // Prices come from M3PrcPresent when present, otherwise from
                    // M3PRDLISTA.PRECIO; PATHIMAGEN prefers the CUNA_PRD file with cons=1, then
                    // the lowest orden, then ''; COUNTGENERALES counts the group's SKUs; APL_LISTA
                    // defaults to '0'; GENERO and UNIDAD come from attributes of the same TIPO.
                    sQuery += " ISNULL(MAX(M3Pre.Valor),MAX(M3L.PRECIO)) AS MAXPRICE, " +
                                "ISNULL(MIN(M3Pre.Valor),MIN(M3L.PRECIO)) AS MINPRICE, " + 
                               "ISNULL((SELECT TOP 1 CONCAT(@SERVERIMAGENES, PATH , '\\' , Nombre) "+
                                        "FROM FileSystem FS WITH(NOLOCK) WHERE FS.IdKatios = @IDKATIOS AND M3GRP.SKP1 = FS.IdProducto AND FS.Tipo = 'CUNA_PRD' AND FS.cons=1), " +
                                        "ISNULL((SELECT TOP 1 CONCAT(@SERVERIMAGENES, PATH, '\\' , Nombre) "+
                                            "FROM FileSystem FS WITH(NOLOCK) WHERE FS.IdKatios = @IDKATIOS AND M3GRP.SKP1 = FS.IdProducto AND FS.Tipo = 'CUNA_PRD' order by orden ),  '')) AS PATHIMAGEN, " +
                               "(SELECT COUNT(M3PRD2.IDKATIOS) FROM M3PRDGENERAL M3PRD2 WITH(NOLOCK) WHERE M3GRP.IDKATIOS = M3PRD2.IDKATIOS AND M3GRP.SKP1 = M3PRD2.SKP1) AS COUNTGENERALES, " +
                               "ISNULL((SELECT ISNULL(VALOR, '0') FROM M3PRDADICIONALES WHERE IDKATIOS =@IDKATIOS AND SKP1=M3GRP.SKP1 AND ATRIBUTO='_APL_LISTA'), '0') AS APL_LISTA,  "+
                                "(SELECT GE.VALOR FROM M3PRDADICIONALES GE WITH(NOLOCK) WHERE GE.IDKATIOS=M3GRP.IDKATIOS AND GE.SKP1=M3GRP.SKP1 AND GE.TIPO=M3GRP.TIPO AND GE.ATRIBUTO='GENERO') AS GENERO, " +
                                " (SELECT GE.VALOR FROM M3PRDADICIONALES GE WITH(NOLOCK) WHERE GE.IDKATIOS = M3GRP.IDKATIOS AND GE.SKP1 = M3GRP.SKP1 AND GE.TIPO = M3GRP.TIPO AND GE.ATRIBUTO = 'UNIDAD') AS UNIDAD " +
                            " FROM M3PRDGRP M3GRP WITH(NOLOCK) " +
                            "INNER JOIN M3PRDGENERAL M3PRD WITH(NOLOCK) ON M3GRP.IDKATIOS = M3PRD.IDKATIOS AND M3GRP.SKP1 = M3PRD.SKP1 " +
                            "INNER JOIN M3PRDLISTA M3L WITH(NOLOCK) ON M3PRD.IDKATIOS = M3L.IDKATIOS AND M3PRD.SKU = M3L.SKU " +
                            " LEFT JOIN M3PrcPresent M3Pre WITH(NOLOCK) ON M3Pre.IDKATIOS = M3L.IDKATIOS AND M3Pre.SKU = M3L.SKU AND M3L.IDLISTA = M3Pre.IDLISTA ";

                    // Mode "1" keeps a group when the SKU has positive CANTIDAD at id_ubicacion or
                    // the group has APLINVENTARIO '0'. Both joins are LEFT, so the WHERE clause
                    // added later does the filtering.
                    if (filtrarInvUbic == "1")
                    {
                        sQuery = string.Concat(sQuery," LEFT JOIN M3SaldosItemUb M3S WITH(NOLOCK) ON M3PRD.IdKatios=M3S.IdKatios AND M3PRD.SKU=M3S.Item AND M3S.Ubicacion='", EscaparValorSql(id_ubicacion), "' AND M3S.CONCEPTO='CANTIDAD' AND CAST(M3S.Valor AS NUMERIC(18,2))>0 " +
                            " LEFT JOIN M3PRDADICIONALES ADI WITH(NOLOCK) ON M3GRP.IDKATIOS = ADI.IDKATIOS AND M3GRP.SKP1 = ADI.SKP1 AND ADI.ATRIBUTO = 'APLINVENTARIO' AND ADI.VALOR = '0'");
                    }else if(filtrarInvUbic == "2")
                    {
                        // Mode "2" requires positive CANTIDAD for the SKU in any location, because
                        // this join has no Ubicacion condition.
                        sQuery += " LEFT JOIN M3SaldosItemUb M3S WITH(NOLOCK) ON M3PRD.IdKatios=M3S.IdKatios AND M3PRD.SKU=M3S.Item AND M3S.CONCEPTO='CANTIDAD' AND CAST(M3S.Valor AS NUMERIC(18,2))>0 ";
                    }
                    // Each filter with a non-empty Atributo adds an INNER JOIN aliased M3A0, M3A1,
                    // … in list order. With two filters and aplUtimoFiltro false, M3A0 must match
                    // ATRIBUTO and VALOR, while M3A1 matches only ATRIBUTO.
                    ilFiltro.ForEach(filtro => {

                        // Filters with an empty Atributo are skipped entirely and do not take an
                        // alias number.
                        if(filtro.Atributo != "")
                        {
                            sQuery += string.Concat("INNER JOIN M3PRDADICIONALES M3A", numF, " WITH(NOLOCK) ON M3GRP.IDKATIOS = M3A", numF, ".IDKATIOS AND M3GRP.SKP1 = M3A", numF, ".SKP1 AND M3GRP.TIPO = M3A", numF, ".TIPO AND M3A", numF, ".ATRIBUTO='"
                                 , EscaparValorSql(filtro.Atributo), "'");

                            // The value condition is added for every filter except the last, and
                            // for the last too when aplUtimoFiltro is true. The non-short-circuit
                            // | is harmless here because both operands are plain comparisons.
                            if (((numF < (ilFiltro.Count - 1)) | aplUtimoFiltro))
                            {
                                bHuboFiltros = true;
                                
                                sQuery += string.Concat(" AND M3A", numF, ".VALOR = '", EscaparValorSql(filtro.Valor), "' ");
                            }

                            numF++;
                        }

                    });
                    // The exclusion join followed by "M3Exc.IDKatios IS NULL" drops any product
                    // listed in M3ExcPrdXUbic for id_ubicacion, matching on its exact SKP2 or on
                    // the wildcard '*'. Groups with estado other than 1 and the 'ECOMMERCE' type
                    // are also excluded.
                    sQuery = string.Concat(sQuery, "LEFT JOIN M3ExcPrdXUbic M3Exc WITH(NOLOCK) ON M3Exc.IDKatios=M3PRD.IDKATIOS AND M3Exc.IDUbicacion='", EscaparValorSql(id_ubicacion), "' AND M3Exc.SKP1=M3PRD.SKP1 AND (M3Exc.SKP2=M3PRD.SKP2 OR M3Exc.SKP2='*')" +
                        "WHERE M3GRP.estado = 1 AND M3GRP.IDKATIOS=@IDKATIOS AND M3GRP.Tipo!='ECOMMERCE' AND M3Exc.IDKatios IS NULL ");
                    
                    // "-1" disables the price-list filter, so prices from every list feed MAXPRICE
                    // and MINPRICE.
                    if(sIDLista != "-1")
                    {
                        sQuery += string.Concat("AND M3L.IDLISTA = '", EscaparValorSql(sIDLista), "' ");
                    }

                    // The WHERE conditions here match the join chosen above for the same
                    // filtrarInvUbic value; without them the LEFT JOINs would not remove any rows.
                    if (filtrarInvUbic == "1")
                    {
                        sQuery +=" AND (M3S.IdKatios IS NOT NULL OR ADI.IdKatios IS NOT NULL) ";
                    }else if(filtrarInvUbic == "2")
                    {
                        sQuery += " AND M3S.IdKatios IS NOT NULL ";
                    }

                    // Grouping by the M3PRDGRP columns collapses the many SKU and list rows of one
                    // group into a single row carrying the MAX and MIN prices.
                    sQuery += "GROUP BY M3GRP.IDKATIOS, M3GRP.SKP1, M3GRP.NOMBRE, M3GRP.TIPO, M3GRP.MARCA ";

                    // The open last-filter value has to appear in GROUP BY because the RANK
                    // partition uses it; a group with several values for that attribute then
                    // yields one row per value.
                    if (!aplUtimoFiltro)
                    {
                        sQuery += string.Concat(", M3A", (ilFiltro.Count - 1), ".VALOR ");
                    }

                    // FOR XML AUTO, TYPE names each element after its table alias, so the rows
                    // come back as M3GRP elements ordered by name.
                    sQuery += " ORDER BY M3GRP.NOMBRE " +
                        " FOR XML AUTO, TYPE ";
                    

                    // The query text is sent as is, not as a parameterized command; the tenant
                    // value reaches it through the @IDKATIOS variable set in the preamble.
                    oRespuesta = goSQL.sql_SeleccionRegistrosXML(sQuery, ref giError, ref gsMensaje);
                    if (giError != 0)
                    {
                        oRespuesta = new XmlDocument();
                        oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                    }
                    goSQL.closeConnection();
                }
                else
                {
                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>No hay filtros para aplicar.</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3Get_ListPRDFiltros</DESCRIPCION></RESPUESTA>");
            }

            return oRespuesta;
        }


        /// <summary>
        /// Runs the given SQL text unchanged and reports only success or failure: ERROR 0 with
        /// DESCRIPCION OK, the GSQL error code and message, or 9999 with the exception message
        /// appended directly after "NO CONTROLADO". No result rows are returned.
        /// </summary>
        public XmlDocument ejecutarQueryxPlantilla(string query)
        {
            we7Trace.GetInstance.escribir(0, "ejecutarQueryxPlantilla", "Entra");
            XmlDocument oRespuesta;
            Int64 giError;
            string gsMensaje;

            string sQuery;

            SqlCommand oComando;
            try
            {
                giError = 0;
                gsMensaje = "";
                sQuery = query;

                GSQL goSQL = new GSQL(gsConexion);
                oComando = goSQL.crearComando(ref giError, ref gsMensaje);
                // This overload takes both the text and the prepared command; errors come back
                // through giError, and each outcome is written to the trace.
                goSQL.SQL_EjecutaSentencia(sQuery, oComando, ref giError, ref gsMensaje);
            if (giError != 0)
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                    we7Trace.GetInstance.escribir(0, "ejecutarQueryxPlantilla", "ERROR: " + gsMensaje);
                }
            else
            {
                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>"+giError+ "</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                    we7Trace.GetInstance.escribir(0, "ejecutarQueryxPlantilla", "Sale OK");
                }
            goSQL.closeConnection();
            return oRespuesta;
            }
            catch (Exception e)
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO" + e.Message + "</DESCRIPCION></RESPUESTA>");
        }
            return oRespuesta;
        }

        /// <summary>
        /// Lists SKP1, TIPO and NOMBRE of every product group of the tenant, with no estado filter,
        /// as FOR XML AUTO elements named M3PRDGRP.
        /// </summary>
        public XmlDocument getM3PRDGRP()
        {
            XmlDocument oRespuesta;
            GSQL goSQL;
            long giError;
            string gsMensaje, strSelect;
            try
            {
                goSQL = new GSQL(gsConexion);
                giError = 0;
                gsMensaje = "";
                // The tenant id is embedded in the text after EscaparValorSql, so this select has
                // no parameters.
                strSelect = "select SKP1,TIPO,NOMBRE from M3PRDGRP WITH(NOLOCK) WHERE IDKATIOS='" + EscaparValorSql(this.gsIdkatios) + "' FOR XML AUTO,TYPE ";
                oRespuesta = goSQL.sql_SeleccionRegistrosXML(strSelect, ref giError, ref gsMensaje);
                if (giError != 0)
                {
                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                }
                goSQL.closeConnection();
                return oRespuesta;
            }
            catch (Exception e)
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return oRespuesta;
        }

        /// <summary>
        /// Lists every SKU of the tenant with its TIPO and NOMBRE1 renamed to NOMBRE, as
        /// M3PRDGENERAL elements, using the same error handling as getM3PRDGRP.
        /// </summary>
        public XmlDocument getM3PRDGENERAL()
        {
            XmlDocument oRespuesta;
            GSQL goSQL;
            long giError;
            string gsMensaje, strSelect;
            try
            {
                goSQL = new GSQL(gsConexion);
                giError = 0;
                gsMensaje = "";
                strSelect = "select SKU,TIPO,NOMBRE1 as NOMBRE from M3PRDGENERAL WITH(NOLOCK) WHERE IDKATIOS='" + EscaparValorSql(this.gsIdkatios) + "' FOR XML AUTO,TYPE ";
                oRespuesta = goSQL.sql_SeleccionRegistrosXML(strSelect, ref giError, ref gsMensaje);
                if (giError != 0)
                {
                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                }
                goSQL.closeConnection();
                return oRespuesta;
            }
            catch (Exception e)
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return oRespuesta;
        }

        /// <summary>
        /// Returns the SKUs whose FECHAACT is later than the COUCHDB/ACTPRDS FUltActualizacion, or
        /// every SKU when that date is NULL. Tenants whose ESTADOPRD configuration is "1" only see
        /// SKUs of groups with ESTADO '1'. Because of the INNER JOIN, a tenant without that
        /// TRXINTEGRACIONES row gets no rows at all.
        /// </summary>
        public XmlDocument getM3PRDGENERALwithFecha()
        {
            XmlDocument oRespuesta;
            RNGral goRNGral = new RNGral(gsIdkatios);
            ConvertJson goConvertJson = new ConvertJson();

            GSQL goSQL;
            long giError;
            string gsMensaje, strSelect;
            try
            {
                goSQL = new GSQL(gsConexion);

                // The tenant configuration is read as XML from RNGral and converted to JSON, so
                // the ESTADOPRD lookup below can use JToken paths.
                XmlDocument resp = goRNGral.getConfiguracionLorrinix();

                JObject jsonResp = JObject.Parse(goConvertJson.convertXMLToJson(resp));

                giError = 0;
                gsMensaje = "";

                // Any missing step in the RESPUESTA/Katios/KatiosM3 path, or an entry without
                // Llave, throws, and the catch returns 9999. When no entry has Llave ESTADOPRD,
                // Find returns null and the unfiltered query is used.
                JObject jResult = jsonResp["RESPUESTA"]["Katios"]["KatiosM3"].ToObject<List<JObject>>().Find(x => x["Llave"].ToString().Equals("ESTADOPRD"));

                // Only the exact string "1" turns on the ESTADO filter; any other value, or a
                // missing entry, selects the broader query below.
                if(jResult != null && jResult["Valor"].ToString().Equals("1"))
                {
                    strSelect = "select PRD.SKU,PRD.TIPO,PRD.NOMBRE1 as NOMBRE from M3PRDGENERAL PRD WITH(NOLOCK) " +
                        "INNER JOIN TRXINTEGRACIONES TRX WITH(NOLOCK) ON TRX.IDKATIOS=PRD.IDKATIOS AND TRX.IDCONEXION='COUCHDB' AND TRX.TRX='ACTPRDS'" +
                        "INNER JOIN M3PRDGRP MPG WITH(NOLOCK) ON MPG.IDKATIOS=PRD.IDKATIOS AND MPG.SKP1=PRD.SKP1 AND MPG.ESTADO='1'" +
                        "WHERE PRD.IDKATIOS='" + EscaparValorSql(this.gsIdkatios) + "' AND (PRD.FECHAACT>TRX.FUltActualizacion OR TRX.FUltActualizacion IS NULL) FOR XML AUTO,TYPE ";
                }
                else
                {
                    // This query matches the one above without the M3PRDGRP join, so it also
                    // returns SKUs of inactive groups.
                    strSelect = "select PRD.SKU,PRD.TIPO,PRD.NOMBRE1 as NOMBRE from M3PRDGENERAL PRD WITH(NOLOCK) " +
                        "INNER JOIN TRXINTEGRACIONES TRX WITH(NOLOCK) ON TRX.IDKATIOS=PRD.IDKATIOS AND TRX.IDCONEXION='COUCHDB' AND TRX.TRX='ACTPRDS'" +
                        "WHERE PRD.IDKATIOS='" + EscaparValorSql(this.gsIdkatios) + "' AND (PRD.FECHAACT>TRX.FUltActualizacion OR TRX.FUltActualizacion IS NULL) FOR XML AUTO,TYPE ";
                }

                oRespuesta = goSQL.sql_SeleccionRegistrosXML(strSelect, ref giError, ref gsMensaje);
                if (giError != 0)
                {
                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                }
                goSQL.closeConnection();
                return oRespuesta;
            }
            catch (Exception e)
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return oRespuesta;
        }

        /// <summary>
        /// Calls getSKUByUbicFecha for the tenant and location and returns { "data": &lt;parsed
        /// JSON&gt; } when rows exist, an empty object when none exist, or { "Error": message } on
        /// any failure. The connection is closed after the try/catch, so it is closed on every
        /// path.
        /// </summary>
        public JObject getM3PRDLISTAwithFecha(string idUbicacion)
        {
            we7Trace.GetInstance.escribir(0, "getM3PRDLISTAwithFecha: RN", "Entra");
            JObject jRespuesta = new JObject();

            string sMensaje = "";
            long giError = 0;

            GSQL DataBase = new GSQL(gsConexion);

            SqlCommand oComando;
            oComando = DataBase.crearComando(ref giError, ref sMensaje);
            try
            {
                SqlParameter sqlParam = new SqlParameter();
                oComando.Parameters.Clear();
                oComando.CommandType = CommandType.StoredProcedure;
                oComando.CommandText = "getSKUByUbicFecha";
                sqlParam = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios; //ID Katios

                sqlParam = oComando.Parameters.Add("@idUbicacion", SqlDbType.VarChar);
                sqlParam.Value = idUbicacion; 


                // sql_EjecutaSPQuery runs the procedure and reports its status through giError;
                // the error is checked only after the second execution below.
                DataBase.sql_EjecutaSPQuery(oComando, ref giError, ref sMensaje);


                // The same command is executed again to obtain a reader. This relies on the
                // connection that GSQL attached to oComando still being open.
                SqlDataReader reader = oComando.ExecuteReader();

                //SP NO EJECUTA BIEN
                if (giError != 0)
                    throw new Exception("Error en comando: " + sMensaje);

                //si hay datos correctos
                if (reader.HasRows)
                {
                    // The first column of each row is appended to one string and parsed once, so
                    // the text must form valid JSON only after all rows are joined. JToken.Parse
                    // throws on invalid text, and the catch turns that into the Error key.
                    string result = "";

                    while (reader.Read())
                    {
                        result += reader.GetString(0);
                    }

                    // An empty result leaves no "data" key, so callers must check for it before
                    // reading.
                    jRespuesta["data"] = JToken.Parse(result);
                }

                reader.Close();

                we7Trace.GetInstance.escribir(0, "getM3PRDLISTAwithFecha: RN", "Sale");
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "getM3PRDLISTAwithFecha: RN", "Cacth : "+e.Message);
                // A failure during the call is reported only through the Error key. The reader is
                // not closed on this path.
                jRespuesta["Error"] = e.Message;
            }

            DataBase.closeConnection();

            return jRespuesta;
        }

        /// <summary>
        /// Runs M3_AuditoriaCtivosServer for the tenant with IDM3S and IDPROCESO taken from
        /// jParams, and returns the procedure's explicit XML. Any failure, including a nonzero GSQL
        /// code, becomes ERROR 9999 carrying the exception message.
        /// </summary>
        public XmlDocument M3AuditoriaCtivosServer(JObject jParams)
        {
            we7Trace.GetInstance.escribir(0, "M3_AuditoriaCtivosServer: RN", "Entra");
            XmlDocument oRespuesta = new XmlDocument();
            string sMensaje = "";
            long giError = 0;

            GSQL DataBase = new GSQL(gsConexion);

            SqlCommand oComando;
            oComando = DataBase.crearComando(ref giError, ref sMensaje);
            try
            {
                SqlParameter sqlParam = new SqlParameter();
                oComando.Parameters.Clear();
                oComando.CommandType = CommandType.StoredProcedure;
                oComando.CommandText = "M3_AuditoriaCtivosServer";
                sqlParam = oComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios; //ID Katios

                sqlParam = oComando.Parameters.Add("@IDM3S", System.Data.SqlDbType.VarChar);
                // IDM3S is required: if the key is missing, ToString is called on null, the call
                // throws, and the catch reports the message as 9999.
                sqlParam.Value = jParams["IDM3S"].ToString();

                sqlParam = oComando.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                // IDPROCESO is optional; the null-conditional leaves the parameter value null when
                // the key is missing.
                sqlParam.Value = jParams["IDPROCESO"]?.ToString();

                // The XML returned here is replaced when the error code is nonzero, because the
                // throw below sends control to the catch, which reloads oRespuesta.
                oRespuesta = DataBase.sql_SeleccionRegistrosXMLExplicit(oComando, ref giError, ref sMensaje, false, false);

                //SP NO EJECUTA BIEN
                if (giError != 0)
                    throw new Exception("Error en comando: " + sMensaje);

                we7Trace.GetInstance.escribir(0, "M3_AuditoriaCtivosServer: RN", "Sale");
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "M3_AuditoriaCtivosServer: RN", "Cacth : " + e.Message);
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>"+e.Message+"</DESCRIPCION></RESPUESTA>");
            }

            DataBase.closeConnection();

            return oRespuesta;
        }

        /// <summary>
        /// Sets FUltActualizacion of the tenant's COUCHDB/ACTPRDS row to GETDATE(), which moves the
        /// cutoff used by getM3PRDGENERALwithFecha, so SKUs changed before this call are not listed
        /// again. The result is ERROR 0 on success, otherwise the GSQL code and message.
        /// </summary>
        public XmlDocument updateFechaUltTrxInte()
        {
            XmlDocument oRespuesta = new XmlDocument();
            try
            {
                GSQL goSQL = new GSQL(gsConexion);
                string strUpdate;
                long giError = 0;
                string gsMensaje = "";
                    strUpdate = "" + 
                        " update TRXINTEGRACIONES set FUltActualizacion=GETDATE() where IdKatios ='" + EscaparValorSql(this.gsIdkatios) + "' AND IDCONEXION='COUCHDB' AND TRX='ACTPRDS' ";
                // This overload returns a success flag in addition to giError, and the flag alone
                // chooses which response is built.
                bool bupdate = goSQL.SQL_EjecutaSentencia(strUpdate, ref giError, ref gsMensaje);
                if (bupdate)
                {
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetIdTrxPPalByName</DESCRIPCION></RESPUESTA>");
            }
            return oRespuesta;
        }

        /// <summary>
        /// Calls updateFechaUltTrxIntexUbic for the tenant and location and returns ERROR 0, the
        /// GSQL error code with its message, or 9999 when an exception is thrown. The connection is
        /// closed after the try/catch on every path.
        /// </summary>
        public XmlDocument updateFechaUltTrxIntexUbic(string idUbicacion)
        {
            we7Trace.GetInstance.escribir(0, "getM3PRDLISTAwithFecha: RN", "Entra");
            XmlDocument oRespuesta = new XmlDocument();

            string sMensaje = "";
            long giError = 0;

            GSQL DataBase = new GSQL(gsConexion);

            SqlCommand oComando;
            oComando = DataBase.crearComando(ref giError, ref sMensaje);
            try
            {
                SqlParameter sqlParam = new SqlParameter();
                oComando.Parameters.Clear();
                oComando.CommandType = CommandType.StoredProcedure;
                oComando.CommandText = "updateFechaUltTrxIntexUbic";
                sqlParam = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios; //ID Katios

                sqlParam = oComando.Parameters.Add("@idUbicacion", SqlDbType.VarChar);
                sqlParam.Value = idUbicacion;


                // The procedure's status is read only from giError; no result set is used.
                DataBase.sql_EjecutaSPQuery(oComando, ref giError, ref sMensaje);

                //SP NO EJECUTA BIEN
                if (giError != 0)
                {
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }

                we7Trace.GetInstance.escribir(0, "getM3PRDLISTAwithFecha: RN", "Sale");
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "getM3PRDLISTAwithFecha: RN", "Cacth : " + e.Message);
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO updateFechaUltTrxIntexUbic</DESCRIPCION></RESPUESTA>");
            }

            DataBase.closeConnection();

            return oRespuesta;
        }

        /// <summary>
        /// Returns the Valor of the tenant's KatiosM3 row with the given LLAVE, or "" when there is
        /// no row, the value is NULL (turned into '' by ISNULL), the query fails or an exception is
        /// thrown. Failures are only written to the trace.
        /// </summary>
        public string getValorFromKatiosM3(string sLlave)
        {
            XmlDocument oRespuesta;
            string strValorConfigaracion = "";

            try
            {
                GSQL goSQL = new GSQL(gsConexion);
                long giError = 0;
                string gsMensaje = "";
                string strSelect = "select ISNULL(Valor,'') AS Valor from KatiosM3 WITH(NOLOCK) WHERE IDKATIOS='"
                    + EscaparValorSql(gsIdkatios) + "' AND LLAVE='" + EscaparValorSql(sLlave) + "' FOR XML AUTO,TYPE ";
                oRespuesta = goSQL.sql_SeleccionRegistrosXML(strSelect, ref giError, ref gsMensaje);
                if (giError == 0)
                {
                    // The XPath expects the rows under a RESPUESTA root; if several rows match,
                    // SelectSingleNode takes the first KatiosM3 element.
                    if (oRespuesta.SelectSingleNode("RESPUESTA/KatiosM3") != null &&
                        oRespuesta.SelectSingleNode("RESPUESTA/KatiosM3").Attributes["Valor"] != null)
                    {
                        strValorConfigaracion = oRespuesta.SelectSingleNode("RESPUESTA/KatiosM3").Attributes["Valor"].Value;
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "getValorFromKatiosM3", "Error en llave: " + sLlave + " - " + giError + " - " + gsMensaje);
                }

                goSQL.closeConnection();
            }
            catch (Exception errorkatios)
            {
                we7Trace.GetInstance.escribir(0, "getValorFromKatiosM3", "Error en llave: " + sLlave + " - " + errorkatios.Message);
            }

            return strValorConfigaracion;
        }

        /// <summary>
        /// Returns DATO3 from the first Diario row of the tenant whose OBSERVACION equals sIdM3 and
        /// whose DATO3 is not empty, or "" when there is none or the lookup fails, with failures
        /// logged to the trace.
        /// </summary>
        public string getUUIDFromIdM3(string sIdM3)
        {
            XmlDocument oRespuesta;
            string strValorConfigaracion = "";

            try
            {
                GSQL goSQL = new GSQL(gsConexion);
                long giError = 0;
                string gsMensaje = "";
                // The DATO3 != '' condition skips rows without a value, so an earlier empty row
                // cannot hide a later row that has one.
                string strSelect = "select ISNULL(DATO3,'') AS Valor from Diario WITH(NOLOCK) WHERE IDKATIOS='"
                    + EscaparValorSql(gsIdkatios) + "' AND OBSERVACION='" + EscaparValorSql(sIdM3) + "' AND DATO3 !='' FOR XML AUTO,TYPE ";
                oRespuesta = goSQL.sql_SeleccionRegistrosXML(strSelect, ref giError, ref gsMensaje);
                if (giError == 0)
                {
                    if (oRespuesta.SelectSingleNode("RESPUESTA/Diario") != null &&
                        oRespuesta.SelectSingleNode("RESPUESTA/Diario").Attributes["Valor"] != null)
                    {
                        strValorConfigaracion = oRespuesta.SelectSingleNode("RESPUESTA/Diario").Attributes["Valor"].Value;
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "getUUIDFromIdM3", "Error en llave: " + sIdM3 + " - " + giError + " - " + gsMensaje);
                }

                goSQL.closeConnection();
            }
            catch (Exception errorkatios)
            {
                we7Trace.GetInstance.escribir(0, "getUUIDFromIdM3", "Error en llave: " + sIdM3 + " - " + errorkatios.Message);
            }

            return strValorConfigaracion;
        }

        /// <summary>
        /// Lists every IdPaquete and IdUbicacion pair of the tenant from M3PaqsPrdsXUbic as FOR XML
        /// AUTO elements, using the same error handling as getM3PRDGRP.
        /// </summary>
        public XmlDocument getPrdsByPaq()
        {
            XmlDocument oRespuesta;
            GSQL goSQL;
            long giError;
            string gsMensaje, strSelect;
            try
            {
                goSQL = new GSQL(gsConexion);
                giError = 0;
                gsMensaje = "";
                strSelect = "select IdPaquete, IdUbicacion from M3PaqsPrdsXUbic WITH(NOLOCK) WHERE IDKATIOS='" + EscaparValorSql(this.gsIdkatios) + "' FOR XML AUTO,TYPE ";
                oRespuesta = goSQL.sql_SeleccionRegistrosXML(strSelect, ref giError, ref gsMensaje);
                if (giError != 0)
                {
                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + giError + "</ERROR><DESCRIPCION>" + gsMensaje + "</DESCRIPCION></RESPUESTA>");
                }
                goSQL.closeConnection();
                return oRespuesta;
            }
            catch (Exception e)
            {
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return oRespuesta;
        }
    }

}
