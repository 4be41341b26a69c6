/*
 * Turns raw detail values into debit, credit and action entries on process detail rows, and wraps
 * the stored procedures and queries that read and write balances and load item headers.
 * AsociarValoresByXMLDBCR and AsociarValoresBySigno decide which side a value is booked to,
 * keeping its absolute value in Debito or Credito and an action of "+", "-" or "ACT". The
 * PULTCOMPRA, FINICIOINV and GETDINAM actions instead fill Debito from helpers that compute a
 * weighted last-purchase value, an inventory start date or a value stored in M3PDinamicas. Some
 * database methods run on a SqlCommand and GSQL owned by the caller and leave the connection open.
 * Others create their own GSQL and close it themselves. Failures come back either as a RESPUESTA
 * XML with ERROR and DESCRIPCION or through ref lError/sError, with 1000 or 1001 for empty results
 * and 9999 for exceptions.
 */
using M3.Models.Procesamiento;
using M3.Models.Registro;
using ServGenerales.Models.BPM;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Http;
using System.Web.Http;
using System.Xml;
using WE8Persistencia;

namespace M3.Negocio
{
    public partial class RNM3
    {

        /// <summary>
        /// Books a numeric detail value as a debit or credit using an action taken from the DB/CR
        /// configuration XML, falling back to the sAccion argument when no TRX entry matches the
        /// concept name.
        /// </summary>
        public void AsociarValoresByXMLDBCR(ref M3_ProcDetalle ioM3ProcDetalle, string sValorAnt, M3PDetalleItems ioM3PDetalleItems, XmlDocument xM3DBCR, string sAccion)
        {
            /*
               captura la tx de la DB/CR.
               Si existe y es diferente al default que viene de gapp, lo reemplaza.
           */
            if (xM3DBCR.SelectSingleNode("/M3DBCR/TRXS/TRX[@NOMBRE ='" + ioM3PDetalleItems.NombreConcepto + "']/@TIPO") != null)
            {
                // Reassigning the by-value sAccion parameter only changes the decision made inside
                // this call; the caller's variable keeps the default.
                sAccion = xM3DBCR.SelectSingleNode("/M3DBCR/TRXS/TRX[@NOMBRE ='" + ioM3PDetalleItems.NombreConcepto + "']/@TIPO").Value;
            }

            // Only values that isNumeric accepts are split into debit and credit; anything else,
            // such as a date or text, is handed to AsociarValoresByValor together with the
            // previous value.
            if (isNumeric(ioM3ProcDetalle.Valor))
            {
                // The match is exact and case-sensitive, so "DB" goes to the debit branch and
                // every other action, including "CR", "db" or null, goes to credit. Example: Valor
                // "-150.5" with "DB" gives Accion "+", Debito "150.5", Credito "0" and Valor
                // "150.5".
                if (sAccion == "DB")
                {
                    ioM3ProcDetalle.Accion = "+";
                    ioM3ProcDetalle.Debito = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                    ioM3ProcDetalle.Credito = "0";
                    ioM3ProcDetalle.Valor = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                }
                else
                {
                    ioM3ProcDetalle.Accion = "-";
                    ioM3ProcDetalle.Credito = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                    ioM3ProcDetalle.Debito = "0";
                    ioM3ProcDetalle.Valor = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                }
            }
            else
            {
                AsociarValoresByValor(ref ioM3ProcDetalle, sValorAnt);
            }
        }

        /// <summary>
        /// Returns the TIPO attribute of the TRXDEFAULT element whose GRUPO equals sGrupo, or "N/A"
        /// when there is no such element.
        /// </summary>
        public string AplicaXMLDBCR(XmlDocument xM3DBCR, string sGrupo)
        {
            string sRetorno = "N/A";
            // Any exception during the lookup, such as a null document, is swallowed and the
            // method returns "N/A", the same as a missing element.
            try
            {
                if (xM3DBCR.SelectSingleNode("/M3DBCR/TRXDEFAULT[@GRUPO='" + sGrupo + "']/@TIPO") != null)
                {
                    sRetorno = xM3DBCR.SelectSingleNode("/M3DBCR/TRXDEFAULT[@GRUPO='" + sGrupo + "']/@TIPO").Value;
                }
            }
            catch
            {
            }
            return sRetorno;
        }

