/*
 * Looks up company-scoped data using the id given to the constructor. The constructor resolves a
 * connection string once through conectBD, and each method opens its own GSQL on it, runs one
 * query and closes it. getUsuraCargada returns stored-procedure rows as XML.
 * GetIdTrxFromLorrinixAsociados builds on GetTrxsPPalFromLorrinixAsociados, which reads one XML
 * text column, and searches that document by name.
 */
using System;
using System.Xml;
using System.Data.SqlClient;
using System.Data;
using Trace;
using WE8Persistencia;
using WE8Generales;

namespace ServGenerales.Negocio
{
    /// <summary>
    /// General company lookups: usury rates and the transaction ids in LorrinixAsociados.
    /// </summary>
    public class RNSGeneral
    {
        private string gsIdLorrinix, gsConexion;
        private conectBD goConectBD;

        public RNSGeneral(string isIdLorrinix)
        {
            gsIdLorrinix = isIdLorrinix;
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        public System.Xml.XmlDocument getUsuraCargada()
        {
            GSQL usuarioSql = new GSQL(gsConexion);
            Int64 nError = 0;
            string sMensaje = string.Empty;

            XmlDocument xmlResult = new XmlDocument();

            SqlCommand sqlComCollectPayments = usuarioSql.crearComando(ref nError, ref sMensaje);

            SqlParameter tsql_Param = new SqlParameter();
            sqlComCollectPayments.CommandType = CommandType.StoredProcedure;
            sqlComCollectPayments.CommandText = "GET_TODASUSURA";

            tsql_Param = sqlComCollectPayments.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            tsql_Param.Value = gsIdLorrinix;

            // The helper reports failure through nError and sMensaje by ref; they are checked only
            // after the connection has been closed.
            xmlResult = usuarioSql.sql_SeleccionRegistrosXMLExplicit(sqlComCollectPayments, ref nError, ref sMensaje, false, false);
            usuarioSql.closeConnection();


            // A failed call yields null rather than a partial document, so callers must handle
            // null.
            if (nError != 0) { return null; };

            return xmlResult;
        }

        public System.Xml.XmlDocument GetTrxsPPalFromLorrinixAsociados()
        {
            long lError = 0;
            string sError = string.Empty;
            GSQL gSQL = new GSQL(gsConexion);

            SqlCommand sqlCom = gSQL.crearComando(ref lError, ref sError);
            XmlDocument xmlResult = new XmlDocument();
            XmlDocument xmlCollecciones = new XmlDocument();

            // Single quotes in the id are doubled, so ab'c becomes ab''c inside the literal; a
            // null id is sent as an empty literal.
            string sSQL = "SELECT TrxsPPal  FROM LorrinixAsociados WITH(NOLOCK) WHERE ORIGEN ='" + (gsIdLorrinix ?? string.Empty).Replace("'", "''") + "' " ;

            string sResult = gSQL.sql_SeleccionValor(sSQL, sqlCom, ref lError, ref sError);
            // LoadXml throws if sResult is not well-formed XML; this method does not catch it, and
            // GetIdTrxFromLorrinixAsociados turns it into an empty id.
            xmlResult.LoadXml(sResult);

            gSQL.closeConnection();


            return xmlResult;
        }

        public string GetIdTrxFromLorrinixAsociados(string sTRXName)
        {

            try
            {
                XmlDocument xmlResult = GetTrxsPPalFromLorrinixAsociados();
                string id = "";
                // Expects a TRXPPAL root with TRX children; for <TRX TRX="PAGO" IDTRX="7"/> and
                // sTRXName PAGO, the IDTRX attribute gives "7".
                if (xmlResult.SelectSingleNode("/TRXPPAL/TRX[@TRX='" + sTRXName + "']") != null)
                {
                    id = xmlResult.SelectSingleNode("/TRXPPAL/TRX[@TRX='" + sTRXName + "']/@IDTRX").InnerText;
                }

                return id;
            }
            catch
            {
                // Any failure returns the same empty string as a name that is not found.
                return "";
            }

        }
    }
}
