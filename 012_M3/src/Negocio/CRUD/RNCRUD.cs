/*
 * Reads and updates sections of a location's JSON configuration, and lets callers edit arbitrary
 * tables for one tenant id fixed at construction. For JSON requests, a TipoCrud switch reads or
 * rewrites the BannerPromo or Carousel section through RNM3Maestro. After a successful update it
 * calls CouchUbicaciones.PutUbicaciones. For table editing, GetColumnsByTable returns column
 * metadata, GetDataByTable returns the first 50 tenant rows, and UpdateTableGeneric builds UPDATE
 * and INSERT statements from XML rows and runs them one by one. The SQL paths report failure as a
 * RESPUESTA document with an ERROR code.
 */
using M3.Models.Maestro;
using M3.Negocio.ConectCouch;
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using WE8Persistencia;

namespace M3.Negocio.CRUD
{
    public class RNCRUD
    {
        #region Atributos
        /// <summary>
        /// gsIdkatios is handed to every helper and written into the IDKATIOS filter of the
        /// generated SELECT and UPDATE. gsConexion is resolved once and reused by every GSQL
        /// created here.
        /// </summary>
        readonly string gsIdkatios;
        private conectBD goConectBD;
        readonly string gsConexion;
        #endregion
        #region Constructor
        public RNCRUD(string sIdLorrinix)
        {
            this.gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        #endregion


        /// <summary>
        /// Returns the raw JSON text of the chosen section. An unknown TipoCrud returns an empty
        /// string. A missing TipoCrud key makes the JObject indexer return null, so ToString
        /// throws.
        /// </summary>
        public string getInfoGridCrud(JObject jParams)
        {
            string sDatosGrid = ((jParams)["TipoCrud"]).ToString();
            string sDatos = "";


            switch (sDatosGrid)
            {
                case "BANNERPROMO":
                    sDatos = getBannerPromo(jParams);

                    break;
                case "CAROUSEL":
                    sDatos = get_carousel(jParams);
                    break;
            }

            return sDatos;

        }

        //---------------------------------- CRUD BANNERPROMO
        private string getBannerPromo(JObject jParams)
        {
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);
            M3Ubicacion oM3Ubicacion;
            string sBaneerPromo = "";
            // IdUbicacion is read outside the try, so a missing key throws to the caller instead
            // of yielding an empty string.
            string sIdUbicacion = ((jParams)["IdUbicacion"]).ToString();

            try
            {
                oM3Ubicacion = oRNM3Maestro.get_M3Ubicaciones(sIdUbicacion);
                JObject jDataConfig = JObject.Parse(oM3Ubicacion.JConfiguracion);
                sBaneerPromo = ((jDataConfig)["BannerPromo"]).ToString();
            }
            catch (Exception)
            {
                // A failed lookup, bad JConfiguracion JSON or a missing BannerPromo key all end
                // here with the same empty result as a location without a banner.
                sBaneerPromo = "";
            }

            return sBaneerPromo;
        }

        //-------------------------------------------- CRUD CAROUSEL
        private string get_carousel(JObject jParams)
        {
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);
            M3Ubicacion oM3Ubicacion;
            String sCarousel = "";
   
            // Same flow as getBannerPromo, but it reads the Carousel key.
            String sIdUbicacion = ((jParams)["IdUbicacion"]).ToString();

            try
            {
                oM3Ubicacion = oRNM3Maestro.get_M3Ubicaciones(sIdUbicacion);
                JObject jDataConfig = JObject.Parse(oM3Ubicacion.JConfiguracion);
                sCarousel= ((jDataConfig)["Carousel"]).ToString();
            }
            catch (Exception)
            {
                sCarousel = "";
            }

            return sCarousel;
        }

        /// <summary>
        /// Maps TipoCrud to the key that gets rewritten. These are the same keys getBannerPromo and
        /// get_carousel read, so a read after a successful update returns the new section. An
        /// unknown type returns an empty string and writes nothing.
        /// </summary>
        public string updateRegistroCRUDjConfiguracion(JObject jParams)
        {
            
            string tipoCrud = ((jParams)["TipoCrud"]).ToString();
            string sRegistro = "";
            switch (tipoCrud)
            {
                case "BANNERPROMO":
                    sRegistro = updatJConfigByUbicacion(jParams, "BannerPromo");
                    break;
                case "CAROUSEL":
                    sRegistro = updatJConfigByUbicacion(jParams, "Carousel");
                    break;
               
            }
            return sRegistro;
        }



