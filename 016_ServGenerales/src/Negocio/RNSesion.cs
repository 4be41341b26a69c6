/*
 * Reads session and profile data for one company id through three stored procedures, each
 * returning the helper's rows as XML. The one-argument constructor derives the connection string
 * through conectBD, while the two-argument one takes it ready-made. Each method follows the same
 * steps: build a GSQL, create a command, return null if none came back, bind @IDKATIOS plus its
 * own parameters, read the rows as XML, trace and close. An exception while running becomes a
 * RESPUESTA document with ERROR and DESCRIPCION elements instead of propagating.
 */
using System;
using System.Data.SqlClient;
using System.Xml;

using Trace;
using System.Data;
using System.Net.Http;

namespace ServGenerales.Negocio
{
    public class RNSesion
    {

        private string gsIdLorrinix, gsConexion;
        private WE8Persistencia.conectBD goConectBD;

        public RNSesion(string isIdLorrinix)
        {
            gsIdLorrinix = isIdLorrinix;
            goConectBD = new WE8Persistencia.conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Leaves goConectBD null; no method here reads it, so this form works for every method.
        /// </summary>
        public RNSesion(String isConexion, String isIdLorrinix)
        {
            gsConexion = isConexion;
            gsIdLorrinix = isIdLorrinix;

        }


        public System.Xml.XmlDocument getPerfilacionByComponente(string sNomPerfil, string sComponente)
        {

            WE8Persistencia.GSQL usuarioSql = new WE8Persistencia.GSQL(gsConexion);
            Int64 error = 0;
            string sMensaje = "";
            SqlParameter tsql_Param = new SqlParameter();
            System.Xml.XmlDocument oXML = new System.Xml.XmlDocument();
            Trace.we7Trace.GetInstance.escribir(0, "getPerfilacionByComponente", "Entró");
            SqlCommand sqlComm = usuarioSql.crearComando(ref error, ref sMensaje);

            // When no command comes back, the caller gets null rather than an error document, so
            // it must handle both outcomes.
            if (sqlComm == null)
            {
                usuarioSql.closeConnection();
                return null;
            }


            try
            {

                sqlComm.CommandType = CommandType.StoredProcedure;
                sqlComm.CommandText = "GetPerfilacionByComponente";

                tsql_Param = sqlComm.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                tsql_Param.Value = gsIdLorrinix;

                tsql_Param = sqlComm.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar);
                tsql_Param.Value = sNomPerfil;

                tsql_Param = sqlComm.Parameters.Add("@COMPONENTE", SqlDbType.VarChar);
                tsql_Param.Value = sComponente;


                // A non-zero error here is not turned into a document; whatever the helper
                // returned is passed on, and sMensaje only reaches the trace.
                oXML = usuarioSql.sql_SeleccionRegistrosXMLExplicit(sqlComm, ref error, ref sMensaje, false, false);
                Trace.we7Trace.GetInstance.escribir(0, "getPerfilacionByComponente", "Salió, sError: " + sMensaje);
                usuarioSql.closeConnection();
                return oXML;

            }
            catch (Exception exception)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getPerfilacionByComponente", "Salió Error: " + exception.Message);
                // The fixed code 10005 lets callers tell a thrown exception apart from a procedure
                // result; the exception text itself goes only to the trace.
                oXML.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>");
                usuarioSql.closeConnection();
                return oXML;
            }

        }

        /// <summary>
        /// Same flow as getPerfilacionByComponente without the component filter; only the company
        /// id and the profile name are bound.
        /// </summary>
        public System.Xml.XmlDocument getControlesPerfilacion(string sNomPerfil)
        {

            WE8Persistencia.GSQL usuarioSql = new WE8Persistencia.GSQL(gsConexion);
            Int64 error = 0;
            string sMensaje = "";
            SqlParameter tsql_Param = new SqlParameter();
            System.Xml.XmlDocument oXML = new System.Xml.XmlDocument();
            Trace.we7Trace.GetInstance.escribir(0, "getControlesPerfilacion", "Entró");
            SqlCommand sqlComm = usuarioSql.crearComando(ref error, ref sMensaje);

            if (sqlComm == null)
            {
                usuarioSql.closeConnection();
                return null;
            }


            try
            {

                sqlComm.CommandType = CommandType.StoredProcedure;
                sqlComm.CommandText = "GetControlesPerfilacion";

                tsql_Param = sqlComm.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                tsql_Param.Value = gsIdLorrinix;

                tsql_Param = sqlComm.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar);
                tsql_Param.Value = sNomPerfil;

                oXML = usuarioSql.sql_SeleccionRegistrosXMLExplicit(sqlComm, ref error, ref sMensaje, false, false);
                Trace.we7Trace.GetInstance.escribir(0, "getControlesPerfilacion", "Salió, sError: " + sMensaje);
                usuarioSql.closeConnection();
                return oXML;

            }
            catch (Exception exception)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getControlesPerfilacion", "Salió Error: " + exception.Message);
                oXML.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>");
                usuarioSql.closeConnection();
                return oXML;
            }

        }

        /// <summary>
        /// Checks a token through ValidaAuthByToken; unlike the two profile lookups, it also
        /// reports helper errors as a RESPUESTA document.
        /// </summary>
        public System.Xml.XmlDocument ValidarToken(string sToken)
        {

            WE8Persistencia.GSQL usuarioSql = new WE8Persistencia.GSQL(gsConexion);
            Int64 error = 0;
            string sMensaje = "";
            SqlParameter tsql_Param = new SqlParameter();
            System.Xml.XmlDocument oXML = new System.Xml.XmlDocument();
            Trace.we7Trace.GetInstance.escribir(0, "ValidarToken", "Entró");
            SqlCommand sqlComm = usuarioSql.crearComando(ref error, ref sMensaje);

            if (sqlComm == null)
            {
                usuarioSql.closeConnection();
                return null;
            }


            try
            {

                sqlComm.CommandType = CommandType.StoredProcedure;
                sqlComm.CommandText = "ValidaAuthByToken";

                tsql_Param = sqlComm.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                tsql_Param.Value = gsIdLorrinix;

                tsql_Param = sqlComm.Parameters.Add("@TOKEN", SqlDbType.VarChar);
                tsql_Param.Value = sToken;

                oXML = usuarioSql.sql_SeleccionRegistrosXMLExplicit(sqlComm, ref error, ref sMensaje, false, false);

                // A non-zero error replaces the helper's result: error 3 with message X gives
                // <ERROR>3</ERROR><DESCRIPCION>X</DESCRIPCION>. sMensaje is inserted as raw text,
                // so a message containing < or & makes LoadXml throw, and the catch then returns
                // the 10005 document instead.
                if (error != 0)
                {
                    // A fresh document is used, so nothing from the helper's result survives in
                    // the error reply.
                    oXML = new XmlDocument();
                    oXML.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
                }

                Trace.we7Trace.GetInstance.escribir(0, "getControlesPerfilacion", "Salió, sError: " + sMensaje);
                usuarioSql.closeConnection();
                return oXML;

            }
            catch (Exception exception)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getControlesPerfilacion", "Salió Error: " + exception.Message);
                oXML.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>");
                usuarioSql.closeConnection();
                return oXML;
            }

        }
    }
}
