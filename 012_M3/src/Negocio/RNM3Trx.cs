/*
 * Builds search filters and runs the diary queries, and records open/close state changes for
 * locations and hubs. BuildWhereFromFilters and BuildWhereFromBusquedaRapida turn an XML filter
 * document and a free-text term into SQL clauses, each starting with " AND". The query methods
 * pass those clauses as @WHERE to stored procedures and return the XML result, or a
 * RESPUESTA/ERROR document. The state-change methods share one SQL transaction: they first create
 * a diary entry, then update M3Ubicaciones or M3Hubs, and commit only if both steps succeed.
 */
using System;
using System.Data.SqlClient;
using Newtonsoft.Json.Linq;
using System.Xml;
using System.Web;
using System.Configuration;

namespace M3.Negocio
{
    public  class RNM3Trx
    {
        readonly string gsIdkatios;

        /// <summary>
        /// Together with gsTdocActivo, it forms the reference "Tdoc-Ndoc" on diary entries and is
        /// written onto a hub when that hub is opened.
        /// </summary>
        readonly string gsNdocActivo;
        readonly string gsTdocActivo;
        /// <summary>
        /// Built from the same identifier as gsIdkatios. It is only read in the constructor, to
        /// obtain gsConexion.
        /// </summary>
        WE8Persistencia.conectBD goConectBD;
        /// <summary>
        /// Connection string. Each method creates its own GSQL from it rather than sharing one
        /// connection.
        /// </summary>
        readonly string gsConexion;

        /// <summary>
        /// Static, so it is read once from the "couchDB" app setting for all instances.
        /// </summary>
        private static string gsUrlCouchDB = ConfigurationManager.AppSettings["couchDB"];
        public RNM3Trx(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            this.gsIdkatios = sIdLorrinix;
            this.gsNdocActivo = giNdocActivo;
            this.gsTdocActivo = giTdocActivo;
            goConectBD = new WE8Persistencia.conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a '...' SQL literal; for example, a'b
        /// becomes a''b. Null is returned unchanged.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor == null ? valor : valor.Replace("'", "''");
        }

        /// <summary>
        /// Wraps an element name in brackets for use as a column name, doubling any ']'; for
        /// example, a]b becomes [a]]b].
        /// </summary>
        private static string CitarColumna(string nombre)
        {
            return "[" + nombre.Replace("]", "]]") + "]";
        }

