/*
 * Serves journal ("diario") data for one company identifier. It reverses a journal entry and lists
 * transactions and their types. It also queries the journal, a loan's transactions, a journal
 * header grouped by section, and journal extras. Several methods call FRNKatios, then convert the
 * RESPUESTA XML it returns into a JSonResponse. Codigo and message come from the ERROR and
 * DESCRIPCION nodes, and each result node's attributes are concatenated into a JSON array inside
 * Data. The other methods call stored procedures through GSQL with the connection string the
 * constructor resolves once, returning XML or a JObject with failures reported in place.
 */
using System;
using RenveRex;
using PrisaDex;
using System.Xml;
using System.Data.SqlClient;
using System.Data;
using System.Text;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using WE8Persistencia;
using GSQL = WE8Persistencia.GSQL;
using Stripe;
using System.Linq;
using System.Net.Http.Headers;
using ServGenerales.Models;

namespace ServGenerales.Negocio
{
    /// <summary>
    /// Descripción breve de RN_Diarios
    /// </summary>
    public class RNDiario
    {
        #region VARIABLES
        private string gsIdKatios;
        private conectBD goConectBD;
        /// <summary>
        /// Connection string resolved from the company identifier at construction; each method that
        /// talks to the database builds its own GSQL with it.
        /// </summary>
        private string gsConexion;

        #endregion