        /// <summary>
        /// Runs the m3_insert_saldo_x_cuenta stored procedure on the caller's command and
        /// connection, which stay open. Null tdoc or ndoc are sent as empty strings.
        /// </summary>
        public XmlDocument m3_insert_saldo_x_cuenta(string documento, double valor, string nombre, SqlCommand oCmdEjecutar, GSQL loSQL, string tdoc = null, string ndoc = null)
        {
            string strError = "";
            long lError = 0;
            XmlDocument xmlRespuesta = new XmlDocument();

            try
            {
                SqlParameter objParam = new SqlParameter();
                // Parameters are cleared first because the command is shared and may still hold
                // parameters from an earlier call; adding them again with the same names would
                // leave duplicates.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_insert_saldo_x_cuenta";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@DOCUMENTO", SqlDbType.VarChar);
                objParam.Value = documento;
                objParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                objParam.Value = (tdoc != null) ? tdoc : "";
                objParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                objParam.Value = (ndoc != null) ? ndoc : "";
                objParam = oCmdEjecutar.Parameters.Add("@NOMBRECUENTA", SqlDbType.VarChar);
                objParam.Value = nombre;
                objParam = oCmdEjecutar.Parameters.Add("@VALORCUENTA", SqlDbType.Decimal);
                objParam.Value = valor;

                // The rows the procedure returns are not kept: LoadXml below replaces the whole
                // content, so the caller only ever sees ERROR and DESCRIPCION.
                xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref strError, false, false);
                if (lError != 0)
                {
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + strError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>"+0+"</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                // An error code already reported by GSQL is kept; only an exception with no prior
                // code is mapped to 9999, with the exception message as description.
                lError = (lError != 0) ? lError : 9999;
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xmlRespuesta;
        }

        /// <summary>
        /// Same parameter set and error handling as m3_insert_saldo_x_cuenta, but runs
        /// m3_update_saldo_x_cuenta on the caller's command and leaves the connection open.
        /// </summary>
        public XmlDocument m3_update_saldo_x_cuenta(string documento, double valor, string nombre, SqlCommand oCmdEjecutar, GSQL loSQL, string tdoc = null, string ndoc = null)
        {
            string strError = "";
            long lError = 0;
            XmlDocument xmlRespuesta = new XmlDocument();

            try
            {
                SqlParameter objParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_update_saldo_x_cuenta";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@DOCUMENTO", SqlDbType.VarChar);
                objParam.Value = documento;
                objParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                objParam.Value = (tdoc != null) ? tdoc : "";
                objParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                objParam.Value = (ndoc != null) ? ndoc : "";
                objParam = oCmdEjecutar.Parameters.Add("@NOMBRECUENTA", SqlDbType.VarChar);
                objParam.Value = nombre;
                objParam = oCmdEjecutar.Parameters.Add("@VALORCUENTA", SqlDbType.Decimal);
                objParam.Value = valor;

                xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref strError, false, false);
                if (lError != 0)
                {
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + strError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + 0 + "</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                lError = (lError != 0) ? lError : 9999;
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xmlRespuesta;
        }

        /// <summary>
        /// Books the detail item's value from the transaction's action. For "+" and "-" a negative
        /// value flips the side and the absolute value is stored. "ACT" keeps the raw value, and
        /// three computed actions fill Debito from helper methods.
        /// </summary>
        public  void AsociarValoresBySigno(M3TrxSaldos oM3TrxSaldos, ref M3_ProcDetalle ioM3ProcDetalle, M3PDetalleItems ioM3PDetalleItems, M3Procesos oM3Procesos, M3PEncItems paramEncItems)
        {
            // Only CalcularPUltCompra updates sValorAnt, so FINICIOINV and GETDINAM always write
            // "0" into Credito.
            string sValorAnt = "0";
            //SI EL VALOR ES NEGATIVO Y LA ACCION ES + o - -> LE CAMBIA LA ACCION, EN VEZ DE VALOR NEGATIVO INGRESADO POR DEVOLUCIONES
            if (Double.Parse(ioM3PDetalleItems.Valor) < 0)
            {
                // Example: Valor "-20" with action "+" becomes "-", so the row is credited 20
                // rather than debited -20. The flip changes Accion on the oM3TrxSaldos object
                // itself and applies only to the exact strings "+" and "-". Valor must parse as a
                // double here, or Double.Parse throws before any field is set.
                if (oM3TrxSaldos.Accion.Equals("+"))
                {
                    oM3TrxSaldos.Accion = "-";

                }
                else if (oM3TrxSaldos.Accion.Equals("-"))
                {
                    oM3TrxSaldos.Accion = "+";
                }
            }

            // Accion is copied before the switch; the PULTCOMPRA, FINICIOINV and GETDINAM cases
            // overwrite it with "ACT".
            ioM3ProcDetalle.Accion = oM3TrxSaldos.Accion;
            // The switch trims and upper-cases the action, whereas the sign flip above compares
            // exactly, so " + " is booked as "+" but is never flipped.
            switch (oM3TrxSaldos.Accion.Trim().ToUpper())
            {
                case "+":
                    ioM3ProcDetalle.Debito = Math.Abs(Double.Parse(ioM3PDetalleItems.Valor)).ToString();
                    ioM3ProcDetalle.Credito = "0";
                    ioM3ProcDetalle.Valor = Math.Abs(Double.Parse(ioM3PDetalleItems.Valor)).ToString();
                    break;
                case "-":
                    ioM3ProcDetalle.Debito = "0";
                    ioM3ProcDetalle.Credito = Math.Abs(Double.Parse(ioM3PDetalleItems.Valor)).ToString();
                    ioM3ProcDetalle.Valor = Math.Abs(Double.Parse(ioM3PDetalleItems.Valor)).ToString();
                    break;
                // Unlike "+" and "-", the value is copied verbatim, so its sign and text format
                // are kept.
                case "ACT": //APLICA PARA SALDO INI DMC INVENTARIO Y AJUSTES DE INVENTARIO (COSTO)

                    ioM3ProcDetalle.Valor = ioM3PDetalleItems.Valor;
                    ioM3ProcDetalle.Debito = ioM3PDetalleItems.Valor;
                    ioM3ProcDetalle.Credito = "0";
                    break;
                case "PULTCOMPRA":
                    // Debito receives the weighted unit value and Credito the stored unit value it
                    // replaced. Valor is not set in this case.
                    string sValor = CalcularPUltCompra(oM3Procesos, ioM3PDetalleItems.Valor, paramEncItems, oM3TrxSaldos, ref sValorAnt);
                    ioM3ProcDetalle.Debito = sValor;
                    ioM3ProcDetalle.Credito = sValorAnt;
                    ioM3ProcDetalle.Accion = "ACT";
                    break;
                case "FINICIOINV":
                    // The concept name is fixed to "FINICIOINV" rather than taken from the
                    // transaction.
                    string fecha = fechaInicioInventario(paramEncItems, "FINICIOINV", oM3Procesos);
                    ioM3ProcDetalle.Debito = fecha;
                    ioM3ProcDetalle.Credito = sValorAnt;
                    ioM3ProcDetalle.Accion = "ACT";
                    break;
                case "GETDINAM":
                    string sValorDinam = GetValorDinamica(oM3TrxSaldos,oM3Procesos);
                    ioM3ProcDetalle.Debito = sValorDinam;
                    ioM3ProcDetalle.Credito = sValorAnt;
                    ioM3ProcDetalle.Accion = "ACT";
                    break;
                // Unknown actions put the raw value into Debito and keep the unknown action text
                // as Accion; Valor is left as it was.
                default:
                    ioM3ProcDetalle.Debito = ioM3PDetalleItems.Valor;
                    ioM3ProcDetalle.Credito = "0";
                    break;
            }
        }

        string fechaInicioInventario(M3PEncItems paramEncItems, string sConcepto, M3Procesos oM3Procesos)
            /* Busca el valor del concepto en los saldos de la ubicacion (por producto-lote); si es cero
               Arma el del día
            */
        {
            // Only M3FTrabajo.IdUbicPre is queried here, with no fallback to Ubic1 as in
            // CalcularPUltCompra.
            string sValorAct = GetConceptoM3SaldosItemUb(oM3Procesos.M3FTrabajo.IdUbicPre.ToString(), paramEncItems.IdProducto, paramEncItems.Lote, sConcepto);
            // Only the exact string "0" triggers today's date; any other result, including "0.00"
            // or an empty string, is returned as found.
            if (sValorAct != "0")
            {
                return sValorAct;
            }
            else
            {
                DateTime fechaDia = new DateTime();
                fechaDia = DateTime.Now;
                // In a .NET custom format string "/" is replaced by the current culture's date
                // separator, so the text may not contain slashes.
                return fechaDia.ToString("yyyy/MM/dd");
            }
        }

        /// <summary>
        /// Reads Valor from M3PDinamicas for the process IdM3, using the transaction's concept as
        /// Nombre. Opens its own connection and closes it before returning.
        /// </summary>
        string GetValorDinamica(M3TrxSaldos oM3TrxSaldos, M3Procesos oM3Procesos)
        {

            string sError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            string sValor = "";

            try
            {
                SqlCommand oCmdSelect = loSQL.crearComando(ref lError, ref sError);
                string sql = "select Valor from M3PDinamicas with(nolock) where Idkatios=@IDKATIOS and IdM3 =@IDM3 and Nombre=@NOMBRE  ";
                SqlParameter objParam = new SqlParameter();
                oCmdSelect.Parameters.Clear();
                objParam = oCmdSelect.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdSelect.Parameters.Add("@IDM3", SqlDbType.VarChar);
                objParam.Value = oM3Procesos.IdM3;
                objParam = oCmdSelect.Parameters.Add("@NOMBRE", SqlDbType.VarChar);
                objParam.Value = oM3TrxSaldos.Concepto;
                sValor = loSQL.sql_SeleccionValor(sql, oCmdSelect, ref lError, ref sError);

                // lError is not consulted; an empty result, whether from no row or a failed query,
                // is reported as "0", as is any exception.
                if (sValor == "")
                {
                    sValor = "0";
                }
            }
            catch
            {
                sValor = "0";
            }

            loSQL.closeConnection();
            return sValor;
        }

        /// <summary>
        /// Looks up the IdM3 of the process row with the given IdDiario on its own connection. It
        /// returns "" when the query yields nothing or throws; a null idDiario is sent as "".
        /// </summary>
        string GetIdM3ByIdDiario(string idDiario)
        {
            string sError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            string sValor = "";

            try
            {
                SqlCommand oCmdSelect = loSQL.crearComando(ref lError, ref sError);
                string sql = "select IdM3 from M3Procesos with(nolock) where Idkatios=@IDKATIOS and IdDiario =@IDDIARIO ";
                SqlParameter objParam = new SqlParameter();
                oCmdSelect.Parameters.Clear();
                objParam = oCmdSelect.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdSelect.Parameters.Add("@IDDIARIO", SqlDbType.VarChar);
                objParam.Value = (idDiario != null) ? idDiario : "";
                sValor = loSQL.sql_SeleccionValor(sql, oCmdSelect, ref lError, ref sError);
            }
            catch
            {
            }
            loSQL.closeConnection();
            return sValor;
        }

        /// <summary>
        /// Computes a weighted average unit value: stored value times stored quantity, plus
        /// incoming value times incoming quantity, divided by total quantity. Example: 10 in stock
        /// at 5 (50) plus 2 incoming at 8 (16) gives 66 / 12 = 5.5, and sValorAnt becomes "5".
        /// </summary>
        string CalcularPUltCompra(M3Procesos oM3Procesos, string sCurrentValor, M3PEncItems paramEncItems, M3TrxSaldos oM3TrxSaldos, ref string sValorAnt)
        {
            string sRetorno, sTotalCosto, sTotalExis, sValorInventario;
            string sValorConcepto, sValorCantidad = "0";

            // The incoming quantity is the header's CANTIDAD detail item; without one it stays
            // "0", and the result is then the stored value unchanged.
            M3PDetalleItems dCantidad = paramEncItems.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD");
            if (dCantidad!=null)
            {
                sValorCantidad = dCantidad.Valor;
            }

			// A preset location of -1 or 0 is treated as unset, so balances are read from the
			// process's Ubic1 instead.
			if (oM3Procesos.M3FTrabajo.IdUbicPre.ToString() == "-1" || oM3Procesos.M3FTrabajo.IdUbicPre.ToString() == "0")
            {
                sValorConcepto = GetConceptoM3SaldosItemUb(oM3Procesos.Ubic1.ToString(), paramEncItems.IdProducto, paramEncItems.Lote, oM3TrxSaldos.Concepto);
                sValorInventario = GetConceptoM3SaldosItemUb(oM3Procesos.Ubic1.ToString(), paramEncItems.IdProducto, paramEncItems.Lote, "CANTIDAD");
            }
            else
            {
                sValorConcepto = GetConceptoM3SaldosItemUb(oM3Procesos.M3FTrabajo.IdUbicPre.ToString(), paramEncItems.IdProducto, paramEncItems.Lote, oM3TrxSaldos.Concepto);
                sValorInventario = GetConceptoM3SaldosItemUb(oM3Procesos.M3FTrabajo.IdUbicPre.ToString(), paramEncItems.IdProducto, paramEncItems.Lote, "CANTIDAD");
            }

            // Falls back to the current value with sValorAnt "0" when any of the three values is
            // non-numeric or the stored value is zero or negative. The CANTIDAD value is parsed
            // without an isNumeric check, so it must be numeric whenever this branch runs.
            if (isNumeric(sCurrentValor) && isNumeric(sValorConcepto) && isNumeric(sValorInventario) && Double.Parse(sValorConcepto)>0)
            {
                sTotalCosto = (Double.Parse(sValorConcepto) * Double.Parse(sValorInventario)).ToString();
                sTotalExis = (Double.Parse(sCurrentValor) * Double.Parse(sValorCantidad)).ToString();
                // A total quantity of zero, for example 5 in stock and -5 incoming, returns "0"
                // instead of dividing by zero.
                if ((Double.Parse(sValorInventario) + Double.Parse(sValorCantidad)) != 0)
                {
                    sRetorno = ((Double.Parse(sTotalCosto) + Double.Parse(sTotalExis)) / (Double.Parse(sValorInventario) + Double.Parse(sValorCantidad))).ToString();
                }
                else
                {
                    sRetorno = "0";
                }
                sValorAnt = sValorConcepto;
            }
            else
            {
                sRetorno = sCurrentValor;
                sValorAnt = "0";
            }
            return sRetorno;
        }
	
        /// <summary>
        /// Compares the item with the same header ID and concept in the previous process. When both
        /// values are numeric it returns their difference, e.g. current 30 and previous 25 gives
        /// "5", and leaves sValorAnt untouched.
        /// </summary>
        public string GetValorAnterior(M3Procesos oM3ProcesosAnt, M3PEncItems paramEncItems, M3PDetalleItems ioM3PDetalleItems, ref string sValorAnt)
        {
            if (oM3ProcesosAnt != null)
            {
                M3PEncItems encAnterior = oM3ProcesosAnt.M3ENC.Find(enc => enc.ID == paramEncItems.ID);
                if (encAnterior != null)
                {
                    M3PDetalleItems itemAnterior = encAnterior.DetalleItems.Find(det => det.NombreConcepto == ioM3PDetalleItems.NombreConcepto);
                    if (itemAnterior != null)
                    {
                        if (isNumeric(itemAnterior.Valor) && isNumeric(ioM3PDetalleItems.Valor))
                        {
                            return (Double.Parse(ioM3PDetalleItems.Valor) - Double.Parse(itemAnterior.Valor)).ToString();
                        }
                        else
                        {
                            // For non-numeric values, such as dates, no difference can be taken,
                            // so the previous raw value goes out through sValorAnt and the current
                            // value is returned unchanged.
                            sValorAnt = itemAnterior.Valor;
                            return ioM3PDetalleItems.Valor;
                        }
                    }
                }
            }
            // With no previous process, header or concept, the current value is returned and
            // sValorAnt keeps whatever the caller passed.
            return ioM3PDetalleItems.Valor;
        }

        /// <summary>
        /// Uses Double.TryParse with the current culture after trimming, so sValor must not be
        /// null, since Trim would throw. Whitespace-only or empty input returns false.
        /// </summary>
        public bool isNumeric(string sValor)
        {
            double fValue;
            if (Double.TryParse(sValor.Trim(), out fValue))
            {
               return true;
            }
            else
            {
               return false;
            }
        }

        /// <summary>
        /// Runs m3_detalleProcesoByProceso on its own connection and returns its XML, or a
        /// RESPUESTA error document. The connection is closed after the try/catch, so it is closed
        /// on the error paths too.
        /// </summary>
        public XmlDocument m3_detalleProcesoByProceso(string id_proceso, string id_m3)
        {
            XmlDocument xmlRetorna;

            GSQL loSQL = new GSQL(gsConexion);
            try
            {
                long lError = 0;
                string sError = "";

                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);

                SqlParameter objParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_detalleProcesoByProceso";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                objParam.Value = id_proceso;
                objParam = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                objParam.Value = id_m3;
                xmlRetorna = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                // A RESPUESTA element without children counts as failure; if GSQL reported no
                // error, code 1000 is used with its possibly empty description.
                if (lError != 0 || !xmlRetorna.SelectSingleNode("RESPUESTA").HasChildNodes)
                {
                    lError = (lError == 0) ? 1000 : lError;
                    xmlRetorna = new XmlDocument();
                    xmlRetorna.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                // Any exception replaces the result with a fixed 9999 error document.
                xmlRetorna = new XmlDocument();
                xmlRetorna.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
            }
            loSQL.closeConnection();
            return xmlRetorna;
        }

        /// <summary>
        /// Runs validarExistenciaProceso through the V2 XML reader and returns its result, or an
        /// error document when the call fails or finds nothing.
        /// </summary>
        public XmlDocument validarExistenciaProceso(string idM3, string idProceso)
        {
            XmlDocument xmlRetorna;
            try
            {
                GSQL loSQL = new GSQL(gsConexion);

                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter objParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "validarExistenciaProceso";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                objParam.Value = idProceso;
                objParam = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                objParam.Value = idM3;
                xmlRetorna = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();
                // The emptiness test is on text content, so a RESPUESTA whose rows carry only
                // attributes also counts as no records and yields 1001.
                if (lError != 0 || xmlRetorna.SelectSingleNode("/RESPUESTA").InnerText == "")
                {
                    xmlRetorna = new XmlDocument();
                    if (lError != 0)
                        xmlRetorna.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    else
                        xmlRetorna.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - validarExistenciaProceso</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                xmlRetorna = new XmlDocument();
                xmlRetorna.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
            }
            return xmlRetorna;
        }


        /// <summary>
        /// Loads the item headers for a file path, location and filters through getM3EncFromFile,
        /// using the caller's command and connection without closing them. Errors go into the ref
        /// lError and sError; the list is then whatever a new ListM3PEncItems holds.
        /// </summary>
        public List<M3PEncItems> getM3EncFromFile(string pathFile, double ubicacion, string aplTotal, string filtroAdicAtributo, string filtroAdicValor, string tipoSaldo, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            XmlDocument xmlRetorna;
            ListM3PEncItems oM3PEncItems = new ListM3PEncItems();
            try
            {
		// Trace entries are written on entry, on failure and on exit, including after a caught
		// exception.
		Trace.we7Trace.GetInstance.escribir(1, "getM3EncFromFile", "Entro" );
                SqlParameter objParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getM3EncFromFile";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@PATHFILE", SqlDbType.VarChar);
                objParam.Value = pathFile;
                objParam = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                objParam.Value = ubicacion;
                objParam = oCmdEjecutar.Parameters.Add("@APLTOTAL", SqlDbType.VarChar);
                objParam.Value = aplTotal;
                objParam = oCmdEjecutar.Parameters.Add("@FILTROADICATRIBUTO", SqlDbType.VarChar);
                objParam.Value = filtroAdicAtributo;
                objParam = oCmdEjecutar.Parameters.Add("@FILTROADICVALOR", SqlDbType.VarChar);
                objParam.Value = filtroAdicValor;
                objParam = oCmdEjecutar.Parameters.Add("@TIPOSALDO", SqlDbType.VarChar);
                objParam.Value = tipoSaldo;
                xmlRetorna = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                // A missing or childless RESPUESTA is a failure as well as a GSQL error. The
                // no-records code 1001 is set only when GSQL left lError at 0, so a real error
                // code is not overwritten.
                if (lError != 0 || xmlRetorna.SelectSingleNode("/RESPUESTA") == null || ( xmlRetorna.SelectSingleNode("/RESPUESTA").HasChildNodes == false))
                {
		    Trace.we7Trace.GetInstance.escribir(1, "getM3EncFromFile", "lError- " + lError );

		    Trace.we7Trace.GetInstance.escribir(1, "getM3EncFromFile", "sError- " + sError );
                    if (lError == 0)
                    {
                        lError = 1001;
                        sError = "CONSULTA SIN REGISTROS";
                    }
                }
                else
                {
                    // Only a successful, non-empty response is parsed into header items.
                    oM3PEncItems = oM3PEncItems.cargarDesdeXML(xmlRetorna);
                }

            }
            catch (Exception e)
            {
                // An error code set before the exception is kept; otherwise 9999 with the
                // exception message.
                lError = (lError != 0) ? lError : 9999;
                sError = e.Message;
		Trace.we7Trace.GetInstance.escribir(1, "getM3EncFromFile", "Exception- " + e.Message );
            }
	Trace.we7Trace.GetInstance.escribir(1, "getM3EncFromFile", "Salio" );

            return oM3PEncItems.M3PEncItems;
        }


        /// <summary>
        /// Same flow as getM3EncFromFile, adding a date parameter, with no trace output; the
        /// caller's command and connection are left open.
        /// </summary>
        public List<M3PEncItems> getM3EncFromFileWithFecha(string pathFile, double ubicacion, string fecha, string aplTotal, string filtroAdicAtributo, string filtroAdicValor, string tipoSaldo, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            XmlDocument xmlRetorna;
            ListM3PEncItems oM3PEncItems = new ListM3PEncItems();
            try
            {
                SqlParameter objParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getM3EncFromFileWithFecha";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@PATHFILE", SqlDbType.VarChar);
                objParam.Value = pathFile;
                objParam = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                objParam.Value = ubicacion;
                objParam = oCmdEjecutar.Parameters.Add("@FECHA", SqlDbType.VarChar);
                objParam.Value = fecha;
                objParam = oCmdEjecutar.Parameters.Add("@APLTOTAL", SqlDbType.VarChar);
                objParam.Value = aplTotal;
                objParam = oCmdEjecutar.Parameters.Add("@FILTROADICATRIBUTO", SqlDbType.VarChar);
                objParam.Value = filtroAdicAtributo;
                objParam = oCmdEjecutar.Parameters.Add("@FILTROADICVALOR", SqlDbType.VarChar);
                objParam.Value = filtroAdicValor;
                objParam = oCmdEjecutar.Parameters.Add("@TIPOSALDO", SqlDbType.VarChar);
                objParam.Value = tipoSaldo;
                xmlRetorna = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                // The same three failure conditions as getM3EncFromFile apply, with 1001 set only
                // when no error code was already reported.
                if (lError != 0 || xmlRetorna.SelectSingleNode("/RESPUESTA") == null || (xmlRetorna.SelectSingleNode("/RESPUESTA").HasChildNodes == false))
                {
                    if (lError == 0)
                    {
                        lError = 1001;
                        sError = "CONSULTA SIN REGISTROS";
                    }
                }
                else
                {
                    oM3PEncItems = oM3PEncItems.cargarDesdeXML(xmlRetorna);
                }

            }
            catch (Exception e)
            {
                lError = (lError != 0) ? lError : 9999;
                sError = e.Message;
            }
            return oM3PEncItems.M3PEncItems;
        }