        #region actuales
        #region buscador
        /// <summary>
        /// Passing a non-null busquedaRapida adds the quick-search clause and tells the filter
        /// builder not to add its default one-day window for an empty FECHADIA filter. Errors from
        /// the data layer come back as RESPUESTA/ERROR with the code and text it reported. An
        /// exception gives code 9999.
        /// </summary>
        public XmlDocument M3_GetDiario(XmlDocument xFiltros,string busquedaRapida= null)
        {
            XmlDocument laXmlDocumento;
            try
            {
                WE8Persistencia.GSQL loLsql = new WE8Persistencia.GSQL(gsConexion);
                long liError = 0;
                String lsError = "";
                var oRNM3Maestro = new M3.Negocio.RNM3Maestro(this.gsIdkatios);
                System.Data.SqlClient.SqlCommand loEjecutar = loLsql.crearComando(ref liError, ref lsError);
                SqlParameter loParametro = new SqlParameter();
                // The "VDIARIO" setting picks the procedure. "2" runs M3_GetDiarioV2 and makes the
                // UBICACION and HUB filters reference the pro/FT aliases. Any other value runs
                // M3_GetDiario with the subquery forms.
                var sDiarioVersion = oRNM3Maestro.getValorFromKatiosM3("VDIARIO");
                var sWhere = "";
                var traerHijos = false;
                var mostrarJerarquia = true;
                Trace.we7Trace.GetInstance.escribir(0, "M3_GetDiario", "RN:" + xFiltros.OuterXml);
                loEjecutar.Parameters.Clear();
                loEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                if (sDiarioVersion.Equals("2"))
                {
                    sWhere = BuildWhereFromFilters(xFiltros, ref traerHijos, ref mostrarJerarquia, (busquedaRapida != null ? true : false), sDiarioVersion);
                    loEjecutar.CommandText = "M3_GetDiarioV2";    
                }
                else
                {
                    sWhere = BuildWhereFromFilters(xFiltros,ref traerHijos, ref mostrarJerarquia, (busquedaRapida != null ? true : false));
                    loEjecutar.CommandText = "M3_GetDiario";    
                }

                    // An empty string is appended when busquedaRapida is null, so the filter
                    // clauses are left unchanged.
                    sWhere += BuildWhereFromBusquedaRapida(busquedaRapida);
                Trace.we7Trace.GetInstance.escribir(0, "M3_GetDiario", "WHERE:" + sWhere);
                loParametro = loEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loParametro.Value = gsIdkatios;
                loParametro = loEjecutar.Parameters.Add("@WHERE", System.Data.SqlDbType.VarChar);
                loParametro.Value = sWhere;
                // Both flags are set as a side effect of BuildWhereFromFilters. CTIVO or
                // Adicionales filters turn traerHijos on, and a MOSTRARJERARQUIA element replaces
                // the default true.
                loParametro = loEjecutar.Parameters.Add("@TRAERHIJOS", System.Data.SqlDbType.Bit);
                loParametro.Value = traerHijos;
                loParametro = loEjecutar.Parameters.Add("@MOSTRARJERARQUIA", System.Data.SqlDbType.Bit);
                loParametro.Value = mostrarJerarquia;
                laXmlDocumento = loLsql.sql_SeleccionRegistrosXMLExplicitV2(loEjecutar, ref liError, ref lsError, false, false);
                Trace.we7Trace.GetInstance.escribir(0, "M3_GetDiario", "serror:" + lsError);
                if (liError != 0)
                {
                    laXmlDocumento = new XmlDocument();
                    laXmlDocumento.LoadXml("<RESPUESTA><ERROR>" + liError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");

                }
                loLsql.closeConnection();

                return laXmlDocumento;
            }
            catch (Exception e)
            {
                laXmlDocumento = new XmlDocument();
                laXmlDocumento.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_GetDiario</DESCRIPCION></RESPUESTA>");


            }
            return laXmlDocumento;
        }

        /// <summary>
        /// Uses the version-1 filter clauses with quick search off. Only the WHERE text and the top
        /// value, passed as VarChar, reach m3_getDiarioTrx.
        /// </summary>
        public XmlDocument m3_getDiarioTrx(string top, XmlDocument xFiltros)
        {
            XmlDocument laXmlDocumento;
            try
            {
                WE8Persistencia.GSQL loLsql = new WE8Persistencia.GSQL(gsConexion);
                long liError = 0;
                string lsError = "";
                var traerHijos = false;
                var mostrarJerarquia = true;
                string sWhere = BuildWhereFromFilters(xFiltros,ref traerHijos, ref mostrarJerarquia );

                System.Data.SqlClient.SqlCommand loEjecutar = loLsql.crearComando(ref liError, ref lsError);
                SqlParameter loParametro = new SqlParameter();

                loEjecutar.Parameters.Clear();
                loEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                loEjecutar.CommandText = "m3_getDiarioTrx";
                loParametro = loEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loParametro.Value = gsIdkatios;
                loParametro = loEjecutar.Parameters.Add("@TOP", System.Data.SqlDbType.VarChar);
                loParametro.Value = top;
                loParametro = loEjecutar.Parameters.Add("@WHERE", System.Data.SqlDbType.VarChar);
                loParametro.Value = sWhere;
                laXmlDocumento = loLsql.sql_SeleccionRegistrosXMLExplicitV2(loEjecutar, ref liError, ref lsError, false, false);
                if (liError != 0)
                {
                    laXmlDocumento = new XmlDocument();
                    laXmlDocumento.LoadXml("<RESPUESTA><ERROR>" + liError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");

                }
                loLsql.closeConnection();

                return laXmlDocumento;
            }
            catch (Exception e)
            {
                laXmlDocumento = new XmlDocument();
                laXmlDocumento.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO m3_getDiarioTrx</DESCRIPCION></RESPUESTA>");


            }
            return laXmlDocumento;
        }
        /// <summary>
        /// Walks the root's child elements in document order and appends one clause per recognised
        /// element. Elements whose text is empty are skipped, except date, Adicionales and
        /// IdSeguimiento elements. Any exception, such as an unparsable date or a missing node, is
        /// swallowed, and the clauses built up to that point are returned. Callers must prefix the
        /// result with their own condition, because it starts with " AND" or "AND".
        /// </summary>
        public string BuildWhereFromFilters(XmlDocument xFiltros, ref bool traerHijos, ref bool mostrarjerarquia,bool busquedaRapida = false, String sDiarioVersion = "1")
        {
            var sWhere = "";
            var lsTablaAlias = "DP";

            try
            {

                foreach (XmlNode child in xFiltros.DocumentElement.ChildNodes)
                {

                    // Any element whose name starts with FECHA is treated as a date column on
                    // alias DP, using child nodes Inicio and Fin.
                    if (child.Name.ToUpper().Trim().StartsWith("FECHA"))
                    {
                        XmlNode fechaInicio = child.SelectSingleNode("Inicio");
                        XmlNode fechaFin = child.SelectSingleNode("Fin");
                        {
                            // Both branches give the same range: from the start day up to the day
                            // after Fin. For example, Inicio and Fin on the same day D give
                            // BETWEEN 'D' AND 'D+1', so times during day D are included.
                            if (fechaInicio != null && fechaInicio.InnerText != "" && fechaFin != null && fechaFin.InnerText != "")
                            {
                                if (DateTime.Parse(fechaInicio.InnerText).ToString("yyyy-MM-dd") == DateTime.Parse(fechaFin.InnerText).ToString("yyyy-MM-dd"))
                                {
                                    sWhere = sWhere + " AND  " + lsTablaAlias + "." + CitarColumna(child.Name) + "  BETWEEN '" + DateTime.Parse(fechaInicio.InnerText).ToString("yyyy-MM-dd") + "' AND '" + DateTime.Parse(fechaFin.InnerText).AddDays(1).ToString("yyyy-MM-dd") + "' ";
                                }
                                else
                                {
                                    sWhere = sWhere + " AND  " + lsTablaAlias + "." + CitarColumna(child.Name) + "  BETWEEN '" + DateTime.Parse(fechaInicio.InnerText).ToString("yyyy-MM-dd") + "' AND '" + DateTime.Parse(fechaFin.InnerText).AddDays(1).ToString("yyyy-MM-dd") + "' ";

                                }
                            }
                            else if (fechaInicio != null && fechaInicio.InnerText != "" && (fechaFin == null || fechaFin.InnerText == ""))
                            { 
                                // A lone Inicio is an exclusive lower bound at midnight of that
                                // day. A lone Fin is an exclusive upper bound, so rows on the Fin
                                // day itself are excluded.
                                sWhere = sWhere + " AND  " + lsTablaAlias + "." + CitarColumna(child.Name) + " > '" + DateTime.Parse(fechaInicio.InnerText).ToString("yyyy-MM-dd") + "' ";
                            }
                            else if (fechaFin != null && fechaFin.InnerText != "" && ( fechaInicio == null || fechaInicio.InnerText == ""))
                            { 
                                 sWhere = sWhere + " AND  " + lsTablaAlias + "." + CitarColumna(child.Name) + " < '" + DateTime.Parse(fechaFin.InnerText).ToString("yyyy-MM-dd") + "' ";
                            }
                            else if ((fechaInicio == null || fechaInicio.InnerText == "") && (fechaFin==null || fechaFin.InnerText == "") && !busquedaRapida && !mostrarjerarquia)
                            {
                                // Applies only to FECHADIA, and only if no FECHAEFECTIVA clause
                                // was added earlier. It also requires the root to be named
                                // Respuesta with Ctivo, Ubicacion and Hub children. If one of them
                                // is missing, the exception ends the loop. The window runs from
                                // yesterday to tomorrow by the calendar day.
                                if (child.Name.ToUpper().Trim().Contains("FECHADIA") && !sWhere.ToUpper().Trim().Contains("FECHAEFECTIVA"))
                                {
                                    if (xFiltros.SelectSingleNode("Respuesta/Ctivo").InnerText != "" || xFiltros.SelectSingleNode("Respuesta/Ubicacion").InnerText != "" || xFiltros.SelectSingleNode("Respuesta/Hub").InnerText != "")
                                    {
                                        sWhere = sWhere + " AND  " + lsTablaAlias + "." + CitarColumna(child.Name) + "  BETWEEN '" + DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd") + "' AND '" + DateTime.Now.AddDays(1).ToString("yyyy-MM-dd") + "' ";

                                    }
                                }

                            }
                        }
                    }
                    else if (child.Name == "Adicionales")
                    {
                        
                            // Matches when at least one additional-attribute row, on the diary
                            // entry itself or on an entry whose IdSeguimiento points to it, has
                            // the given Opcion and Text. Such matches can come from follow-up
                            // entries, so traerHijos is turned on.
                            sWhere = sWhere + " AND (select COUNT(*) from diarioadicionales da with(nolock) inner join diario d with(nolock) on da.idkatios= d.idkatios and da.IdDiario= d.IdDiario where (da.IdDiario = DP.IdDiario or d.IdSeguimiento = DP.IdDiario) and  da.atributo='" + EscaparSql(child.SelectSingleNode("Opcion").InnerText) + "' and da.Valor='" + EscaparSql(child.SelectSingleNode("Text").InnerText) + "' ) > 0 ";
                        traerHijos = true;

                    }
                    else if (child.Name == "IdSeguimiento")
                    {
                        sWhere = sWhere + "AND IdSeguimiento='" + EscaparSql(child.InnerText) + "'";
                    }
                    else if (child.InnerText != "")
                    {
                        // The escaped text is used as a value in every case below.
                        // MOSTRARJERARQUIA reads the raw text instead.
                        var valor = EscaparSql(child.InnerText);
                        switch (child.Name.ToUpper().Trim())
                        {
                            case "UBICACION":
                                if (!sDiarioVersion.Equals("2"))
                                {                                    
                                    // Version 1 matches a location either through the UBICACION
                                    // additional attribute or through any work-order detail row of
                                    // a linked process with that IdUbic.
                                    sWhere = sWhere + " AND  ((select valor from diarioadicionales DA WITH(NOLOCK) where DA.IdLorrinix='" + this.gsIdkatios + "' and DA.IdDiario =" + lsTablaAlias + ".IdDiario and DA.Atributo='UBICACION' ) = '" + valor + "'OR (SELECT TOP 1 FTD.IDKATIOS FROM M3Procesos PU WITH(NOLOCK) INNER JOIN M3FTrabajoDet FTD WITH(NOLOCK) ON PU.IdLorrinix=FTD.IdLorrinix AND PU.IdM3=FTD.Ctivo AND  PU.TMIdProceso=FTD.IdProceso WHERE PU.idkatios = DP.idkatios and PU.IdDiario = DP.IdDiario and FTD.IdUbic = '" + valor + "') IS NOT NULL )";
                                }
                                else
                                {
                                    sWhere = sWhere + " AND (pro.Ubic1 = '" + valor + "' or FT.IdUbicacion = '" + valor + "')";
                                }
                                break;
                            case "HUB":
                                if (!sDiarioVersion.Equals("2"))
                                {
                                    // Like UBICACION, but it also accepts PRO.IdHub and uses the
                                    // HUB attribute and FTD.IdHub.
                                    sWhere = sWhere + " AND  ( PRO.IdHub = '" + valor + "' OR (select valor from diarioadicionales DA WITH(NOLOCK) where DA.IdLorrinix='" + this.gsIdkatios + "' and DA.IdDiario =" + lsTablaAlias + ".IdDiario and DA.Atributo='HUB' ) = '" + valor + "' OR (SELECT TOP 1 FTD.IDKATIOS FROM M3Procesos PU WITH(NOLOCK) INNER JOIN M3FTrabajoDet FTD WITH(NOLOCK) ON PU.IdLorrinix=FTD.IdLorrinix AND PU.IdM3=FTD.Ctivo AND  PU.TMIdProceso=FTD.IdProceso WHERE PU.idkatios = DP.idkatios and PU.IdDiario = DP.IdDiario and FTD.IdHub = '" + valor + "') IS NOT NULL )";
                                }
                                else
                                {
                                    sWhere = sWhere + " AND ( PRO.IdHub = '" + valor + "' or FT.IdhUB = '" + valor + "')";
                                }
                                break;
                            case "CTIVO":
                                sWhere = sWhere + " AND  " + lsTablaAlias + ".CTIVO= '" + valor + "' ";
                                traerHijos = true;
                                break;
                            case "MOSTRARJERARQUIA":
                                // Only "1" (after trimming) enables the hierarchy. Any other
                                // non-empty text disables it.
                                if (child.InnerText.ToUpper().Trim() == "1")
                                {
                                    mostrarjerarquia = true;
                                }
                                else {
                                        mostrarjerarquia = false;
                                }
                                break;
                            default:
                                // Any other element name becomes an equality test on the DP column
                                // of that name.
                                sWhere = sWhere + " AND  " + lsTablaAlias + "." + CitarColumna(child.Name) + "= '" + valor + "' ";
                                break;
                        }
                    }
                }
            }
            catch
            {

            }
            return sWhere;
        }
        /// <summary>
        /// Always matches Observacion against the term. A leading "*" widens the search to Ctivo,
        /// NDoc, transaction description, PRO.NDoc and PER.Nombres. The Observacion clause keeps
        /// the "*" in its pattern, while the other clauses use the term with every "*" removed. A
        /// null term yields an empty string.
        /// </summary>
        public string BuildWhereFromBusquedaRapida(string busquedaRapida)
        {
            var sWhere = "";
            var lsTablaAlias = "DP";
            var lsTablaProSuc = "PRO";
            var lsTablaPersona = "PER";

            try
            {
                if (busquedaRapida != null)
                {
                    busquedaRapida = EscaparSql(busquedaRapida);
                    sWhere = " AND (";
                    sWhere = sWhere + lsTablaAlias + ".Observacion LIKE '%" + busquedaRapida + "%' ";
                    if (busquedaRapida.StartsWith("*"))
                    {
                        busquedaRapida = busquedaRapida.Replace("*", "");

                        sWhere = sWhere + " OR " + lsTablaAlias + ".Ctivo LIKE '%" + busquedaRapida + "%' ";
                        sWhere = sWhere + " OR " + lsTablaAlias + ".NDoc LIKE '%" + busquedaRapida + "%' ";
                        sWhere = sWhere + " OR " + lsTablaAlias + ".IdTrx IN (SELECT T.IdTrx FROM TRX T WITH(NOLOCK) WHERE T.Descripcion LIKE '%" + busquedaRapida + "%') ";
                        sWhere = sWhere + " OR " + lsTablaProSuc + ".NDoc LIKE '%" + busquedaRapida + "%' ";
                        sWhere = sWhere + " OR " + lsTablaPersona + ".Nombres LIKE '%" + busquedaRapida + "%' ";
                    }
                    sWhere += ") ";
                }
            }
            catch
            {

            }
            return sWhere;
        }
        #endregion
        /// <summary>
        /// Calls M3_GETINFOTRX with only the identifier. It uses sql_SeleccionRegistrosXMLExplicit
        /// rather than the V2 reader used by the diary queries.
        /// </summary>
        public XmlDocument M3_GetInfoTRX()
        {

            XmlDocument laXmlDocumento;

            try
            {

                WE8Persistencia.GSQL loLsql = new WE8Persistencia.GSQL(gsConexion);

                long liError = 0;
                String lsError = "";

                System.Data.SqlClient.SqlCommand loEjecutar = loLsql.crearComando(ref liError, ref lsError);
                SqlParameter loParametro = new SqlParameter();

                loEjecutar.Parameters.Clear();
                loEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                loEjecutar.CommandText = "M3_GETINFOTRX";
                loParametro = loEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loParametro.Value = gsIdkatios;
                laXmlDocumento = loLsql.sql_SeleccionRegistrosXMLExplicit(loEjecutar, ref liError, ref lsError, false, false);
                if (liError != 0)
                {
                    laXmlDocumento = new XmlDocument();
                    laXmlDocumento.LoadXml("<RESPUESTA><ERROR>" + liError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");

                }
                loLsql.closeConnection();

                return laXmlDocumento;
            }
            catch
            {
                laXmlDocumento = new XmlDocument();
                laXmlDocumento.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetClasificacion</DESCRIPCION></RESPUESTA>");


            }
            return laXmlDocumento;
        }

        #endregion


        #region PersonalCambioGuardia
        /// <summary>
        /// Estado 1 opens the location with the AUBIC transaction. Any other value closes it with
        /// CUBIC.
        /// </summary>
        public XmlDocument CambioEstadoUbicacion(M3.Models.Maestro.M3Ubicacion oM3Ubicacion)
        {
            XmlDocument ret;
            var oRNM3 = new RNM3(this.gsIdkatios, this.gsTdocActivo, this.gsNdocActivo);
            if (oM3Ubicacion.Estado == 1)
            {
                //ABRIR
                ret = CambiarEstadoAbrirCerrar(oRNM3, oM3Ubicacion, "AUBIC");
            }
            else
            {
                //CERRRAR
                ret = CambiarEstadoAbrirCerrar(oRNM3, oM3Ubicacion, "CUBIC");
            }
            return ret;
        }
        /// <summary>
        /// Looks up the transaction id by name under "DEFAULT". If the result contains "ERROR", it
        /// returns 1003 before opening a connection. Otherwise it creates the diary entry and the
        /// state update in one database transaction. Code 1002 means the entry was not created;
        /// 1001 means the update failed and carries its message. On success, it returns the diary
        /// response itself.
        /// </summary>
        private XmlDocument CambiarEstadoAbrirCerrar(RNM3 oRNM3,M3.Models.Maestro.M3Ubicacion oM3Ubicacion, string sNameTRX)
        {
            long liError = 0;
            String lsError = "";
            XmlDocument oXmlDoc;
            var ltipoDocMVTO = oRNM3.GetIdTrxPPalByName("DEFAULT", sNameTRX);
            if (ltipoDocMVTO.ToUpper().Trim().Contains("ERROR"))
            {
                oXmlDoc = new XmlDocument();
                oXmlDoc.LoadXml("<RESPUESTA> <ERROR>1003</ERROR>  <DESCRIPCION>Error en cargar la transaccion</DESCRIPCION> </RESPUESTA>");
                return oXmlDoc;
            }

            WE8Persistencia.GSQL oLsql = new WE8Persistencia.GSQL(gsConexion);

            System.Data.SqlClient.SqlCommand oCmdEjecutar = oLsql.crearTransaccion(ref liError, ref lsError);

            // Passes herencia "P", follow-up "0", value 0, the location id as both dato_1 and
            // location, and no hub.
            oXmlDoc = crearTransaccionDiarioTRX(ltipoDocMVTO, sNameTRX, oCmdEjecutar, "P", "0", 0, oM3Ubicacion.IDUbicacion, oM3Ubicacion.IDUbicacion, "");
            // Success requires ERROR "0" and both the Ctivo and IdDiario attributes on
            // TRANSACCION. A 9999 response from crearTransaccionDiarioTRX fails this check and
            // ends as 1002.
            if (oXmlDoc.SelectSingleNode("/RESPUESTA/ERROR") != null && oXmlDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && oXmlDoc.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && oXmlDoc.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
            {
                actualizarEstadoUBIC(oXmlDoc.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value, oM3Ubicacion, ref liError, ref lsError, oLsql, oCmdEjecutar);
                if (liError == 0)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oLsql.closeConnection();
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oLsql.closeConnection();
                    oXmlDoc = new XmlDocument();
                    oXmlDoc.LoadXml("<RESPUESTA> <ERROR>1001</ERROR>  <DESCRIPCION>" + lsError + "</DESCRIPCION> </RESPUESTA>");
                }
            }
            else
            {
                 oXmlDoc = new XmlDocument();
                oXmlDoc.LoadXml("<RESPUESTA> <ERROR>1002</ERROR>  <DESCRIPCION>Error creando el diario</DESCRIPCION> </RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
                oLsql.closeConnection();
            }


            return oXmlDoc;
        }

        /// <summary>
        /// Runs on the caller's transactional command, so it is committed or rolled back together
        /// with the diary entry. FechaTrabajo is only written when the location is opened (Estado
        /// 1).
        /// </summary>
        private void actualizarEstadoUBIC(string idDiario, M3.Models.Maestro.M3Ubicacion oM3Ubicacion, ref long lerror, ref string sError, WE8Persistencia.GSQL oLsql, System.Data.SqlClient.SqlCommand oCmdEjecutar)
        {
            string sql = "update M3Ubicaciones set Estado ='"
                         + oM3Ubicacion.Estado + "'";
            if (oM3Ubicacion.Estado == 1)
            {
                sql = sql + ", FechaTrabajo='" + oM3Ubicacion.FechaTrabajo.ToString() + "'";
            }
            sql = sql + "where IDLorrinix='" + gsIdkatios + "' and IDUbicacion='" + EscaparSql(oM3Ubicacion.IDUbicacion) + "' ";

            oLsql.SQL_EjecutaSentencia(sql, oCmdEjecutar, ref lerror, ref sError);

        }

        /// <summary>
        /// Delegates to RNDiario.crearTransaccionDiario on the caller's command, so the entry joins
        /// the open transaction. The document reference is built as Tdoc-Ndoc. Any exception
        /// becomes a 9999 response rather than propagating.
        /// </summary>
        private XmlDocument crearTransaccionDiarioTRX(String sIDTrx, string sNameTrx, SqlCommand oCmdEjecutar, String sHerencia, String sIDseguimiento, double valor, string dato_1, String idUbicacion, string idHub, string dato_2="", String observacion = "")
        {
            XmlDocument ToXmlDoc;
            try
            {
                WE8Generales.RNDiario oRNDiario = new WE8Generales.RNDiario(gsIdkatios);


                ToXmlDoc = oRNDiario.crearTransaccionDiario(sIDTrx, valor, gsTdocActivo + "-" + gsNdocActivo, sNameTrx, "6901", "", "",
                     oCmdEjecutar, sHerencia, sIDseguimiento, dato_1, observacion, gsTdocActivo,
                    gsNdocActivo, dato_2, "", "", "<CATEGORIAS></CATEGORIAS>", idUbicacion, idHub);

            }
            catch
            {

                ToXmlDoc = new XmlDocument();
                ToXmlDoc.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO registroM3</DESCRIPCION></RESPUESTA>");

            }

            return ToXmlDoc;
        }
        #endregion


        #region PersonalHub
        /// <summary>
        /// Only the first entry in M3HUBS is used, so the list must not be empty. Estado 1 opens
        /// the hub with AHUB. Any other value closes it with CHUB and passes the offline JSON
        /// along. The location is pushed to CouchDB whatever the outcome.
        /// </summary>
        public XmlDocument CambioEstadoHub(M3.Models.Maestro.M3Ubicacion oM3UbicHub, JArray jsonOffline=null)
        {
            XmlDocument ret;
            var oRNM3 = new RNM3(this.gsIdkatios, this.gsTdocActivo, this.gsNdocActivo);
            if (oM3UbicHub.M3HUBS[0].Estado == 1)
            {
                //ABRIR
                ret = CambiarEstadoAbrirCerrarHUB(oRNM3, oM3UbicHub, "AHUB");
            }
            else
            {
                //CERRRAR
                ret = CambiarEstadoAbrirCerrarHUB(oRNM3, oM3UbicHub, "CHUB", jsonOffline);
            }
            NotificarCouchDB(oM3UbicHub.IDUbicacion);
            return ret;
        }

        /// <summary>
        /// Reloads the location from the master data and saves it through CouchPRDV2. The body
        /// contains no await, so it runs before CambioEstadoHub returns, and any exception is
        /// discarded.
        /// </summary>
        public async void  NotificarCouchDB(string idUbicacion)
        {
            try
            {
                var oRNM3Maestro = new RNM3Maestro(this.gsIdkatios);
                var oCouchPRDV2 = new ConectCouch.CouchPRDV2(gsIdkatios, gsUrlCouchDB);
                M3.Models.Maestro.M3Ubicacion oM3Ubicacion = oRNM3Maestro.get_M3Ubicaciones(idUbicacion);

                oCouchPRDV2.GuardarUnaUbicacion(oM3Ubicacion);
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Same flow and error codes as CambiarEstadoAbrirCerrar. Here the hub's Base is the entry
        /// value, the hub id fills both idHub and dato_2, and the offline JSON text (or "") becomes
        /// the observation.
        /// </summary>
        private XmlDocument CambiarEstadoAbrirCerrarHUB(RNM3 oRNM3, M3.Models.Maestro.M3Ubicacion oM3Ubicacion, string sNameTRX, JArray jsonOffline = null)
        {
            long liError = 0;
            String lsError = "";
            XmlDocument oXmlDoc;
            var ltipoDocMVTO = oRNM3.GetIdTrxPPalByName("DEFAULT", sNameTRX);
            if (ltipoDocMVTO.ToUpper().Trim().Contains("ERROR"))
            {
                oXmlDoc = new XmlDocument();
                oXmlDoc.LoadXml("<RESPUESTA> <ERROR>1003</ERROR>  <DESCRIPCION>Error en cargar la transaccion</DESCRIPCION> </RESPUESTA>");
                return oXmlDoc;
            }

            WE8Persistencia.GSQL oLsql = new WE8Persistencia.GSQL(gsConexion);

            System.Data.SqlClient.SqlCommand oCmdEjecutar = oLsql.crearTransaccion(ref liError, ref lsError);

            oXmlDoc = crearTransaccionDiarioTRX(ltipoDocMVTO, sNameTRX, oCmdEjecutar, "P", "0", oM3Ubicacion.M3HUBS[0].Base, oM3Ubicacion.IDUbicacion, oM3Ubicacion.IDUbicacion,
                oM3Ubicacion.M3HUBS[0].IdHub, oM3Ubicacion.M3HUBS[0].IdHub, jsonOffline != null ? jsonOffline.ToString() : "");
            if (oXmlDoc.SelectSingleNode("/RESPUESTA/ERROR") != null && oXmlDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && oXmlDoc.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && oXmlDoc.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
            {
                actualizarEstadoHUB(oXmlDoc.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value, oM3Ubicacion, ref liError, ref lsError, oLsql, oCmdEjecutar);
                if (liError == 0)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oLsql.closeConnection();
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oLsql.closeConnection();
                    oXmlDoc = new XmlDocument();
                    oXmlDoc.LoadXml("<RESPUESTA> <ERROR>1001</ERROR>  <DESCRIPCION>" + lsError + "</DESCRIPCION> </RESPUESTA>");
                }
            }
            else
            {
                oXmlDoc = new XmlDocument();
                oXmlDoc.LoadXml("<RESPUESTA> <ERROR>1002</ERROR>  <DESCRIPCION>Error creando el diario</DESCRIPCION> </RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
                oLsql.closeConnection();
            }


            return oXmlDoc;
        }

        /// <summary>
        /// First sets Estado and Base on the hub row. Then, in the same transaction, it either
        /// stamps the current Tdoc/Ndoc on the hub when opening, or clears them when closing. Both
        /// statements report through the same lerror/sError that the caller checks before
        /// committing.
        /// </summary>
        private void actualizarEstadoHUB(string idDiario, M3.Models.Maestro.M3Ubicacion oM3Ubicacion, ref long lerror, ref string sError, WE8Persistencia.GSQL oLsql, System.Data.SqlClient.SqlCommand oCmdEjecutar)
        {
            string sql = "update M3Hubs set Estado ='"
                         + oM3Ubicacion.M3HUBS[0].Estado + "', Base = '" + oM3Ubicacion.M3HUBS[0].Base + "'" +
                         "where IDLorrinix='" + gsIdkatios + "' and IDUbicacion='" + EscaparSql(oM3Ubicacion.IDUbicacion) + "' and IdHub='" + EscaparSql(oM3Ubicacion.M3HUBS[0].IdHub) + "' ";

            oLsql.SQL_EjecutaSentencia(sql, oCmdEjecutar, ref lerror, ref sError);
            if (oM3Ubicacion.M3HUBS[0].Estado == 1)
            {
                sql = "update H set H.TdocActivo ='"
                        + gsTdocActivo + "', H.NdocActivo = '" + gsNdocActivo + "'" +
               "FROM M3Hubs H INNER JOIN M3Ubicaciones U ON H.IdLorrinix=U.IdLorrinix AND H.IdUbicacion=U.IdUbicacion where H.IDLorrinix='" + gsIdkatios + "' and H.IDUbicacion='" + EscaparSql(oM3Ubicacion.IDUbicacion) + "' and IdHub='" + EscaparSql(oM3Ubicacion.M3HUBS[0].IdHub) + "'";
                oLsql.SQL_EjecutaSentencia(sql, oCmdEjecutar, ref lerror, ref sError);
            }
            else
            {
                //CERRRA
                sql = "update H set H.TdocActivo ='"
                      + "', H.NdocActivo = ''" +
               "FROM M3Hubs H INNER JOIN M3Ubicaciones U ON H.IdLorrinix=U.IdLorrinix AND H.IdUbicacion=U.IdUbicacion where H.IDLorrinix='" + gsIdkatios + "' and H.Tipo='HUB' and H.IDUbicacion='" + EscaparSql(oM3Ubicacion.IDUbicacion) + "' and IdHub='" + EscaparSql(oM3Ubicacion.M3HUBS[0].IdHub) + "'";
                oLsql.SQL_EjecutaSentencia(sql, oCmdEjecutar, ref lerror, ref sError);
            }

        }
        #endregion

    }
}
