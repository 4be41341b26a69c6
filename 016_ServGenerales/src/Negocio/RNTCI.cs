/*
 * Reads a company's commercial catalogs, catalog add-on fields, and credit and payment reports
 * from SQL Server as XML documents. The constructor resolves the company's connection string once
 * and stores it for every later call. Each public method opens its own GSQL on that string and
 * runs either inline SQL, with quoted literals escaped, or a stored procedure with three varchar
 * parameters. It then closes the connection and returns the XML, or null when the warning code is
 * nonzero.
 */
using System;
using System.Xml;
using System.Data.SqlClient;
using System.Data;


using System.Net.Http;
using System.Net.Http.Formatting;
using System.Net.Mail;
using System.Web;

using WE8Persistencia;

namespace ServGenerales.Negocio
{
    public class RNTCI
    {
        /// <summary>
        /// Company id, used both to find the connection and as a filter or parameter in every
        /// query.
        /// </summary>
        private string gsIdLorrinix = null;
        private string gsConexion = null;
        private conectBD goConectBD = null;
        /// <summary>
        /// The conectBD must be built with the id before getEmpresaBDat can return that company's
        /// connection string, so this order is required.
        /// </summary>
        public RNTCI(string isIdLorrinix)
        {
            gsIdLorrinix = isIdLorrinix;
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        //Escapa las comillas simples de un valor usado en un literal SQL
        private static string EscaparSql(string sValor)
        {
            // Null becomes an empty literal, and each quote is doubled, so O'Brien becomes
            // O''Brien and stays inside the surrounding quotes.
            return (sValor ?? string.Empty).Replace("'", "''");
        }
        //Obtiene catalogos de un comercial con la INFORMACION COMPLETA
        public XmlDocument getCatalogosByComercialConInfo(string sTdoc, string sNdoc)
        {
            GSQL oGSQL = new GSQL(gsConexion);
            Int64 iCodeWarning = 0;
            string sMsg = string.Empty;
            string sQuery;
            XmlDocument xml = new XmlDocument();
            // For each catalog, the correlated subquery gathers its add-on values as ADICIONALES
            // elements with CONCEPTO and Valor attributes. TYPE keeps that subquery result as
            // nested XML instead of escaped text.
            sQuery = " SELECT CXC.Nombre,LTRIM(RTRIM(KT.IdLorrinix)) IdLorrinix "
                    +",(SELECT IACX.CONCEPTO [@CONCEPTO],CXCA.Valor [@Valor] FROM " 
                    +" CatalogosXComercialAdicionales CXCA WITH(NOLOCK)  "
                    +" INNER JOIN InfoAdicionalxCatalogo IACX WITH(NOLOCK) ON CXCA.IdLorrinix = IACX.IDKATIOS AND IACX.IDCATALOGO = TB.Nivel AND CXCA.IdAdicional = IACX.IDADICIONAL " 
                    +" WHERE CXCA.IdLorrinix = CXC.IdLorrinix AND CXCA.Tdoc = CXC.Tdoc AND CXCA.NDoc = CXC.Ndoc AND CXCA.IdCatalogo = CXC.IdCatalogo " 
                    +" FOR XML PATH('ADICIONALES'),TYPE) " 
                    +" FROM CatalogosXComercial CXC WITH(NOLOCK) ";
            // The catalog name is matched to a group '1' parameter row to get TB.Nivel. Nivel is
            // the catalog id used in the subquery and also the key for the LORRINIX join. Because
            // this is an inner join, catalogs without a matching parameter row are left out of the
            // result.
            sQuery += "INNER JOIN TBLParametros TB WITH(NOLOCK) ON TB.IDLorrinix = CXC.IdLorrinix AND TB.Grupo = '1' AND TB.Descripcion = CXC.Nombre ";
            // This is also an inner join, so a Nivel with no LORRINIX row drops the catalog.
            sQuery += "INNER JOIN LORRINIX KT WITH(NOLOCK) ON KT.IdLorrinix = TB.Nivel ";
            // All three literals are escaped. For example, a document type of C'C becomes 'C''C'
            // in the query.
            sQuery += "WHERE CXC.IdLorrinix = '"+EscaparSql(gsIdLorrinix)+"' AND CXC.Tdoc = '"+EscaparSql(sTdoc)+"' AND CXC.Ndoc = '"+EscaparSql(sNdoc)+"' ";
            
            // RAW('CATALOGOS') turns each result row into a CATALOGOS element, with the columns as
            // attributes and the ADICIONALES elements as its children.
            sQuery +="FOR XML RAW('CATALOGOS'),TYPE ";
            // The connection is closed before the warning code is checked, so it is released on
            // success and on failure alike. sMsg is not passed on to the caller.
            xml = oGSQL.sql_SeleccionRegistrosXML(sQuery, ref iCodeWarning, ref sMsg);
            oGSQL.closeConnection();

            if (iCodeWarning == 0) { return xml; } else { return null; }
        }
        //obtiene informacion adicional general 
        public XmlDocument getAdicionalesByCatalogo()
        {
            GSQL oGSQL = new GSQL(gsConexion);
            Int64 iCodeWarning = 0;
            string sMsg = string.Empty;
            string sQuery;
            XmlDocument xml = new XmlDocument();
            // Returns every column of the add-on definitions whose IDKATIOS equals this company
            // id.
            sQuery = " SELECT * FROM InfoAdicionalxCatalogo IAC WITH(NOLOCK) WHERE IDKATIOS='"+EscaparSql(gsIdLorrinix)+"' ";
            // AUTO names each element after the alias IAC and writes the columns as attributes.
            sQuery += "FOR XML AUTO,TYPE ";
            xml = oGSQL.sql_SeleccionRegistrosXML(sQuery, ref iCodeWarning, ref sMsg);
            oGSQL.closeConnection();
            
            if (iCodeWarning == 0) { return xml; } else { return null; }
        }
        //Obtiene los catalogos de un comercial
        public XmlDocument getCatalgosbyComercial(string sTdoc,string sNdoc)
        {
            #region variables
            GSQL oGSQL = new GSQL(gsConexion);
            Int64 iCodeWarning = 0;
            string sMsg = string.Empty;
            XmlDocument xml = new XmlDocument();
            // crearComando reports failure by returning null, with iCodeWarning and sMsg filled
            // in.
            SqlCommand oCmd = oGSQL.crearComando(ref iCodeWarning, ref sMsg);
            SqlParameter oParam = new SqlParameter();
            #endregion
            #region procedimiento
            // The connection is still closed on this early exit before null is returned.
            if (oCmd == null) { oGSQL.closeConnection(); return null; }
            oCmd.CommandType = CommandType.StoredProcedure;
            oCmd.CommandText = "GET_CATALOGOSXCOMERCIAL";
            //Parametros 
            oParam = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            // Values are passed as SqlParameter objects, so, unlike the inline queries, they need
            // no quote escaping.
            oParam.Value = gsIdLorrinix;
            oParam = oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParam.Value = sTdoc;
            oParam = oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParam.Value = sNdoc;

            // The XML comes from the stored procedure's own output through the explicit reader.
            // The two boolean flags are passed exactly as in the two report methods below.
            xml = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, ref iCodeWarning, ref sMsg,false,false);
            oGSQL.closeConnection();
            #endregion
           
            // Null means either a command or a query failure, and the caller cannot tell which one
            // happened.
            if (iCodeWarning == 0) { return xml; } else { return null; }
        }
        //Obtiene la informacion general de un comercial
        public XmlDocument getInformexComercial(string sTdoc, string sNdoc)
        {
            #region variables
            GSQL oGSQL = new GSQL(gsConexion);
            Int64 iCodeWarning = 0;
            string sMsg = string.Empty;
            XmlDocument xml = new XmlDocument();
            SqlCommand oCmd = oGSQL.crearComando(ref iCodeWarning, ref sMsg);
            SqlParameter oParam = new SqlParameter();
            #endregion
            #region procedimiento
            if (oCmd == null) { oGSQL.closeConnection(); return null; }
            oCmd.CommandType = CommandType.StoredProcedure;
            // Same steps as getCatalgosbyComercial; only the procedure name differs.
            oCmd.CommandText = "get_InformacionCreditosxReferencia";
            #region parametros ambiente & identificadores
            oParam = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParam.Value = sTdoc;
            oParam = oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParam.Value = sNdoc;
            #endregion
            xml = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, ref iCodeWarning, ref sMsg, false, false);
            oGSQL.closeConnection();
            #endregion

