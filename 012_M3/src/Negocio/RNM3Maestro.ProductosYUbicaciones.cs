using Newtonsoft.Json.Linq;
using System;
using System.Data.SqlClient;
using System.Xml;
using M3.Models.Maestro;
using M3.Negocio.Interfaz;

namespace M3.Negocio
{
    public partial class RNM3Maestro
    {
        public XmlDocument M3GetProductoBySKU(string sSKU, string sUbicacion = "-1", string sAplExc = "1", string sIdPaquete = "-1", string fechaLPrecio = "")
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();
                // introduzco en el comando la consulta a realizar


                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "Get_M3ProductoEspecBySKU";
                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;
                // KUTE VARCHAR(30),
                mParam = cmd.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                mParam.Value = sSKU;
                // Ubicacion VARCHAR(20) = '-1'
                mParam = cmd.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                mParam.Value = sUbicacion;

                //APLEXC bit=1
                mParam = cmd.Parameters.Add("@APLEXC", System.Data.SqlDbType.Bit);
                mParam.Value = (sAplExc == "1" ? true : false);

                // Paquete VARCHAR(20) = '-1'
                mParam = cmd.Parameters.Add("@IDPAQUETE", System.Data.SqlDbType.VarChar);
                mParam.Value = sIdPaquete;

                // FechaLPrecio VARCHAR(20) = ''
                mParam = cmd.Parameters.Add("@FechaLPrecio", System.Data.SqlDbType.VarChar);
                mParam.Value = fechaLPrecio;

                // establecemos los valores que toma el xml
                //el comando lo pasa ha xml y lo muestra en el formato explicito .
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                else
                {
                    xml_RESP = getXmlProductosHijos(xml_RESP, sUbicacion);
                }

                // Cerramos la conexión
                gsql.closeConnection();
            }
            catch (Exception)
            {
                // montamos la respuesta en caso de error
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            return xml_RESP;
        }

        public XmlDocument M3GetProductoBySKP1(string sSKP1, string sTIPO, string id_ubicacion, string sAplExc = "1", bool aplAsociados = true)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP1", "entrO: tipo" + sTIPO + " IDUBICA " + id_ubicacion + " sku =" + sSKP1);

                // introduzco en el comando la consulta a realizar
                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "GET_M3ProductoBySKU";

                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;
                // SKP1 VARCHAR(30),
                mParam = cmd.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                mParam.Value = sSKP1;
                // TIPO INDICAR SI ES PLU O KUTE O MPC VARCHAR(10) = 'KUTE',
                mParam = cmd.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                mParam.Value = sTIPO;
                // id_ubicacion varchar(10) = '-1'
                mParam = cmd.Parameters.Add("@ID_UBICACION", System.Data.SqlDbType.VarChar);
                mParam.Value = id_ubicacion;

                //APLEXC bit=1
                mParam = cmd.Parameters.Add("@APLEXC", System.Data.SqlDbType.Bit);
                mParam.Value = (sAplExc == "1" ? true : false);

                // establecemos los valores que toma el xml
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                else
                {
                    xml_RESP = getXmlProductosHijos(xml_RESP, id_ubicacion);
                    MergeInterfazDisponibilidadContraPrds(xml_RESP, sSKP1, sTIPO, id_ubicacion);
                }

                // Cerramos la conexión
                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP1", "Antes de cerrar Conexion");
                gsql.closeConnection();

