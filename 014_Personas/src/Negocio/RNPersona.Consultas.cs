/*
 * Reads and writes person data: bank accounts, contacts, addresses, references, roles, lookups by
 * document or by third-party id, and password-recovery codes. Each method scopes its SQL to
 * gsIdLorrinix and runs it through a GSQL helper built on gsConexion. It returns either an
 * XmlDocument, a model deserialized from the first XML row, or a RESPUESTA/ERROR/DESCRIPCION
 * document when something fails. addCuenta, empresa_get_PersonaxSol and get_PersonaxIDGeneralN can
 * join a caller's command and GSQL, and then only commit or close what they created themselves.
 * Password recovery chains validarCamposPersonas, generarNumeroSeguro, encryption,
 * actualizarCodigoRecuperacion and two notifications, in that order.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;
using System.Data.SqlClient;
using System.Data;
using System.Security.Cryptography;
using System.Xml.Serialization;

using WE8Persistencia;
using WE8Generales;
using Trace;
using Personas.Models;
using Personas.Models.Registro;

namespace Personas.Negocio
{
    public partial class RNPersona
    {
        /// <summary>
        /// Runs SP_GETCUENTASPERSONA inside a fresh transaction and returns its XML. The connection
        /// is closed but the transaction is never committed, so this is only suitable for reads.
        /// lCodigo and sMensaje are filled but not checked, so a failed query comes back as
        /// whatever XML the helper produced rather than a RESPUESTA error.
        /// </summary>
        public System.Xml.XmlDocument getCuentasxTNDoc(string sNdoc, string sTdoc, string sTipo)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lCodigo = 0;
            string sMensaje = string.Empty;

            XmlDocument oXmlDocument = new XmlDocument();

            SqlCommand cmd = oSQL.crearTransaccion(ref lCodigo, ref sMensaje);
            SqlParameter pr = new SqlParameter();

            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "SP_GETCUENTASPERSONA";

            pr = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
            pr = cmd.Parameters.Add("@TIPO", SqlDbType.VarChar); pr.Value = sTipo;
            pr = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar); pr.Value = sNdoc;
            pr = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar); pr.Value = sTdoc;

            oXmlDocument = oSQL.sql_SeleccionRegistrosXMLExplicit(cmd, ref lCodigo, ref sMensaje, false, false);
            oSQL.closeConnection();

            return oXmlDocument;
        }

        /// <summary>
        /// Saves one account through SP_AUPCuentas and returns the same object on success or null
        /// on any failure. When oCmdEjecutar is null the method owns a new transaction (blEjecuto
        /// false) and commits or rolls it back and closes loSQL itself. When a caller passes a
        /// command, this method never commits, rolls back or closes, so the caller must check for
        /// null and end its own transaction.
        /// </summary>
        public PCuenta addCuenta(PCuenta oPCuentas, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            long lCodigo = 0;
            string sMensaje = string.Empty;

            XmlDocument oXmlDocument = new XmlDocument();

            bool blEjecuto = true;
            try
            {
                SqlParameter pr = new SqlParameter();

                if (loSQL == null)
                {
                    loSQL = new GSQL(gsConexion);
                }

                if (oCmdEjecutar == null)
                {
                    blEjecuto = false;
                    oCmdEjecutar = loSQL.crearTransaccion(ref lCodigo, ref sMensaje);
                }

                // The command may be shared with earlier calls in the caller's transaction, so
                // leftover parameters are removed before this procedure's parameters are added.
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_AUPCuentas";

                pr = oCmdEjecutar.Parameters.Add("@idKatios", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
                pr = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar); pr.Value = oPCuentas.tDocumento;
                pr = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar); pr.Value = oPCuentas.nDococumento;
                pr = oCmdEjecutar.Parameters.Add("@PCIdCuenta", SqlDbType.VarChar); pr.Value = oPCuentas.PCIdCuenta;
                pr = oCmdEjecutar.Parameters.Add("@PCIdBanco", SqlDbType.VarChar); pr.Value = oPCuentas.PCIdBanco;
                pr = oCmdEjecutar.Parameters.Add("@PCNombreBanco", SqlDbType.VarChar); pr.Value = oPCuentas.PCNombreBanco;
                // PCTipoCuenta goes as Int and Principal as Bit; all other fields are sent as
                // VarChar, exactly as held on the model.
                pr = oCmdEjecutar.Parameters.Add("@PCTipoCuenta", SqlDbType.Int); pr.Value = oPCuentas.PCTipoCuenta;
                pr = oCmdEjecutar.Parameters.Add("@PCNoCuenta", SqlDbType.VarChar); pr.Value = oPCuentas.PCNoCuenta;
                pr = oCmdEjecutar.Parameters.Add("@PCDescTipoCuenta", SqlDbType.VarChar); pr.Value = oPCuentas.PCDescTipoCuenta;
                pr = oCmdEjecutar.Parameters.Add("@TDocC", SqlDbType.VarChar); pr.Value = oPCuentas.tDocumentoTercero;
                pr = oCmdEjecutar.Parameters.Add("@NDocC", SqlDbType.VarChar); pr.Value = oPCuentas.nDococumentoTercero;
                pr = oCmdEjecutar.Parameters.Add("@Alias", SqlDbType.VarChar); pr.Value = oPCuentas.AliasC;
                pr = oCmdEjecutar.Parameters.Add("@Referencia", SqlDbType.VarChar); pr.Value = oPCuentas.Referencia;
                pr = oCmdEjecutar.Parameters.Add("@PRINCIPAL", SqlDbType.Bit); pr.Value = oPCuentas.Principal;

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lCodigo, ref sMensaje);
                // A non-zero code from the procedure is turned into an exception so that the
                // single catch block handles rollback and the null result.
                if (lCodigo != 0)
                    throw new Exception(sMensaje);

                if (!blEjecuto)
                {
                    oCmdEjecutar.Transaction.Commit();
                    loSQL.closeConnection();
                }

                return oPCuentas;
            }
            catch (Exception)
            {
                // Rollback only happens for a transaction this call opened; a caller-supplied
                // transaction is left for the caller to end.
                if (!blEjecuto)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loSQL.closeConnection();
                }
                return null;
            }
        }


        /// <summary>
        /// Lists every contact row of one person as &lt;PContactos&gt;&lt;PContacto
        /// .../&gt;&lt;/PContactos&gt; using FOR XML RAW. Valor is aliased to Valor1.
        /// NombresUsuario comes from the person whose "TDoc-NDoc" equals PContacto.Usuario, or 'NN'
        /// when there is no such match.
        /// </summary>
        public System.Xml.XmlDocument getPContacto(string sNdoc, string sTdoc)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lCodigo = 0;
            string sMensaje = string.Empty;

            string sConsulta;

            System.Xml.XmlDocument oXmlDocument = new XmlDocument();

            try
            {
                // Document values are embedded as literals, so each passes through escaparSql
                // first; for example O'Brien becomes O''Brien inside the quotes.
                sConsulta = " SELECT PER.Nombres, ISNULL(PERUSU.Nombres, 'NN') NombresUsuario, PContacto.IdKatios,PContacto.TDoc,PContacto.NDoc,PContacto.Tipo,PContacto.Nombre,PContacto.Pais,PContacto.CodArea,PContacto.Valor As Valor1,PContacto.Valor2,PContacto.Principal,PContacto.FechaCreacion,PContacto.FechaAct,PContacto.Usuario,PContacto.Verificacion,PContacto.IdKey,PContacto.IdContacto FROM Personas PER WITH(NOLOCK) INNER JOIN PContacto ON PContacto.NDoc = PER.NDoc AND PContacto.TDoc = PER.TDoc AND PER.IdKatios = PContacto.IdKatios LEFT JOIN Personas PERUSU ON PContacto.Usuario = PERUSU.TDoc + '-' + PERUSU.NDoc AND PER.IdKatios = PERUSU.IdKatios WHERE PER.IdKatios = '" + gsIdLorrinix + "' AND PER.TDoc = '" + escaparSql(sTdoc) + "' AND PER.NDoc = '" + escaparSql(sNdoc) + "'  FOR XML RAW ('PContacto'), ROOT('PContactos')";

                oXmlDocument = oSQL.sql_SeleccionRegistros(sConsulta, ref lCodigo, ref sMensaje);
                return oXmlDocument;
            }
            catch (Exception ex)
            {
                // Any exception is reported as a RESPUESTA document carrying the exception
                // message. A message containing XML markup characters would itself make LoadXml
                // throw.
                oXmlDocument.LoadXml("<RESPUESTA><ERROR>" + ex.Message + "</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN getPContacto</DESCRIPCION></RESPUESTA>");
                return oXmlDocument;
            }
        }

        /// <summary>
        /// Returns the contacts of one type through PRS_GetPContactoByTipo. It returns null when no
        /// command could be created, and a RESPUESTA document holding lCodigo and sMensaje when the
        /// helper reports a non-zero code, so callers must handle three result shapes.
        /// </summary>
        public System.Xml.XmlDocument getPContactoByTipo(string sNdoc, string sTdoc, string sTipo)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lCodigo = 0;
            string sMensaje = "";

            SqlParameter pr = new SqlParameter();
            SqlCommand cmd = oSQL.crearComando(ref lCodigo, ref sMensaje);
            if (cmd == null)
            {
                oSQL.closeConnection();
                return null;
            }

            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "PRS_GetPContactoByTipo";
            pr = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
            pr = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar); pr.Value = sTdoc;
            pr = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar); pr.Value = sNdoc;
            pr = cmd.Parameters.Add("@TIPO", SqlDbType.VarChar); pr.Value = sTipo;

            XmlDocument oXml = new XmlDocument();
            oXml = oSQL.sql_SeleccionRegistrosXMLExplicit(cmd, ref lCodigo, ref sMensaje, false, false);
            oSQL.closeConnection();

            if (lCodigo != 0)
            {
                oXml = new XmlDocument();
                oXml.LoadXml("<RESPUESTA><ERROR>" + lCodigo + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
            }
            return oXml;
        }

        /// <summary>
        /// Same flow as getPContactoByTipo but for addresses through PRS_getPDirecciones: null on
        /// no command, RESPUESTA on a non-zero code, otherwise the procedure's XML.
        /// </summary>
        public System.Xml.XmlDocument getPDirecciones(string sNdoc, string sTdoc)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lCodigo = 0;
            string sMensaje = "";

            SqlParameter pr = new SqlParameter();
            SqlCommand cmd = oSQL.crearComando(ref lCodigo, ref sMensaje);
            if (cmd == null)
            {
                oSQL.closeConnection();
                return null;
            }

            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "PRS_getPDirecciones";
            pr = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
            pr = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar); pr.Value = sTdoc;
            pr = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar); pr.Value = sNdoc;

            XmlDocument oXml = new XmlDocument();
            oXml = oSQL.sql_SeleccionRegistrosXMLExplicit(cmd, ref lCodigo, ref sMensaje, false, false);
            oSQL.closeConnection();

            if (lCodigo != 0)
            {
                oXml = new XmlDocument();
                oXml.LoadXml("<RESPUESTA><ERROR>" + lCodigo + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
            }
            return oXml;
        }
        /// <summary>
        /// Returns the persons linked to a request through SP_GetPersonasXSol. Ownership is tracked
        /// by two separate flags. A command created here is committed here, and a GSQL created here
        /// is closed here. If the caller supplies only the GSQL, this call commits its own
        /// transaction but leaves the connection open.
        /// </summary>
        public XmlDocument empresa_get_PersonaxSol(string sIdSolicitud, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            long lnCodigo = 0;
            string sMensaje = "";
            bool blcerraConexion = false;
            bool blConfirmaTrx = false;

            if (oSQL == null)
            {
                oSQL = new GSQL(gsConexion);
                blcerraConexion = true;
            }

            if (oCmdEjecutar == null)
            {
                oCmdEjecutar = oSQL.crearTransaccion(ref lnCodigo, ref sMensaje);
                blConfirmaTrx = true;
            }

            SqlParameter pr = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_GetPersonasXSol";
            // The request id is trimmed before being sent, so " 123 " and "123" query the same
            // request; a null id throws here.
            pr = oCmdEjecutar.Parameters.Add("@SOL", SqlDbType.VarChar); pr.Value = sIdSolicitud.Trim();
            pr = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar); pr.Value = gsIdLorrinix;

            XmlDocument oXmlDocument = new XmlDocument();
            oXmlDocument = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnCodigo, ref sMensaje, false, false);

            if (blConfirmaTrx)
            {
                oCmdEjecutar.Transaction.Commit();
            }
            if (blcerraConexion)
            {
                oSQL.closeConnection();
            }
            return oXmlDocument;
        }

        public PJuridica get_PersonaxIDGeneralJ(string sTDoc, string sNDoc)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lCodigo = 0;
            string sMensaje = "";
            string sTipoPersona;
            SqlParameter pr = new SqlParameter();
            SqlCommand cmd = oSQL.crearComando(ref lCodigo, ref sMensaje);

            if (cmd == null)
            {
                oSQL.closeConnection();
                return null;
            }
            sTipoPersona = "SELECT TIPOPERSONA FROM PERSONAS WITHNOLOCK WHERE IdKatios ='" + gsIdLorrinix + "' AND TDOC='" + escaparSql(sTDoc) + "' AND NDOC='" + escaparSql(sNDoc) + "'";
            sTipoPersona = oSQL.sql_SeleccionValor(sTipoPersona, cmd, ref lCodigo, ref sMensaje);
            // A missing person type is only traced; the procedure still runs with an empty
            // @TIPOPERSONA.
            if (sTipoPersona.Trim() == string.Empty)
            {
                we7Trace.GetInstance.escribir(1, "Falta tipo de persona en persona" + sNDoc, "Salio");
            }

            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "SP_GETPersona";
            pr = cmd.Parameters.Add("@ISTDOC", SqlDbType.VarChar); pr.Value = sTDoc;
            pr = cmd.Parameters.Add("@ISNDOC", SqlDbType.VarChar); pr.Value = sNDoc;
            pr = cmd.Parameters.Add("@IDKatios", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
            pr = cmd.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar); pr.Value = sTipoPersona;
            pr = cmd.Parameters.Add("@Detalle", SqlDbType.Bit); pr.Value = 1;

            XmlDocument oXmlDocument = new XmlDocument();
            oXmlDocument = oSQL.sql_SeleccionRegistrosXMLExplicit(cmd, ref lCodigo, ref sMensaje, false, false);

            // XmlNodeList's indexer yields null when the list is empty, which is what the null
            // check below relies on.
            XmlNode oNode = oXmlDocument.DocumentElement.ChildNodes[0];

            PJuridica oPJuridicaGeneral = new PJuridica();

            if (oNode != null)
            {
                XmlSerializer serializer = new XmlSerializer(oPJuridicaGeneral.GetType());
                StringReader rdr = new StringReader(oNode.OuterXml);
                XmlTextReader textReader = new XmlTextReader(rdr);
                oPJuridicaGeneral = (PJuridica)serializer.Deserialize(textReader);
            }

            oSQL.closeConnection();
            return oPJuridicaGeneral;
        }
        public PNatural get_PersonaxIDGeneralN(string sTDoc, string sNDoc, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            long lCodigo = 0;
            string sMensaje = "";
            string sTipoPersona;
            bool blCerrarConexion = false;
            bool blEjecuto = false;
            SqlParameter pr = new SqlParameter();
            if (loSQL == null)
            {
                loSQL = new GSQL(gsConexion);
                blCerrarConexion = true;
            }

            if (oCmdEjecutar == null)
            {
                oCmdEjecutar = loSQL.crearTransaccion(ref lCodigo, ref sMensaje);
                blEjecuto = true;
            }

            // Parameters are cleared and the type set to Text before the lookup, and again before
            // the procedure, because the command may come from the caller with other settings.
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.Text;
            sTipoPersona = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" + gsIdLorrinix + "' AND TDOC='" + escaparSql(sTDoc) + "' AND NDOC='" + escaparSql(sNDoc) + "'";
            sTipoPersona = loSQL.sql_SeleccionValor(sTipoPersona, oCmdEjecutar, ref lCodigo, ref sMensaje);
            if (sTipoPersona.Trim() == string.Empty)
            {
                we7Trace.GetInstance.escribir(1, "Falta tipo de persona en persona" + sNDoc, "Salio");
            }

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_GETPersona";
            pr = oCmdEjecutar.Parameters.Add("@ISTDOC", SqlDbType.VarChar); pr.Value = sTDoc;
            pr = oCmdEjecutar.Parameters.Add("@ISNDOC", SqlDbType.VarChar); pr.Value = sNDoc;
            pr = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
            pr = oCmdEjecutar.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar); pr.Value = sTipoPersona;
            pr = oCmdEjecutar.Parameters.Add("@Detalle", SqlDbType.Bit); pr.Value = 0;

            XmlDocument oXmlDocument = new XmlDocument();
            oXmlDocument = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lCodigo, ref sMensaje, false, false);

            PNatural oPNaturalGeneral = new PNatural();
            
          
            XmlSerializer serializer = new XmlSerializer(oPNaturalGeneral.GetType());
            // Only the first child row is deserialized. An empty result or empty markup leaves the
            // freshly constructed PNatural as the return value.
            XmlNode oNode = oXmlDocument.DocumentElement.ChildNodes[0];

            if (oNode != null)
            {
                if (oNode.OuterXml != "")
                {
                    StringReader rdr = new StringReader(oNode.OuterXml);
                    XmlTextReader textReader = new XmlTextReader(rdr);
                    oPNaturalGeneral = (PNatural)serializer.Deserialize(textReader);
                }
            }

            if (blEjecuto)
            {
                oCmdEjecutar.Transaction.Commit();
            }

            if (blCerrarConexion)
            {
                loSQL.closeConnection();
            }

            return oPNaturalGeneral;
        }

        /// <summary>
        /// Reads the short person record through GET_PGENERALSIMPLE and hands the XML to
        /// serializarPNatural. The connection is closed before deserialization, so that step works
        /// only on the in-memory document.
        /// </summary>
        public PNatural GetPNGeneralSimple(string Ndoc, string Tdoc)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lnMandante = 0;
            string lcRetorno = String.Empty;

            XmlDocument pvxml;
            SqlCommand cmd = oSQL.crearComando(ref lnMandante, ref lcRetorno);
            SqlParameter pr = new SqlParameter();

            cmd.Parameters.Clear();
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "GET_PGENERALSIMPLE";
            pr = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
            pr = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar); pr.Value = Tdoc;
            pr = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar); pr.Value = Ndoc;

            pvxml = oSQL.sql_SeleccionRegistrosXMLExplicit(cmd, ref lnMandante, ref lcRetorno, false, false);
            oSQL.closeConnection();
            return serializarPNatural(pvxml);
        }

        /// <summary>
        /// Returns up to 20 references of one person, ordered by Nombre, as FOR XML AUTO output.
        /// Failures become a RESPUESTA with code 10004 and the exception message.
        /// </summary>
        public System.Xml.XmlDocument getPerReferencias(string tdoc,string ndoc,string sBusqueda)
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lCodigo = 0;
            string sMensaje = string.Empty;
            XmlDocument oXmlDocument = new XmlDocument();
            XmlDocument RetornoXML;
            string sSqlSelect = "";

            try
            {
                // Spaces become SQL wildcards, so the search "ana lopez" produces the pattern
                // '%ana%lopez%' and matches names containing both words in that order. A null
                // sBusqueda throws here and ends in the 10004 reply.
                sBusqueda = sBusqueda.Replace(' ', '%');
                sSqlSelect = "SELECT Top 20 NDoc,IdReferencia,CelularReferencia,IdRefValidado,IdKey,FechaSolicitud,Nombre,Obsv1,Obsv2,TDoc,IdKatios,Telefono,Direccion,Parentezco,TiempoConocer,Actividad,Email,TipoReferencia,Ciudad,HorarioReferenciacion FROM Referencias WITH(NOLOCK) WHERE IdKatios='" + gsIdLorrinix + "' and tdoc='" + escaparSql(tdoc) + "' and ndoc='" + escaparSql(ndoc) + "' ";
                // The value "1" disables the name filter and returns the first 20 references of
                // the person.
                if (sBusqueda != "1")
                {
                    sSqlSelect = sSqlSelect + "AND Nombre like '%" + escaparSql(sBusqueda) + "%'";
                }
                sSqlSelect = sSqlSelect + " ORDER BY Nombre  FOR XML AUTO,TYPE";
                oXmlDocument = oSQL.sql_SeleccionRegistrosXML(sSqlSelect, ref lCodigo, ref sMensaje);
                oSQL.closeConnection();
                return oXmlDocument;
            }
            catch (Exception ex)
            {
                RetornoXML = new XmlDocument();
                RetornoXML.LoadXml("<RESPUESTA><ERROR>" + 10004 + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return RetornoXML;
            }
        }   

        // Busqueda Personas por IdTercero *******************************************************
        public Persona busquedaPersonaByIdTerceo(string idTercero)
        {
            XmlDocument xmlResult;
            PNatural pNatural;
            string resultIdReal = "";
            string checkSubStr = "";
            List<CMPVRFPersona> oCMPVRFPersonaList = new List<CMPVRFPersona>();
            CMPVRFPersona oCMPVRFPersona = new CMPVRFPersona("IdTercero", idTercero);

            oCMPVRFPersonaList.Add(oCMPVRFPersona);
            oCMPVRFPersona = new CMPVRFPersona("NDoc", idTercero);
            oCMPVRFPersonaList.Add(oCMPVRFPersona);

            // Passing the expression Tdoc+ '-' +Ndoc as the selected column makes a match come
            // back as one string, for example "1-12345", instead of just a flag.
            xmlResult = validarCamposPersonas(oCMPVRFPersonaList, "Tdoc+ '-' +Ndoc", ref resultIdReal);

            if (resultIdReal != "")
            {
                checkSubStr = resultIdReal.Split('-')[0];
                if (checkSubStr.Trim() != "3")
                {
                    // For "1-12345" this calls GetPNGeneralSimple("12345", "1"), since that method
                    // takes the number first.
                    return GetPNGeneralSimple(resultIdReal.Split('-')[1], resultIdReal.Split('-')[0]);
                }
                else
                {
                    // For "3-900" this calls GetPJGeneral_Simple("3", "900"); here the type is
                    // passed first, the reverse of the natural-person call above.
                    return GetPJGeneral_Simple(resultIdReal.Split('-')[0], resultIdReal.Split('-')[1]);
                }
            }
            else
            {
                pNatural = new PNatural();
                pNatural.IdTercero = idTercero;

                return pNatural;
            }
        }


        /// <summary>
        /// Checks each column/value pair in order and stops at the first hit. It returns RESPUESTA
        /// 1000 ("Ya está registrado") when a row exists, the database code for any code other than
        /// 0 or 1, and 0/OK when no pair matches. sDBRta receives the selected sGetCampo value of
        /// the last query run, which callers use to retrieve the matched row's data.
        /// </summary>
        public System.Xml.XmlDocument validarCamposPersonas(List<CMPVRFPersona> oCMPVRFPersonaList, string sGetCampo, ref string sDBRta)
        {
            System.Xml.XmlDocument RetornoXML = new XmlDocument();
            GSQL oSQL = new GSQL(gsConexion);

            long lCodigo = 0;
            string sMensaje = string.Empty;
            string sConsulta = "";
            string sRespuesta = "";
            RNGeneral oRN = new RNGeneral(gsIdLorrinix);

            foreach (CMPVRFPersona item in oCMPVRFPersonaList)
            {
                // CELULAR and EMAIL search PContacto by contact type (MOVIL or CORREO) and skip
                // rows whose Usuario is 'INV'. Every other column name is searched directly on
                // Personas. Column matching is case-insensitive, so "Email" takes the EMAIL
                // branch.
                switch (item.Columna.ToUpper())
                {
                    case "CELULAR":
                        // The first OR branch also includes rows stored under IdKatios 'NOAPLICA'
                        // when PERSONAGLOBAL is 1 for this tenant; otherwise only the tenant's own
                        // rows are searched.
                        sConsulta = "SELECT " + sGetCampo + " FROM PContacto WITH(NOLOCK) WHERE ((1=(SELECT ISNULL(PERSONAGLOBAL,0) FROM KATIOSCONFIGURACION WITH(NOLOCK) WHERE IDKATIOS= '" + gsIdLorrinix + "') AND IdKatios='NOAPLICA') OR IdKatios =  '" + gsIdLorrinix + "') AND ISNULL(Usuario,'') <> 'INV' AND Tipo='MOVIL' AND Valor='" + escaparSql(item.Valor) + "'";
                        break;
                    case "EMAIL":
                        sConsulta = "SELECT " + sGetCampo + " FROM PContacto WITH(NOLOCK) WHERE ((1=(SELECT ISNULL(PERSONAGLOBAL,0) FROM KATIOSCONFIGURACION WITH(NOLOCK) WHERE IDKATIOS= '" + gsIdLorrinix + "') AND IdKatios='NOAPLICA') OR IdKatios =  '" + gsIdLorrinix + "') AND ISNULL(Usuario,'') <> 'INV' AND Tipo='CORREO' AND Valor='" + escaparSql(item.Valor) + "'";
                        break;
                    default:
                        // The column name is wrapped by citarIdentificador because it cannot be
                        // sent as a parameter or literal; sGetCampo is inserted as given.
                        sConsulta = "SELECT " + sGetCampo + " FROM Personas WITH(NOLOCK) WHERE ((1=(SELECT ISNULL(PERSONAGLOBAL,0) FROM KATIOSCONFIGURACION WITH(NOLOCK) WHERE IDKATIOS= '" + gsIdLorrinix + "') AND IdKatios='NOAPLICA') OR IdKatios =  '" + gsIdLorrinix + "')  AND " + citarIdentificador(item.Columna) + "='" + escaparSql(item.Valor) + "'"; break;
                }

                sDBRta = oSQL.sql_SeleccionValor(sConsulta, ref lCodigo, ref sMensaje);

                // Codes 0 and 1 are both treated as a completed query; only other codes end the
                // loop with an error reply.
                if (lCodigo != 0 && lCodigo != 1)
                {
                    sRespuesta = "<RESPUESTA><ERROR>" + lCodigo + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>";
                    RetornoXML.LoadXml(sRespuesta);
                    return RetornoXML;
                }
                else
                {
                    if (sDBRta != "")
                    {
                        sRespuesta = "<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + item.Valor + ": Ya está registrado.</DESCRIPCION></RESPUESTA>";
                        RetornoXML.LoadXml(sRespuesta);
                        return RetornoXML;
                    }
                }
            }
            RetornoXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
            return RetornoXML;
        }

        // Actualizar rol
        public System.Xml.XmlDocument asignarRol(string ndoc, string tdoc, string idRol)
        {
            System.Xml.XmlDocument RetornoXML = new XmlDocument();
            GSQL oSQL = new GSQL(gsConexion);

            long lCodigo = 0;
            string sMensaje = string.Empty;
            string sSente;

            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lCodigo, ref sMensaje);
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.Text;
            sSente = "INSERT INTO PerXTipo VALUES('" + gsIdLorrinix + "','" + escaparSql(tdoc) + "','" + escaparSql(ndoc) + "','" + escaparSql(idRol) + "',NULL,NULL,NULL)";
            oSQL.SQL_EjecutaSentencia(sSente, oCmdEjecutar, ref lCodigo, ref sMensaje);

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.Text;
            // The extra row stores '1' and today's date formatted as year-month-day, giving a
            // culture-independent date literal.
            sSente = "INSERT INTO PerXTipoAdicionales VALUES('" + gsIdLorrinix + "','" + escaparSql(tdoc) + "','" + escaparSql(ndoc) + "','" + escaparSql(idRol) + "','1','"+DateTime.Today.ToString("yyyy-MM-dd")+"')";
            oSQL.SQL_EjecutaSentencia(sSente, oCmdEjecutar, ref lCodigo, ref sMensaje);

            if (lCodigo != 0)
            {
                oCmdEjecutar.Transaction.Rollback();
                RetornoXML.LoadXml("<RESPUESTA><ERROR>" + lCodigo + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
            }
            else
            {
                oCmdEjecutar.Transaction.Commit();
                RetornoXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
            }
            oSQL.closeConnection();

            return RetornoXML;
        }

        //-----Configuracion Katios----
        public string getEmailRegistrarColonia()
        {
            GSQL oSQL = new GSQL(gsConexion);
            long lCodigo = 0;
            string sMensaje = string.Empty;
            string sSqlSelect = "SELECT VALOR FROM KatiosM3 WITH(NOLOCK) WHERE IDKATIOS= '" + gsIdLorrinix + "' AND LLAVE='MAILRC'";
            string sDBRta = oSQL.sql_SeleccionValor(sSqlSelect, ref lCodigo, ref sMensaje);
            if (lCodigo == 0)
            {
                return sDBRta;
            }
            return "";
        }

        /// <summary>
        /// Starts password recovery for an email address. A 4-digit code is generated, encrypted
        /// and stored with actualizarCodigoRecuperacion, then sent by email and optionally also by
        /// SMS. When apl_celular is true, validarCamposPersonas selects Celular so that the matched
        /// row's value comes back in celular for the SMS.
        /// </summary>
        public XmlDocument personas_RecuperarContrasenaGeneracion(string sEmail, bool apl_celular)
        {
            string codigo = "";
            string clave1;
            XmlDocument RetornoXML = new XmlDocument();
            XmlDocument RetornoDif = new XmlDocument();

            RNDiario oRNDiario = new RNDiario(gsIdLorrinix);
            Random generador = new Random();
            WE8Generales.Encripcion meto = new WE8Generales.Encripcion();
            int rand_num = generador.Next(1, 13);

            List<CMPVRFPersona> oCMPVRFPersonaList = new List<CMPVRFPersona>();
            CMPVRFPersona oCMPVRFPersona = new CMPVRFPersona("Email", sEmail);
            oCMPVRFPersonaList.Add(oCMPVRFPersona);

            XmlDocument oXml;
            string celular = "";
            string campo = "IdKatios";

            if (apl_celular)
            {
                campo = "Celular";
            }

            oXml = validarCamposPersonas(oCMPVRFPersonaList, campo, ref celular);

            // validarCamposPersonas reports a found address as a non-zero ERROR (1000). Therefore
            // a non-zero value is the path that proceeds, and 0 means no contact matched and is
            // answered with "No se encontró correo."
            if (oXml.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                // generarNumeroSeguro(9999) gives 0 to 9998 and the "0000" format pads it, so 42
                // becomes "0042"; "9999" is never produced.
                codigo = generarNumeroSeguro(9999).ToString("0000");
                var mensaje = armarHtmlRecuperacionClave(codigo, sEmail);
                // armarHtmlRecuperacionClave signals failure with the literal string "ERROR",
                // which maps to reply 1001.
                if (mensaje != "ERROR")
                {
                    // The code is encrypted with a key derived from the code itself, and only the
                    // encrypted value is stored.
                    clave1 = meto.Encrypt(codigo, codigo + "<ENCRYPTION_SALT>");

                    // Messages are sent only after the code was stored, so a user is never sent a
                    // code that the database does not hold.
                    if (actualizarCodigoRecuperacion(sEmail, clave1))
                    {
                        if (apl_celular)//mensaje de texto
                        {
                            RetornoDif = oRNDiario.AddDiarioNotificacion("1", System.Configuration.ConfigurationManager.AppSettings["SDK_CLIENT_ID"], "6901",
                                celular, "Código de verificación de recperacion de clave: " + codigo, "SMSVERIFICACION");
                        }

                        // The email is sent in every successful case; the SMS above is an
                        // addition, not a replacement.
                        RetornoDif = oRNDiario.AddDiarioNotificacion("1", System.Configuration.ConfigurationManager.AppSettings["SDK_CLIENT_ID"], "6901", sEmail,
                            false, "Recuperación de clave", "", "MAILVERIFICACION", mensaje);

                        RetornoXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                        return RetornoXML;
                    }
                    else
                    {
                        RetornoXML.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error al generar código.</DESCRIPCION></RESPUESTA>");
                        return RetornoXML;
                    }
                }
                else
                {
                    RetornoXML.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>Error al enviar el mensaje.</DESCRIPCION></RESPUESTA>");
                    return RetornoXML;
                }
            }
            else
            {
                RetornoXML.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>No se encontró correo.</DESCRIPCION></RESPUESTA>");
                return RetornoXML;
            }
        }

        /// <summary>
        /// Emails a new colony and postal code to the address configured under MAILRC. If
        /// armarHtmlRegistrarColonia returns "ERROR" the reply is 1001. An empty configured address
        /// is not checked before sending.
        /// </summary>
        public XmlDocument registrarColonia(string sColonia, string sCodPostal)
        {
            string mensaje, decorreo;

            XmlDocument RetornoXML = new XmlDocument();
            XmlDocument RetornoDif = new XmlDocument();

            RNDiario oRNDiario = new RNDiario(gsIdLorrinix);

            decorreo = getEmailRegistrarColonia();
            mensaje = armarHtmlRegistrarColonia(sColonia, sCodPostal);
            if (mensaje != "ERROR")
            {
                RetornoDif = oRNDiario.AddDiarioNotificacion("1", System.Configuration.ConfigurationManager.AppSettings["SDK_CLIENT_ID"], "6901", decorreo,
                    false, "Registro de Colonia", "", "MAILRCOLONIA", mensaje);

                RetornoXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                return RetornoXML;
            }
            else
            {
                RetornoXML.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>registrarColonia: Error al enviar el mensaje.</DESCRIPCION></RESPUESTA>");
                return RetornoXML;
            }
        }

        //----SP Actualizar Codigo Recuperacion----
        public bool actualizarCodigoRecuperacion(string sEmail, string sCodigoEnc)
        {
            GSQL oManageConnectionGQK = new GSQL(gsConexion);

            long lnCodigo = 0;
            string sMensaje = string.Empty;
            bool blRetorno;
            XmlDocument oXmlDocument = new XmlDocument();

            SqlCommand oCmdEjecutar = oManageConnectionGQK.crearComando(ref lnCodigo, ref sMensaje);

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "UPD_CodigoRecuperacion";

            SqlParameter pr = new SqlParameter();
            pr = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); pr.Value = gsIdLorrinix;
            pr = oCmdEjecutar.Parameters.Add("@EMAIL", SqlDbType.VarChar); pr.Value = sEmail;
            pr = oCmdEjecutar.Parameters.Add("@CODIGOENC", SqlDbType.VarChar); pr.Value = sCodigoEnc;
            oXmlDocument = oManageConnectionGQK.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnCodigo, ref sMensaje, false, false);

            if (lnCodigo == 0)
            {
                blRetorno = true;
            }
            else
            {
                blRetorno = false;
            }

            oManageConnectionGQK.closeConnection();

            return blRetorno;
        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a SQL string literal, for example it's
        /// becomes it''s. Null stays null.
        /// </summary>
        private static string escaparSql(string sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Trims the name, doubles any closing bracket and wraps the result in brackets, so " a]b "
        /// becomes "[a]]b]". Null becomes "[]".
        /// </summary>
        private static string citarIdentificador(string sNombre)
        {
            return "[" + (sNombre ?? string.Empty).Trim().Replace("]", "]]") + "]";
        }

        /// <summary>
        /// Draws 4 bytes from the cryptographic generator, reads them as an unsigned 32-bit number
        /// and reduces it modulo iMaximo. The result is in 0 to iMaximo-1; for example 123456789 %
        /// 9999 = 9135. An iMaximo of 0 throws DivideByZeroException.
        /// </summary>
        private static int generarNumeroSeguro(int iMaximo)
        {
            byte[] aBytes = new byte[4];
            using (RNGCryptoServiceProvider oRng = new RNGCryptoServiceProvider())
            {
                oRng.GetBytes(aBytes);
            }
            return (int)(BitConverter.ToUInt32(aBytes, 0) % (uint)iMaximo);
        }
    }
}