            // Null on any nonzero warning code, and the message text is discarded.
            if (iCodeWarning == 0) { return xml; } else { return null; }
        }
        //Obtiene la informacion de pagos de un comercial
        public XmlDocument getInformePagosxComercial(string sTdoc, string sNdoc)
        {
            #region variables
            GSQL oGSQL = new GSQL(gsConexion);
            Int64 iCodeWarning = 0;
            string sMsg = string.Empty;
            XmlDocument xml = new XmlDocument();
            SqlCommand oCmd = oGSQL.crearComando(ref iCodeWarning, ref sMsg);
            SqlParameter oParam = new SqlParameter();
            #endregion
            #region procedimiento
            if (oCmd == null) { oGSQL.closeConnection(); return null; }
            oCmd.CommandType = CommandType.StoredProcedure;
            // Same parameter set and reader call as the credit report, pointed at the payments
            // procedure.
            oCmd.CommandText = "get_InformacionPagosxComercial";
            #region parametros ambiente & identificadores
            oParam = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParam.Value = sTdoc;
            oParam = oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParam.Value = sNdoc;
            #endregion
            xml = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, ref iCodeWarning, ref sMsg, false, false);
            oGSQL.closeConnection();
            #endregion

            // As with the other methods, a nonzero warning code from either the command or the
            // query gives null.
            if (iCodeWarning == 0) { return xml; } else { return null; }
        }
    }
}
