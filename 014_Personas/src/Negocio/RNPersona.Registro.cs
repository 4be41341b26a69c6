/*
 * Registers and updates people and their system access, and builds the verification and
 * notification texts that go with that. registrarPersonaTCI runs addUsuarioGRL, addComercial and
 * addCatalogoXComercial on one SqlCommand and transaction, and stops at the first step that leaves
 * lError non-zero. The caller owns the commit, rollback and connection close. When the work is
 * committed and the tenant check passes, it sends a verification code to each contact.
 * actualizarPersonaRegistro and generarValidacionContactoPersona rewrite contact values and reset
 * their verification flag; generarKeyContacto and generarAleatorioSeguro produce the codes.
 * Results travel as RESPUESTA/ERROR/DESCRIPCION XML or as lError/sError ref pairs.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Xml;
using WE7EncCLV;
using WE8Persistencia;
using Trace;
using Personas.Models;
using WE8Generales;
using RestSharp;
using Newtonsoft.Json;
using Personas.Models.TCI;
using ServGenerales;
using DateTimeExtensions;
using Documentos.Controllers;
using Documentos.Models;
using System.Web;
using Encripcion = WE8Generales.Encripcion;

namespace Personas.Negocio
{
    public partial class RNPersona
    {
        #region Persona
        /// <summary>
        /// Creates or updates the system user row through SP_AUUsuarioSistema, inside the caller's
        /// transaction. Errors come back only through lError and sError as set by the GSQL call;
        /// nothing is committed here.
        /// </summary>
        public void addUsuarioSistema(UsuarioSistema oUser, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter loPar = new SqlParameter();
            EncClv oEncClave = new EncClv();
            XmlDocument xRta = new XmlDocument();
            String sPerfil = "";
            
            try
            {
                we7Trace.GetInstance.escribir(0, "addUsuarioSistema", "entro: " + oUser.NDOC);

                // The command object is shared by every step of the caller's transaction, so
                // parameters left from the previous step must be removed before adding these.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;

                oCmdEjecutar.CommandText = "SP_AUUsuarioSistema";

                loPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loPar.Value = gsIdLorrinix;  //idkatios 
                loPar = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loPar.Value = oUser.TDOC;
                loPar = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loPar.Value = oUser.NDOC;
                loPar = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.Int);
                loPar.Value = oUser.Estado;
                loPar = oCmdEjecutar.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar);
                loPar.Value = oUser.NOMBREPERFIL;
                loPar = oCmdEjecutar.Parameters.Add("@PERMENU", SqlDbType.VarChar);
                // Each permission column that is null on the user falls back to the profile name.
                // With NOMBREPERFIL "CLIENTE" and no PERMENU set, @PERMENU is sent as "CLIENTE".
                loPar.Value = (oUser.PERMENU != null ? oUser.PERMENU : oUser.NOMBREPERFIL);
                loPar = oCmdEjecutar.Parameters.Add("@PERPROCESOS", SqlDbType.VarChar);
                loPar.Value = (oUser.PERPROCESOS != null ? oUser.PERPROCESOS : oUser.NOMBREPERFIL);
                loPar = oCmdEjecutar.Parameters.Add("@PERDOCUMENTOS", SqlDbType.VarChar);
                loPar.Value = (oUser.PERDOCUMENTOS != null ? oUser.PERDOCUMENTOS : oUser.NOMBREPERFIL);
                loPar = oCmdEjecutar.Parameters.Add("@PEREXPORTAR", SqlDbType.VarChar);
                loPar.Value = (oUser.PERPROCESOSEXP != null ? oUser.PERPROCESOSEXP : oUser.NOMBREPERFIL);
                loPar = oCmdEjecutar.Parameters.Add("@PERCAPTURAS", SqlDbType.VarChar);
                loPar.Value = (oUser.PERCAPTURAS != null ? oUser.PERCAPTURAS : oUser.NOMBREPERFIL);
                loPar = oCmdEjecutar.Parameters.Add("@PERACTIVIDADES", SqlDbType.VarChar);
                loPar.Value = (oUser.PERACTIVIDADES != null ? oUser.PERACTIVIDADES : oUser.NOMBREPERFIL);

                // These three values, and @Cargo below, are passed as they are whether or not they
                // are null.
                loPar = oCmdEjecutar.Parameters.Add("@EMPRESAA", SqlDbType.VarChar);
                loPar.Value = (oUser.EMPRESAA != null ? oUser.EMPRESAA : oUser.EMPRESAA);
                loPar = oCmdEjecutar.Parameters.Add("@NIVEL1", SqlDbType.VarChar);
                loPar.Value = (oUser.NIVEL1 != null ? oUser.NIVEL1 : oUser.NIVEL1);

                loPar = oCmdEjecutar.Parameters.Add("@OFICINA", SqlDbType.Int);
                loPar.Value = oUser.OFICINA;
                loPar = oCmdEjecutar.Parameters.Add("@Cargo", SqlDbType.VarChar);
                loPar.Value = (oUser.Cargo != null ? oUser.Cargo : oUser.Cargo);


                // The returned XML is used only for tracing; the procedure's outcome reaches the
                // caller through lError and sError.
                xRta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                we7Trace.GetInstance.escribir(0, "addUsuarioSistema", "salio xRta: " + xRta.OuterXml);
                we7Trace.GetInstance.escribir(0, "addUsuarioSistema", "salio sError: " + sError);
            }
            catch (Exception ex)
            {
                // An exception is only traced: lError and sError keep whatever they held, so the
                // caller's error checks do not see it.
                we7Trace.GetInstance.escribir(0, "addUsuarioSistema", "catch" + ex.Message);
            }
        }

        /// <summary>
        /// inserta un registro en Comercial
        /// </summary>
        public void addComercial(Comercial oComercial, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter loPar = new SqlParameter();
            EncClv oEncClave = new EncClv();
            XmlDocument xRta = new XmlDocument();
            string sSQL = "";
            try
            {
                // Clears parameters left on the shared transaction command by the previous step,
                // then calls SP_AUComercial in the caller's transaction.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;

                oCmdEjecutar.CommandText = "SP_AUComercial";

                loPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loPar.Value = gsIdLorrinix;  //idkatios 
                loPar = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loPar.Value = oComercial.TDoc;
                loPar = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loPar.Value = oComercial.NDoc;
                loPar = oCmdEjecutar.Parameters.Add("@CODOFICINA", SqlDbType.Int);
                loPar.Value = oComercial.CodOficina;
                // Estado is sent as a bit here, unlike the integer Estado that addUsuarioSistema
                // sends.
                loPar = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.Bit);
                loPar.Value = oComercial.Estado;
                loPar = oCmdEjecutar.Parameters.Add("@CARGO", SqlDbType.Int);
                loPar.Value = oComercial.Cargo;
                loPar = oCmdEjecutar.Parameters.Add("@PCOMISION", SqlDbType.Decimal);
                loPar.Value = oComercial.PComision;

                // Outcome is reported only through lError and sError; an exception thrown here or
                // above falls into the empty catch and leaves both unchanged.
                xRta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError,false,false);
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Wrapper that can run on its own or join a caller's transaction, and turns the ref error
        /// pair into a RESPUESTA XML document.
        /// </summary>
        public XmlDocument addUsuarioGRL(Persona oPersona, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            XmlDocument xTrama = new XmlDocument();
            long lError = 0;
            string sError = "";

            bool bCommit = false;
            bool bCreateConex = false;
            we7Trace.GetInstance.escribir(0, "addUsuarioGRL", "entro");

            // A GSQL is created only when none is passed, and bCreateConex records that this
            // method must close it.
            if (oSQL == null)
            {
                oSQL = new GSQL(gsConexion);
                bCreateConex = true;
            }

            // A transaction is started only when no command is passed; bCommit limits commit and
            // rollback to that case, so a caller's transaction is left for the caller to finish.
            if (oCmdEjecutar == null)
            {
                oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                bCommit = true;
            }

            // Calls the ref-based overload below; lError stays 0 on success.
            addUsuarioGRL(oPersona, oCmdEjecutar, oSQL, ref lError, ref sError);
            if (lError == 0)
            {
                if (bCommit)
                    oCmdEjecutar.Transaction.Commit();
                xTrama.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");

            }
            else
            {
                if (bCommit)
                    oCmdEjecutar.Transaction.Rollback();
                // The error code and the description are copied into the XML as given, with no
                // escaping.
                xTrama.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }
            // Closes only the connection this method opened. A connection passed in by the caller
            // stays open even when this method started the transaction on it.
            if (bCreateConex)
                oSQL.closeConnection();
            we7Trace.GetInstance.escribir(0, "addUsuarioGRL", "salio" + xTrama.OuterXml);
            return xTrama;
        }

        /// <summary>
        /// Adds the person through empresa_AddPersonaFondo and, if that succeeds, creates its
        /// system user, all on the given command and transaction.
        /// </summary>
        public void addUsuarioGRL(Persona oPersona, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)

        {
            XmlDocument xRta = new XmlDocument();
            UsuarioSistema oUser = new UsuarioSistema();

            try
            {
                we7Trace.GetInstance.escribir(0, "addUsuarioGRL", "entro" + xRta.OuterXml);
                // The true argument is passed through to empresa_AddPersonaFondo unchanged. Its
                // RESPUESTA XML decides whether the user is created.
                xRta = empresa_AddPersonaFondo(oPersona, oCmdEjecutar, loSQL, true);

                // A missing ERROR node throws here and ends in the catch below.
                if (xRta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    oUser.TDOC = oPersona.TipoDoc;
                    oUser.NDOC = oPersona.NoDoc;
                    oUser.Estado = 1;
                    // Only TDOC, NDOC, Estado and the profile are set, so every permission column
                    // falls back to "CLIENTE" in addUsuarioSistema.
                    oUser.NOMBREPERFIL = "CLIENTE";
                    addUsuarioSistema(oUser, oCmdEjecutar, loSQL, ref lError, ref sError);
                }
                else
                {
                    // Copies the code and description from the XML into the ref pair, so the
                    // caller sees the failure as lError. A non-numeric code throws and is caught
                    // below.
                    lError = Int64.Parse(xRta.SelectSingleNode("RESPUESTA/ERROR").InnerText);
                    sError = xRta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
                    we7Trace.GetInstance.escribir(0, "addUsuarioGRL", "error " + sError);
                }
            }
            catch (Exception ex)
            {
                // Only sError changes on an exception; lError keeps its earlier value, which can
                // still be 0.
                sError = sError + "-" + ex.Message;
                we7Trace.GetInstance.escribir(0, "addUsuarioGRL", "cath" + sError);
            }
        }

        /// <summary>
        /// Registers a person in one transaction: person and user, commercial row, then catalogs.
        /// Each step runs only while lError is still 0. After the commit, verification codes may be
        /// sent.
        /// </summary>
        public XmlDocument registrarPersonaTCI(Persona oPersona, List<Catalogos> olCatalagos, String sUrl)
        {
            we7Trace.GetInstance.escribir(1, "registrarPersonaTCI", "entro");
            XmlDocument xmlRetorno = new XmlDocument();
            XmlDocument xmlCorreo = new XmlDocument();
            long lError = 0;
            string sError = "";
            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                // A "CORREO" key is a four-digit code, and the same code is reused for SMS. For
                // example, "0427" becomes both KeyMail and KeySMS.
                oPersona.KeyMail = generarKeyContacto(oPersona, "CORREO");
                oPersona.KeySMS = oPersona.KeyMail;

                // A non-zero lError from crearTransaccion skips every step and leads to the
                // rollback branch.
                if (lError == 0)
                    addUsuarioGRL(oPersona, oCmdEjecutar, oSQL, ref lError, ref sError);

                if (lError == 0)
                {
                    // The commercial row is created with zero and false defaults for the person's
                    // document.
                    Comercial oComercial = new Comercial(oPersona.TipoDoc, oPersona.NoDoc, 0, false, 0, 0, null,null);
                    addComercial(oComercial, oCmdEjecutar, oSQL, ref lError, ref sError);
                }

                if (lError == 0)
                {
                    addCatalogoXComercial(olCatalagos, oCmdEjecutar, oSQL, ref lError, ref sError);
                    
                }

                if (lError == 0)
                {
                    // Commits and closes before any message is sent, so a later send failure does
                    // not undo the registration.
                    oCmdEjecutar.Transaction.Commit();
                    oSQL.closeConnection();
                    xmlRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");

                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oSQL.closeConnection();
                    xmlRetorno.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    we7Trace.GetInstance.escribir(0, "registrarPersonaTCI", "rollback: " + sError);
                }
            }
            catch (Exception ex)
            {
                oCmdEjecutar.Transaction.Rollback();
                if (oSQL != null)
                    oSQL.closeConnection();
                // Setting lError stops the notification block below. The XML reports code 9999,
                // and the description starts with "10003" followed by the exception message, e.g.
                // "10003Timeout expired".
                lError=10003;
                xmlRetorno.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + lError + ex.Message + "</DESCRIPCION></RESPUESTA>");
                we7Trace.GetInstance.escribir(0, "registrarPersonaTCI", "catch: " + ex.Message);
            }

            // Verification messages go out only when the registration committed and the trimmed,
            // upper-cased gsIdLorrinix equals the single literal compared here.
            if (lError == 0 && gsIdLorrinix.ToUpper().Trim() == "NIETO")
            {
                we7Trace.GetInstance.escribir(0, "registrarPersonaTCI", "entro enviar correo nieto");

                //Envio de confirmación por cada uno de los correos y celulares
                we7Trace.GetInstance.escribir(3, "registrarPersonaTCI", "oPersona.PContactoList.Count: " + oPersona.PContactoList.Count);
                // Contacts whose Tipo is neither "CORREO" nor "MOVIL" are skipped.
                foreach (PContacto oItemPContacto in oPersona.PContactoList)
                {
                    if (oItemPContacto.Tipo == "CORREO")
                    {
                        oItemPContacto.IdKey = oPersona.KeyMail;
                        xmlCorreo = reenviarCorreoVerificacion(oItemPContacto, oPersona.Nombre1);
                        // A null reply, or a reply whose ERROR is not "0", replaces the whole
                        // response with code 10002 and stops the loop. A reply without an ERROR
                        // node counts as sent.
                        if (xmlCorreo == null || (xmlCorreo.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlCorreo.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0"))
                        {
                            xmlRetorno = new XmlDocument();
                            xmlRetorno.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>No se pudo enviar correo de verificación.</DESCRIPCION></RESPUESTA>");
                            we7Trace.GetInstance.escribir(0, "registrarPersonaTCI", "No se pudo enviar correo de verificación");
                            break;
                        }
                    }
                    else if (oItemPContacto.Tipo == "MOVIL")
                    {
                        oItemPContacto.IdKey = oPersona.KeySMS;
                        xmlCorreo = reenviarSMSVerificacion(oItemPContacto);
                        // Same rule for SMS: the first failure ends the loop, and contacts after
                        // it get no message.
                        if (xmlCorreo == null || (xmlCorreo.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlCorreo.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0"))
                        {
                            xmlRetorno = new XmlDocument();
                            xmlRetorno.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>No se pudo enviar SMS de verificación.</DESCRIPCION></RESPUESTA>");
                            break;
                        }
                    }
                }
            }
            we7Trace.GetInstance.escribir(1, "registrarPersonaTCI", "Salio OK");
            return xmlRetorno;
        }

        /// <summary>
        /// Updates registration data in one transaction. The *Trx helpers throw on any database
        /// error, so one failing update rolls back all the updates made in this call.
        /// </summary>
        public XmlDocument actualizarPersonaRegistro(Persona oPersona, String sAccion)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            string sFecha = DateTime.Now.ToString("yyyy/MM/dd");
            EncClv oEncClave = new EncClv();

            XmlDocument xmlRetorno = new XmlDocument();

            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            we7Trace.GetInstance.escribir(1, "actualizarPersonaRegistro", "Entró");
            try
            {
                // A null command means the transaction could not be created; the exception is
                // turned into a 10004 response below.
                if (oCmdEjecutar == null)
                {
                    oSQL.closeConnection();
                    throw new Exception("Error a conecatarse a la base de datos");
                }
                // "1" updates the person row and both contact types, "2" only the email and mobile
                // contacts, and "3" only the mobile contact.
                switch (sAccion)
                {
                    case "1":
                        actualizarPersonaRegistroTrx(oPersona, oSQL, oCmdEjecutar);
                        actualizarPContactoRegistroTrx(oPersona, "CORREO", oSQL, oCmdEjecutar);
                        actualizarPContactoRegistroTrx(oPersona, "MOVIL", oSQL, oCmdEjecutar);

                        break;
                    case "2":
                        actualizarPContactoRegistroTrx(oPersona, "CORREO", oSQL, oCmdEjecutar);
                        actualizarPContactoRegistroTrx(oPersona, "MOVIL", oSQL, oCmdEjecutar);
                        break;
                    case "3":
                        actualizarPContactoRegistroTrx(oPersona, "MOVIL", oSQL, oCmdEjecutar);
                        break;
                    // Any other action, including null, throws and returns a 10004 response with
                    // this message.
                    default:
                        throw new Exception("Acción de Registro desconocida");
                }



                oCmdEjecutar.Transaction.Commit();
                oSQL.closeConnection();
                we7Trace.GetInstance.escribir(1, "actualizarPersonaRegistro", "Salió");

                xmlRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                return xmlRetorno;
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "actualizarPersonaRegistro", "Error: " + ex.Message); 
                // Rollback is skipped when no command was created, but the connection is closed in
                // either case.
                if (oCmdEjecutar != null)
                    oCmdEjecutar.Transaction.Rollback();
                oSQL.closeConnection();

                xmlRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return xmlRetorno;
            }

        }

        /// <summary>
        /// Updates the PERSONAS row with email, mobile, a new encrypted password and its date, and
        /// sets Estado to '1'. It throws when GSQL reports an error, so the caller's transaction
        /// can roll back.
        /// </summary>
        public void actualizarPersonaRegistroTrx(Persona oPersona, GSQL oSQL, SqlCommand oCmdEjecutar)
        {
            string sSQL;
            long lError = 0;
            string sError = "";
            EncClv oEncClave = new EncClv();
            string sClave;
            we7Trace.GetInstance.escribir(1, "actualizarPersonaRegistroTrx", "Entró");

            // With no password given, the last four characters of TipoDoc+NoDoc are encrypted as
            // the password. TipoDoc "1" with NoDoc "12345678" gives "112345678" and uses "5678". A
            // combined value shorter than four characters makes Substring throw.
            if (oPersona.Clave == null || oPersona.Clave == "")
            {
                sClave = oEncClave.EncripcionClave((oPersona.TipoDoc + oPersona.NoDoc).Trim().Substring((oPersona.TipoDoc + oPersona.NoDoc).Trim().Length - 4));
            }
            else
            {
                sClave = oEncClave.EncripcionClave(oPersona.Clave);
            }

            sSQL = "UPDATE PERSONAS SET ";
            sSQL += "Email=@Email,";
            sSQL += "Celular=@Celular,";
            sSQL += "PERCLVENC=@PERCLVENC,";
            // The password date is written as literal text in MM/dd/yyyy with the invariant
            // culture, so it does not depend on the server culture.
            sSQL += "PERCLVFECHA='" + DateTime.Now.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "',";
            sSQL += "Estado='1'";
            sSQL += "WHERE IdKatios=@IdKatios AND TDoc=@TDoc AND NDoc=@NDoc";
            oCmdEjecutar.Parameters.Clear();
            // Null values are sent as empty strings and never as DBNull.
            oCmdEjecutar.Parameters.AddWithValue("@Email", oPersona.Email ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@Celular", oPersona.Celular ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@PERCLVENC", sClave ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@IdKatios", gsIdLorrinix ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@TDoc", oPersona.TipoDoc ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@NDoc", oPersona.NoDoc ?? "");
            oCmdEjecutar.CommandText = sSQL;
            oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            we7Trace.GetInstance.escribir(1, "actualizarPersonaRegistroTrx", "Salió:OK");
            if (lError != 0)
            {
                we7Trace.GetInstance.escribir(1, "actualizarPersonaRegistroTrx", "Error: " + sError);
                throw new Exception("Error al actualizar persona");
            }
        }

        /// <summary>
        /// Writes a new value and key into every PContacto row of the given type for the person and
        /// resets Verificacion to '0'. Any type other than "CORREO" or "MOVIL" is refused.
        /// </summary>
        public void actualizarPContactoRegistroTrx(Persona oPersona, String sTipo, GSQL oSQL, SqlCommand oCmdEjecutar)
        {
            string sSQL;
            long lError = 0;
            string sError = "";
            string sValor;
            string sKey = "";
            EncClv oEncClave = new EncClv();
            we7Trace.GetInstance.escribir(1, "actualizarPContactoRegistroTrx", "Entró");

            // "CORREO" takes Email and KeyMail, "MOVIL" takes Celular and KeySMS. Both keys are
            // set in registrarPersonaTCI.
            switch (sTipo)
            {
                case "CORREO":
                    sValor = oPersona.Email;
                    sKey = oPersona.KeyMail;
                    break;
                case "MOVIL":
                    sValor = oPersona.Celular;
                    sKey = oPersona.KeySMS;
                    break;
                default:
                    throw new Exception("Tipo de PContacto inválido");
            }

            sSQL = "UPDATE PContacto SET ";
            sSQL += "Valor=@Valor,";
            sSQL += "IdKey=@IdKey,";
            sSQL += "Verificacion='0'";
            // The filter has no IdContacto, so all of the person's contacts of this Tipo get the
            // same value and key.
            sSQL += "WHERE IdKatios=@IdKatios AND TDoc=@TDoc AND NDoc=@NDoc AND Tipo=@Tipo";

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.Parameters.AddWithValue("@Valor", sValor ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@IdKey", sKey ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@IdKatios", gsIdLorrinix ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@TDoc", oPersona.TipoDoc ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@NDoc", oPersona.NoDoc ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@Tipo", sTipo);
            oCmdEjecutar.CommandText = sSQL;
            oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            we7Trace.GetInstance.escribir(1, "actualizarPContactoRegistroTrx", "Salió:OK");

            // Throws rather than returning the error, so actualizarPersonaRegistro rolls back the
            // whole registration update.
            if (lError != 0)
            {
                we7Trace.GetInstance.escribir(1, "actualizarPContactoRegistroTrx", "Error: " + sError);
                throw new Exception("Error al actualizar PContacto-" + sTipo);
            }
        }

        /// <summary>
        /// Updates one contact in its own transaction. A key is created if none exists,
        /// verification is reset, and the value is copied to the matching PERSONAS column. Returns
        /// the updated contact, or null after a rollback.
        /// </summary>
        public PContacto generarValidacionContactoPersona(PContacto oPContacto)
        {
            GSQL oSQL = new GSQL(gsConexion);
            string sSQL;
            long lError = 0;
            string sError = "";
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            we7Trace.GetInstance.escribir(1, "generarValidacionContactoPersona", "Entró");
            // An existing key is kept. Otherwise generarKeyContacto builds one from the contact
            // alone, which gives a four-digit code for "CORREO" and "MOVIL".
            if (oPContacto.IdKey == null || oPContacto.IdKey == "")
            {
                oPContacto.IdKey = generarKeyContacto(null, oPContacto.Tipo , oPContacto);
            }

            // Setting the flag to "0" means the contact must be verified again after its value
            // changes.
            oPContacto.Verificacion = "0";

            sSQL = "UPDATE PContacto SET ";
            sSQL += "Valor=@Valor,";
            sSQL += "IdKey=@IdKey,";
            sSQL += "FechaAct='" + DateTime.Now.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) + "',";
            sSQL += "Verificacion=@Verificacion ";
            // This filter includes IdContacto, so only the one contact row is changed.
            sSQL += "WHERE IdKatios=@IdKatios AND TDoc=@TDoc AND NDoc=@NDoc AND IdContacto=@IdContacto AND Tipo=@Tipo";
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar, 200).Value = oPContacto.Valor1 ?? "";
            oCmdEjecutar.Parameters.Add("@IdKey", SqlDbType.VarChar, 200).Value = oPContacto.IdKey ?? "";
            oCmdEjecutar.Parameters.Add("@Verificacion", SqlDbType.VarChar, 200).Value = oPContacto.Verificacion;
            oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar, 200).Value = gsIdLorrinix ?? "";
            oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar, 200).Value = oPContacto.TDoc ?? "";
            oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar, 200).Value = oPContacto.NDoc ?? "";
            oCmdEjecutar.Parameters.Add("@IdContacto", SqlDbType.Int).Value = oPContacto.IdContacto;
            oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.VarChar, 200).Value = oPContacto.Tipo ?? "";
            oCmdEjecutar.CommandText = sSQL;
            oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

            // The parameters added above are reused; @Valor carries the new email or mobile number
            // into PERSONAS.
            if (oPContacto.Tipo == "CORREO")
            {
                sSQL = "UPDATE Personas SET Email=@Valor WHERE IdKatios=@IdKatios AND TDoc=@TDoc AND NDoc=@NDoc";
            }
            else if (oPContacto.Tipo == "MOVIL")
            {
                sSQL = "UPDATE Personas SET Celular=@Valor WHERE IdKatios=@IdKatios AND TDoc=@TDoc AND NDoc=@NDoc";
            }
            // For a Tipo other than "CORREO" or "MOVIL", sSQL still holds the PContacto update,
            // and that statement runs again.
            oCmdEjecutar.CommandText = sSQL;
            oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

            // Commit or rollback is decided only by the lError left after the second statement.
            if (lError == 0)
            {
                oCmdEjecutar.Transaction.Commit();
                oSQL.closeConnection();
                return oPContacto;
            }
            else
            {
                oCmdEjecutar.Transaction.Rollback();
                oSQL.closeConnection();
                return null;

            }
        }

        /// <summary>
        /// Builds a contact key. "MOVIL" and "CORREO" get a random four-digit code. Any other type
        /// gets an encrypted string made from the person's data. When oPersona is null, the person
        /// is built from oPContacto, so one of the two must be given.
        /// </summary>
        public String generarKeyContacto(Persona oPersona, String sTipo, PContacto oPContacto = null)
        {
            String sKey;
            // iTope is drawn from 1..12 and used only in the encrypted key, both in the plain text
            // and in the key passed to Encrypt.
            int iTope = generarAleatorioSeguro(1, 13);
            Encripcion oEncripcion = new Encripcion();

            if (oPersona == null)
            {
                // Fills a PNatural with the contact's document, email (Valor1) and name, which the
                // encrypted branch needs.
                oPersona = new PNatural();
                oPersona.TipoDoc = oPContacto.TDoc;
                oPersona.NoDoc = oPContacto.NDoc;
                oPersona.Email = oPContacto.Valor1;
                oPersona.RazonSocial = oPContacto.Nombre;
            }

            if (sTipo == "MOVIL" || sTipo == "CORREO")
            {
                // generarAleatorioSeguro(0, 9999) returns 0..9998, padded to four digits. For
                // example, 42 becomes "0042".
                sKey = generarAleatorioSeguro(0, 9999).ToString("0000");
            }
            else
            {
                // The Email must not be null, because the part before "@" is concatenated into the
                // plain text. "/", "=" and "{" become "1" and "+" becomes "m" in the output.
                sKey = oEncripcion.Encrypt(String.Concat(iTope, oPersona.TipoDoc, oPersona.NoDoc, oPersona.RazonSocial, oPersona.Email.Split('@')[0]), "CLAVE_PLACEHOLDER" + iTope)
                                      .Replace("/", "1")
                                      .Replace("=", "1")
                                      .Replace("{", "1")
                                      .Replace("+", "m");
                // Keys longer than 50 characters are cut to their first 49 characters.
                if (sKey.Length > 50)
                    sKey = sKey.Substring(0, 49);
            }
            return sKey;

        }

        /// <summary>
        /// Draws four bytes from the system cryptographic generator and maps them into
        /// iMinimo..iMaximo-1. iMaximo must be greater than iMinimo, or the modulo divides by zero.
        /// </summary>
        private static int generarAleatorioSeguro(int iMinimo, int iMaximo)
        {
            byte[] aBytes = new byte[4];
            using (RandomNumberGenerator oRng = RandomNumberGenerator.Create())
            {
                oRng.GetBytes(aBytes);
            }
            // The unsigned value modulo the width is added to the minimum. With (1, 13), a value
            // of 100 gives 100 % 12 = 4, so the result is 5.
            return iMinimo + (int)(BitConverter.ToUInt32(aBytes, 0) % (uint)(iMaximo - iMinimo));
        }


        /// <summary>
        /// Convierte el email a HTML
        /// </summary>
        /// <param name="oPersona">Objeto PERSONA</param>
        /// <returns>Mensaje en formato HTML</returns>
        public String armarHtmlVerificacion(String sCodigo, Persona oPersona, String nombrexsl)
        {
            String xRetorno = "";
            String xXML = "<DATOS>";
            String xPath;
            XmlDocument xDoc = new XmlDocument();
            RNGeneral oNGenral = new RNGeneral(this.gsIdLorrinix);

            try
            {
                // The XSL is read from pathBase/Docs/<gsIdLorrinix>/<nombrexsl>. A missing
                // pathBase setting throws, and the method returns "ERROR".
                xPath = ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdLorrinix + "/" + nombrexsl;


                // TipoDoc "3" uses the person's RazonSocial as the name; every other type uses
                // Nombre1.
                if (oPersona.TipoDoc != "3")
                {
                    xXML += "<NOMBRE>" + oPersona.Nombre1 + "</NOMBRE>";
                }
                else
                {
                    xXML += "<NOMBRE>" + oPersona.RazonSocial + "</NOMBRE>";
                }

                xXML += "<NDOC>" + oPersona.NoDoc + "</NDOC>";
                xXML += "<EMPRESA>" + gsIdLorrinix.Trim() + "</EMPRESA>";
                xXML += "<CODIGO>" + sCodigo + "</CODIGO>";
                xXML += "<URLSTORAGE>" + ConfigurationManager.AppSettings["URLStorage"].ToString() + "</URLSTORAGE>";
                // URL is added only when URLBase is configured, while URLStorage is required and a
                // missing one throws.
                if (ConfigurationManager.AppSettings["URLBase"] != null)
                {
                    xXML += "<URL>" + ConfigurationManager.AppSettings["URLBase"].ToString() + "</URL>";
                }
                xXML += "</DATOS>";

                // Values are concatenated without escaping, so a name containing "<" or "&" makes
                // LoadXml throw and the result becomes "ERROR".
                xDoc.LoadXml(xXML);

                xRetorno = oNGenral.transformXMLToHtml(xDoc, xPath);
            }
            catch (Exception ex)
            {
                // Callers receive the literal "ERROR" instead of an exception; the message is only
                // traced.
                xRetorno = "ERROR";
                we7Trace.GetInstance.escribir(0, "armarHtmlVerificacion", "catch: " + ex.Message);
            }

            we7Trace.GetInstance.escribir(3, "armarHtmlVerificacion", "sHtml longitud: " + (xRetorno == null ? 0 : xRetorno.Length));

            return xRetorno;
        }

        /// <summary>
        /// Convierte el email de Recuperación de clave a HTML
        /// </summary>
        /// <returns>Mensaje en formato HTML</returns>
        public String armarHtmlRecuperacionClave(String sCodigo, String sEmail)
        {
             String xRetorno = "";
            String xXML = "<DATOS>";
            String xPath;
            XmlDocument xDoc = new XmlDocument();
            RNGeneral oNGenral = new RNGeneral(this.gsIdLorrinix);

            try
            {
                // Same pattern as armarHtmlVerificacion, with a fixed RecuperacionClaveEmail.xsl
                // template under the tenant's Docs folder.
                xPath = ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdLorrinix + "/RecuperacionClaveEmail.xsl";

                xXML += "<CODIGO>" + sCodigo + "</CODIGO>";
                xXML += "<EMAIL>" + sEmail + "</EMAIL>";
                xXML += "</DATOS>";

                xDoc.LoadXml(xXML);

                xRetorno = oNGenral.transformXMLToHtml(xDoc, xPath);
            }
            catch (Exception)
            {
                // Any failure, including a missing setting or a value that breaks the XML, returns
                // "ERROR" without tracing.
                xRetorno = "ERROR";
            }

            return xRetorno;
        }
        /// <summary>
        /// Builds the colony registration message from the colony and postal code with the tenant's
        /// RegistrarColoniaEmail.xsl, and returns "ERROR" on any failure.
        /// </summary>
        public String armarHtmlRegistrarColonia(String sColonia, String sCodPostal)
        {
            String xRetorno = "";
            String xXML = "<DATOS>";
            String xPath;
            XmlDocument xDoc = new XmlDocument();
            RNGeneral oNGenral = new RNGeneral(this.gsIdLorrinix);

            try
            {
                xPath = ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdLorrinix + "/RegistrarColoniaEmail.xsl";
                xXML += "<COLONIA>" + sColonia + "</COLONIA>";
                xXML += "<CODPOSTAL>" + sCodPostal + "</CODPOSTAL>";
                xXML += "</DATOS>";

                xDoc.LoadXml(xXML);

                xRetorno = oNGenral.transformXMLToHtml(xDoc, xPath);
            }
            catch (Exception)
            {
                xRetorno = "ERROR";
            }

            return xRetorno;
        }
       

        #endregion Persona

        #region PERSONA VERSION SQL Server 2008
        public XmlDocument getBusqueda(string sBusqueda, Boolean aplicaUSistsema, Boolean Todo)
        {
            XmlDocument xmlDocBuscar = new XmlDocument();
            string sSQL;
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            if (Todo)
                sSQL = "SELECT ";
            else
                sSQL = "SELECT TOP 10 ";
            // ROLES joins the person's PerXTipo ids with commas, and STUFF removes the leading
            // comma. Ids 2 and 5 give ",2,5", which becomes "2,5".
            sSQL += " personas.* FROM (SELECT DISTINCT  (select STUFF(  (SELECT N',' + cast(id as varchar(50)) from PerXTipo where idKatios =PER.IdKatios and tdoc=PER.tdoc and ndoc=PER.ndoc group by id FOR XML PATH(''), TYPE ).value('.', 'NVARCHAR(MAX)')  ,1,1,'')) AS ROLES, PER.tdoc , PER.ndoc, PER.tdoc+'-'+PER.ndoc as tndoc ";
            sSQL += " , PER.clave , PER.PERCLVENC, PER.nombres , ISNULL(NULLIF(PER.NOMBRECORTO,'') , PER.nombres) AS NOMBRECORTO, USM.Nomperfil as perfil, USM.Nomperfil as NomPerfil, USM.NomPerfil AS NOMBREPERFIL, ISNULL(PER.Perfil,'') AS TipoPerfil , PER.estado , RTRIM(LTRIM(PER.tipo)) AS tipo, PER.Celular, ISNULL(PNG.PERNombres,'') AS PERNombres, ISNULL(PNG.PERApellidos,'') AS PERApellidos, PNG.PERFechaNacimiento AS PERNacimiento, PER.Email Email,PNG.PERSEXO Sexo, ISNULL(PER.PERCodigoLector, '') PERCodigoLector";
            sSQL += " , ISNULL(USM.PERCapturas,'') PERCapturas , ISNULL(USM.PERProcesos,'') PERProcesos , ISNULL(USM.PERMenu,'') PERMenu";

            sSQL += " FROM PERSONAS PER WITH(NOLOCK) ";
            sSQL += " LEFT JOIN PNGENERAL PNG WITH(NOLOCK) ON PER.IdKatios=PNG.idKatios AND PER.TDoc=PNG.TDoc AND PER.NDoc=PNG.NDoc ";
            // With aplicaUSistsema only people who have a UsuariosSistema row are returned.
            // Otherwise the user join is optional and its profile columns can be null.
            if (aplicaUSistsema)
            {
                // Besides the tenant's own rows, rows with IdKatios 'NOAPLICA' are included when
                // KATIOSCONFIGURACION has PERSONAGLOBAL = 1 for this tenant.
                sSQL += " INNER  JOIN UsuariosSistema USM WITH(NOLOCK) ON PER.IdKatios=USM.idKatios AND PER.TDoc=USM.TDoc AND PER.NDoc=USM.NDoc " +
                " WHERE (PER.idkatios='" + gsIdLorrinix + "'  OR (1=(SELECT ISNULL(PERSONAGLOBAL,0) FROM KATIOSCONFIGURACION WITH(NOLOCK) WHERE IDKATIOS='" + gsIdLorrinix + "') AND PER.IdKatios='NOAPLICA'))";
            }
            else
            {
                sSQL += " LEFT JOIN UsuariosSistema USM WITH(NOLOCK) ON PER.IdKatios=USM.idKatios AND PER.TDoc=USM.TDoc AND PER.NDoc=USM.NDoc" +
                " WHERE (PER.idkatios='" + gsIdLorrinix + "'  OR (1=(SELECT ISNULL(PERSONAGLOBAL,0) FROM KATIOSCONFIGURACION WITH(NOLOCK) WHERE IDKATIOS='"+ gsIdLorrinix + "') AND PER.IdKatios='NOAPLICA'))";
            }
            if (!Todo)
            {
                // Single quotes are doubled so the search text can sit inside the SQL literals. It
                // matches an exact ndoc or any name containing the text.
                string sBuscar = (sBusqueda ?? "").Replace("'", "''");
                sSQL+= " AND (PER.ndoc = '" + sBuscar + "' or nombres LIKE'%" + sBuscar + "%') ";
            }
            // Closes the derived table; the type directive makes the query return typed XML.
            sSQL += " ) as personas FOR xml auto, type";

            xmlDocBuscar = oSQL.sql_SeleccionRegistrosXML(sSQL, ref lError, ref sError);
            return xmlDocBuscar;
        }
        #endregion PERSONA VERSION SQL Server 2008
    }
}
