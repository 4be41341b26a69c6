/*
 * Records an authorization transaction through WE8Generales.RNDiario inside a database
 * transaction, and commits only when the returned XML reports error code 0. GenerarTRX reads the
 * request JSON and uses GetNombreFromNDoc to fill in a name when NDOC is given. It uses
 * GetIdTrxFromLorrinixAsociados to find the id configured for AUTH; without that id it returns an
 * error document and never opens a transaction. An exception from the diary call rolls back,
 * closes the connection and propagates.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Xml;
using WE8Persistencia;
using WE8Generales;
using System.Data.SqlClient;

namespace ServGenerales.Negocio
{
    public class RNAutorizacion
    {
        private readonly string gsIdkatios;
        private conectBD goConectBD;
        private readonly string gsConexion;

        public RNAutorizacion(string sIdLorrinix)
        {
            this.gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        public XmlDocument GenerarTRX(JObject jParams)
        {
            GSQL goBD;
            long updateRegs = 0;
            string gsIdSQL = "";
            SqlCommand goComando;
            XmlDocument concResult;
            string gsIdTrxAUTH;
            string trxName = "AUTH";
            string sNdoc = "";
            string sTDoc = "";
            // UBIC and MSJ must be present: a missing key yields null, and ToString throws before
            // any database work.
            string sUbic = jParams["UBIC"].ToString();
            string sMsj = jParams["MSJ"].ToString();
            string sIdDiario = GetIdDiarioFromRequest(jParams);

            string sNombreAsociado = "";

            // NDOC and TDOC are optional and default to empty; the name lookup runs only when NDOC
            // is sent.
            if (jParams["NDOC"] != null)
            {
                sNdoc = jParams["NDOC"].ToString();
                sNombreAsociado = GetNombreFromNDoc(sNdoc);
            }
                
            if(jParams["TDOC"] != null)
            {
                sTDoc = jParams["TDOC"].ToString();
            }
                

            // When the request carries IdDiario, the action is H and that id is used; the -1
            // sentinel gives action P and id 0. So IdDiario 57 gives H/57, and no IdDiario gives
            // P/0.
            string bsAccion ="P";
            if (sIdDiario!="-1")
            {               
                bsAccion = "H";

            }
            else
            {
                sIdDiario = "0";
            }
                

            WE8Generales.RNDiario goRNTrx = new WE8Generales.RNDiario(gsIdkatios);
            gsIdTrxAUTH = GetIdTrxFromLorrinixAsociados(trxName);

            // An empty id means AUTH was not found or its lookup failed, and the 1001 document
            // below is returned instead.
            if (gsIdTrxAUTH != "")
            {
                goBD = new GSQL(gsConexion);
                goComando = goBD.crearTransaccion(ref updateRegs, ref gsIdSQL);
                try
                {
                // The reference text joins TDOC and NDOC with a hyphen: CC and 123 give CC-123,
                // and with neither sent it is just '-'.
                concResult = goRNTrx.crearTransaccionDiario(gsIdTrxAUTH,0,(sTDoc+'-'+sNdoc),trxName,"6901","", "", 
                    goComando,bsAccion, sIdDiario, trxName,"",sTDoc,sNdoc,"", sMsj, sNombreAsociado, "<CATEGORIAS></CATEGORIAS>",
                    sUbic,"","");
                }
                catch
                {
                    try
                    {
                        // The finally closes the connection even if Rollback throws; in that case
                        // Rollback's exception propagates instead of the original one.
                        goComando.Transaction.Rollback();
                    }
                    finally
                    {
                        goBD.closeConnection();
                    }
                    throw;
                }
                

                // Commit happens only when /RESPUESTA/ERROR exists and its text is exactly 0. A
                // missing node or any other code rolls back.
                if (concResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
                {
                    

                    if (concResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText=="0")
                    {
                        goComando.Transaction.Commit();
                        goBD.closeConnection();
                    }
                    else
                    { goComando.Transaction.Rollback();
                        goBD.closeConnection();
                    }
                }
                else
                { goComando.Transaction.Rollback();
                    goBD.closeConnection();
                }


            }
            else
            {
                concResult = new XmlDocument();
                concResult.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>Error al cargar informacion de transaccion. Verificar TRX</DESCRIPCION></RESPUESTA>");
            }

            return concResult; 
        }

        /// <summary>
        /// Returns IdDiario as text, or -1 when the key is absent or reading it throws.
        /// </summary>
        private string GetIdDiarioFromRequest(JObject jParams)
        {
            string sIdDiario = "-1";

            try
            {
                if (jParams["IdDiario"] != null)
                {
                    sIdDiario = jParams["IdDiario"].ToString();
                }
            }
            catch { }

            return sIdDiario;
        }


        /// <summary>
        /// Returns nombres from the first matching Personas row. ndoc is placed in the SQL with
        /// single quotes doubled, and null is treated as empty. When no row matches, the result is
        /// whatever sql_SeleccionValor returns.
        /// </summary>
        public string GetNombreFromNDoc(string ndoc)
        {
            long updateRegs = 0;
            string gsIdSQL = string.Empty;
            GSQL oGSQL = new GSQL(gsConexion);
            SqlCommand myComando = oGSQL.crearComando(ref updateRegs, ref gsIdSQL);
            string gsSQL = "SELECT top 1 nombres "
                           + " FROM Personas WITH(NOLOCK) WHERE ndoc ='" + (ndoc ?? "").Replace("'", "''") + "' ";

            string NombreCompleto  = oGSQL.sql_SeleccionValor(gsSQL, myComando, ref updateRegs, ref gsIdSQL);
            oGSQL.closeConnection();
            return NombreCompleto;
        }

        /// <summary>
        /// Finds the TRX element under /TRXPPAL whose TRX attribute equals sTRXName and returns its
        /// IDTRX attribute. No match, or any exception, gives an empty string, which GenerarTRX
        /// treats as not configured.
        /// </summary>
        public string GetIdTrxFromLorrinixAsociados(string sTRXName)
        {
            try
            {
                RNSGeneral goRNSGeneral = new RNSGeneral(gsIdkatios);

                XmlDocument goRetorno;

                string sIdTrx = "";

                goRetorno = goRNSGeneral.GetTrxsPPalFromLorrinixAsociados();

                if (goRetorno.SelectSingleNode("/TRXPPAL/TRX[@TRX='" + sTRXName + "']") != null)
                {
                    sIdTrx = goRetorno.SelectSingleNode("/TRXPPAL/TRX[@TRX='" + sTRXName + "']/@IDTRX").InnerText;
                }

                return sIdTrx;

            }
            catch {
                return "";
            }
        }
    }
}
