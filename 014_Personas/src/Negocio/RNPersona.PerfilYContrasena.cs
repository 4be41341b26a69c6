using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Data.SqlClient;
using System.Data;
using System.Xml.Serialization;
using Newtonsoft.Json.Linq;
using WE8Persistencia;
using WE8Generales;
using WE7EncCLV;
using Trace;
using Personas.Models;
using Personas.Models.TCI;

namespace Personas.Negocio
{
    /// <summary>
    /// The members of RNPersona that the controllers and the other pieces call and that no piece
    /// held: look-ups of persons, profile and legal-person updates, password changes and the
    /// verification notices. Each works through the procedures and pieces beside it.
    /// </summary>
    public partial class RNPersona
    {
        #region Consultas

        /// <summary>
        /// The persons whose name or document holds sBusqueda, as getPersonasCoincidenciaNombre
        /// gives them: {"Personas":[{ID,NOMBRES}...]}, or {"Error":...}.
        /// </summary>
        public JObject getPersonas(string sBusqueda)
        {
            JObject jResultado = new JObject();
            XmlDocument oXml = getPersonasCoincidenciaNombre(sBusqueda);
            if (oXml.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                jResultado["Error"] = oXml.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText;
                return jResultado;
            }
            JArray jPersonas = new JArray();
            foreach (XmlNode oNodo in oXml.SelectNodes("//Personas"))
            {
                jPersonas.Add(new JObject(new JProperty("ID", oNodo.Attributes["ID"] == null ? "" : oNodo.Attributes["ID"].Value),
                                          new JProperty("NOMBRES", oNodo.Attributes["NOMBRES"] == null ? "" : oNodo.Attributes["NOMBRES"].Value)));
            }
            jResultado["Personas"] = jPersonas;
            return jResultado;
        }

        /// <summary>
        /// The person searched by value, as FRNKatios.getPersonasCTA finds it (isTipoEntidad:
        /// CLIENTE, FONDEADOR, PAGADURIA or empty).
        /// </summary>
        public XmlDocument getPersonasCTA(string isValor, string isIdLorrinix, string isTipoEntidad, bool ibLlave)
        {
            RenveRex.FRNKatios oFRNKatios = new RenveRex.FRNKatios(gsIdLorrinix);
            return oFRNKatios.getPersonasCTA(isValor, isIdLorrinix, ibLlave, isTipoEntidad);
        }

        /// <summary>
        /// The person with its details (natural or legal), as getPersonaExist reads it; null when
        /// there is none.
        /// </summary>
        public Persona getPersona(string sNDoc, string sTDoc)
        {
            return getPersonaExist(sTDoc, sNDoc);
        }

        /// <summary>
        /// The legal person with its details, as get_PersonaxIDGeneralJ reads it.
        /// </summary>
        public PJuridica GetPJGeneral_Simple(string sTDoc, string sNDoc)
        {
            return get_PersonaxIDGeneralJ(sTDoc, sNDoc);
        }

        /// <summary>
        /// The natural person of the first row of a GET_PGENERALSIMPLE answer; an empty PNatural
        /// when it has none.
        /// </summary>
        public PNatural serializarPNatural(XmlDocument pvxml)
        {
            PNatural oPNatural = new PNatural();
            XmlNode oNode = pvxml.DocumentElement == null ? null : pvxml.DocumentElement.ChildNodes[0];
            if (oNode != null && oNode.OuterXml != "")
            {
                XmlSerializer serializer = new XmlSerializer(typeof(PNatural));
                oPNatural = (PNatural)serializer.Deserialize(new XmlTextReader(new StringReader(oNode.OuterXml)));
            }
            return oPNatural;
        }