        #region CONSTRUCTOR
        public RNDiario(string isIdKatios)
        {
            gsIdKatios = isIdKatios;
            goConectBD = new conectBD(gsIdKatios);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        #endregion
        #region METODOS

        /// <summary>
        /// Delegates the reversal to FRNKatios after setting the acting user, and returns its XML
        /// untouched.
        /// </summary>
        public XmlDocument reversarDiariobyIdDiario(string idDiario,string uActivo)
        {
            FRNKatios objKatios = new FRNKatios(gsIdKatios);
            // uActivo is split on '-': "CC-123" gives document type "CC" and user "123". Extra
            // parts are ignored, and a value with no hyphen makes the second index throw out of
            // this method.
            objKatios.TDocUsuarioActual = uActivo.Split('-')[0];
            objKatios.UsuarioActual = uActivo.Split('-')[1];
            XmlDocument xmlRespuesta = new XmlDocument();
            xmlRespuesta = objKatios.procesarReversoXIDDiario(idDiario);
            return xmlRespuesta;
        }


        
        /// <summary>
        /// Builds the JSON transaction catalogue from FRNKatios.trx_Lista(). When that returns
        /// null, the default JSonResponse is serialized with nothing set here.
        /// </summary>
        public string get_trxs()
        {
            FRNKatios objKatios = new FRNKatios(gsIdKatios);
            XmlDocument xmlListaTrx;
            JSonResponse lJSonResponse = new JSonResponse();
            string lsJsonObjetosTrx = string.Empty;
            string lsJsonAtributosTrx = string.Empty;
            try
            {
                xmlListaTrx = objKatios.trx_Lista();
                if (xmlListaTrx != null)
                {
                    //XML OBTENIDO
                    if (xmlListaTrx.SelectSingleNode("RESPUESTA/ERROR") != null)
                    {
                        lJSonResponse.Codigo = xmlListaTrx.SelectSingleNode("RESPUESTA/ERROR").InnerText;
                    }
                    else
                    {
                        lJSonResponse.Codigo = "0";
                    }
                    if (xmlListaTrx.SelectSingleNode("RESPUESTA/DESCRIPCION") != null)
                    {
                        lJSonResponse.Mensaje = xmlListaTrx.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                        lJSonResponse.Descripcion = xmlListaTrx.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                    }
                    else
                    {
                        lJSonResponse.Mensaje = "Consulta Exitosa";
                        lJSonResponse.Descripcion = "Consulta Exitosa";
                    }
                    if (xmlListaTrx.SelectNodes("RESPUESTA/TRX").Count > 0)
                    {
                        foreach (XmlNode xmldocRESULTTRX in xmlListaTrx.SelectNodes("RESPUESTA/TRX"))
                        {
                            // A TRX node lacking IdTrx, Descripcion or Tipo makes GetNamedItem
                            // return null, which throws and ends in the Codigo "3" response.
                            lsJsonAtributosTrx = JSonResponse.getJSon("IDTRX", xmldocRESULTTRX.Attributes.GetNamedItem("IdTrx").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("DESCRIPCION", xmldocRESULTTRX.Attributes.GetNamedItem("Descripcion").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("TIPO", xmldocRESULTTRX.Attributes.GetNamedItem("Tipo").Value);
                            // The first object is written bare and later ones are prefixed with a
                            // comma, so three nodes give "{a} ,  {b} ,  {c} " inside the brackets.
                            if (lsJsonObjetosTrx == string.Empty)
                            {
                                lsJsonObjetosTrx = "{" + lsJsonAtributosTrx + "}";
                            }
                            else
                            {
                                lsJsonObjetosTrx = lsJsonObjetosTrx + " ,  {" + lsJsonAtributosTrx + "} ";
                            }
                        }
                        // Data ends up as an object with a single "Trxs" array built by
                        // getJSonHijos; with no TRX nodes that array is empty.
                        lJSonResponse.Data = "{" + JSonResponse.getJSonHijos("Trxs", "[" + lsJsonObjetosTrx + "]") + "}";
                    }
                    else
                    {
                        lsJsonObjetosTrx = "";
                        lJSonResponse.Data = "{" + JSonResponse.getJSonHijos("Trxs", "[" + lsJsonObjetosTrx + "]") + "}";
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception, including one from the XML access above, is reported as Codigo
                // "3" with the exception text as Descripcion.
                lJSonResponse.Codigo = "3";
                lJSonResponse.Mensaje = "Error de Ejecucion ";
                lJSonResponse.Descripcion = e.Message;
            }
            return lJSonResponse.toJSon();
        }//get_trxs

        /// <summary>
        /// Same conversion as get_trxs, but from the TiposTRX property: each TRX node contributes
        /// only its TIPO attribute, and the array key is "TiposTrxs".
        /// </summary>
        public string get_tipos_trx()
        {
            FRNKatios objKatios = new FRNKatios(gsIdKatios);
            XmlDocument xmlListaTipoTrx;
            JSonResponse lJSonResponse = new JSonResponse();
            string lsJsonObjetosTrx = string.Empty;
            string lsJsonAtributosTrx = string.Empty;
            try
            {
                xmlListaTipoTrx = objKatios.TiposTRX;
                if (xmlListaTipoTrx != null)
                {
                    //XML OBTENIDO
                    if (xmlListaTipoTrx.SelectSingleNode("RESPUESTA/ERROR") != null)
                    {
                        lJSonResponse.Codigo = xmlListaTipoTrx.SelectSingleNode("RESPUESTA/ERROR").InnerText;
                    }
                    else
                    {
                        lJSonResponse.Codigo = "0";
                    }
                    if (xmlListaTipoTrx.SelectSingleNode("RESPUESTA/DESCRIPCION") != null)
                    {
                        lJSonResponse.Mensaje = xmlListaTipoTrx.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                        lJSonResponse.Descripcion = xmlListaTipoTrx.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                    }
                    else
                    {
                        lJSonResponse.Mensaje = "Consulta Exitosa";
                        lJSonResponse.Descripcion = "Consulta Exitosa";
                    }
                    if (xmlListaTipoTrx.SelectNodes("RESPUESTA/TRX").Count > 0)
                    {
                        foreach (XmlNode xmldocRESULTTRX in xmlListaTipoTrx.SelectNodes("RESPUESTA/TRX"))
                        {
                            lsJsonAtributosTrx = JSonResponse.getJSon("TIPO", xmldocRESULTTRX.Attributes.GetNamedItem("TIPO").Value);
                            if (lsJsonObjetosTrx == string.Empty)
                            {
                                lsJsonObjetosTrx = "{" + lsJsonAtributosTrx + "}";
                            }
                            else
                            {
                                lsJsonObjetosTrx = lsJsonObjetosTrx + " ,  {" + lsJsonAtributosTrx + "} ";
                            }
                        }
                        lJSonResponse.Data = "{" + JSonResponse.getJSonHijos("TiposTrxs", "[" + lsJsonObjetosTrx + "]") + "}";
                    }
                    else
                    {
                        lsJsonObjetosTrx = "";
                        lJSonResponse.Data = "{" + JSonResponse.getJSonHijos("TiposTrxs", "[" + lsJsonObjetosTrx + "]") + "}";
                    }
                }
            }
            catch (Exception e)
            {
                lJSonResponse.Codigo = "3";
                lJSonResponse.Mensaje = "Error de Ejecucion ";
                lJSonResponse.Descripcion = e.Message;
            }
            return lJSonResponse.toJSon();
        }//get_tipos_trx

        /// <summary>
        /// Returns {"data": ...} with the parsed JSON from TFM_TransacionesPrestamo for the
        /// request's IdPrestamo. It runs inside a transaction from crearTransaccion, which is
        /// committed on success and rolled back on failure.
        /// </summary>
        public JObject TrassaccionesPrestamo(System.Web.HttpRequest jParams)
        {

            Trace.we7Trace.GetInstance.escribir(Trace.Level.Debug, "TrassaccionesPrestamo", "Entra");
            JObject resp = new JObject();
            long lngCodigoRet = 0;
            string lsMensajeRta = "";
            GSQL goGSQL = new GSQL(gsConexion);
            SqlParameter parAux;
            SqlCommand cmd = new SqlCommand();
            string idPrestamo = "";
            SqlDataReader lReader = null;

            try
            {
                // A request without IdPrestamo makes ToString throw, which lands in the catch and
                // returns an "Error" property.
                idPrestamo = jParams.Params["IdPrestamo"].ToString();

                cmd = goGSQL.crearTransaccion(ref lngCodigoRet, ref lsMensajeRta);
                parAux = new SqlParameter();
                cmd.Parameters.Clear();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "TFM_TransacionesPrestamo";
                parAux = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parAux.Value = gsIdKatios;
                parAux = cmd.Parameters.Add("@IdPrestamo", SqlDbType.VarChar);
                parAux.Value = idPrestamo;


                goGSQL.sql_EjecutaSPQuery(cmd, ref lngCodigoRet, ref lsMensajeRta);
                // The JSON is read from the reader opened here. The return code checked below
                // comes from the sql_EjecutaSPQuery call above.
                lReader = cmd.ExecuteReader();

                if (lngCodigoRet != 0)
                    throw new Exception("Error en comando: " + lsMensajeRta);


                // With no rows, "data" is never added, so success can return an empty object.
                if (lReader.HasRows)
                {
                    var json = "";
                    while (lReader.Read())
                    {
                        // Column 0 of each row is appended before parsing, so JSON split across
                        // rows is rejoined into one document.
                        json += lReader.GetString(0);
                    }
                    resp["data"] = JToken.Parse(json);
                }

                lReader.Close();

            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.Level.Debug, "TrassaccionesPrestamo", "Error: " + e.Message);
                resp["Error"] = e.Message;

                // The reader is closed before the rollback because the connection cannot be used
                // for other work while a reader is open on it.
                if (lReader != null && !lReader.IsClosed)
                    lReader.Close();

                if (cmd != null && cmd.Transaction != null)
                {
                    cmd.Transaction.Rollback();
                    cmd.Connection.Close();
                }

                goGSQL.closeConnection();

                return resp;
            }

            // Only the success path reaches the commit; every failure has already returned from
            // the catch.
            if (cmd != null)
            {
                cmd.Transaction.Commit();
                cmd.Connection.Close();
            }

            goGSQL.closeConnection();
            Trace.we7Trace.GetInstance.escribir(Trace.Level.Debug, "TrassaccionesPrestamo", "Sale");
            return resp;
        }//TrassaccionesPrestamo

        /// <summary>
        /// Lists journal movements between FechaInicio and FechaFin, optionally filtered by
        /// description, transaction type, transaction id and loan, as a JSON "Movimientos" array.
        /// </summary>
        public string get_registros_diario(JObject j_params)
        {


            // These two reads run outside the try, so a missing FechaInicio or FechaFin throws out
            // of the method instead of returning Codigo "3"; the other filters default to "".
            string lsFechaInicio = j_params["FechaInicio"].ToString();
            string lsFechaFin = j_params["FechaFin"].ToString();
            string lsDescripcion = (j_params["Descripcion"] != null) ? j_params["Descripcion"].ToString() : "";
            string lsTipoTrx = (j_params["TipoTRX"] != null) ? j_params["TipoTRX"].ToString() : "";
            string lsIdTrx = (j_params["IdTRX"] != null) ? j_params["IdTRX"].ToString() : "";
            string idprestamo = (j_params["IdPrestamo"] != null) ? j_params["IdPrestamo"].ToString() : "";

            FRNKatios objKatios = new FRNKatios(gsIdKatios);
            XmlDocument xmlListaTrx;
            JSonResponse lJSonResponse = new JSonResponse();
            string lsJsonObjetosTrx = string.Empty;
            string lsJsonAtributosTrx = string.Empty;
            try
            {
                // The dates are converted inside the try, so an unparseable date yields the Codigo
                // "3" response. The filters go to fixed positions in empresa_ListaTrxsV4 and every
                // other argument is "", apart from the final "-1".
                xmlListaTrx = objKatios.empresa_ListaTrxsV4(Convert.ToDateTime(lsFechaInicio), Convert.ToDateTime(lsFechaFin), lsIdTrx, "", "", idprestamo, "", "", "", "", "", "", "", "", "", "", lsTipoTrx, lsDescripcion, "-1");
                if (xmlListaTrx != null)
                {
                    //XML OBTENIDO
                    if (xmlListaTrx.SelectSingleNode("RESPUESTA/ERROR") != null)
                    {
                        lJSonResponse.Codigo = xmlListaTrx.SelectSingleNode("RESPUESTA/ERROR").InnerText;
                    }
                    else
                    {
                        lJSonResponse.Codigo = "0";
                    }
                    if (xmlListaTrx.SelectSingleNode("RESPUESTA/DESCRIPCION") != null)
                    {
                        lJSonResponse.Mensaje = xmlListaTrx.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                        lJSonResponse.Descripcion = xmlListaTrx.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                    }
                    else
                    {
                        lJSonResponse.Mensaje = "Consulta Exitosa";
                        lJSonResponse.Descripcion = "Consulta Exitosa";
                    }
                    if (xmlListaTrx.SelectNodes("RESPUESTA/Diario").Count > 0)
                    {
                        foreach (XmlNode xmldocRESULTTRX in xmlListaTrx.SelectNodes("RESPUESTA/Diario"))
                        {
                            lsJsonAtributosTrx = JSonResponse.getJSon("IDDIARIO", xmldocRESULTTRX.Attributes.GetNamedItem("IdDiario").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("FECHAEFECTIVA", xmldocRESULTTRX.Attributes.GetNamedItem("FechaEfectiva").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("CTIVO", xmldocRESULTTRX.Attributes.GetNamedItem("Ctivo").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("VALOR", xmldocRESULTTRX.Attributes.GetNamedItem("Valor").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("NOMBRE", xmldocRESULTTRX.Attributes.GetNamedItem("Nombre").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("MEMO", xmldocRESULTTRX.Attributes.GetNamedItem("Memo").Value);
                            // FechaTransaccion is parsed and rewritten as year/month/day with
                            // slashes. An unparseable value throws and turns the whole response
                            // into Codigo "3".
                            var ftra = DateTime.Parse(xmldocRESULTTRX.Attributes.GetNamedItem("FechaTransaccion").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("FECHATRANSACCION", ftra.ToString("yyyy/MM/dd"));
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("IDSEGUIMIENTO", xmldocRESULTTRX.Attributes.GetNamedItem("IdSeguimiento").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("ESPADRE", xmldocRESULTTRX.Attributes.GetNamedItem("EsPadre").Value);
                            lsJsonAtributosTrx = lsJsonAtributosTrx + "," + JSonResponse.getJSon("DESCRIPCION", xmldocRESULTTRX.Attributes.GetNamedItem("Descripcion").Value);
                            if (lsJsonObjetosTrx == string.Empty)
                            {
                                lsJsonObjetosTrx = "{" + lsJsonAtributosTrx + "}";
                            }
                            else
                            {
                                lsJsonObjetosTrx = lsJsonObjetosTrx + " ,  {" + lsJsonAtributosTrx + "} ";
                            }
                        }
                        lJSonResponse.Data = "{" + JSonResponse.getJSonHijos("Movimientos", "[" + lsJsonObjetosTrx + "]") + "}";
                    }
                    else
                    {
                        lsJsonObjetosTrx = "";
                        lJSonResponse.Data = "{" + JSonResponse.getJSonHijos("Movimientos", "[" + lsJsonObjetosTrx + "]") + "}";
                    }
                }
            }
            catch (Exception e)
            {
                lJSonResponse.Codigo = "3";
                lJSonResponse.Mensaje = "Error de Ejecucion ";
                lJSonResponse.Descripcion = e.Message;
            }
            return lJSonResponse.toJSon();
        }



        /// <summary>
        /// Returns the DIARIO row of a journal entry as the document root, with one ENCABEZADOS
        /// child per section table. tipo "M3" selects get_diario_enc_m3; any other value uses
        /// SP_getDiarioEnc.
        /// </summary>
        public XmlDocument getDiarioEnc(string sIdDiario, string tipo = "P")
        {
            XmlDocument lxRtaSP = new XmlDocument();
            XmlDocument lxRespuesta = new XmlDocument();
            GSQL goGSQL = new GSQL(gsConexion);
            long lngCodigoRet = 0;
            string lsMensajeRta = "";
            string procedure = "SP_getDiarioEnc";


            if (tipo == "M3")
            {
                procedure = "get_diario_enc_m3";
            }


            SqlParameter parAux = new SqlParameter();

            try
            {
                Trace.we7Trace.GetInstance.escribir(Trace.Level.Debug, "getDiarioEnc", "Entró");
                SqlCommand goCmd = goGSQL.crearComando(ref lngCodigoRet, ref lsMensajeRta);
                // A null command means the connection could not be prepared; the caller gets null
                // instead of an XML error, so it must check for that.
                if (goCmd == null) { goGSQL.closeConnection(); return null; }
                goCmd.Parameters.Clear();
                goCmd.CommandType = CommandType.StoredProcedure;
                goCmd.CommandText = procedure;
                parAux = goCmd.Parameters.Add("@IDKATIOS ", SqlDbType.VarChar);
                parAux.Value = gsIdKatios;
                parAux = goCmd.Parameters.Add("@IDDIARIO ", SqlDbType.VarChar);
                parAux.Value = sIdDiario;

                lxRtaSP = goGSQL.sql_SeleccionRegistrosXMLExplicit(goCmd, ref lngCodigoRet, ref lsMensajeRta);
                // The DIARIO row becomes the root element, which armarNodoEnc needs because it
                // appends to DocumentElement.
                lxRespuesta.AppendChild(lxRespuesta.ImportNode(lxRtaSP.SelectSingleNode("RESPUESTA/row[@Tabla='DIARIO']"), true));


                // The five calls fix the order of the ENCABEZADOS groups under the root. A table
                // with no rows still adds an empty group with its TipoEnc.
                armarNodoEnc(ref lxRespuesta, "PRSTMSENC", lxRtaSP);
                armarNodoEnc(ref lxRespuesta, "CONTAENC", lxRtaSP);
                armarNodoEnc(ref lxRespuesta, "M3ENC", lxRtaSP);
                armarNodoEnc(ref lxRespuesta, "FILESENC", lxRtaSP);
                armarNodoEnc(ref lxRespuesta, "M3_ENCITEMS", lxRtaSP);

                // The return code is checked only after the headers are built. On a nonzero code,
                // LoadXml replaces the built document with error 10003, whose description joins
                // the code and the message.
                if (lngCodigoRet == 0)
                {
                    Trace.we7Trace.GetInstance.escribir(Trace.Level.Debug, "getDiarioEnc", "OK, Salió");
                    return lxRespuesta;
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(Trace.Level.Debug, "getDiarioEnc", "Error Ejecucion " + lsMensajeRta + ", Salió");
                    lxRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + lngCodigoRet + lsMensajeRta + "</DESCRIPCION></RESPUESTA>");
                    return lxRespuesta;
                }
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.Level.Debug, "getDiarioEnc", "Error Catch " + e.Message + ", Salió");
                lxRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                return lxRespuesta;
            }
        }//getDiarioEnc

        /// <summary>
        /// Appends to lxRespuesta's root an ENCABEZADOS element whose TipoEnc names the section. It
        /// holds copies of every lxRtaSP row whose Tabla attribute equals sTabla.
        /// </summary>
        public void armarNodoEnc(ref XmlDocument lxRespuesta, string sTabla, XmlDocument lxRtaSP)
        {
            XmlAttribute laAtributo;
            XmlNode lxNode;
            string lsEnc = "";
            // The name is matched case-insensitively, but the XPath below uses sTabla as given.
            // "contaenc" is therefore labelled CONTABILIDAD yet only selects rows tagged exactly
            // "contaenc".
            switch (sTabla.ToUpper())
            {
                case "PRSTMSENC":
                    lsEnc = "OPERACION";
                    break;
                case "CONTAENC":
                    lsEnc = "CONTABILIDAD";
                    break;
                case "M3ENC":
                    lsEnc = "MOTOR3";
                    break;
                case "FILESENC":
                    lsEnc = "DOCUMENTOS";
                    break;
                case "M3_ENCITEMS":
                    lsEnc = "ENCABEZADO";
                    break;
            }
            // Names outside the five known tables leave lsEnc empty, and nothing is appended.
            if (lsEnc != "")
            {
                lxNode = lxRespuesta.CreateNode(XmlNodeType.Element, "ENCABEZADOS", "");
                laAtributo = lxRespuesta.CreateAttribute("TipoEnc");
                laAtributo.InnerText = lsEnc;
                lxNode.Attributes.Append(laAtributo);
                // ImportNode copies each row into lxRespuesta, because nodes of another document
                // cannot be appended directly.
                foreach (XmlNode xmlSubNode in lxRtaSP.SelectNodes("RESPUESTA/row[@Tabla='" + sTabla + "']"))
                {
                    lxNode.AppendChild(lxRespuesta.ImportNode(xmlSubNode, true));
                }
                lxRespuesta.DocumentElement.AppendChild(lxRespuesta.ImportNode(lxNode, true));
            }
        }//armarNodoEnc

       
        /// <summary>
        /// Returns the XML of getDiarioAdicionalesxDiario for one journal entry, read with the V2
        /// selector. A nonzero code or an exception is returned as a RESPUESTA error, with 9999
        /// when no code was set.
        /// </summary>
        public XmlDocument getDiarioAdicionalesxDiario(string idDiario)
        {
            XmlDocument oRta;
            long lngCodigoRet = 0;
            string lsMensajeRta = "";
            GSQL goGSQL = new GSQL(gsConexion);
            SqlCommand goCmd = goGSQL.crearComando(ref lngCodigoRet, ref lsMensajeRta);
            try
            {
                SqlParameter parAux = new SqlParameter();
                goCmd.Parameters.Clear();
                goCmd.CommandType = CommandType.StoredProcedure;
                goCmd.CommandText = "getDiarioAdicionalesxDiario";
                parAux = goCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parAux.Value = gsIdKatios;
                parAux = goCmd.Parameters.Add("@IDDIARIO", SqlDbType.VarChar);
                parAux.Value = idDiario;
                oRta = goGSQL.sql_SeleccionRegistrosXMLExplicitV2(goCmd, ref lngCodigoRet, ref lsMensajeRta);
                if (lngCodigoRet != 0) { throw new Exception(lsMensajeRta); }
            }
            catch (Exception e)
            {
                lngCodigoRet = (lngCodigoRet == 0) ? 9999 : lngCodigoRet;
                oRta = new XmlDocument();
                oRta.LoadXml("<RESPUESTA><ERROR>" + lngCodigoRet + "</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return oRta;
        }//getDiarioAdicionalesxDiario

        #endregion
    }
}