        /// <summary>
        /// Same flow as getM3EncFromFile with only the path and location as filters, calling
        /// getM3EncFromFileWithoutCP.
        /// </summary>
        public List<M3PEncItems> getM3EncFromFileWithoutCP(string pathFile, double ubicacion, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            XmlDocument xmlRetorna;
            ListM3PEncItems oM3PEncItems = new ListM3PEncItems();
            try
            {
                SqlParameter objParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getM3EncFromFileWithoutCP";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@PATHFILE", SqlDbType.VarChar);
                objParam.Value = pathFile;
                objParam = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                objParam.Value = ubicacion;
                xmlRetorna = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0 || xmlRetorna.SelectSingleNode("/RESPUESTA") == null || (xmlRetorna.SelectSingleNode("/RESPUESTA").HasChildNodes == false))
                {
                    if (lError == 0)
                    {
                        lError = 1001;
                        sError = "CONSULTA SIN REGISTROS";
                    }
                }
                else
                {
                    oM3PEncItems = oM3PEncItems.cargarDesdeXML(xmlRetorna);
                }

            }
            catch (Exception e)
            {
                lError = (lError != 0) ? lError : 9999;
                sError = e.Message;
            }
            return oM3PEncItems.M3PEncItems;
        }

        /// <summary>
        /// Loads item headers for a location through getM3EncFromNegativosUbi, with the same
        /// empty-result (1001) and exception (9999) handling as the other loaders.
        /// </summary>
        public List<M3PEncItems> getM3EncFromNegativosUbi(string ubicacion, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            XmlDocument xmlRetorna;
            ListM3PEncItems oM3PEncItems = new ListM3PEncItems();
            try
            {
                SqlParameter objParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getM3EncFromNegativosUbi";
                objParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                objParam.Value = gsIdkatios;
                objParam = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                objParam.Value = ubicacion;
                xmlRetorna = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0 || xmlRetorna.SelectSingleNode("/RESPUESTA") == null || (xmlRetorna.SelectSingleNode("/RESPUESTA").HasChildNodes == false))
                {
                    if (lError == 0)
                    {
                        lError = 1001;
                        sError = "CONSULTA SIN REGISTROS";
                    }
                }
                else
                {
                    oM3PEncItems = oM3PEncItems.cargarDesdeXML(xmlRetorna);
                }

            }
            catch (Exception e)
            {
                lError = (lError != 0) ? lError : 9999;
                sError = e.Message;
            }

            return oM3PEncItems.M3PEncItems;
        }
    }
}
