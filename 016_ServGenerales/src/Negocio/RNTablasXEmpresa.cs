/*
 * Manages company-defined tables whose definitions, columns and records are read and written
 * through stored procedures that return JSON text. getTableros lists the tables; getTablero loads
 * one table and then its records through getRegistrosTabla, passing along its own connection and
 * command. Writes come in three grains: CRUDTabla changes the table in one call, CRUDColumnasTabla
 * makes one call per column, and CRUDRegistrosTabla makes one call per field of every record. The
 * last two share one transaction per call, rolled back at the first failure and committed
 * otherwise. Write results are JObjects holding either an Error or an Exito property; read
 * failures are traced and surface as null or an Error entry.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Models.TablasXEmpresa;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Web;
using Trace;

namespace ServGenerales.Negocio
{
    public class RNTablasXEmpresa
    {
        private string gsIdLorrinix, gsConexion;
        private WE8Persistencia.conectBD goConectBD;

        public RNTablasXEmpresa(string isIdLorrinix)
        {
            gsIdLorrinix = isIdLorrinix;
            goConectBD = new WE8Persistencia.conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        public JObject CRUDColumnasTabla(List<Columna> columnas, string sOperacion, string sTablero)
        {
            JObject joErroes = new JObject();
            string sError = "";
            long lError = 0;
            SqlParameter tsql_Param = new SqlParameter();

            WE8Persistencia.GSQL oGSQL = new WE8Persistencia.GSQL(gsConexion);
            we7Trace.GetInstance.escribir(0, "CRUDColumnasTabla: RN", "Entra");

            // crearTransaccion yields a command whose Transaction is rolled back on the first
            // error or committed after the loop.
            SqlCommand oCmd = oGSQL.crearTransaccion(ref lError, ref sError);

            foreach (var item in columnas)
            {
                try
                {
                    // Parameters are cleared on every pass because the same command object is
                    // reused for each column.
                    oCmd.Parameters.Clear();
                    oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                    oCmd.CommandText = "W9TF_CRUDColumnasTabla";

                    tsql_Param = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                    tsql_Param.Value = gsIdLorrinix;

                    tsql_Param = oCmd.Parameters.Add("@NOMBRETABLA", System.Data.SqlDbType.VarChar);
                    tsql_Param.Value = sTablero;

                    tsql_Param = oCmd.Parameters.Add("@NOMBRECOLUMNAANT", System.Data.SqlDbType.VarChar);
                    tsql_Param.Value = item.getOldNombre();

                    tsql_Param = oCmd.Parameters.Add("@NombreColumnaNew", System.Data.SqlDbType.VarChar);
                    tsql_Param.Value = item.nombre;

                    tsql_Param = oCmd.Parameters.Add("@tipoDato", System.Data.SqlDbType.VarChar);
                    tsql_Param.Value = item.tipoDato;

                    tsql_Param = oCmd.Parameters.Add("@Orden", System.Data.SqlDbType.VarChar);
                    tsql_Param.Value = item.orden;

                    tsql_Param = oCmd.Parameters.Add("@Tipo", System.Data.SqlDbType.VarChar);
                    tsql_Param.Value = sOperacion;

                    oGSQL.sql_EjecutaSPQuery(oCmd, ref lError, ref sError);
                    // A helper error is rethrown as an exception so that it follows the same
                    // rollback path as a thrown one.
                    if (lError != 0) { throw new Exception(sError); }
                }
                catch (Exception e)
                {
                    // After the rollback the loop breaks, so later columns are never sent, and the
                    // Error property then also blocks the commit below.
                    oCmd.Transaction.Rollback();
                    // Frame 0 is where the exception was thrown; GetFileLineNumber returns 0 when
                    // no debug symbols are available.
                    StackFrame stackFrame = new StackTrace(e, true).GetFrame(0);
                    we7Trace.GetInstance.escribir(1, "CRUDColumnasTabla. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + e.Message);
                    // Only one Error property is ever added, because the loop breaks right after;
                    // a second Add with the same name would throw.
                    joErroes.Add(new JProperty("Error", "Linea: " + stackFrame.GetFileLineNumber() + "Funcion: " + stackFrame.GetMethod() + ". " + item.ToString() + "\n" + e.Message));
                    break;
                }
            }

            // An empty column list skips the loop entirely and still commits with the success
            // message.
            if (joErroes["Error"] == null)
            {
                oCmd.Transaction.Commit();
                joErroes.Add("Exito", "Tabla actualizada correctamente.");
            }
            
            oGSQL.closeConnection();
            return joErroes;
        }

        /// <summary>
        /// Returns null when the procedure yields no rows or anything fails; failures are only
        /// traced and never reported to the caller.
        /// </summary>
        public TablaXEmpresa getTablero(string sTablero)
        {
            string sError = "";
            string sScript = "";
            long lError = 0;
            SqlParameter tsql_Param = new SqlParameter();
            SqlDataReader oDataReader;
            TablaXEmpresa tablero = null;

            WE8Persistencia.GSQL oGSQL = new WE8Persistencia.GSQL(gsConexion);
            we7Trace.GetInstance.escribir(0, "getTablero: RN", "Entra");
            SqlCommand oComando = oGSQL.crearTransaccion(ref lError, ref sError);

            try
            {
                oComando.Parameters.Clear();
                oComando.CommandType = System.Data.CommandType.StoredProcedure;
                oComando.CommandText = "W9TF_GetTabla";

                tsql_Param = oComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = gsIdLorrinix;

                tsql_Param = oComando.Parameters.Add("@nombreTabla", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = sTablero;

                oGSQL.sql_EjecutaSPQuery(oComando, ref lError, ref sError);
                if (lError != 0) { throw new Exception(sError); }

                // ExecuteReader executes the procedure to read its rows. The JSON may be split
                // over several rows, so every first-column string is concatenated before parsing.
                oDataReader = oComando.ExecuteReader();

                if (oDataReader.HasRows)
                {
                    while (oDataReader.Read())
                        sScript += oDataReader.GetString(0);

                    // Only the first element of the parsed array is used; an empty array makes
                    // this throw, which ends in the catch with tablero still null.
                    tablero = JArray.Parse(sScript)[0].ToObject<TablaXEmpresa>();
                    // The reader must be closed before getRegistrosTabla reuses the same command,
                    // since the command cannot run again while its reader is open.
                    oDataReader.Close();

                    //Obtiene los registros. 
                    tablero.registros = getRegistrosTabla(sTablero, oGSQL, oComando);

                    // Null lists are replaced by empty ones so callers can iterate without checks.
                    // registros may also hold an Error object from getRegistrosTabla instead of
                    // records.
                    if (tablero.columnas == null) tablero.columnas = new List<Columna>();
                    if (tablero.registros == null) tablero.registros = new JArray();
                }
            }
            catch (Exception e)
            {
                StackFrame stackFrame = new StackTrace(e, true).GetFrame(0);
                we7Trace.GetInstance.escribir(1, "getTableros. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + e.Message);
            }

            oGSQL.closeConnection();
            we7Trace.GetInstance.escribir(0, "getTableros: RN", "Sale");
            return tablero;
        }

        /// <summary>
        /// With no GSQL given, it opens and later closes its own connection. When one is given, the
        /// caller owns it and it is left open (bConexionDelLlamador stays true).
        /// </summary>
        public JArray getRegistrosTabla(String sTabla, WE8Persistencia.GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            we7Trace.GetInstance.escribir(0, "getRegistrosTablero: RN", "Entra");

            JArray joRegistros = null;
            SqlDataReader oDataReader;
            String sError = "";
            String sScript = "";
            long lError = 0;
            // bConexionDelLlamador records whether the connection belongs to the caller; only a
            // connection made here is closed at the end.
            bool bConexionDelLlamador = true;

            // Without a caller's GSQL, any oCmdEjecutar passed in is ignored and replaced by a
            // command from the new connection.
            if (loSQL == null)
            {
                bConexionDelLlamador = false;
                loSQL = new WE8Persistencia.GSQL(gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }

            try
            {
                SqlParameter tsql_Param = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_GetJRegistrosTabla";

                tsql_Param = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = gsIdLorrinix;

                tsql_Param = oCmdEjecutar.Parameters.Add("@NOMBRETABLA", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = sTabla;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0) { throw new Exception(sError); }

                oDataReader = oCmdEjecutar.ExecuteReader();

                // No rows leaves joRegistros null on success; getTablero turns that into an empty
                // array.
                if (oDataReader.HasRows)
                {
                    while (oDataReader.Read())
                        sScript += oDataReader.GetString(0);

                    joRegistros = JArray.Parse(sScript);
                }

                oDataReader.Close();
            }
            catch (Exception e)
            {
                StackFrame stackFrame = new StackTrace(e, true).GetFrame(0);
                we7Trace.GetInstance.escribir(1, "getRegistrosTablero. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + e.Message);
                // On failure the error object is appended after any records already parsed, so the
                // caller always gets a JArray and must inspect its last element to tell data from
                // an error.
                if (joRegistros == null) joRegistros = new JArray();
                joRegistros.Add(new JObject(new JProperty("Error", "Linea: " + stackFrame.GetFileLineNumber() + "Funcion: " + stackFrame.GetMethod() + ". \n" + e.Message)));
            }
            if(!bConexionDelLlamador) loSQL.closeConnection();
            return joRegistros;
        }

        /// <summary>
        /// Returns null when there are no rows or on any failure, and a list otherwise. Unlike
        /// getTablero, it uses a plain command rather than a transaction and loads no records.
        /// </summary>
        public List<TablaXEmpresa> getTableros()
        {
            string sError = "";
            string sScript = "";
            long lError = 0;
            SqlParameter tsql_Param = new SqlParameter();
            SqlDataReader oDataReader;
            List<TablaXEmpresa> oTableros = null;

            WE8Persistencia.GSQL oGSQL = new WE8Persistencia.GSQL(gsConexion);
            we7Trace.GetInstance.escribir(0, "getTableros: RN", "Entra");
            SqlCommand oComando = oGSQL.crearComando(ref lError, ref sError);

            try
            {
                oComando.Parameters.Clear();
                oComando.CommandType = System.Data.CommandType.StoredProcedure;
                oComando.CommandText = "W9TF_GetTablasGrupo";

                tsql_Param = oComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = gsIdLorrinix;

                oGSQL.sql_EjecutaSPQuery(oComando, ref lError, ref sError);
                if (lError != 0) { throw new Exception(sError); }

                oDataReader = oComando.ExecuteReader();

                if (oDataReader.HasRows)
                {
                    while (oDataReader.Read())
                        sScript += oDataReader.GetString(0);

                    // The concatenated text is one JSON array of tables. columnas is defaulted for
                    // each table, while registros is left exactly as deserialized.
                    oTableros = JArray.Parse(sScript).ToObject<List<TablaXEmpresa>>();

                    foreach (TablaXEmpresa oTablero in oTableros)
                    {
                        if(oTablero.columnas == null) oTablero.columnas = new List<Columna>();
                    }
                }

                oDataReader.Close();
            }
            catch (Exception e)
            {
                StackFrame stackFrame = new StackTrace(e, true).GetFrame(0);
                we7Trace.GetInstance.escribir(1, "getTableros. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + e.Message);
            }

            oGSQL.closeConnection();
            we7Trace.GetInstance.escribir(0, "getTableros: RN", "Sale");
            return oTableros;
        }

        /// <summary>
        /// Writes every record of oTabla one field at a time inside one transaction, identifying
        /// each record by NoRegistro. For ADD, that number is assigned here.
        /// </summary>
        public JObject CRUDRegistrosTabla(TablaXEmpresa oTabla, string sOperacion)
        {
            JObject joErroes = new JObject();
            JObject joRegistro = new JObject();
            string sError = "";
            String sTipoDato;
            long lError = 0;
            SqlParameter tsql_Param = new SqlParameter();
            // isNew and NoRegistro are bookkeeping properties on each record and are never sent as
            // fields.
            var secciones = new[] { "isNew", "NoRegistro" };

            WE8Persistencia.GSQL oGSQL = new WE8Persistencia.GSQL(gsConexion);
            we7Trace.GetInstance.escribir(0, "CRUDRegistrosTabla: RN", "Entra");

            SqlCommand oCmd = oGSQL.crearTransaccion(ref lError, ref sError);
            foreach (JObject oRegistro in oTabla.registros)
            {
                if (joErroes["Error"] != null) break;
                // For ADD, totalRegistros is incremented before use: with totalRegistros 5 and two
                // new records, they get NoRegistro 6 and 7. oTabla itself is modified, so the
                // caller sees the new total and numbers.
                if (sOperacion == "ADD")
                {
                    oTabla.totalRegistros += 1;
                    oRegistro["NoRegistro"] = oTabla.totalRegistros;

                }
                foreach (var item in oRegistro.Properties())
                {
                    try
                    {
                        if (!secciones.Contains(item.Name))
                        {
                            // A property with no matching column gets a null data type, which is
                            // sent as @tipoDato and skips the date conversion.
                            sTipoDato = oTabla.getColumn(item.Name) != null ? oTabla.getColumn(item.Name).tipoDato : null;
                            oCmd.Parameters.Clear();
                            oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                            oCmd.CommandText = "W9TF_CRUDRegistrosTabla";

                            tsql_Param = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                            tsql_Param.Value = gsIdLorrinix;

                            tsql_Param = oCmd.Parameters.Add("@NOMBRETABLA", System.Data.SqlDbType.VarChar);
                            tsql_Param.Value = oTabla.nombre;

                            tsql_Param = oCmd.Parameters.Add("@NOMBRECOLUMNA", System.Data.SqlDbType.VarChar);
                            tsql_Param.Value = item.Name;

                            tsql_Param = oCmd.Parameters.Add("@NOREGISTROR", System.Data.SqlDbType.Int);
                            tsql_Param.Value = oRegistro["NoRegistro"];

                            tsql_Param = oCmd.Parameters.Add("@tipo", System.Data.SqlDbType.VarChar);
                            tsql_Param.Value = sOperacion;

                            tsql_Param = oCmd.Parameters.Add("@tipoDato", System.Data.SqlDbType.VarChar);
                            tsql_Param.Value = sTipoDato;

                            tsql_Param = oCmd.Parameters.Add("@Valor", System.Data.SqlDbType.VarChar);
                            // If the column type contains "date" in any letter case, the value is
                            // parsed with the current culture and sent as eight digits ordered
                            // year, month, day. An unparsable value throws and rolls back the
                            // whole batch. Other values are passed as the JToken itself.
                            tsql_Param.Value = sTipoDato != null && sTipoDato.ToLower().Contains("date")? DateTime.Parse(item.Value.ToString()).ToString("yyyyMMdd") : item.Value;

                            oGSQL.sql_EjecutaSPQuery(oCmd, ref lError, ref sError);
                        }
                        // Checked after every property; for a skipped bookkeeping property lError
                        // still holds the last successful call's zero, so it does not throw.
                        if (lError != 0) { throw new Exception(sError); }
                    }
                    catch (Exception e)
                    {
                        // The rollback also undoes every field already written for earlier records
                        // and for this one, so a partial record is never committed.
                        oCmd.Transaction.Rollback();
                        StackFrame stackFrame = new StackTrace(e, true).GetFrame(0);
                        we7Trace.GetInstance.escribir(1, "CRUDRegistrosTabla. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + e.Message);
                        joErroes.Add(new JProperty("Error", "Linea: " + stackFrame.GetFileLineNumber() + "Funcion: " + stackFrame.GetMethod() + ". " + oRegistro.ToString() + "\n" + e.Message));
                        // This break ends only the field loop; the record loop stops at the start
                        // of its next pass.
                        break;
                    }

                }

            }

            // With no records, or once every field is written, a single commit makes all the
            // updates durable together.
            if (joErroes["Error"] == null)
            {
                oCmd.Transaction.Commit();
                joErroes.Add("Exito", "Tabla actualizada correctamente.");
            }            
            oGSQL.closeConnection();
            we7Trace.GetInstance.escribir(0, "CRUDRegistrosTabla: RN", "Sale");
            return joErroes;
        }

        /// <summary>
        /// Changes the table definition in one call on a plain command, so nothing is rolled back.
        /// The old name from getOldNombre and the current name are both sent.
        /// </summary>
        public JObject CRUDTabla(TablaXEmpresa oTabla, string sOperacion)
        {
            JObject joErroes = new JObject();
            string sError = "";
            long lError = 0;
            SqlParameter tsql_Param = new SqlParameter();

            WE8Persistencia.GSQL oGSQL = new WE8Persistencia.GSQL(gsConexion);
            we7Trace.GetInstance.escribir(0, "CRUDTabla: RN", "Entra");

            SqlCommand oCmd = oGSQL.crearComando(ref lError, ref sError);

            try
            {
                oCmd.Parameters.Clear();
                oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                oCmd.CommandText = "W9TF_CRUDTabla";

                tsql_Param = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = gsIdLorrinix;

                tsql_Param = oCmd.Parameters.Add("@NOMBRETABLAANT", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = oTabla.getOldNombre();

                tsql_Param = oCmd.Parameters.Add("@NOMBRETABLANEW", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = oTabla.nombre;

                tsql_Param = oCmd.Parameters.Add("@DESCRIPCIONTABLA", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = oTabla.descripcion;

                tsql_Param = oCmd.Parameters.Add("@CODGRUPO", System.Data.SqlDbType.Int);
                tsql_Param.Value = oTabla.grupo;

                tsql_Param = oCmd.Parameters.Add("@Tipo", System.Data.SqlDbType.VarChar);
                tsql_Param.Value = sOperacion;

                oGSQL.sql_EjecutaSPQuery(oCmd, ref lError, ref sError);
                if (lError != 0) { throw new Exception(sError); }
            }
            catch (Exception e)
            {
                StackFrame stackFrame = new StackTrace(e, true).GetFrame(0);
                we7Trace.GetInstance.escribir(1, "CRUDTabla. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + e.Message);
                joErroes.Add(new JProperty("Error", "Linea: " + stackFrame.GetFileLineNumber() + "Funcion: " + stackFrame.GetMethod() + ". " + e.Message));
            }
            // The connection is closed before the result is built, on both the success path and
            // the error path.
            oGSQL.closeConnection();
            // Exito is added only when the catch added no Error, so the result always holds
            // exactly one of the two properties.
            if(joErroes["Error"] == null) joErroes.Add("Exito", "Tabla configurada correctamente.");
            we7Trace.GetInstance.escribir(0, "CRUDTabla: RN", "Sale");
            return joErroes;
        }
    }
}