        /// <summary>
        /// The person types defined for a document (PER_getPerTipoDefByNdoc); an Error document on
        /// failure.
        /// </summary>
        public XmlDocument getPerTipoDefByNdoc(string sNDoc)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = String.Empty;
            try
            {
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PER_getPerTipoDefByNdoc";
                oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdLorrinix;
                oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar).Value = sNDoc;
                loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
            }
            catch (Exception ex)
            {
                lError = 999;
                sError = ex.Message;
            }
            loSQL.closeConnection();
            if (lError != 0)
            {
                loXmlRpta = new XmlDocument();
                loXmlRpta.AppendChild(loXmlRpta.CreateElement("Error")).InnerText = sError;
            }
            return loXmlRpta;
        }

        /// <summary>
        /// The name of the person whose e-invoice RFC is sRFC (GET_NombrePersonaRFC); null when
        /// none.
        /// </summary>
        public string get_nombre_persona_RFC(string sRFC)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            SqlCommand oCmd = oSQL.crearComando(ref lError, ref sError);
            oCmd.CommandType = CommandType.StoredProcedure;
            oCmd.CommandText = "GET_NombrePersonaRFC";
            oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdLorrinix;
            oCmd.Parameters.Add("@RFC", SqlDbType.VarChar).Value = sRFC;
            XmlDocument oXml = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, ref lError, ref sError, false, false);
            oSQL.closeConnection();
            XmlNode oNombre = lError == 0 ? oXml.SelectSingleNode("//@Nombres") : null;
            return oNombre == null ? null : oNombre.Value.Trim();
        }

        #endregion

        #region Ubicaciones

        /// <summary>
        /// The next free location id of the company (getMaxIdUbicacion).
        /// </summary>
        public int getMaxIdUbicacion()
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            SqlCommand oCmd = oSQL.crearComando(ref lError, ref sError);
            oCmd.CommandType = CommandType.StoredProcedure;
            oCmd.CommandText = "getMaxIdUbicacion";
            oCmd.Parameters.Add("@idLorrinix", SqlDbType.VarChar).Value = gsIdLorrinix;
            object oValor = oCmd.ExecuteScalar();
            oSQL.closeConnection();
            return oValor == null || oValor == DBNull.Value ? 1 : Convert.ToInt32(oValor);
        }

        /// <summary>
        /// The company of a location with its data, as getUbicByNdoc reads the locations: the
        /// JSON text that getCompanyDetail answers, under "data"; "Error" when it fails.
        /// </summary>
        public JObject CompanyDetail(string sIdUbicacion)
        {
            JObject jDetalle = new JObject();
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            try
            {
                SqlCommand loCmd = loSQL.crearComando(ref lError, ref sError);
                loCmd.CommandType = CommandType.StoredProcedure;
                loCmd.CommandText = "getCompanyDetail";
                loCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar).Value = gsIdLorrinix;
                loCmd.Parameters.Add("@IdUbicacion", SqlDbType.VarChar).Value = sIdUbicacion;
                using (SqlDataReader dataRead = loCmd.ExecuteReader())
                {
                    string dataString = "";
                    while (dataRead.Read())
                        dataString += dataRead.GetString(0);
                    if (dataString != "")
                        jDetalle["data"] = JToken.Parse(dataString);
                    else
                        jDetalle["Error"] = "No data found";
                }
            }
            catch (Exception ex)
            {
                jDetalle["Error"] = "Error: " + ex.Message;
                Trace.we7Trace.GetInstance.escribir(0, "CompanyDetail: Error", ex.Message);
            }
            loSQL.closeConnection();
            return jDetalle;
        }

        #endregion

        #region Actualizaciones

        /// <summary>
        /// Saves the person and its system user (setUsuarioSistema): the person as
        /// empresa_AddPersonaFondo saves it, then its UsuarioSistema, on one transaction.
        /// {"Ok":"Ok"} or {"Error":...}.
        /// </summary>
        public JObject AUPersona(PNatural oPersona)
        {
            JObject jRet = new JObject();
            long lError = 0;
            string sError = "";
            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                XmlDocument xRta = empresa_AddPersonaFondo(oPersona, oCmdEjecutar, oSQL, true);
                if (xRta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    UsuarioSistema oUser = oPersona.UsuarioSistema ?? new UsuarioSistema();
                    oUser.TDOC = oPersona.TipoDoc;
                    oUser.NDOC = oPersona.NoDoc;
                    addUsuarioSistema(oUser, oCmdEjecutar, oSQL, ref lError, ref sError);
                }
                else
                {
                    lError = Int64.Parse(xRta.SelectSingleNode("RESPUESTA/ERROR").InnerText);
                    sError = xRta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                }
            }
            catch (Exception ex)
            {
                lError = 9999;
                sError = ex.Message;
            }
            terminarTransaccion(oSQL, oCmdEjecutar, lError);
            if (lError == 0)
                jRet["Ok"] = "Ok";
            else
                jRet["Error"] = sError;
            return jRet;
        }

        /// <summary>
        /// Updates the natural person's details (SP_AUPNGeneral).
        /// </summary>
        public void UpdPNGeneral(PNatural oPNatural)
        {
            long lError = 0;
            string sError = "";
            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                auPNGeneralTrx(oPNatural, ref oCmdEjecutar, ref oSQL, ref lError, ref sError);
            }
            catch (Exception ex)
            {
                lError = 9999;
                we7Trace.GetInstance.escribir(0, "UpdPNGeneral", "catch: " + ex.Message);
            }
            terminarTransaccion(oSQL, oCmdEjecutar, lError);
        }

        /// <summary>
        /// Updates the legal person's details (SP_AUPJGeneral); true when they were saved.
        /// </summary>
        public bool UpdatePJGeneral_Simple(PJuridica oPJuridica)
        {
            long lError = 0;
            string sError = "";
            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                auPJGeneralTrx(oPJuridica, ref oCmdEjecutar, ref oSQL, ref lError, ref sError);
            }
            catch (Exception ex)
            {
                lError = 9999;
                we7Trace.GetInstance.escribir(0, "UpdatePJGeneral_Simple", "catch: " + ex.Message);
            }
            terminarTransaccion(oSQL, oCmdEjecutar, lError);
            return lError == 0;
        }

        /// <summary>
        /// Updates the own profile: the person (its password kept), its natural-person details and
        /// its catalogs, on one transaction, as registrarPersonaTCI registers them.
        /// </summary>
        public XmlDocument upd_MiPerfil(PNatural oPersona, List<Catalogos> olCatalogos, string sUrl)
        {
            XmlDocument xmlRetorno = new XmlDocument();
            long lError = 0;
            string sError = "";
            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                if (lError == 0)
                    auPersonaTrx(oPersona, ref oCmdEjecutar, ref oSQL, ref lError, ref sError, false);
                if (lError == 0)
                    auPNGeneralTrx(oPersona, ref oCmdEjecutar, ref oSQL, ref lError, ref sError);
                if (lError == 0)
                    delCatalogoXComercial(oPersona, oCmdEjecutar, oSQL, ref lError, ref sError);
                if (lError == 0)
                    addCatalogoXComercial(olCatalogos, oCmdEjecutar, oSQL, ref lError, ref sError);
            }
            catch (Exception ex)
            {
                lError = 9999;
                sError = ex.Message;
            }
            terminarTransaccion(oSQL, oCmdEjecutar, lError);
            xmlRetorno.LoadXml("<RESPUESTA><ERROR/><DESCRIPCION/></RESPUESTA>");
            xmlRetorno.SelectSingleNode("/RESPUESTA/ERROR").InnerText = lError.ToString();
            xmlRetorno.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = lError == 0 ? "OK" : sError;
            return xmlRetorno;
        }

        /// <summary>
        /// Saves the person's e-invoice data, its RFC and use of CFDI (SP_AUPFacturaE).
        /// </summary>
        public XmlDocument au_PFacturaE(Persona oPersona, string sUsoCFDI)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            XmlDocument xmlRetorno = new XmlDocument();
            SqlCommand oCmd = oSQL.crearComando(ref lError, ref sError);
            oCmd.CommandType = CommandType.StoredProcedure;
            oCmd.CommandText = "SP_AUPFacturaE";
            oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdLorrinix;
            oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar).Value = oPersona.TipoDoc;
            oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar).Value = oPersona.NoDoc;
            oCmd.Parameters.Add("@RFC", SqlDbType.VarChar).Value = oPersona.NoDoc;
            oCmd.Parameters.Add("@USOCFDI", SqlDbType.VarChar).Value = sUsoCFDI ?? "";
            oCmd.Parameters.Add("@EMAIL", SqlDbType.VarChar).Value = oPersona.Email ?? "";
            oSQL.sql_EjecutaSPQuery(oCmd, ref lError, ref sError);
            oSQL.closeConnection();
            xmlRetorno.LoadXml("<RESPUESTA><ERROR/><DESCRIPCION/></RESPUESTA>");
            xmlRetorno.SelectSingleNode("/RESPUESTA/ERROR").InnerText = lError.ToString();
            xmlRetorno.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = lError == 0 ? "OK" : sError;
            return xmlRetorno;
        }

        private void terminarTransaccion(GSQL oSQL, SqlCommand oCmdEjecutar, long lError)
        {
            if (oCmdEjecutar != null && oCmdEjecutar.Transaction != null)
            {
                if (lError == 0)
                    oCmdEjecutar.Transaction.Commit();
                else
                    oCmdEjecutar.Transaction.Rollback();
            }
            oSQL.closeConnection();
        }

        #endregion

        #region Contraseñas

        /// <summary>
        /// Changes the password of TDoc-NDoc when Pass is its current one; both are kept in the
        /// one-way form of EncClv in PERCLVENC, where the logins compare it.
        /// </summary>
        public XmlDocument cambiarContrasena(string sTDoc, string sNDoc, string sPass, string sNewPass)
        {
            EncClv oEncClave = new EncClv();
            XmlDocument xRetorno = new XmlDocument();
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            SqlCommand oCmd = oSQL.crearComando(ref lError, ref sError);
            oCmd.CommandType = CommandType.Text;
            oCmd.CommandText = "UPDATE Personas SET PERCLVENC=@ClaveNueva WHERE IdKatios=@IdKatios AND TDoc=@TDoc AND NDoc=@NDoc AND PERCLVENC=@Clave";
            oCmd.Parameters.AddWithValue("@ClaveNueva", oEncClave.EncripcionClave(sNewPass));
            oCmd.Parameters.AddWithValue("@IdKatios", gsIdLorrinix);
            oCmd.Parameters.AddWithValue("@TDoc", sTDoc);
            oCmd.Parameters.AddWithValue("@NDoc", sNDoc);
            oCmd.Parameters.AddWithValue("@Clave", oEncClave.EncripcionClave(sPass));
            int iFilas = oCmd.ExecuteNonQuery();
            oSQL.closeConnection();
            if (iFilas > 0)
                xRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Contraseña actualizada</DESCRIPCION></RESPUESTA>");
            else
                xRetorno.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>La contraseña actual no es correcta</DESCRIPCION></RESPUESTA>");
            return xRetorno;
        }

        /// <summary>
        /// Checks the recovery code that personas_RecuperarContrasenaGeneracion sent to sEmail:
        /// it is encrypted the same way and compared with the one UPD_CodigoRecuperacion stored.
        /// </summary>
        public XmlDocument personas_RecuperarContrasenaValidacion(string sEmail, string sCodigo)
        {
            XmlDocument RetornoXML = new XmlDocument();
            if (codigoRecuperacionValido(sEmail, sCodigo))
                RetornoXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
            else
                RetornoXML.LoadXml("<RESPUESTA><ERROR>1002</ERROR><DESCRIPCION>Código no válido.</DESCRIPCION></RESPUESTA>");
            return RetornoXML;
        }

        /// <summary>
        /// Sets a new password for the persons of sEmail once their recovery code is checked, and
        /// spends the code.
        /// </summary>
        public XmlDocument personas_RCCambiarContraseña(string sNewKey, string sEmail, string sCodigo)
        {
            XmlDocument RetornoXML = new XmlDocument();
            if (!codigoRecuperacionValido(sEmail, sCodigo))
            {
                RetornoXML.LoadXml("<RESPUESTA><ERROR>1002</ERROR><DESCRIPCION>Código no válido.</DESCRIPCION></RESPUESTA>");
                return RetornoXML;
            }
            EncClv oEncClave = new EncClv();
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            SqlCommand oCmd = oSQL.crearComando(ref lError, ref sError);
            oCmd.CommandType = CommandType.Text;
            oCmd.CommandText = "UPDATE Personas SET PERCLVENC=@Clave, CodigoRecuperacion=NULL WHERE IdKatios=@IdKatios AND Email=@Email";
            oCmd.Parameters.AddWithValue("@Clave", oEncClave.EncripcionClave(sNewKey));
            oCmd.Parameters.AddWithValue("@IdKatios", gsIdLorrinix);
            oCmd.Parameters.AddWithValue("@Email", sEmail);
            int iFilas = oCmd.ExecuteNonQuery();
            oSQL.closeConnection();
            if (iFilas > 0)
                RetornoXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Contraseña actualizada</DESCRIPCION></RESPUESTA>");
            else
                RetornoXML.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>No se encontró correo.</DESCRIPCION></RESPUESTA>");
            return RetornoXML;
        }

        private bool codigoRecuperacionValido(string sEmail, string sCodigo)
        {
            WE8Generales.Encripcion meto = new WE8Generales.Encripcion();
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            SqlCommand oCmd = oSQL.crearComando(ref lError, ref sError);
            oCmd.CommandType = CommandType.Text;
            oCmd.CommandText = "SELECT COUNT(*) FROM Personas WHERE IdKatios=@IdKatios AND Email=@Email AND CodigoRecuperacion=@CodigoEnc";
            oCmd.Parameters.AddWithValue("@IdKatios", gsIdLorrinix);
            oCmd.Parameters.AddWithValue("@Email", sEmail ?? "");
            oCmd.Parameters.AddWithValue("@CodigoEnc", meto.Encrypt(sCodigo, sCodigo + "<ENCRYPTION_SALT>"));
            int iCuenta = Convert.ToInt32(oCmd.ExecuteScalar());
            oSQL.closeConnection();
            return iCuenta > 0;
        }

        #endregion

        #region Verificacion

        /// <summary>
        /// Sends the contact's e-mail the verification message (VerificacionEmail.xsl) with its
        /// code, IdKey.
        /// </summary>
        public XmlDocument reenviarCorreoVerificacion(PContacto oPContacto, string sNombre)
        {
            RNDiario oRNDiario = new RNDiario(gsIdLorrinix);
            PNatural oPersona = new PNatural();
            oPersona.TipoDoc = oPContacto.TDoc;
            oPersona.NoDoc = oPContacto.NDoc;
            oPersona.Nombre1 = sNombre;
            string sHtml = armarHtmlVerificacion(oPContacto.IdKey, oPersona, "VerificacionEmail.xsl");
            if (sHtml == "ERROR")
            {
                XmlDocument xError = new XmlDocument();
                xError.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>Error al armar el correo de verificación.</DESCRIPCION></RESPUESTA>");
                return xError;
            }
            return oRNDiario.AddDiarioNotificacion(oPContacto.TDoc, oPContacto.NDoc, "6901", oPContacto.Valor1,
                false, "Verificación de correo", "", "MAILVERIFICACION", sHtml);
        }

        /// <summary>
        /// Sends the contact's mobile the verification code, IdKey, by SMS.
        /// </summary>
        public XmlDocument reenviarSMSVerificacion(PContacto oPContacto)
        {
            RNDiario oRNDiario = new RNDiario(gsIdLorrinix);
            return oRNDiario.AddDiarioNotificacion(oPContacto.TDoc, oPContacto.NDoc, "6901", oPContacto.Valor1,
                "Código de verificación: " + oPContacto.IdKey, "SMSVERIFICACION");
        }

        #endregion

        #region Consultas de M3

        /// <summary>
        /// The columns named in sColumnas (comma separated) of the person's PERSONAS row, as
        /// RESPUESTA/Personas/@Columna; an empty RESPUESTA when there is no such person.
        /// </summary>
        public XmlDocument get_columnas_x_ntdoc(string sTDoc, string sNDoc, string sColumnas)
        {
            XmlDocument oRespuesta = new XmlDocument();
            foreach (string sColumna in sColumnas.Split(','))
            {
                if (!System.Text.RegularExpressions.Regex.IsMatch(sColumna.Trim(), "^[A-Za-z_][A-Za-z0-9_]*$"))
                {
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Columna invalida</DESCRIPCION></RESPUESTA>");
                    return oRespuesta;
                }
            }
            long lError = 0;
            string sError = "";
            GSQL oSql = new GSQL(gsConexion);
            SqlCommand oCmd = oSql.crearComando(ref lError, ref sError);
            oCmd.Parameters.Clear();
            oCmd.CommandType = CommandType.Text;
            oCmd.CommandText = "SELECT " + sColumnas + " FROM PERSONAS AS Personas WITH(NOLOCK) WHERE IDKATIOS = @IDKATIOS AND TDOC = @TDOC AND NDOC = @NDOC FOR XML AUTO";
            oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdLorrinix;
            oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar).Value = sTDoc;
            oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar).Value = sNDoc;
            oRespuesta = oSql.sql_SeleccionRegistrosXMLExplicit(oCmd, ref lError, ref sError);
            oSql.closeConnection();
            if (lError != 0)
                oRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + System.Security.SecurityElement.Escape(sError) + "</DESCRIPCION></RESPUESTA>");
            return oRespuesta;
        }

        #endregion
    }
}
