using System;
using System.Xml;
using System.Net.Http;
using WE8Generales;
using System.Data;
using System.Data.SqlClient;
using Newtonsoft.Json.Linq;
using Trace;

namespace M3.Negocio
{
    public partial class RNM3Maestro
    {
        /// <summary>
        /// Lists the classification attributes for the current gsIdkatios and takes no caller
        /// input. On success the result is whatever XML sql_SeleccionRegistrosXMLExplicit builds
        /// from the procedure's rows. On failure it is the fixed RESPUESTA shape, so a caller must
        /// check for RESPUESTA/ERROR before reading rows.
        /// </summary>
        public XmlDocument get_clasification_attributes()
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                // The persistence object is built per call from gsConexion and released with
                // closeConnection once the result is in hand.
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                // Code and message start as 0 and empty; crearComando and the query fill them
                // through ref, and only a non-zero code after the query counts as failure.
                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                // With CommandType.StoredProcedure, CommandText is only the procedure name, and
                // every parameter added below is bound by its name, not spliced into SQL text.
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "get_clasification_attributes";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                // The tenant key is the filter every query in this class sends, so rows from other
                // gsIdkatios values are not requested.
                prmParametro.Value = gsIdkatios;

                

                // Every reader here passes the same two false flags. A non-zero glbExeCode after
                // this call means the XML it returned is discarded.
                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                // The message is pasted into the reply as raw XML text. For example, code 50000
                // with message "Sin datos" gives <RESPUESTA><ERROR>50000</ERROR><DESCRIPCION>Sin
                // datos</DESCRIPCION></RESPUESTA>. A message containing < or & makes LoadXml
                // throw, which lands in the catch and turns the reply into the 9999 document.
                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                // Placed after the error check, so both the row reply and the non-zero-code reply
                // reach closeConnection.
                persistencia.closeConnection();
            }
            catch
            {
                // The bare catch takes any exception, whether from the GSQL constructor,
                // crearComando, the query or LoadXml. It answers with code 9999 and a fixed
                // description, and the exception is neither logged nor rethrown.
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_clasification_atributtes</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }

        public XmlDocument get_clasification_categories(string attribute)
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "get_clasification_categories";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                // The attribute text reaches the procedure as a parameter value, never as part of
                // a SQL string built here.
                prmParametro = cmdCommand.Parameters.Add("@ATTRIBUTE", System.Data.SqlDbType.VarChar);
                prmParametro.Value = attribute;


                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_clasification_atributtes</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }
        public XmlDocument getOpcionesAdicionales()
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "getOpcionesAdicionales";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;


                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_clasification_atributtes</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }

        /// <summary>
        /// Reads pack rules from M3_GETPRDPACKREGLAS for the tenant. On an exception its
        /// DESCRIPCION carries the text getPrdPackReglas.
        /// </summary>
        public XmlDocument getPrdPackReglas()
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "M3_GETPRDPACKREGLAS";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getPrdPackReglas</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }

        public XmlDocument getAtributosAdicionales(string attribute)
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "getAtributosAdicionales";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@ATTRIBUTE", System.Data.SqlDbType.VarChar);
                prmParametro.Value = attribute;


                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_clasification_atributtes</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }

        public XmlDocument getAdicionalesBySKP1(string atributo)
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "getAdicionalesBySKP1";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@ATRIBUTO", System.Data.SqlDbType.VarChar);
                prmParametro.Value = atributo;


                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_clasification_atributtes</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }
        /// <summary>
        /// Searches a product list by name, location, types and list id. Unlike
        /// cargarListPrdByGeneric and the grouped-name readers, sNombre is passed as given, with
        /// spaces left in place.
        /// </summary>
        public XmlDocument M3GetListaProdByNombre(string sNombre, string idUbicacion, string sIDLista, string sTipos, string filtrarInvUbic = "0")
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "GET_M3PrdListaByNombre";


                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sNombre;

                prmParametro = cmdCommand.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                prmParametro.Value = idUbicacion;

                // @TIPOS is added before @IDLISTA, in a different order from the method signature.
                // With named binding this order has no effect.
                prmParametro = cmdCommand.Parameters.Add("@TIPOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sTipos;

                prmParametro = cmdCommand.Parameters.Add("@IDLISTA", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sIDLista;

                // filtrarInvUbic defaults to "0", and exactly "0" means @FILTRARINVUBIC is not
                // added at all; "0.0" or " 0" would still be sent. Any other string, such as "1",
                // goes out as a Decimal value, so text that cannot convert to a number fails when
                // the command runs. A null argument makes Equals throw, and the method returns the
                // 9999 reply.
                if(!filtrarInvUbic.Equals("0")) {
                    prmParametro = cmdCommand.Parameters.Add("@FILTRARINVUBIC", System.Data.SqlDbType.Decimal);
                    prmParametro.Value = filtrarInvUbic;
                }

                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GET_M3PrdListaByNombre</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }
        /// <summary>
        /// Looks up list entries by SKU and list id. Unlike the name search above, it sends no
        /// location, type or inventory filter.
        /// </summary>
        public XmlDocument M3GetListaProdBySKU(string SKU, string sIDLista)
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "GET_M3PrdListaBySKU";


                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                prmParametro.Value = SKU;

                prmParametro = cmdCommand.Parameters.Add("@IDLISTA", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sIDLista;


                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GET_M3PrdListaByNombre</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }

        public XmlDocument cargarListPrdByGeneric(string busqueda, string idUbicacion, string sIDLista, string sTipos, string filtrarInvUbic = "0")
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();

                // For example, "camisa roja azul" becomes "camisa%roja%azul". Only the space
                // character is replaced; tabs and other whitespace pass through. A null busqueda
                // throws here, after the command was created, and yields the 9999 reply.
                busqueda = busqueda.Replace(" ", "%");


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "cargarListPrdByGeneric";


                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@BUSQUEDA", System.Data.SqlDbType.VarChar);
                prmParametro.Value = busqueda;

                prmParametro = cmdCommand.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                prmParametro.Value = idUbicacion;

                prmParametro = cmdCommand.Parameters.Add("@TIPOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sTipos;

                prmParametro = cmdCommand.Parameters.Add("@IDLISTA", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sIDLista;

                if (!filtrarInvUbic.Equals("0"))
                {
                    prmParametro = cmdCommand.Parameters.Add("@FILTRARINVUBIC", System.Data.SqlDbType.Decimal);
                    prmParametro.Value = filtrarInvUbic;
                }

                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO cargarListPrdByGeneric</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }
        public XmlDocument get_M3AllPrd()
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage, strTop, strNombre;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                // These literals are the only inputs, so changing either one changes the rows
                // returned to every caller of this method.
                strTop = "0";
                strNombre = "1";

                    cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();


                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "Get_M3PrdGrpByNombre";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar);
                prmParametro.Value = strNombre;

                
                // @TOP goes out as VarChar here, while get_M3PrdGrpByNombreConTop sends the same
                // parameter as Int.
                prmParametro = cmdCommand.Parameters.Add("@TOP", System.Data.SqlDbType.VarChar);
                prmParametro.Value = strTop;



                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO Get_M3PrdGrpByNombre</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }
        public XmlDocument get_M3PrdGrpByNombre(string sNombre)
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();
                // Spaces become %, so "pantalon negro" is sent as "pantalon%negro". This runs
                // after crearComando, so a null sNombre throws here and the reply is 9999.
                sNombre = sNombre.Replace(" ", "%");

                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "Get_M3PrdGrpByNombre";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sNombre;



                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO Get_M3PrdGrpByNombre</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }
        public XmlDocument post_M3PrdBySKU(JObject SKU)
        {
            XmlDocument xmlResultado;
            string nuevoSku, tipoProducto;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                // A missing "sku" property makes the indexer return null, and ToString then
                // throws. An empty sku makes Substring(0, 1) throw. Both happen before any
                // persistence object exists and end in the 9999 reply.
                nuevoSku = SKU["sku"].ToString();
                tipoProducto = nuevoSku.Substring(0, 1);
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();

                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "post_M3PrdBySKU";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                prmParametro.Value = nuevoSku;

                // @TIPO is a Char parameter and always receives exactly one character taken from
                // the SKU.
                prmParametro = cmdCommand.Parameters.Add("@TIPO", System.Data.SqlDbType.Char);
                prmParametro.Value = tipoProducto;

                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO Get_M3PrdGrpByNombre</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }
        public XmlDocument get_M3PrdGrpByNombreConTop(string sNombre, int top)
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();
                sNombre = sNombre.Replace(" ", "%");

                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "Get_M3PrdGrpByNombre";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sNombre;

                prmParametro = cmdCommand.Parameters.Add("@TOP", System.Data.SqlDbType.Int);
                prmParametro.Value = top;

                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO Get_M3PrdGrpByNombre</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }

            return xmlResultado;
        }

        /// <summary>
        /// Renames every product row returned for nombre to "NAME - SKP1 - SKP2 label - SKP3 label"
        /// in M3PRDGENERAL.NOMBRELARGO. The reply is ERROR 0 once the loop finishes, even if single
        /// updates failed, because actualizarNombreM3PrdGeneral only writes its failures to the
        /// trace.
        /// </summary>
        public XmlDocument actualizarDescripcionTodosConSKPs(string nombre)
        {
            XmlDocument xdRespuesta = new XmlDocument();
            XmlDocument xdResultado;


            // skp1Temporal remembers which SKP1 the documents in resp2 and resp3 belong to.
            // Consecutive rows with the same SKP1 then reuse those documents instead of calling
            // getXmlDescSKP again.
            string skp1Temporal = "";
            string nuevoNombre, skp1, skp2, skp3, sku;
            // resp2 and resp3 start empty, and an empty XmlDocument has no RESPUESTA/ERROR node.
            // If the first row's SKP1 is "", it matches skp1Temporal, traducirSkp runs on the
            // empty documents, and the codes come back unchanged.
            XmlDocument resp2 = new XmlDocument();
            XmlDocument resp3 = new XmlDocument();

            try
            {
                // A reply that contains a RESPUESTA/ERROR node goes to the else branch. Any other
                // reply is read as M3GRP rows.
                xdResultado = get_M3PrdGrpByNombreConTop(nombre, 0);
                if (xdResultado.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    // Each M3GRP element must carry NAME, SKU, SKP1, SKP2 and SKP3 attributes. A
                    // missing one throws NullReferenceException and ends the loop in the catch,
                    // while rows already processed keep their new names because each update is its
                    // own statement.
                    foreach (XmlNode atributos in xdResultado.SelectNodes("RESPUESTA/M3GRP"))
                    {
                        nuevoNombre = atributos.Attributes["NAME"].Value;
                        sku = atributos.Attributes["SKU"].Value;
                        skp1 = atributos.Attributes["SKP1"].Value;
                        skp2 = atributos.Attributes["SKP2"].Value;
                        skp3 = atributos.Attributes["SKP3"].Value;
                        

                        // For SKP1 values "A", "A", "B", descriptions for "A" are fetched on the
                        // first row, reused on the second, and fetched for "B" on the third. Only
                        // adjacent repeats are reused, so "A", "B", "A" fetches three times.
                        if (skp1Temporal == skp1)
                        {
                            skp1 = skp1Temporal;
                        }
                        else
                        {
                            skp1Temporal = skp1;
                            // Both the level-2 and level-3 description lists are looked up by
                            // SKP1, not by the SKP2 or SKP3 code. The code itself is matched
                            // inside the list afterwards by traducirSkp.
                            resp2 = getXmlDescSKP("2",skp1);
                            resp3 = getXmlDescSKP("3", skp1);

                        }

                        // A failed lookup leaves the raw code in the name instead of stopping the
                        // rename. For example, SKP2 "R" stays "R" when resp2 is an error document.
                        if (resp2.SelectSingleNode("RESPUESTA/ERROR") == null)//no error
                        {
                            skp2 = traducirSkp(skp2, resp2);
                        }
                        if (resp3.SelectSingleNode("RESPUESTA/ERROR") == null)
                        {
                            skp3 = traducirSkp(skp3, resp3);
                        }
                        // For example, NAME "Camisa", SKP1 "C01", SKP2 "R" labelled "Rojo" and
                        // SKP3 "M" with no label give "Camisa - C01 - Rojo - M". SKP1 is never
                        // translated.
                        actualizarNombreM3PrdGeneral(nuevoNombre + " - " + skp1  + " - " + skp2 + " - " + skp3, sku);
                        
                    }
                    
                    xdRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // An ERROR node whose text is "0" counts as success with nothing to rename, so
                    // a fresh ERROR 0 document is returned. Any other code passes the reader's own
                    // error document through unchanged.
                    if (xdResultado.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                    {
                        xdRespuesta = xdResultado;
                    }
                    else
                    {
                        xdRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");

                    }

                }

            }
            catch (Exception e)
            {
                // The description holds the message and the line number of the frame where the
                // exception was thrown, which is 0 when no line information is available. The
                // trace entry also records the nombre being processed.
                xdRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + e.Message + "-" + new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetFileLineNumber() + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(MSGTYPE.ERROR, "actualizarDescripcionTodosConSKPs", "Error en " + nombre + " -- " + e.Message);
                return xdRespuesta;
            }


            return xdRespuesta;
        }
        /// <summary>
        /// Sets NOMBRELARGO for one SKU of the current tenant and returns nothing. A non-zero
        /// result code is only written to the trace, so callers cannot tell a failed update from a
        /// successful one.
        /// </summary>
        public void actualizarNombreM3PrdGeneral(string nuevoNombre, string sku)
        {
            string sSQL;

            long glbExeCode = 0;
            string glbExeMessage = "";
            SqlCommand cmmCommand;


            WE8Persistencia.GSQL persistencia = new WE8Persistencia.GSQL(gsConexion);
            cmmCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

            // The statement is built as text, with single quotes doubled in each value and null
            // replaced by "". For example, Kid's Tee becomes 'Kid''s Tee' inside the SQL.
            sSQL = "UPDATE M3PRDGENERAL set NOMBRELARGO='" + (nuevoNombre ?? "").Replace("'", "''") + "' where idkatios='" + (gsIdkatios ?? "").Replace("'", "''") + "' and SKU='" + (sku ?? "").Replace("'", "''") + "'";

            persistencia.SQL_EjecutaSentencia(sSQL, cmmCommand, ref glbExeCode, ref glbExeMessage);
            if (glbExeCode != 0)
            {
                Trace.we7Trace.GetInstance.escribir(MSGTYPE.ERROR, "actualizarNombreM3PrdGeneral", "Error en SKU" + sku + " -- " + glbExeMessage);
            }
        }
        /// <summary>
        /// Returns the Label of the Desc element whose Value equals codigoSkp in a getXmlDescSKP
        /// result, or codigoSkp itself when no such element exists. The path starts at "Respuesta",
        /// the root getXmlDescSKP produces on success. An error document (root RESPUESTA) or an
        /// empty document never matches, so the code comes back unchanged.
        /// </summary>
        public string traducirSkp(string codigoSkp,XmlDocument xmlDescripcionSkp)
        {
            string descSkp = codigoSkp;
            // For example, code "R" against
            // <Respuesta><Desc><Value>R</Value><Label>Rojo</Label></Desc></Respuesta> returns
            // "Rojo". If several Desc elements match, SelectSingleNode takes the first in document
            // order.
            XmlNode Label = xmlDescripcionSkp.SelectSingleNode("Respuesta/Desc[Value='" + codigoSkp + "']/Label");

            if (Label != null)
            {
                descSkp = Label.InnerText;
            }
            return descSkp;
        }

        /// <summary>
        /// Gets the level-numSKP descriptions under skp1 as JSON text from M3RNConsultas and turns
        /// them into XML rooted at Respuesta. On a non-zero code or any exception, it returns a
        /// RESPUESTA error document instead, which actualizarDescripcionTodosConSKPs detects
        /// through RESPUESTA/ERROR.
        /// </summary>
        public XmlDocument getXmlDescSKP(string numSKP, string skp1)
        {
            ConvertJson cjJson = new ConvertJson();
            Int64 exeCode = 0;
            string exeMessage = "";
            string sResultado;
            XmlDocument xmlResult;
            // The query object is built per call with the tenant key and two empty strings.
            M3RNConsultas consultas = new M3RNConsultas(gsIdkatios,"", "");
            try
            {

                sResultado = consultas.getDescripcionSKPs(skp1, numSKP, ref exeCode, ref exeMessage);
                if (exeCode == 0)
                {
                    // traducirSkp searches Respuesta/Desc elements for Value and Label children,
                    // so the returned JSON is wrapped as the value of a Desc key before conversion
                    // under the Respuesta root.
                    xmlResult = cjJson.convertJsonToXML("{'Desc':" + sResultado + "}", "Respuesta");
                }
                else
                {
                    xmlResult = new XmlDocument();
                    xmlResult.LoadXml("<RESPUESTA><ERROR>" + exeCode + "</ERROR><DESCRIPCION>" + exeMessage + "</DESCRIPCION></RESPUESTA>");
                }

            }
            catch(Exception ex)
            {
                xmlResult = new XmlDocument();
                // The description joins the exception message, the text -RNM3Maestro- and the line
                // number of the throwing frame, which is 0 without line information.
                xmlResult.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "-RNM3Maestro-" + new System.Diagnostics.StackTrace(ex, true).GetFrame(0).GetFileLineNumber() +"</DESCRIPCION></RESPUESTA>");
            }
            
            return xmlResult;
        }
        

        /// <summary>
        /// idUbicacion defaults to "0" and is always sent, unlike filtrarInvUbic, which is added
        /// only when it is not exactly "0", as in M3GetListaProdByNombre.
        /// </summary>
        public XmlDocument get_m3_prd_by_nombre_agrupado(string sNombre, string idUbicacion="0", string filtrarInvUbic="0")
        {
            XmlDocument xmlResultado;
            WE8Persistencia.GSQL persistencia;

            Int64 glbExeCode;
            String glbExeMessage;
            SqlCommand cmdCommand;
            SqlParameter prmParametro;
            try
            {
                persistencia = new WE8Persistencia.GSQL(gsConexion);

                glbExeCode = 0;
                glbExeMessage = "";
                cmdCommand = persistencia.crearComando(ref glbExeCode, ref glbExeMessage);

                prmParametro = new SqlParameter();
                // Spaces become %, as in the other grouped-name readers, so "zapato azul" is sent
                // as "zapato%azul". A null sNombre throws here and yields the 9999 reply.
                sNombre = sNombre.Replace(" ", "%");

                //Llamamos a base de datos y cargamos los valores dinámicamente:
                cmdCommand.Parameters.Clear();
                cmdCommand.CommandType = System.Data.CommandType.StoredProcedure;
                cmdCommand.CommandText = "get_m3_prd_by_nombre_agrupado";

                //Nos aseguramos con un select que todos los registros que tenemos en la consulta sea del 
                //idkatios en el que se encuentra. 
                prmParametro = cmdCommand.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmParametro.Value = gsIdkatios;

                prmParametro = cmdCommand.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar);
                prmParametro.Value = sNombre;

                prmParametro = cmdCommand.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                prmParametro.Value = idUbicacion;

                if (!filtrarInvUbic.Equals("0"))
                {
                    prmParametro = cmdCommand.Parameters.Add("@FILTRARINVUBIC", System.Data.SqlDbType.Decimal);
                    prmParametro.Value = filtrarInvUbic;
                }

                xmlResultado = persistencia.sql_SeleccionRegistrosXMLExplicit(cmdCommand, ref glbExeCode, ref glbExeMessage, false, false);

                if (glbExeCode != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + glbExeCode + "</ERROR><DESCRIPCION>" + glbExeMessage + "</DESCRIPCION></RESPUESTA>");
                }

                persistencia.closeConnection();
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_m3_prd_by_nombre_agrupado</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }
            return xmlResultado;
        }
    }
}
