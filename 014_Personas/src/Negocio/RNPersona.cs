/*
 * Reads and writes people records in SQL Server. It looks up persons by name or document,
 * registers a person together with a system user and their mobile and e-mail contacts, sends
 * invitations, records commercial staff with their offices, and deletes accounts. Each query and
 * procedure call shown here is filtered or parameterised by the instance's gsIdLorrinix value,
 * sent as IDKATIOS, and each GSQL helper is built from gsConexion. Write paths open a transaction
 * with GSQL.crearTransaccion, run several steps on the same SqlCommand, then commit or roll back
 * once, based on the RESPUESTA/ERROR code and the shared lError value. The commercial and account
 * methods accept an optional command and GSQL so a caller can include them in its own transaction,
 * and then leave closing and committing to that caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using Trace;
using Personas.Models;
using WE8Persistencia;
using System.Configuration;
using RestSharp;
using RestSharp.Authenticators;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using DateTimeExtensions;

namespace Personas.Negocio
{
    public partial class RNPersona
    {
        private string gsIdLorrinix;
        /// <summary>
        /// Connection string handed to every new GSQL, either resolved through conectBD or supplied
        /// by the caller.
        /// </summary>
        private string gsConexion;
        /// <summary>
        /// Only assigned by the single-argument constructor; it stays null when the connection
        /// string is passed in.
        /// </summary>
        private conectBD goConectBD;

        #region "Funciones Complementarias"

        /// <summary>
        /// Builds conectBD from the identifier and stores the value returned by getEmpresaBDat as
        /// the connection string, so this constructor depends on that lookup succeeding.
        /// </summary>
        public RNPersona (string isIdLorrinix)
        {
            this.gsIdLorrinix = isIdLorrinix; 
            this.goConectBD = new conectBD(this.gsIdLorrinix);
            this.gsConexion = this.goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Uses the given connection string directly and skips the conectBD lookup.
        /// </summary>
        public RNPersona(string isConexion, string isIdLorrinix)
        {
            this.gsConexion = isConexion;
            this.gsIdLorrinix = isIdLorrinix; 
        }

        #endregion

        #region "Funciones Principales"

        /// <summary>
        /// Substring search over Nombres, NDOC and IdTercero. For example, sBusqueda "ana" becomes
        /// LIKE '%ana%' and matches a name such as "JULIANA". A null or empty search gives LIKE
        /// '%%', which matches each row of this IDKATIOS where any of the three columns is
        /// non-null. Rows come back as XML with ID and NOMBRES attributes, ordered by name. Any
        /// exception is turned into a RESPUESTA document with ERROR 10004 and the exception
        /// message.
        /// </summary>
        public XmlDocument getPersonasCoincidenciaNombre(string sBusqueda)
        {
            GSQL oSql = new GSQL(this.gsConexion);
            long lError = 0;
            string sMensaje = string.Empty;
            XmlDocument oRespuesta = new XmlDocument();
            try
            {
                // Doubling single quotes keeps a value such as O'NEIL inside the quoted literal as
                // 'O''NEIL'; a null search becomes an empty filter.
                string sFiltro = (sBusqueda ?? string.Empty).Replace("'", "''");
                string sIdLorrinix = (this.gsIdLorrinix ?? string.Empty).Replace("'", "''");
                string sSql="";
                sSql = "SELECT NDoc ID,Nombres NOMBRES FROM Personas WITH(NOLOCK) WHERE IDKATIOS='" + sIdLorrinix + "' AND (Nombres LIKE '%"
                        + sFiltro + "%' OR NDOC LIKE '%" + sFiltro + "%' OR IdTercero LIKE '%" + sFiltro + "%')";
                // FOR XML AUTO,TYPE makes SQL Server return the rows as one XML value with one
                // element per row, which sql_SeleccionRegistrosXML loads into the returned
                // document.
                sSql += " ORDER BY Nombres  FOR XML AUTO,TYPE";
                
                
                oRespuesta = oSql.sql_SeleccionRegistrosXML(sSql, ref lError, ref sMensaje);
                oSql.closeConnection();
                return oRespuesta;
            }
            catch (Exception ex)
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return (xmlDoc);
            }
        }

        /// <summary>
        /// Same shape as getPersonasCoincidenciaNombre, but with equality instead of LIKE, plus TOP
        /// 1. When several people match, ORDER BY Nombres makes the alphabetically first name the
        /// single row returned.
        /// </summary>
        public XmlDocument getPersonasExactoNombre(string sBusqueda)
        {
            GSQL oSql = new GSQL(this.gsConexion);
            long lError = 0;
            string sMensaje = string.Empty;
            XmlDocument oRespuesta = new XmlDocument();
            try
            {
                string sFiltro = (sBusqueda ?? string.Empty).Replace("'", "''");
                string sIdLorrinix = (this.gsIdLorrinix ?? string.Empty).Replace("'", "''");
                string sSql = "";
                sSql = "SELECT TOP 1 NDoc ID,Nombres NOMBRES FROM Personas WITH(NOLOCK) WHERE IDKATIOS='" + sIdLorrinix + "' AND (Nombres = '"
                        + sFiltro + "' OR NDOC = '" + sFiltro + "' OR IdTercero = '" + sFiltro + "')";
                sSql += " ORDER BY Nombres  FOR XML AUTO,TYPE";
   
                oRespuesta = oSql.sql_SeleccionRegistrosXML(sSql, ref lError, ref sMensaje);
                oSql.closeConnection();
                return oRespuesta;
            }
            catch (Exception ex)
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return (xmlDoc);
            }
        }

        /// <summary>
        /// Registers a natural person and a system user for them in one transaction. The mobile and
        /// e-mail are checked first; if either belongs to another person, ERROR 2 is returned and
        /// the unused transaction is rolled back. The caller's oPersona is changed in place: names
        /// are upper-cased, Clave is set to IdTercero and contact rows are appended.
        /// </summary>
        public XmlDocument addPersonaESK(ref PNatural oPersona, string perfil)
        {
            XmlDocument RNRespuesta;
            WE8Generales.UsuarioSistema oUsuarioSistema = new WE8Generales.UsuarioSistema();
            GSQL oSQL = new GSQL(this.gsConexion);
            SqlCommand oCmdEjecutar;
            long lError = 0;
            string sMensaje = "";
            WE8Generales.RNGeneral oRNGeneral = new WE8Generales.RNGeneral(gsIdLorrinix);

            // Opened before validation so that every branch below ends by committing or rolling
            // back this same command. lError is shared by this call, addUsuarioSistema and the
            // final commit check.
            oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sMensaje);

            if (validarEmailyCelular(oPersona.Celular, oPersona.Email))
            {

                // ToUpper throws on a null name part, so all four name fields must be non-null
                // strings.
                oPersona.Nombre1 = oPersona.Nombre1.ToUpper();
                oPersona.Nombre2 = oPersona.Nombre2.ToUpper();
                oPersona.Apellido1 = oPersona.Apellido1.ToUpper();
                oPersona.Apellido2 = oPersona.Apellido2.ToUpper();
                oPersona.Clave = oPersona.IdTercero;

                // Adds the MOVIL and CORREO contacts first, so they are already in PContactoList
                // when oPersona is passed to empresa_AddPersonaFondo.
                cargarPContactosPersona(ref oPersona);

                oUsuarioSistema.TDOC = oPersona.TipoDoc;
                oUsuarioSistema.NDOC = oPersona.NoDoc;
                // Menu and process names are derived by suffix: perfil "ADMIN" gives PERMENU
                // "ADMINMENU" and PERPROCESOS "ADMINPROCESOS".
                oUsuarioSistema.NOMBREPERFIL = perfil;
                oUsuarioSistema.PERMENU = perfil + "MENU";
                oUsuarioSistema.PERPROCESOS = perfil + "PROCESOS";
                oUsuarioSistema.Estado = 1;

                // Runs on the open transaction. Its RESPUESTA/ERROR text must parse as an integer,
                // with 0 meaning success, or int.Parse throws.
                RNRespuesta = empresa_AddPersonaFondo(oPersona, oCmdEjecutar, oSQL,true);
                if (int.Parse(RNRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
                {
                    // The system user is only attempted when the person insert reported 0.
                    addUsuarioSistema(oUsuarioSistema, oCmdEjecutar, oSQL, ref lError, ref sMensaje);
                }

                // Commit needs both the person insert code and lError to be 0; anything else rolls
                // back both inserts together.
                if (int.Parse(RNRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0 && lError == 0)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oSQL.closeConnection();
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oSQL.closeConnection();
                }

            }
            else
            {
                RNRespuesta = new XmlDocument();
                RNRespuesta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>El correo/Celular esta asociado a otra persona</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
                oSQL.closeConnection();
            }

            return RNRespuesta;
        }

     

        /// <summary>
        /// Calls the GET_PersonaByEmail procedure with IDKATIOS and EMAIL as VarChar parameters and
        /// returns its XML. A nonzero lError replaces the result with a RESPUESTA holding that code
        /// and message, and any exception gives ERROR 9999.
        /// </summary>
        public XmlDocument GET_PersonaByEmail(string email)
        {
            XmlDocument RNR;
            try
            {
                GSQL CSQL = new GSQL(this.gsConexion);
                long lError = 0;
                string sMensaje = "";

                SqlCommand CCMD = CSQL.crearComando(ref lError, ref sMensaje);
                SqlParameter Parametro = new SqlParameter();
                CCMD.Parameters.Clear();
                CCMD.CommandType = CommandType.StoredProcedure;
                CCMD.CommandText = "GET_PersonaByEmail";
                Parametro = CCMD.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdLorrinix;
                Parametro = CCMD.Parameters.Add("@EMAIL", SqlDbType.VarChar);
                Parametro.Value = email;

                RNR = CSQL.sql_SeleccionRegistrosXMLExplicit(CCMD, ref lError, ref sMensaje,false,false);
                if (lError != 0)
                {
                    RNR = new XmlDocument();
                    RNR.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
                }

                CSQL.closeConnection();

            }
            catch
            {
                RNR = new XmlDocument();
                RNR.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GET_M3PrdListaByNombre</DESCRIPCION></RESPUESTA>");
            }
            return RNR;
        }

        /// <summary>
        /// Appends up to two contacts to PContactoList: a MOVIL one when Celular is not blank and a
        /// CORREO one when Email is not blank. Both are flagged Principal and Verificacion "1", and
        /// Usuario is built as TipoDoc-NoDoc, for example "8-1020304". Nothing is cleared first, so
        /// calling it twice adds duplicates. A null Celular or Email throws on Trim.
        /// </summary>
        public void cargarPContactosPersona(ref PNatural oPersona)
        {
            PContacto oContacto;
            if (oPersona.Celular.Trim() != string.Empty)
            {
                oContacto = new PContacto();
                oContacto.IdLorrinix = oPersona.IdKatios;
                oContacto.TDoc = oPersona.TipoDoc;
                oContacto.NDoc = oPersona.NoDoc;
                oContacto.Tipo = "MOVIL";
                oContacto.Nombre = "NUMERO PERSONAL";
                oContacto.Pais = "CO";
                oContacto.Valor1 = oPersona.Celular;
                oContacto.Principal = "1";
                oContacto.Verificacion = "1";
                oContacto.Usuario = oPersona.TipoDoc + "-" + oPersona.NoDoc;
                // Each contact carries its own key: KeySMS for the mobile and KeyMail for the
                // e-mail.
                oContacto.IdKey = oPersona.KeySMS;
                oPersona.PContactoList.Add(oContacto);
            }

            if (oPersona.Email.Trim() != string.Empty)
            {
                oContacto = new PContacto();
                oContacto.IdLorrinix = oPersona.IdKatios;
                oContacto.TDoc = oPersona.TipoDoc;
                oContacto.NDoc = oPersona.NoDoc;
                oContacto.Tipo = "CORREO";
                oContacto.Nombre = "CORREO PRINCIPAL";
                oContacto.Pais = "CO";
                oContacto.Valor1 = oPersona.Email;
                oContacto.Verificacion = "1";
                oContacto.Principal = "1";
                oContacto.Usuario = oPersona.TipoDoc + "-" + oPersona.NoDoc;
                oContacto.IdKey = oPersona.KeyMail;
                oPersona.PContactoList.Add(oContacto);
            }
        }

        /// <summary>
        /// Invites the person described by jParams and notifies them by e-mail and SMS. If the
        /// contacts are not in use, it creates a new person with a generated document number plus a
        /// system user. If they are in use but NDoc is given, it creates the person with that
        /// number and no system user. Otherwise, an existing person found by those contacts who has
        /// no system user gets one. The inserts share one transaction, and notifications are only
        /// sent after it commits.
        /// </summary>
        public XmlDocument invitarPersona(JObject jParams)
        {
            XmlDocument RNR;

            Persona oPersona = new PNatural();
            WE8Generales.RNGeneral cRNGeneral = new WE8Generales.RNGeneral(gsIdLorrinix);
            long lError = 0;
            string sMensaje = "";
            GSQL CSQL = new GSQL(gsConexion);
            SqlCommand CCMD;
            string sHTML;
            WE8Generales.RNDiario oNotificacion;
            WE8Generales.UsuarioSistema oUsuarioSistema = new WE8Generales.UsuarioSistema();

            // E-mail template. It stays VerificacionEmail.xsl unless only a system user is added
            // to an existing person, and it also selects the SMS wording below.
            string pagina = "VerificacionEmail.xsl";

            oNotificacion = new WE8Generales.RNDiario(gsIdLorrinix);
            

            CCMD = CSQL.crearTransaccion(ref lError, ref sMensaje);

            if (validarEmailyCelular(jParams["Celular"].ToString(), jParams["Email"].ToString()))
            {
                // The new document number is the second '-'-separated part of the value from
                // get_CtivoFondondeador, read on the open command: "A-1500" gives "1500". A value
                // without '-' makes GetValue throw IndexOutOfRangeException.
                oPersona = crearPersona(cRNGeneral.get_CtivoFondondeador("2", CCMD, "ESCUELAS").Split('-').GetValue(1).ToString(), jParams);
                oUsuarioSistema.Estado = 1;
                oUsuarioSistema.TDOC = oPersona.TipoDoc;
                oUsuarioSistema.NDOC = oPersona.NoDoc;
                oUsuarioSistema.NOMBREPERFIL = jParams["PERFIL"].ToString();
                oUsuarioSistema.PERMENU = jParams["PERFIL"].ToString() + "MENU";
                oUsuarioSistema.PERPROCESOS = jParams["PERFIL"].ToString() + "PROCESOS";

                // Person insert on the transaction; a nonzero ERROR skips the system user and
                // leads to the rollback below.
                RNR = empresa_AddPersonaFondo(oPersona, CCMD, CSQL, true);
                if (int.Parse(RNR.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
                {
                    addUsuarioSistema(oUsuarioSistema, CCMD, CSQL, ref lError, ref sMensaje);
                }

            }
            else if(jParams["NDoc"] != null)
            {
                oPersona = crearPersona(jParams["NDoc"].ToString(), jParams);
                RNR = empresa_AddPersonaFondo(oPersona, CCMD, CSQL, true);
               

            }
            else
            {
                XmlDocument xmlDPersona = new XmlDocument();
                // Looks the person up by mobile and e-mail. The result is expected to contain
                // RESPUESTA/UsuariosSistema with NDoc and UsuarioSistema attributes.
                xmlDPersona = verificarUsuarioByDatosContacto(jParams["Celular"].ToString(), jParams["Email"].ToString());

                // Only a match whose UsuarioSistema attribute is "0" gets a system user. When no
                // match comes back or the attribute has any other value, ERROR 2 is returned and
                // the transaction is rolled back.
                if(xmlDPersona.SelectSingleNode("RESPUESTA/UsuariosSistema") != null && 
                    xmlDPersona.SelectSingleNode("RESPUESTA/UsuariosSistema/@UsuarioSistema").InnerText.Trim() == "0")
                {
                    oPersona = crearPersona(xmlDPersona.SelectSingleNode("RESPUESTA/UsuariosSistema/@NDoc").InnerText, jParams);
                    oUsuarioSistema.TDOC = oPersona.TipoDoc;
                    oUsuarioSistema.NDOC = oPersona.NoDoc;
                    oUsuarioSistema.NOMBREPERFIL = jParams["PERFIL"].ToString();
                    oUsuarioSistema.PERMENU = jParams["PERFIL"].ToString() + "MENU";
                    oUsuarioSistema.PERPROCESOS = jParams["PERFIL"].ToString() + "PROCESOS";

                    addUsuarioSistema(oUsuarioSistema, CCMD, CSQL, ref lError, ref sMensaje);

                    // No person insert ran in this branch, so the result is built from lError: 0
                    // on success, or 1000 with the message otherwise.
                    RNR = new XmlDocument();
                    if (lError == 0)
                    {
                        RNR.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Creado Usuario sistema</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        RNR.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
                    }
                    // Switches the e-mail template and the SMS text to the variant for an existing
                    // person added as a user.
                    pagina = "invitacionPersonaCreada.xsl";
                }
                else
                {
                    RNR = new XmlDocument();
                    RNR.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>Ya se envio invitación a esta persona, por favor revisar mis invitaciones</DESCRIPCION></RESPUESTA>");
                }

                
            }

            // Commit needs a 0 ERROR code and a 0 lError. The connection is closed before sending,
            // so a failing notification cannot roll back the committed rows.
            if (int.Parse(RNR.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0 && lError == 0)
            {
                CCMD.Transaction.Commit();
                CSQL.closeConnection();

                if (oPersona.Email != string.Empty)
                {
                    sHTML = armarHtmlVerificacion(oPersona.KeyMail, oPersona, pagina);
                    // The e-mail body is rendered from the chosen template with KeyMail, and RNR
                    // is replaced with the notification result.
                    RNR = oNotificacion.AddDiarioNotificacion(oPersona.TipoDoc,oPersona.NoDoc,"6901",oPersona.Email,false,"Correo de invitación "+
                        gsIdLorrinix.ToLower().Trim(),"","ESCInvitacion", sHTML, null, null, "", "", "1", "", "0");
                }

                // When both contacts exist, the SMS result overwrites the e-mail one, so the
                // caller only sees the last notification's response.
                if(oPersona.Celular != string.Empty)
                {
                    string link = "";

                    if(ConfigurationManager.AppSettings["URLBase"] != null)
                    {
                        // The link is URLBase + jParams URL + "/" + NoDoc + "/" + KeySMS: "B/",
                        // "registro", "123" and "K" give "B/registro/123/K". Without a URLBase
                        // setting, the invitation text ends with an empty link.
                        link = ConfigurationManager.AppSettings["URLBase"].ToString() + jParams["URL"].ToString() + "/" + oPersona.NoDoc + "/" + oPersona.KeySMS;
                    }

                    string msj;
                    // Invitations from the first two branches ask the person to register with the
                    // link; the existing-person branch only tells them they were added.
                    if(pagina == "VerificacionEmail.xsl")
                    {
                        msj = gsIdLorrinix.ToLower().Trim() + " te invita a registrarte " + link;
                    }
                    else
                    {
                        msj = gsIdLorrinix.ToLower().Trim() + " Te agrego a sus usuarios. ";
                    }
                    
                    RNR = oNotificacion.AddDiarioNotificacion(oPersona.TipoDoc, oPersona.NoDoc, "6901", oPersona.Celular, msj, "ESCInvitacionSMS", null, null, "1","","");
                }
                    
            }
            else
            {
                CCMD.Transaction.Rollback();
                CSQL.closeConnection();
            }

            return RNR;
        }

        #region "Comerciales"

        /// <summary>
        /// Registers a commercial agent, then each of its OficinasXComercial and OficinasXUsuario
        /// rows in order, stopping at the first result that carries an Error key and returning that
        /// result. All steps share oCmdEjecutar and loSQL. When a caller passes them, the work
        /// joins the caller's transaction and the caller does the closing. Without them, a plain
        /// command from crearComando is used and the connection is closed at the end.
        /// </summary>
        public JObject addComercial(Comercial oComercial, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            Trace.we7Trace.GetInstance.escribir(0, "addComercial", "entro");
            JObject jObject = new JObject();
            long lError = 0;
            string sMsj = "";
            bool lcConexion = true; //Por si se crea la transaccion la conexion no cierra

            try
            {
                if (loSQL == null)
                {
                    loSQL = new GSQL(gsConexion);
                    oCmdEjecutar = loSQL.crearComando(ref lError, ref sMsj);
                    lcConexion = false;
                }

                // Each callee clears the shared command's parameters and resets CommandText before
                // use, which is what lets one SqlCommand be reused across these calls.
                jObject = insertUpdateComercial(oComercial, oCmdEjecutar, loSQL);

                // Success is judged only by the absence of an Error key; a nonzero lError in a
                // callee sets Error to the code as text.
                if (jObject["Error"] == null)
                {
                    foreach (OficinasXComercial oOficinaXComercial in oComercial.OficinasXComercial)
                    {
                        jObject = addOficinaXComercial(oOficinaXComercial, oCmdEjecutar, loSQL);
                        if (jObject["Error"] != null) break;
                    }

                    if (jObject["Error"] == null)
                    {
                        foreach (OficinasXUsuario oOficinaXUsuario in oComercial.OficinasXUsuario)
                        {
                            jObject = addOficinasXUsuario(oOficinaXUsuario, oCmdEjecutar, loSQL);
                            if (jObject["Error"] != null) break;
                        }

                        if (jObject["Error"] == null)
                        {
                            jObject["Respuesta"] = "Comercial Creado";
                        }
                    }
                    else
                    {
                        return jObject;
                    }
                }
                else
                {
                    return jObject;
                }
            }
            catch (Exception ex)
            {
                // Exceptions are reported through the Error key rather than rethrown, so callers
                // must inspect the returned object.
                Trace.we7Trace.GetInstance.escribir(0, "addComercial", "error: " + ex.Message);
                jObject["Error"] = ex.Message;
            }

            Trace.we7Trace.GetInstance.escribir(0, "addComercial", "salió");

            if (!lcConexion)
            {
                loSQL.closeConnection();
            }

            return jObject;
        }

        /// <summary>
        /// Runs SP_AddComerciales with the IDKATIOS value, document, office code, state, position
        /// and commission. Respuesta is set whenever the procedure call returns, even with a
        /// nonzero lError, so callers must check Error to detect failure.
        /// </summary>
        public JObject insertUpdateComercial(Comercial oComercial, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            Trace.we7Trace.GetInstance.escribir(0, "insertUpdateComercial", "entro");
            JObject jObject = new JObject(); 
            long lError = 0;
            string sMsj = "";
            bool lcConexion = true; //Por si se crea la transaccion la conexion no cierra

            try
            {
                if (loSQL == null)
                {
                    // Opens its own connection only when none is supplied, and lcConexion false
                    // then marks it for closing below. A command passed without loSQL is replaced
                    // here.
                    loSQL = new GSQL(gsConexion);
                    oCmdEjecutar = loSQL.crearComando(ref lError, ref sMsj);
                    lcConexion = false;
                }

                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_AddComerciales";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oParam.Value = oComercial.TDoc;
                oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oParam.Value = oComercial.NDoc;
                oParam = oCmdEjecutar.Parameters.Add("@CODOFICINA", SqlDbType.Int);
                oParam.Value = oComercial.CodOficina;
                oParam = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.Bit);
                oParam.Value = oComercial.Estado;
                oParam = oCmdEjecutar.Parameters.Add("@CARGO", SqlDbType.Int);
                oParam.Value = oComercial.Cargo;
                oParam = oCmdEjecutar.Parameters.Add("@PCOMISION", SqlDbType.Decimal);
                oParam.Value = oComercial.PComision;

                // The procedure's result set is not used; only lError is read afterwards.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sMsj, false, false);
                if (lError != 0)
                {
                    jObject["Error"] = lError.ToString();
                } 

                jObject["Respuesta"] = "Comercial creado";
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "insertUpdateComercial", "error: " + ex.Message);
                jObject["Error"] = ex.Message;
            }

            Trace.we7Trace.GetInstance.escribir(0, "insertUpdateComercial", "salió");

            if (!lcConexion)
            {
                loSQL.closeConnection();
            }

            return jObject;
        }

        public JObject addOficinaXComercial(OficinasXComercial oOficinaXComercial, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            Trace.we7Trace.GetInstance.escribir(0, "addOficinaXComercial", "entro");
            JObject jObject = new JObject();
            long lError = 0;
            string sMsj = "";
            bool lcConexion = true; //Por si se crea la transaccion la conexion no cierra

            try
            {
                if (loSQL == null)
                {
                    loSQL = new GSQL(gsConexion);
                    oCmdEjecutar = loSQL.crearComando(ref lError, ref sMsj);
                    lcConexion = false;
                }

                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_AddOficinaXComercial";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oParam.Value = oOficinaXComercial.TDoc;
                oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oParam.Value = oOficinaXComercial.NDoc;
                oParam = oCmdEjecutar.Parameters.Add("@OFCOGIDO", SqlDbType.Int);
                oParam.Value = oOficinaXComercial.OfCodigo;
                oParam = oCmdEjecutar.Parameters.Add("@PRINCIPAL", SqlDbType.Bit);
                oParam.Value = oOficinaXComercial.Principal;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sMsj, false, false);
                if (lError != 0)
                {
                    jObject["Error"] = lError.ToString();
                }

                jObject["Respuesta"] = "OficinaXComercial creado";
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "addOficinaXComercial", "error: " + ex.Message);
                jObject["Error"] = ex.Message;
            }

            Trace.we7Trace.GetInstance.escribir(0, "addOficinaXComercial", "salió");

            if (!lcConexion)
            {
                loSQL.closeConnection();
            }

            return jObject;
        }

        /// <summary>
        /// Same flow as addOficinaXComercial, but calls SP_AddOficinaXUsuario with an
        /// OficinasXUsuario row.
        /// </summary>
        public JObject addOficinasXUsuario(OficinasXUsuario oOficinaXUsuario, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            Trace.we7Trace.GetInstance.escribir(0, "addOficinasXUsuario", "entro");
            JObject jObject = new JObject();
            long lError = 0;
            string sMsj = "";
            bool lcConexion = true; //Por si se crea la transaccion la conexion no cierra

            try
            {
                if (loSQL == null)
                {
                    loSQL = new GSQL(gsConexion);
                    oCmdEjecutar = loSQL.crearComando(ref lError, ref sMsj);
                    lcConexion = false;
                }

                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_AddOficinaXUsuario";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oParam.Value = oOficinaXUsuario.TDoc;
                oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oParam.Value = oOficinaXUsuario.NDoc;
                oParam = oCmdEjecutar.Parameters.Add("@OFCOGIDO", SqlDbType.Int);
                oParam.Value = oOficinaXUsuario.OfCodigo;
                oParam = oCmdEjecutar.Parameters.Add("@PRINCIPAL", SqlDbType.Bit);
                oParam.Value = oOficinaXUsuario.Principal;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sMsj, false, false);
                if (lError != 0)
                {
                    jObject["Error"] = lError.ToString();
                }

                jObject["Respuesta"] = "addOficinasXUsuario creado";
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "addOficinasXUsuario", "error: " + ex.Message);
                jObject["Error"] = ex.Message;
            }

            Trace.we7Trace.GetInstance.escribir(0, "addOficinasXUsuario", "salió");

            if (!lcConexion)
            {
                loSQL.closeConnection();
            }

            return jObject;
        }

        #endregion

        /// <summary>
        /// Builds a natural person from jParams with TipoDoc fixed to "8" and the given document
        /// number, upper-casing Nombre into both Nombre1 and NOMBRECORTO. Nombre, Celular and Email
        /// must be present, and Usuario too when a contact is added, or ToString throws on the
        /// missing token. Apellido is optional.
        /// </summary>
        public Models.Persona crearPersona(string ndoc, JObject jParams)
        {
            Models.Persona Persona = new PNatural();
            Persona.TipoDoc = "8";
            Persona.NoDoc = ndoc;
            Persona.Nombre1 = jParams["Nombre"].ToString().ToUpper();

            if (jParams["Apellido"] != null && jParams["Apellido"].ToString() != null)
                Persona.Apellido1 = jParams["Apellido"].ToString().ToUpper();

            Persona.NOMBRECORTO = jParams["Nombre"].ToString().ToUpper();
            Persona.Celular = jParams["Celular"].ToString();
            Persona.Email = jParams["Email"].ToString();

            //Se asigna una identificacion
            Persona.KeyMail = generarKeyContacto(Persona, "CORREO", null);
            // Mobile and e-mail share one key, so the SMS link and the e-mail verification carry
            // the same value.
            Persona.KeySMS = Persona.KeyMail;

            PContacto oContacto;
            // Unlike cargarPContactosPersona, these contacts leave Verificacion unset and take
            // Usuario from jParams instead of TipoDoc-NoDoc.
            if (Persona.Celular.Trim() != string.Empty)
            {
                oContacto = new PContacto();
                oContacto.IdLorrinix = Persona.IdKatios;
                oContacto.TDoc = Persona.TipoDoc;
                oContacto.NDoc = Persona.NoDoc;
                oContacto.Tipo = "MOVIL";
                oContacto.Nombre = "NUMERO PERSONAL";
                oContacto.Pais = "CO";
                oContacto.Valor1 = Persona.Celular;
                oContacto.Principal = "1";
                oContacto.Usuario = jParams["Usuario"].ToString();
                oContacto.IdKey = Persona.KeySMS;
                Persona.PContactoList.Add(oContacto);
            }

            if (Persona.Email.Trim() != string.Empty)
            {
                oContacto = new PContacto();
                oContacto.IdLorrinix = Persona.IdKatios;
                oContacto.TDoc = Persona.TipoDoc;
                oContacto.NDoc = Persona.NoDoc;
                oContacto.Tipo = "CORREO";
                oContacto.Nombre = "CORREO PRINCIPAL";
                oContacto.Pais = "CO";
                oContacto.Valor1 = Persona.Email;
                oContacto.Principal = "1";
                oContacto.Usuario = jParams["Usuario"].ToString();
                oContacto.IdKey = Persona.KeyMail;
                Persona.PContactoList.Add(oContacto);
            }

            return Persona;
        }

        /// <summary>
        /// Returns false when validarCamposPersonas reports any message for the values given. Only
        /// non-empty values are added, so an empty celular checks just EMAIL, and with both empty
        /// the list passed is empty. Whitespace counts as non-empty here, unlike the Trim checks in
        /// the contact builders.
        /// </summary>
        public bool validarEmailyCelular(string celular, string email)
        {
            bool estado = true;
            string Mensaje = "";
            List<Personas.Models.Registro.CMPVRFPersona> oCamposVerificar = new List<Personas.Models.Registro.CMPVRFPersona>();
            Personas.Models.Registro.CMPVRFPersona oCMPVRFPersona = new Personas.Models.Registro.CMPVRFPersona();

            if(celular != "")
            {
                oCMPVRFPersona.Columna = "Celular";
                oCMPVRFPersona.Valor = celular;
                oCamposVerificar.Add(oCMPVRFPersona);
            }

            if(email != "")
            {
                oCMPVRFPersona = new Personas.Models.Registro.CMPVRFPersona();
                oCMPVRFPersona.Columna = "EMAIL";
                oCMPVRFPersona.Valor = email;
                oCamposVerificar.Add(oCMPVRFPersona);
            }

            // The outcome is read only from Mensaje; callers treat a false result as the mobile or
            // e-mail belonging to another person.
            validarCamposPersonas(oCamposVerificar, "IdLorrinix", ref Mensaje);

            if(Mensaje != "")
            {
                estado = false;
            }

            return estado;
        }

        /// <summary>
        /// Deletes each account in pCuentas through SP_DELCuentas, and each item needs TDoc, NDoc
        /// and PCIdCuenta. Without a command, it opens its own transaction and commits only after
        /// every item succeeds; without a GSQL, it creates one and closes it. The first nonzero
        /// lError throws and rolls back an owned transaction. The method then returns an Error
        /// property with the failing frame's line and method.
        /// </summary>
        public JObject delPCuenta(JArray pCuentas, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            Trace.we7Trace.GetInstance.escribir(0, "delPCuenta: RN", "Entra");
            JObject oRespuesta = new JObject();
            string sMensaje = "";
            long lError = 0;
            // True only when this method opened the transaction, so it alone commits or rolls
            // back.
            bool commit = false;
            // True when this method created loSQL and therefore must close it.
            bool ConexionCerrada = false;

            try
            {
                if (loSQL == null)
                {
                    loSQL = new GSQL(gsConexion);
                    ConexionCerrada = true;
                }
                

                // A supplied command is used as is, so the deletions join the caller's transaction
                // and the caller decides whether to commit or roll back.
                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sMensaje);
                    commit = true;
                }
                

                foreach(JToken oCuenta in pCuentas)
                {
                    SqlParameter Parametro = new SqlParameter();
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "SP_DELCuentas";

                    Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                    Parametro.Value = gsIdLorrinix;
                    Parametro = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                    Parametro.Value = oCuenta["TDoc"].ToString().Trim();
                    Parametro = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                    Parametro.Value = oCuenta["NDoc"].ToString().Trim();
                    Parametro = oCmdEjecutar.Parameters.Add("@PCIdCuenta", SqlDbType.VarChar);
                    Parametro.Value = oCuenta["PCIdCuenta"].ToString().Trim();

                    loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sMensaje);

                    // Throwing at the first failing account lets the catch roll back the deletions
                    // already done in an owned transaction.
                    if (lError != 0) throw new Exception(sMensaje);
                }
            }
            catch(Exception ex)
            {
                var st = new System.Diagnostics.StackTrace(ex, true);
                // Frame 0 is the method where the exception was thrown; its line number is 0 when
                // no debug symbols are available.
                var fr = st.GetFrame(0);
                Trace.we7Trace.GetInstance.escribir(1, "delPCuenta. ", "Linea: " + fr.GetFileLineNumber() + " Funcion: " + fr.GetMethod() + ex.Message);
                oRespuesta.Add(new JProperty("Error", "Linea: " + fr.GetFileLineNumber() + "Funcion: " + fr.GetMethod() + ". " + ex.Message));
                // The flags are reset after rollback and close so the blocks below neither commit
                // nor close a second time.
                if (commit)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    commit = false;
                }

                if (ConexionCerrada)
                {
                    loSQL.closeConnection();
                    ConexionCerrada = false;
                }
            }

            // Exito is only added when this method owned the transaction; with a caller's command,
            // a success returns an empty object.
            if (commit)
            {
                oCmdEjecutar.Transaction.Commit();
                oRespuesta.Add(new JProperty("Exito", "Cuenta borrada correctamente."));
            }

            if (ConexionCerrada)
            {
                loSQL.closeConnection();
            }

            Trace.we7Trace.GetInstance.escribir(0, "delPCuenta: RN", "Sale");
            return oRespuesta;
        }

        #endregion
    }
}