        //--------------------------------------------Preparando actualizacion del estado de la ubicacion-----------------

        public string updatJConfigByUbicacion(JObject jParams, string sEstructura)
        {
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);
            CouchUbicaciones oCouchUbucaciones = new CouchUbicaciones(gsIdkatios);

            string sActualiza = "";

            sActualiza = oRNM3Maestro.updatJConfigByUbicacion(jParams, sEstructura);

            // "0" is the success status of the master-layer update. Only then is PutUbicaciones
            // called, so a failed update does not trigger it.
            if (sActualiza=="0")
            {
                oCouchUbucaciones.PutUbicaciones();
            }

            return sActualiza;
        }


        /// <summary>
        /// Funcion que consume el procedimiento que devuelve las columnas de una tabla especifica
        /// </summary>
        /// <param name="sTable">Nombre de la tabla a buscar</param>
        /// <returns>Devuelve un <Respuesta></Respuesta> con un listado <Registros></Registros> de cada columna</returns>
        public XmlDocument GetColumnsByTable(string sTable)
        {
            GSQL oGSQL = new GSQL(gsConexion);
            long lOrganizacion = 0;
            string sMensaje = string.Empty;
            XmlDocument xDoc = new XmlDocument();
            // lOrganizacion and sMensaje travel by ref through command creation and selection, so
            // an error code set at any step survives to the check below.
            SqlCommand oComando = oGSQL.crearComando(ref lOrganizacion, ref sMensaje);
            SqlParameter oParametro = new SqlParameter();
            oComando.CommandType = CommandType.StoredProcedure;

            oComando.CommandText = "CRUD_GetColumnsByTable";

            oParametro = oComando.Parameters.Add("@Table", SqlDbType.VarChar);
            oParametro.Value = sTable;

            xDoc = oGSQL.sql_SeleccionRegistrosXMLExplicitV2(oComando, ref lOrganizacion, ref sMensaje, false, false);

            // The connection is closed before the error check, so it is released on both the
            // success and the error path.
            oGSQL.closeConnection();

            if (lOrganizacion != 0)
            {
                //Error
                xDoc = new XmlDocument();
                xDoc.LoadXml("<RESPUESTA><ERROR>" + lOrganizacion + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
            }

            return xDoc;
        }

        public XmlDocument GetDataByTable(string sTable, XmlDocument xFiltros)
        {
            GSQL oGSQL = new GSQL(gsConexion);
            long lOrganizacion = 0;
            string sMensaje = string.Empty;
            XmlDocument xDoc = new XmlDocument();
            string sFiltros = "";
            string sTablaConsulta;
            // Validity is accumulated over the table name and every filter column. If any of them
            // fails, the query string is still built but never executed, and error -1 goes into
            // the usual error envelope.
            bool bIdentificadoresValidos = EsIdentificadorValido(sTable);
            if (xFiltros != null)
            {
                foreach (XmlNode Filtro in xFiltros.SelectNodes("/Respuesta/Filtros"))
                {
                    bIdentificadoresValidos = bIdentificadoresValidos && EsIdentificadorValido(Filtro.SelectSingleNode("Parametro").InnerText);
                    // Each Filtros node adds a contains-match. For example, Parametro Nombre with
                    // Valor O'Neil adds " AND Nombre LIKE '%O''Neil%' ". A Filtros node with no
                    // Parametro or Valor child makes SelectSingleNode return null, and the
                    // exception is not caught here.
                    sFiltros += " AND " + Filtro.SelectSingleNode("Parametro").InnerText + " LIKE '%" + EscaparValor(Filtro.SelectSingleNode("Valor").InnerText) + "%' ";
                }
            }

            // TOP 50 caps the result, and it is always restricted to the constructor's tenant.
            // NOLOCK reads without shared locks, so uncommitted rows can appear.
            sTablaConsulta = " select top 50 * from " + sTable + " WITH(NOLOCK) WHERE IDKATIOS='" + EscaparValor(gsIdkatios) + "' " + sFiltros + " for xml auto, ROOT('RESPUESTA') ";

            if (bIdentificadoresValidos)
            {
                xDoc = oGSQL.sql_SeleccionRegistrosXMLV2(sTablaConsulta, ref lOrganizacion, ref sMensaje);
            }
            else
            {
                lOrganizacion = -1;
                sMensaje = "Nombre de tabla o columna no valido";
            }

            oGSQL.closeConnection();

            if (lOrganizacion != 0)
            {
                //Error
                xDoc = new XmlDocument();
                xDoc.LoadXml("<RESPUESTA><ERROR>" + lOrganizacion + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
            }

            return xDoc;
        }

        /// <summary>
        /// All Update rows are processed first, then all Insert rows. Each statement goes through
        /// its own EjecutarQuery call, and a failing row does not stop the rows after it. Failures
        /// only accumulate in Error, which is reported together as ERROR 1.
        /// </summary>
        public XmlDocument UpdateTableGeneric(string sTabla, XmlDocument xData, XmlDocument xColumnas)
        {
            string sScript;
            string Error = "";
            XmlDocument xReturn = new XmlDocument();

            foreach (XmlNode xNodeData in xData.SelectNodes("/Respuesta/Registros/Update"))
            {
                sScript = GetUpdateCRUDGenerico(sTabla, xNodeData, xColumnas);
                EjecutarQuery(ref Error, sScript, xNodeData);
            }

            foreach (XmlNode xNodeData in xData.SelectNodes("/Respuesta/Registros/Insert"))
            {
                sScript = GetInsertCRUDGenerico(sTabla, xNodeData, xColumnas);
                EjecutarQuery(ref Error, sScript, xNodeData);
            }

            if (Error == "")
            {
                xReturn.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
            }
            else
            {
                xReturn.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" + Error + "</DESCRIPCION></RESPUESTA>");
            }


            return xReturn;
        }

        /// <summary>
        /// "-1" is the value the two script builders return when an identifier fails validation or
        /// building throws. It is recorded as an error instead of being executed. The offending
        /// row's OuterXml is appended so each failure names its row.
        /// </summary>
        public void EjecutarQuery(ref string sErrroConsolidado, string sQuery, XmlNode xNodeData)
        {
            GSQL oGSQL = new GSQL(gsConexion);

            long lOrganizacion = 0;
            string sMensaje = string.Empty;

            if (sQuery != "-1")
            {
                oGSQL.SQL_EjecutaSentencia(sQuery, ref lOrganizacion, ref sMensaje);

                if (lOrganizacion != 0)
                {
                    sErrroConsolidado += " Error: " + sMensaje + " de: " + xNodeData.OuterXml;
                }
            }
            else
            {
                sErrroConsolidado += " Error al generar script de actualizacion de: " + xNodeData.OuterXml;
            }


        }

        /// <summary>
        /// Lists every NOTNULL column, then every NULL column. Each value comes from the row's
        /// child element of the same name, quotes doubled, or is the literal null when the row
        /// lacks that element. Example: NOTNULL Id, NULL Nombre and row
        /// &lt;Insert&gt;&lt;Id&gt;7&lt;/Id&gt;&lt;/Insert&gt; give "INSERT INTO T ( Id, Nombre)
        /// VALUES( '7', null)". Unlike the update, IDKATIOS is not added automatically.
        /// </summary>
        public string GetInsertCRUDGenerico(string sTabla, XmlNode xNodeData, XmlDocument xColumnas)
        {
            string sScript = "";
            try
            {
                if (!EsIdentificadorValido(sTabla))
                {
                    return "-1";
                }

                string sInsert = "INSERT INTO " + sTabla + " (";
                string sValues = "VALUES(";

                foreach (XmlNode xNodeColumns in xColumnas.SelectNodes("/Respuesta/Columnas/NOTNULL"))
                {
                    if (!EsIdentificadorValido(xNodeColumns.SelectSingleNode("field").InnerText))
                    {
                        return "-1";
                    }
                    sInsert += " " + xNodeColumns.SelectSingleNode("field").InnerText + ",";
                    if (xNodeData.SelectSingleNode(xNodeColumns.SelectSingleNode("field").InnerText) != null)
                    {
                        sValues += " '" + EscaparValor(xNodeData.SelectSingleNode(xNodeColumns.SelectSingleNode("field").InnerText).InnerText) + "',";
                    }
                    else
                    {
                        sValues += " null,";
                    }

                }

                foreach (XmlNode xNodeColumns in xColumnas.SelectNodes("/Respuesta/Columnas/NULL"))
                {
                    if (!EsIdentificadorValido(xNodeColumns.SelectSingleNode("field").InnerText))
                    {
                        return "-1";
                    }
                    sInsert += " " + xNodeColumns.SelectSingleNode("field").InnerText + ",";
                    if (xNodeData.SelectSingleNode(xNodeColumns.SelectSingleNode("field").InnerText) != null)
                    {
                        sValues += " '" + EscaparValor(xNodeData.SelectSingleNode(xNodeColumns.SelectSingleNode("field").InnerText).InnerText) + "',";
                    }
                    else
                    {
                        sValues += " null,";
                    }

                }

                // Drops the trailing comma. With no columns at all, the result is "INSERT INTO T
                // ()" and "VALUES()".
                sInsert = sInsert.TrimEnd(',') + ")";
                sValues = sValues.TrimEnd(',') + ")";
                sScript = sInsert + " " + sValues;
            }
            catch
            {
                // Reached, for example, when a column node lacks its field child and InnerText is
                // read from null.
                sScript = "-1";
            }

            return sScript;
        }

        /// <summary>
        /// SET assigns every NULL-list column. WHERE combines the tenant filter with each
        /// NOTNULL-list column present in the row.
        /// </summary>
        public string GetUpdateCRUDGenerico(string sTabla, XmlNode xNodeData, XmlDocument xColumnas)
        {
            string sScript;

            try
            {
                if (!EsIdentificadorValido(sTabla))
                {
                    return "-1";
                }

                //Selecciona los campos que son clave
                string sWhereCondition = "";
                //Inicial el Update
                string sUpdate = "UPDATE " + sTabla + " SET ";

                //armar los campos del set
                foreach (XmlNode xNodeColumns in xColumnas.SelectNodes("/Respuesta/Columnas/NULL"))
                {
                    if (!EsIdentificadorValido(xNodeColumns.SelectSingleNode("field").InnerText))
                    {
                        return "-1";
                    }
                    // Every NULL-list column must exist in the row. A missing element returns
                    // null, InnerText throws, and the catch turns the result into "-1".
                    sUpdate += " " + xNodeColumns.SelectSingleNode("field").InnerText + " ='" + EscaparValor(xNodeData.SelectSingleNode(xNodeColumns.SelectSingleNode("field").InnerText).InnerText) + "' ,";
                }

                sUpdate = sUpdate.TrimEnd(',');

                //Arma el where
                foreach (XmlNode xNodeColumns in xColumnas.SelectNodes("/Respuesta/Columnas/NOTNULL"))
                {
                    // Key columns absent from the row are skipped instead of failing, so the WHERE
                    // narrows only by the keys supplied.
                    if (xNodeData.SelectSingleNode(xNodeColumns.SelectSingleNode("field").InnerText) != null)
                    {
                        if (!EsIdentificadorValido(xNodeColumns.SelectSingleNode("field").InnerText))
                        {
                            return "-1";
                        }
                        sWhereCondition += " " + xNodeColumns.SelectSingleNode("field").InnerText + " ='" + EscaparValor(xNodeData.SelectSingleNode(xNodeColumns.SelectSingleNode("field").InnerText).InnerText) + "' AND";

                    }
                }

                // Strips the trailing "AND". If no key column is present, the key condition is left
                // empty and the statement will not parse.
                sWhereCondition = sWhereCondition.TrimEnd('D');
                sWhereCondition = sWhereCondition.TrimEnd('N');
                sWhereCondition = sWhereCondition.TrimEnd('A');

                // Example: NULL Nombre=x, key Id=7 and tenant k give "UPDATE T SET  Nombre ='x'
                // WHERE IDKATIOS='k' AND  Id ='7' ".
                sScript = sUpdate + " WHERE IDKATIOS='" + EscaparValor(gsIdkatios) + "' AND " + sWhereCondition;
            }
            catch
            {
                sScript = "-1";
            }

            return sScript;
        }

        private static bool EsIdentificadorValido(string sNombre)
        {
            // Accepts only letters, digits, underscore, dot and square brackets, so names like
            // dbo.[Tabla] pass. Spaces, quotes, dashes and semicolons fail, and so do null and
            // empty.
            return !string.IsNullOrEmpty(sNombre) && Regex.IsMatch(sNombre, @"^[A-Za-z0-9_\.\[\]]+$");
        }

        private static string EscaparValor(string sValor)
        {
            // Doubles single quotes so the value fits inside a '...' SQL literal, for example
            // O'Neil becomes O''Neil. Null passes through unchanged.
            return sValor == null ? sValor : sValor.Replace("'", "''");
        }



    }


    }