                return xml_RESP;
            }
            catch (Exception e)
            {
                // montamos la respuesta en caso de error

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP1", "Catch:" + e.Message);
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1 " + e.Message + "</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP1", "Salio");

            return xml_RESP;
        }
        /// <summary>
        /// Caso especial, que le pueden pasar kuteks y dar 2 respuestos.
        /// </summary>
        /// <param name="sSKP1"></param>
        /// <param name="sSKP2"></param>
        /// <param name="sTIPO"></param>
        /// <param name="id_ubicacion"></param>
        /// <param name="sAplExc"></param>
        /// <param name="aplAsociados"></param>
        /// <returns></returns>
        public XmlDocument M3GetProductoBySKP2(string sSKP1, string sSKP2, string sTIPO, string id_ubicacion, string sAplExc = "1", bool aplAsociados = true)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP2", "entrO: tipo" + sTIPO + " IDUBICA " + id_ubicacion + " sku =" + sSKP1 + sSKP2);

                // introduzco en el comando la consulta a realizar
                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "GET_M3ProductoBySKP2";

                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;
                // SKP1 VARCHAR(30),
                mParam = cmd.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                mParam.Value = sSKP1;
                // SKP2 VARCHAR(30),
                mParam = cmd.Parameters.Add("@SKP2", System.Data.SqlDbType.VarChar);
                mParam.Value = sSKP2;
                // TIPO INDICAR SI ES PLU O KUTE O MPC VARCHAR(10) = 'KUTE',
                mParam = cmd.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                mParam.Value = sTIPO;
                // id_ubicacion varchar(10) = '-1'
                mParam = cmd.Parameters.Add("@ID_UBICACION", System.Data.SqlDbType.VarChar);
                mParam.Value = id_ubicacion;

                //APLEXC bit=1
                mParam = cmd.Parameters.Add("@APLEXC", System.Data.SqlDbType.Bit);
                mParam.Value = (sAplExc == "1" ? true : false);

                // establecemos los valores que toma el xml
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                else
                {
                    xml_RESP = getXmlProductosHijos(xml_RESP, id_ubicacion);
                    MergeInterfazDisponibilidadContraPrds(xml_RESP, sSKP1, sTIPO, id_ubicacion);
                }

                // Cerramos la conexión
                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP1", "Antes de cerrar Conexion");
                gsql.closeConnection();

                return xml_RESP;
            }
            catch (Exception e)
            {
                // montamos la respuesta en caso de error

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP1", "Catch:" + e.Message);
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1 " + e.Message + "</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoBySKP1", "Salio");

            return xml_RESP;
        }

        public XmlDocument M3GetProductoRandomBySKP1(string id_ubicacion)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoRandomBySKP1", "entrO: IDUBICA " + id_ubicacion);

                // introduzco en el comando la consulta a realizar
                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "GET_M3ProductoRandomBySKU";

                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;
                // id_ubicacion varchar(10) = '-1'
                mParam = cmd.Parameters.Add("@ID_UBICACION", System.Data.SqlDbType.VarChar);
                mParam.Value = id_ubicacion;

                // establecemos los valores que toma el xml
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                // Cerramos la conexión
                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoRandomBySKP1", "Antes de cerrar Conexion");
                gsql.closeConnection();

                return xml_RESP;
            }
            catch (Exception e)
            {
                // montamos la respuesta en caso de error

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoRandomBySKP1", "Catch:" + e.Message);
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoRandomBySKP1 " + e.Message + "</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetProductoRandomBySKP1", "Salio");

            return xml_RESP;
        }


        /// <summary>
        /// Obtiene las categorias relacionadas a un producto dado su sk
        /// </summary>
        /// <param name="sSKP1"></param>
        /// <returns></returns>
        public XmlDocument M3GetCatAsociadasBySKP1(string sSKP1)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gVentas;

            try
            {
                gVentas = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gVentas.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetCatAsociadasBySKP1", "entrO: sSKP1 =" + sSKP1);

                // introduzco en el comando la consulta a realizar
                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "GetCategoriasAsociadasBySKP1";

                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;
                // SKP1 VARCHAR(30),
                mParam = cmd.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                mParam.Value = sSKP1;

                // establecemos los valores que toma el xml
                xml_RESP = gVentas.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);
                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                // Cerramos la conexión
                gVentas.closeConnection();

            }
            catch (Exception e)
            {
                // montamos la respuesta en caso de error

                Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetCatAsociadasBySKP1", "Catch:" + e.Message);
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetCatAsociadasBySKP1 " + e.Message + "</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "M3GetCatAsociadasBySKP1", "Salio");
            return xml_RESP;
        }

        public XmlDocument Get_M3SKPlantillaBySKUID(string sSKPID)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();
                // introduzco en el comando la consulta a realizar

                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "Get_M3SKPlantillaBySKUID";
                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;

                mParam = cmd.Parameters.Add("@SKUID", System.Data.SqlDbType.VarChar);
                mParam.Value = sSKPID;

                // establecemos los valores que toma el xml
                //el comando lo pasa ha xml y lo muestra en el formato explicito .
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }

                // Cerramos la conexión
                gsql.closeConnection();
            }
            catch
            {
                // montamos la respuesta en caso de error
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            return xml_RESP;
        }

        public XmlDocument Get_M3MultimediaByPath(string sPath, string SKU)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();
                // introduzco en el comando la consulta a realizar

                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "Get_M3MultimediaByPath";
                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;

                mParam = cmd.Parameters.Add("@IDPRODUCTO", System.Data.SqlDbType.VarChar);
                mParam.Value = SKU;

                mParam = cmd.Parameters.Add("@PATH", System.Data.SqlDbType.VarChar);
                mParam.Value = sPath;

                // establecemos los valores que toma el xml
                //el comando lo pasa ha xml y lo muestra en el formato explicito .
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }

                // Cerramos la conexión
                gsql.closeConnection();
            }
            catch
            {
                // montamos la respuesta en caso de error
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            return xml_RESP;
        }

        public XmlDocument M3GetCantidadBySKP1(string isUbicacion, string isSKP1, string isTipo, string sInterfaz)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "M3_GETCANTIDADBYSKP1";

                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;
                // UBICACION DECIMAL(18),
                mParam = cmd.Parameters.Add("@UBICACION", System.Data.SqlDbType.Decimal);
                mParam.Value = isUbicacion;
                // SKP1 VARCHAR(30),
                mParam = cmd.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                mParam.Value = isSKP1;
                // TIPO VARCHAR(30),
                mParam = cmd.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                mParam.Value = isTipo;

                // establecemos los valores que toma el xml
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);
                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();

                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                else
                {
                    xml_RESP = MergeInterfazDisponibilidad(xml_RESP, isSKP1, sInterfaz, isTipo, isUbicacion);
                }

                // Cerramos la conexión
                gsql.closeConnection();
            }
            catch
            {
                // montamos la respuesta en caso de error
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            return xml_RESP;
        }

        public XmlDocument MergeInterfazDisponibilidad(XmlDocument xDispKUNA, string isSKP1, string sInterfazID, string sTipo, string idUbicacion)
        {
            InterfazComerssia oInterfazComerssia = new InterfazComerssia(gsIdkatios);
            switch ("COMERSSIA")
            {
                case "COMERSSIA":
                    if (gsIdkatios == "NIETO")   //PROVISIONAL SOLICITADO POR MANAGEMENT
                    { if (idUbicacion == "13") { return xDispKUNA; } }

                    CalcularSKP1SegunInterfaz(ref isSKP1, sTipo);
                    xDispKUNA = oInterfazComerssia.GetInventarioComerssia(isSKP1, xDispKUNA, sInterfazID, idUbicacion);

                    break;
            }

            return xDispKUNA;
        }

        public void CalcularSKP1SegunInterfaz(ref string skp1, string SKUID) {
            try
            {
                JObject oJDeDef = GetDEFSKUByPlantilla(SKUID, "1");
                int iCarac = int.Parse(GetParametroDEFSKU("CARACTERES", oJDeDef));

                if (skp1.Length > iCarac)
                {
                    skp1 = skp1.Substring((skp1.Length - (iCarac)), iCarac);
                }
            }
        catch { }
        }
        /// <summary>
        /// Acepta solo una interfaz.
        /// </summary>
        public XmlDocument MergeInterfazDisponibilidadContraPrds(XmlDocument xAllPRDS, string isSKP1, string sTIPOPrd, string idUbicacion)
        {
            InterfazComerssia oInterfazComerssia = new InterfazComerssia(gsIdkatios);
            Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "MergeInterfazDisponibilidadContraPrds", "entrO: tipo" + sTIPOPrd + " IDUBICA " + idUbicacion + " sku =" + isSKP1);
            // Leer INTERFAZ en CONFIGURACION SKU
            string gsIDInterfaz = GetIdInterfazByTipoPRD(sTIPOPrd);

            switch ("COMERSSIA")
            {
                case "COMERSSIA":
                    if (gsIDInterfaz != "")
                    {
                        if (idUbicacion != "13")
                        {
                            CalcularSKP1SegunInterfaz(ref isSKP1, sTIPOPrd);
                            xAllPRDS = oInterfazComerssia.GetInventarioAllPRDS(isSKP1, xAllPRDS, gsIDInterfaz, idUbicacion);
                        }
                    }

                    break;
            }
            Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cinco, "MergeInterfazDisponibilidadContraPrds", "salio: prd" +xAllPRDS.OuterXml);
            Trace.we7Trace.GetInstance.escribir(Trace.TraceNivel.Cero, "MergeInterfazDisponibilidadContraPrds", "salio: prd");
            return xAllPRDS;
        }

        public string GetIdInterfazByTipoPRD(string sTipoPRD)
        {
            WE8Persistencia.GSQL gDatos = new WE8Persistencia.GSQL(gsConexion);
            string sql = "SELECT DEFSKU FROM M3SKPlantilla WITH(NOLOCK) WHERE IDKATIOS='" + EscaparValorSql(gsIdkatios) + "' AND SKUID='" + EscaparValorSql(sTipoPRD) + "' AND PLANTILLA='1' ";
            long gi_codError = 0;
            string gs_MensError = "";
            string jDEF = gDatos.sql_SeleccionValor(sql, ref gi_codError, ref gs_MensError);
            gDatos.closeConnection();
            if (gi_codError == 0 && jDEF != "")
            {
                JObject jDefSku = JObject.Parse(jDEF);
                if (jDefSku["INTERFAZ"] != null) {
                    return jDefSku["INTERFAZ"].ToString();
                }
            }

return "";
        }

        public string GetParametroDEFSKU(string sParametro, JObject JObjDefSKU)
        {
            try
            {
                if (JObjDefSKU[sParametro] != null) {
                    return JObjDefSKU[sParametro].ToString();
                }                
                else{ return "";}
            }
            catch
            {
                return "";
            }

        }

        public JObject GetDEFSKUByPlantilla(string sTipoPRD, string sPlantilla)
        {
            WE8Persistencia.GSQL gDatos = new WE8Persistencia.GSQL(gsConexion);
            string sql = "SELECT DEFSKU FROM M3SKPlantilla WITH(NOLOCK) WHERE IDKATIOS='" + EscaparValorSql(gsIdkatios) + "' AND SKUID='" + EscaparValorSql(sTipoPRD) + "' AND PLANTILLA='"+ EscaparValorSql(sPlantilla) +"' ";
            long gi_codError = 0;
            string gs_MensError = "";
            string jDEF = gDatos.sql_SeleccionValor(sql, ref gi_codError, ref gs_MensError);
            gDatos.closeConnection();
            if (gi_codError == 0 && jDEF != "")
            {
                return JObject.Parse(jDEF);
            }
            else {
                return null;
            }
        }

        /// <summary>
        /// Duplica las comillas simples para usar el valor dentro de un literal SQL.
        /// </summary>
        private static string EscaparValorSql(string sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Obtiene el SKP1 de PRDS que se encuentran por filtro por codigo.
        /// </summary>
        /// <param name="sCodigoFilter"></param>
        /// <returns></returns>
        public XmlDocument M3GetSKP1PrdsByFiltersCode(string sCodigoFilter)
        {
            XmlDocument xml_RESP;
            WE8Persistencia.GSQL gsql;

            try
            {
                gsql = new WE8Persistencia.GSQL(gsConexion);

                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";

                // creamos el comando
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();
                // introduzco en el comando la consulta a realizar

                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "GET_M3PRDSWITHFILTERS";
                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;

                mParam = cmd.Parameters.Add("@VALUECOD", System.Data.SqlDbType.VarChar);
                mParam.Value = sCodigoFilter;

                // establecemos los valores que toma el xml
                //el comando lo pasa ha xml y lo muestra en el formato explicito .
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                // Comprobamos que no ha habido errores en la ejecución del comando SQL
                // En caso de error le devolvemos el código y su descripción
                if (gi_codError != 0)
                {
                    xml_RESP = new XmlDocument();
                    xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>" + gi_codError + "</ERROR>" + "<DESCRIPCION>" + gs_MensError + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                else {
                    if (xml_RESP.SelectSingleNode ("/RESPUESTA/WITHOUTREG") != null) {
                        xml_RESP = new XmlDocument();
                        xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>1001</ERROR>" + "<DESCRIPCION>No hay información para el codigo " + sCodigoFilter + "</DESCRIPCION>" + "</RESPUESTA>");
                    }
                }

                // Cerramos la conexión
                gsql.closeConnection();
            }
            catch (Exception)
            {
                // montamos la respuesta en caso de error
                xml_RESP = new XmlDocument();
                xml_RESP.LoadXml("<RESPUESTA>" + "<ERROR>9999</ERROR>" + "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION>" + "</RESPUESTA>");
            }

            // retornamos la respuesta
            return xml_RESP;
        }


        #region UBICACIONES

        public M3Ubicacion get_M3UbicacionesCompleta(string sIdUbicacion, string sIDHub)
        {
            XmlDocument xml_RESP;
            XmlDocument xmUbicacion = new XmlDocument();
             WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);

            try
            {
                #region params
                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";
                // creamos el comando
                M3Ubicacion oM3Ubi = new M3Ubicacion();
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                // introduzco en el comando la consulta a realizar
                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "M3Get_M3UbicacionesCompleta";
                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;

                mParam = cmd.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                mParam.Value = sIdUbicacion;

                mParam = cmd.Parameters.Add("@IDHUB", System.Data.SqlDbType.Decimal);
                mParam.Value = sIDHub;
                #endregion
                // establecemos los valores que toma el xml
                //el comando lo pasa ha xml y lo muestra en el formato explicito .
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, ref gi_codError, ref gs_MensError, false, false);

                gsql.closeConnection();

                if (gi_codError != 0 || xml_RESP == null || xml_RESP.SelectSingleNode("RESPUESTA/M3UBICACION") == null)
                {
                    return null;
                }
                xmUbicacion.LoadXml(xml_RESP.SelectSingleNode("RESPUESTA/M3UBICACION").OuterXml);
                oM3Ubi = oM3Ubi.desSerializarM3Ubicacion(xmUbicacion);
                return oM3Ubi;
            }
            catch (Exception)
            {
                if (gsql != null) {
                    gsql.closeConnection();
                }
                return null;
            }
        }

        public M3Ubicacion get_M3Ubicaciones(string sIdUbicacion)
        {
            XmlDocument xml_RESP;
            XmlDocument xmUbicacion = new XmlDocument();
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);

            try
            {
#region params
                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";
                // creamos el comando
                M3Ubicacion oM3Ubi = new M3Ubicacion();
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                // introduzco en el comando la consulta a realizar
                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "Get_M3Ubicaciones";
                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;
               
                mParam = cmd.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                mParam.Value = sIdUbicacion;              
                #endregion
                // establecemos los valores que toma el xml
                //el comando lo pasa ha xml y lo muestra en el formato explicito .
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicitV2(cmd, ref gi_codError, ref gs_MensError, false, false);

                gsql.closeConnection();

                if (gi_codError != 0 || xml_RESP == null || xml_RESP.SelectSingleNode("RESPUESTA/M3UBICACION") == null) {
                    return null;
                }
                xmUbicacion.LoadXml(xml_RESP.SelectSingleNode("RESPUESTA/M3UBICACION").OuterXml);
                oM3Ubi = oM3Ubi.desSerializarM3Ubicacion(xmUbicacion);
                return oM3Ubi;
            }
            catch (Exception)
            {
                if (gsql != null)
                {
                    gsql.closeConnection();
                }
                return null;
            }
        }

        public ListUbicaciones getAll_M3Ubicaciones()
        {
            XmlDocument xml_RESP;
            XmlDocument xmUbicacion = new XmlDocument();
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);

            try
            {
                #region params
                // inicializo las variables locales
                long gi_codError = 0;
                string gs_MensError = "";
                // creamos el comando
                ListUbicaciones oM3Ubi = new ListUbicaciones();
                SqlCommand cmd = gsql.crearComando(ref gi_codError, ref gs_MensError);
                SqlParameter mParam = new SqlParameter();

                // introduzco en el comando la consulta a realizar
                cmd.Parameters.Clear();
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "Get_M3Ubicaciones";
                // IDKATIOS VARCHAR(30),
                mParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                mParam.Value = gsIdkatios;

                mParam = cmd.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                mParam.Value = "*";
                #endregion
                // establecemos los valores que toma el xml
                //el comando lo pasa ha xml y lo muestra en el formato explicito .
                xml_RESP = gsql.sql_SeleccionRegistrosXMLExplicitV2(cmd, ref gi_codError, ref gs_MensError, false, false);

                gsql.closeConnection();

                if (gi_codError != 0 || xml_RESP == null || xml_RESP.SelectSingleNode("RESPUESTA/M3UBICACION") == null)
                {
                    return null;
                }
                oM3Ubi = oM3Ubi.desSerializarM3Ubicacion(xml_RESP);
                return oM3Ubi;
            }
            catch (Exception)
            {
                if (gsql != null)
                {
                    gsql.closeConnection();
                }
                return null;
            }
        }

        #endregion        
    }

}
