/*
 * Moves loyalty and account balances and records each movement: stored procedures update or insert
 * per-document balances, a diary transaction is created for the movement, and processing header
 * and detail items tie it to the M3 process that caused it. Most public methods open their own
 * GSQL connection from gsConexion and close it before returning, while debitar_fidelizacion, the
 * stored-procedure overload of actualizar_saldo_fidelizacion, crearTransaccionDiario_padre and
 * generate_documento_saldo work on a SqlCommand and transaction owned by the caller. XML results
 * are RESPUESTA documents whose ERROR child is "0" on success, and each step checks that code
 * before the next one runs, so the first failure skips the rest and the transaction owner rolls
 * back. The JSON methods answer with a JObject holding either data or an Error message.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Xml;
using WE8Generales;
using WE8Persistencia;
using M3.Models.Acciones.Fidelizacion;

namespace M3.Negocio.Acciones.Fidelizacion
{
    public class M3FidelizacionRN
    {
        /// <summary>
        /// Supplied by the caller; the flows call GetIdTrxPPalByName, m3_insert_saldo_x_cuenta,
        /// m3_update_saldo_x_cuenta and M3_AddEncItems on it.
        /// </summary>
        private readonly RNM3 goRNM3;
        private readonly string gsIdkatios;

        /// <summary>
        /// Used only by the constructors to resolve gsConexion.
        /// </summary>
        private WE8Persistencia.conectBD goConectBD;
        /// <summary>
        /// Fixed at construction, so one instance always targets one database; each self-contained
        /// method builds a fresh GSQL from it.
        /// </summary>
        private readonly string gsConexion;
        /// <summary>
        /// Active document number and type forwarded to crearTransaccionDiario by
        /// debitar_fidelizacion and by the actualizar_saldo_fidelizacion overload taking an
        /// M3Procesos; both are empty after the two-argument constructor.
        /// </summary>
        private readonly string gsNdocActivo;
        private readonly string gsTdocActivo;

        /// <summary>
        /// Used by m3_generar_bono_devolucion for its initial success response and its "bond
        /// already used" error.
        /// </summary>
        private ClassError oError = new ClassError();

        /// <summary>
        /// The parameters arrive as type then number and land in gsTdocActivo and gsNdocActivo,
        /// which later fill the active-document arguments of diary entries.
        /// </summary>
        public M3FidelizacionRN(RNM3 oRNM3, string sIdLorrinix,string giTdocActivo, string giNdocActivo)
        {
            goRNM3 = oRNM3;
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;

            // The connection string is looked up once here through conectBD for the tenant and
            // reused by every later method.
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        /// <summary>
        /// For callers with no active document: diary entries then receive empty TDoc and NDoc
        /// values.
        /// </summary>
        public M3FidelizacionRN(RNM3 oRNM3, string sIdLorrinix)
        {
            goRNM3 = oRNM3;
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = "";
            gsTdocActivo = "";
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        /// <summary>
        /// Debits a loyalty balance inside the caller's transaction, taking the amount from the
        /// process dynamic FIDELIZACION and the balance document from DOCFIDELIZACION. Nothing is
        /// committed here; the caller owns oCmdEjecutar and must commit or roll back from the
        /// returned ERROR. On success one header with one detail is appended to olM3PEncItems and
        /// idIDEncabezado grows by one, so repeated calls by the same caller number their headers
        /// consecutively.
        /// </summary>
        public XmlDocument debitar_fidelizacion(M3.Models.Registro.M3Procesos oM3Procesos, string id_diario_padre, SqlCommand oCmdEjecutar, GSQL loSQL, ref List<Models.Procesamiento.M3_ProcEncItems> olM3PEncItems, ref double idIDEncabezado)
        {
            XmlDocument xmlResp = new XmlDocument();

            try
            {
                string id_trans_admin = goRNM3.GetIdTrxPPalByName("DEFAULT", "FIDELIZACION");
                // nombre_cuenta receives the FIDELIZACION value, which is parsed below as the
                // amount; Find returns null when the dynamic is absent and ?. keeps it null.
                string nombre_cuenta = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "FIDELIZACION")?.Valor;
                string documento = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "DOCFIDELIZACION")?.Valor; 
                // Detail numbering starts at 1 for the single detail this call adds.
                double dIdDetalle = 1;

                // A missing DOCFIDELIZACION or a non-numeric FIDELIZACION value skips the debit
                // and falls through to a plain ERROR 0, so the caller sees nothing to do rather
                // than an error.
                if (documento != null)
                {
                    // TryParse uses the current culture; "1500" becomes 1500.0 and is passed on
                    // unchanged as the movement amount.
                    if (double.TryParse(nombre_cuenta, out double dbl_valor))
                    {
                        // Uses the "*" default account name of the stored-procedure overload on
                        // the caller's command, so the update joins the caller's transaction.
                        xmlResp = actualizar_saldo_fidelizacion(documento, dbl_valor, oCmdEjecutar, loSQL);

                        // A failed update skips the diary and item steps, and its error document
                        // is what the return below hands back.
                        if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") //paso actualizar saldo
                        {
                            RNDiario oDiario = new RNDiario(gsIdkatios);

                            // The entry is created under id_diario_padre and references the
                            // process as TDoc-NDoc, e.g. TDoc "X" and NDoc "42" give "X-42".
                            xmlResp = oDiario.crearTransaccionDiario(id_trans_admin, dbl_valor, oM3Procesos.TDoc + "-" + oM3Procesos.NDoc, "Debitar Fidelizacion", "6901", "", "", oCmdEjecutar, "H", id_diario_padre, "", "", gsTdocActivo, gsNdocActivo, "", "", "", "<CATEGORIAS></CATEGORIAS>", oM3Procesos.Ubic1.ToString(), oM3Procesos.IDHub.ToString(), "", null);

                            // The header takes the IdDiario attribute of the new diary transaction
                            // and the caller's current idIDEncabezado value.
                            Models.Procesamiento.M3_ProcEncItems oM3_ProcEncItems = LoadProcesamientoEncabezado(oM3Procesos, documento, xmlResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").InnerText, idIDEncabezado, dbl_valor, "FIDELIZACION");

                            LoadProcesamientoDetalle(ref oM3_ProcEncItems, documento, dbl_valor, ref dIdDetalle, "FIDELIZACION");

                            olM3PEncItems.Add(oM3_ProcEncItems);

                            // Advanced only after the header is built, so the next call gets the
                            // following number.
                            idIDEncabezado = idIDEncabezado + 1;
                        }
                        return xmlResp;
                    }
                }
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            }
            catch (Exception ex)
            {
                // Any exception becomes error 9999 with the exception message; the caller's
                // transaction is left for the caller to roll back.
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + 9999 + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>"); //error bare catch
            }
            return xmlResp;
        }
        /// <summary>
        /// Moves a named balance by valor_movimiento and records it: stored-procedure update, diary
        /// entry, then header and detail saved through M3_AddEncItems. With loSQL null the method
        /// opens its own GSQL transaction and commits or rolls back and closes it at the end; when
        /// the caller passes loSQL and oCmdEjecutar, those steps are left to the caller.
        /// actualizarSaldosFidelizacion uses the second form to run many movements in one
        /// transaction.
        /// </summary>
        public System.Xml.XmlDocument actualizar_saldo_fidelizacion(string documento, string nombre_cuenta, double valor_movimiento, Models.Registro.M3Procesos proceso, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            Int64 iError = 0;

            string sError = "";
            string id_trans_admin;
            string sIdDiario = "";

            double dIdDetalle = 1;
            // Starts true for the caller-supplied case and is set false only when this method
            // opens its own transaction below; commit, rollback and close at the end run only
            // while it is false.
            bool gsConexionPropia = true;

            if (loSQL == null)
            {
                loSQL = new GSQL(gsConexion);
                // oCmdEjecutar is replaced by the new transaction's command, so a command passed
                // alongside a null loSQL is not used.
                oCmdEjecutar = loSQL.crearTransaccion(ref iError, ref sError);

                gsConexionPropia = false;
            }

            XmlDocument xmlResp;
            M3.Models.Procesamiento.M3_ProcEncItems ioM3Penc = new Models.Procesamiento.M3_ProcEncItems();

            try
            {
                // The diary transaction definition is looked up by the account name, so the
                // account being moved decides which transaction is posted.
                id_trans_admin = goRNM3.GetIdTrxPPalByName("DEFAULT", nombre_cuenta);

                // Calls the stored-procedure overload on the same command, passing nombre_cuenta
                // instead of the "*" default.
                xmlResp = actualizar_saldo_fidelizacion(documento, valor_movimiento, oCmdEjecutar, loSQL, nombre_cuenta);
                Trace.we7Trace.GetInstance.escribir(1, "actualizar_saldo_fidelizacion", "Respuesta SP actualizar_saldo_fidelizacion: " + xmlResp.OuterXml);


                if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") //paso actualizar saldo
                {
                    RNDiario oDiario = new RNDiario(gsIdkatios);
                    // Positive amounts get the debit label; zero and negative amounts the credit
                    // label. The signed amount is passed in both cases, e.g. -50 reaches the diary
                    // as -50 with the credit label.
                    if (valor_movimiento > 0)
                    {
                        xmlResp = oDiario.crearTransaccionDiario(id_trans_admin, valor_movimiento, proceso.TDoc + "-" + proceso.NDoc, "Debitar Fidelizacion", "6901", "", "", oCmdEjecutar, "H", proceso.IDDiario, "", "", gsTdocActivo, gsNdocActivo, "", "", "", "<CATEGORIAS></CATEGORIAS>", proceso.Ubic1.ToString(), proceso.IDHub.ToString(), "", null);
                    }
                    else
                    {
                        xmlResp = oDiario.crearTransaccionDiario(id_trans_admin, valor_movimiento, proceso.TDoc + "-" + proceso.NDoc, "Acreditar Fidelizacion", "6901", "", "", oCmdEjecutar, "H", proceso.IDDiario, "", "", gsTdocActivo, gsNdocActivo, "", "", "", "<CATEGORIAS></CATEGORIAS>", proceso.Ubic1.ToString(), proceso.IDHub.ToString(), "", null);
                    }

                    Trace.we7Trace.GetInstance.escribir(1, "actualizar_saldo_fidelizacion", "Respuesta crearTransaccionDiario: " + xmlResp.OuterXml);

                    // The diary result counts as good only when ERROR is 0 and both Ctivo and
                    // IdDiario attributes exist; otherwise the 555 response below replaces it.
                    if (xmlResp.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && xmlResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && xmlResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                    {
                        sIdDiario = xmlResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;
                        // The header gets a fixed IdEncabezado of 1 and the absolute amount, the
                        // detail the signed one: for -50 the header shows 50 and the detail has
                        // Accion "-", Debito "0" and Credito "-50".
                        ioM3Penc = LoadProcesamientoEncabezado(proceso, documento, sIdDiario, 1, Math.Abs(valor_movimiento), "FIDELIZACION");
                        LoadProcesamientoDetalle(ref ioM3Penc, documento, valor_movimiento, ref dIdDetalle, nombre_cuenta);

                        // iError and sError are passed by reference, so a code M3_AddEncItems
                        // leaves in iError is the one the catch reports if a later step throws.
                        xmlResp = goRNM3.M3_AddEncItems(proceso, ioM3Penc, oCmdEjecutar, ref iError, ref sError, loSQL);
                        Trace.we7Trace.GetInstance.escribir(1, "actualizar_saldo_fidelizacion", "Respuesta M3_AddEncItems: " + xmlResp.OuterXml);
                    }
                    else
                    {
                        xmlResp = new XmlDocument();
                        xmlResp.LoadXml(@"<RESPUESTA><ERROR>555</ERROR><DESCRIPCION>ERROR A CREAR EL DIARIO</DESCRIPCION></RESPUESTA>");
                    }
                }
                // This check also sees the stored-procedure error when the first update failed,
                // because xmlResp still holds it; then neither the marker row nor the success
                // answer is written.
                if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") //todo paso
                {
                    // When the process carries a MONEDEROREVERSADO dynamic, a row with value '1'
                    // is inserted for this IdM3 and TMIdProceso in the same transaction. The
                    // command is switched to text and its parameters cleared first, because the
                    // stored-procedure steps above left their own settings on the shared command.
                    if (proceso.lM3PDinamicas.Find(x => x.Nombre == "MONEDEROREVERSADO") != null)
                    {
                        oCmdEjecutar.CommandType = System.Data.CommandType.Text;
                        oCmdEjecutar.Parameters.Clear();
                        oCmdEjecutar.CommandText = "INSERT INTO M3PDINAMICAS VALUES(@IDKATIOS,@IDM3,@IDPROCESO,'MONEDEROREVERSADO','1')";
                        oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", Convert.ToString(gsIdkatios));
                        oCmdEjecutar.Parameters.AddWithValue("@IDM3", Convert.ToString(proceso.IdM3));
                        oCmdEjecutar.Parameters.AddWithValue("@IDPROCESO", Convert.ToString(proceso.TMIdProceso));
                        oCmdEjecutar.ExecuteNonQuery();
                    }

                    xmlResp = new XmlDocument();
                    // The success answer carries the new diary id in DESCRIPCION, which the diary
                    // step set before this point.
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + sIdDiario + "</DESCRIPCION></RESPUESTA>");
                }


            }
            catch (Exception ex) //error en MS de actualizar saldo
            {
                // Keeps a code already reported through iError and falls back to 9999 otherwise.
                iError = iError == 0 ? 9999 : iError;
                xmlResp = new XmlDocument();
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + iError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(0, "actualizar_saldo_fidelizacion", "Catch: " + ex.Message);
            }

            // Commit or rollback depends solely on the final ERROR text, and both apply only to a
            // transaction this method opened itself.
            if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                if (!gsConexionPropia) oCmdEjecutar.Transaction.Commit();
            }
            else
            {
                if (!gsConexionPropia) oCmdEjecutar.Transaction.Rollback();
            }

            if (!gsConexionPropia) loSQL.closeConnection();

            return xmlResp;
        }
        /// <summary>
        /// Runs the stored procedure actualizar_saldo_fidelizacion on the command it is given, so
        /// it joins whatever transaction that command carries, and it overwrites the command's
        /// type, text and parameters. The procedure's rows are discarded: the answer is reduced to
        /// ERROR 0 or to the lError and sError set by GSQL. debitar_fidelizacion relies on the "*"
        /// default for nombre_cuenta.
        /// </summary>
        public XmlDocument actualizar_saldo_fidelizacion(string documento, double valor_movimiento, SqlCommand oCmdEjecutar, GSQL loSQL, string nombre_cuenta = "*")
        {
            string sError = "";
            Int64 lError = 0;



            XmlDocument xmlResp = new XmlDocument();

            try
            {
                SqlParameter sqlParam;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "actualizar_saldo_fidelizacion";

                sqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmdEjecutar.Parameters.Add("@DOCUMENTO", System.Data.SqlDbType.VarChar);
                sqlParam.Value = documento;

                sqlParam = oCmdEjecutar.Parameters.Add("@VALORCUENTA", System.Data.SqlDbType.Decimal);
                sqlParam.Value = valor_movimiento;

                sqlParam = oCmdEjecutar.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = nombre_cuenta;

                xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);


                // Only the error code decides the outcome; no content of the returned rows is
                // checked.
                if (lError != 0)
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex) //erro bare catch
            {
                // A code already set by GSQL is kept; otherwise 9999.
                lError = lError != 0 ? lError : 9999;
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlResp;
        }

        /// <summary>
        /// Builds one processing header linking the diary transaction to the process through IdM3
        /// and TMIdProceso and to the balance document as IdEntidad; referencia labels the kind of
        /// movement. Details are added afterwards by LoadProcesamientoDetalle.
        /// </summary>
        private Models.Procesamiento.M3_ProcEncItems LoadProcesamientoEncabezado(Models.Registro.M3Procesos oM3Procesos, string documento, string id_diario, double idIDEncabezado, double valor_enc,string referencia)
        {
            Models.Procesamiento.M3_ProcEncItems oM3_ProcEncItems = new Models.Procesamiento.M3_ProcEncItems();
            oM3_ProcEncItems.IdEncabezado = idIDEncabezado;
            oM3_ProcEncItems.IdDiario = id_diario;
            oM3_ProcEncItems.Referencia = referencia;
            oM3_ProcEncItems.IdEntidad = documento;
            oM3_ProcEncItems.IdM3 = oM3Procesos.IdM3;
            oM3_ProcEncItems.IdProceso = oM3Procesos.TMIdProceso;
            oM3_ProcEncItems.Valor = valor_enc;
            return oM3_ProcEncItems;
        }
        /// <summary>
        /// Appends one detail to the header and advances dIdDetalle, so calls sharing a counter
        /// number details 1, 2, 3. The sign picks the columns: 30 gives Accion "+", Debito "30",
        /// Credito "0"; -30 gives Accion "-", Debito "0", Credito "-30"; zero counts as positive.
        /// The document goes into NombreConcepto and the account name into Memo.
        /// </summary>
        private void LoadProcesamientoDetalle(ref Models.Procesamiento.M3_ProcEncItems oM3_ProcEncItems, string documento, double valor, ref double dIdDetalle, string nombre_cuenta)
        {
            Models.Procesamiento.M3_ProcDetalle oM3_ProcDet = new Models.Procesamiento.M3_ProcDetalle();
            // ToString uses the current culture, so a fractional amount is written with that
            // culture's decimal separator.
            oM3_ProcDet.Valor = Math.Abs(valor).ToString();
            oM3_ProcDet.NombreConcepto = documento;
            oM3_ProcDet.IdDetalle = dIdDetalle;
            oM3_ProcDet.Memo = nombre_cuenta;
            if (valor >= 0)
            {
                oM3_ProcDet.Accion = "+";
                oM3_ProcDet.Debito = valor.ToString();
                oM3_ProcDet.Credito = "0";
            }
            else
            {
                oM3_ProcDet.Accion = "-";
                oM3_ProcDet.Debito = "0";
                oM3_ProcDet.Credito = valor.ToString();
            }
            dIdDetalle = dIdDetalle + 1;
            oM3_ProcEncItems.Detalles.Add(oM3_ProcDet);
        }
        /// <summary>
        /// Inserts a balance row for one document and account through m3InsertSaldoXCuenta on its
        /// own connection, without a transaction, and reduces the outcome to ERROR 0 or the GSQL
        /// error. The connection is closed after both outcomes.
        /// </summary>
        public XmlDocument m3InsertSaldoXCuenta(M3SaldosXCuenta saldo_cuenta)
        {
            string sQuery = "";
            Int64 lError = 0;

            GSQL loSQL = new GSQL(gsConexion);
            // sQuery serves as the error-text buffer: crearComando and the query call write their
            // error description into it, and that text is reported as DESCRIPCION.
            SqlCommand oCmd = loSQL.crearComando(ref lError, ref sQuery);

            XmlDocument xmlResp = new XmlDocument();
            try
            {
                SqlParameter sqlParam;
                oCmd.Parameters.Clear();
                oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                oCmd.CommandText = "m3InsertSaldoXCuenta";

                sqlParam = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmd.Parameters.Add("@DOCUMENTO", System.Data.SqlDbType.VarChar);
                sqlParam.Value = saldo_cuenta.Documento;

                sqlParam = oCmd.Parameters.Add("@TDOCTITULAR", System.Data.SqlDbType.VarChar);
                sqlParam.Value = saldo_cuenta.TDocTitular;

                sqlParam = oCmd.Parameters.Add("@NDOCTITULAR", System.Data.SqlDbType.VarChar);
                sqlParam.Value = saldo_cuenta.NDocTitular;

                sqlParam = oCmd.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = saldo_cuenta.NomCuenta;

                sqlParam = oCmd.Parameters.Add("@VALCUENTA", System.Data.SqlDbType.Decimal);
                sqlParam.Value = saldo_cuenta.ValCuenta;

                xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, ref lError, ref sQuery, false, false);
                // The two checks are exclusive, so exactly one of them replaces whatever rows the
                // procedure returned.
                if (lError == 0) //todo bien
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                if (lError != 0) //error
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sQuery + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex) //error
            {
                lError = lError != 0 ? lError : 9999;
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>"); //bare catch de error
            }

            loSQL.closeConnection();

            return xmlResp;
        }
        /// <summary>
        /// Issues an authorization code for a document and account: a 6-digit code is drawn from
        /// RNGCryptoServiceProvider, passed through EncripcionClave and stored by
        /// M3_ADDCuentasAutorizacion with the current time. The plain code is then written into the
        /// Valor attribute of the returned M3CuentasAutorizacion node, so the caller receives the
        /// plain code while the procedure received the transformed value.
        /// </summary>
        public XmlDocument generacionAutorizacionM3Cuentas(string documento, string nom_cuenta)
        {
            string sQuery = "";
            Int64 lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmd = loSQL.crearComando(ref lError, ref sQuery);
            XmlDocument xmlResp = new XmlDocument();
            try
            {
                DateTime fecha_inicio = DateTime.Now;
                WE7EncCLV.EncClv oEncriptador = new WE7EncCLV.EncClv();
                byte[] bytesAleatorios = new byte[4];
                using (System.Security.Cryptography.RNGCryptoServiceProvider oRng = new System.Security.Cryptography.RNGCryptoServiceProvider())
                {
                    oRng.GetBytes(bytesAleatorios);
                }
                // The 32-bit random value modulo 999999 lies in 0..999998 and is zero-padded to
                // six digits, e.g. 1000005 % 999999 = 6 gives "000006".
                string vlrAutorizacion = (BitConverter.ToUInt32(bytesAleatorios, 0) % 999999).ToString("000000");
                string strEncVal = oEncriptador.EncripcionClave(vlrAutorizacion);
                SqlParameter sqlParam;
                oCmd.Parameters.Clear();
                oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                oCmd.CommandText = "M3_ADDCuentasAutorizacion";

                sqlParam = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmd.Parameters.Add("@DOCUMENTO", System.Data.SqlDbType.VarChar);
                sqlParam.Value = documento;

                sqlParam = oCmd.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = nom_cuenta;

                sqlParam = oCmd.Parameters.Add("@FECHAINICIO", System.Data.SqlDbType.DateTime);
                sqlParam.Value = fecha_inicio;

                sqlParam = oCmd.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar);
                sqlParam.Value = strEncVal;


                xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmd, ref lError, ref sQuery, false, false);
                if (lError != 0) //error
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sQuery + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // A success answer without an M3CuentasAutorizacion node under RESPUESTA is
                    // reported as structure error 111.
                    XmlNode node = xmlResp.SelectSingleNode("RESPUESTA/M3CuentasAutorizacion");
                    if (node != null)
                    {
                        // The node must carry a Valor attribute; when it is absent the indexer
                        // yields null, the assignment throws and the catch reports 9999.
                        node.Attributes["Valor"].Value = vlrAutorizacion;
                    }
                    else
                    {
                        xmlResp.LoadXml(@"<RESPUESTA><ERROR>111</ERROR><DESCRIPCION>ERROR EN LA ESTRUCTURA</DESCRIPCION></RESPUESTA>"); //error de estructura
                    }
                }
            }
            catch (Exception ex) //error
            {
                lError = lError != 0 ? lError : 9999;
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>"); //bare catch de error
            }
            loSQL.closeConnection();
            return xmlResp;
        }
        /// <summary>
        /// Checks a code entered by the user: it passes through the same EncripcionClave as in
        /// generacionAutorizacionM3Cuentas, so the procedure receives the transformed value, not
        /// the plain code. ERROR 0 means the procedure returned an M3CuentasAutorizacion node with
        /// non-empty text; database failures carry the GSQL code.
        /// </summary>
        public XmlDocument validacionAutorizacionM3Cuentas(string documento, string nom_cuenta, string codigoAutorizacion)
        {
            string sQuery = "";
            Int64 lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmd = loSQL.crearComando(ref lError, ref sQuery);
            XmlDocument xmlResp = new XmlDocument();
            try
            {
                WE7EncCLV.EncClv oEncriptador = new WE7EncCLV.EncClv();
                string strEncVal = oEncriptador.EncripcionClave(codigoAutorizacion);
                SqlParameter sqlParam;
                oCmd.Parameters.Clear();
                oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                oCmd.CommandText = "validacionAutorizacionM3Cuentas";

                sqlParam = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmd.Parameters.Add("@DOCUMENTO", System.Data.SqlDbType.VarChar);
                sqlParam.Value = documento;

                sqlParam = oCmd.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = nom_cuenta;

                sqlParam = oCmd.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar);
                sqlParam.Value = strEncVal;

                xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmd, ref lError, ref sQuery, false, false);
                if (lError != 0) //error
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sQuery + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    XmlNode node = xmlResp.SelectSingleNode("RESPUESTA/M3CuentasAutorizacion");
                    // Both a missing node and a node with empty InnerText count as a rejected
                    // code, answered as ERROR 1.
                    if (node != null && node.InnerText != "")
                    {                       
                        xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                        
                    }
                    else
                    {
                        xmlResp.LoadXml(@"<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR AL AUTORIZAR</DESCRIPCION></RESPUESTA>"); 
                    }
                }
            }
            catch (Exception ex) //error
            {
                lError = lError != 0 ? lError : 9999;
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>"); //bare catch de error
            }
            loSQL.closeConnection();
            return xmlResp;
        }
        /// <summary>
        /// Looks up the balance of a document and account through get_saldo_doc_fidelizacion and
        /// returns the procedure's rows unchanged on success. An empty RESPUESTA becomes error
        /// 1111, whose DESCRIPCION is whatever sQuery holds, empty when GSQL wrote nothing.
        /// </summary>
        public XmlDocument validate_doc_fidelizacion(string documento, string nom_cuenta)
        {
            string sQuery = "";
            Int64 lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sQuery);
            XmlDocument xmlResp = new XmlDocument();
            try
            {
                SqlParameter sqlParam;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_saldo_doc_fidelizacion";

                sqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmdEjecutar.Parameters.Add("@DOCUMENTO", System.Data.SqlDbType.VarChar);
                sqlParam.Value = documento;

                sqlParam = oCmdEjecutar.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = nom_cuenta;

                xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sQuery, false, false);

                if (lError == 0)
                {
                    // Only the emptiness of RESPUESTA is tested; any content at all counts as a
                    // found balance.
                    if (xmlResp.SelectSingleNode("RESPUESTA").InnerXml == "")
                    {
                        lError = 1111;
                    }
                }

                if (lError != 0) //error
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sQuery + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex) //error
            {
                lError = lError != 0 ? lError : 9999;
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>"); //bare catch de error
            }
            loSQL.closeConnection();
            return xmlResp;
        }
        /// <summary>
        /// Returns the movements of a document and account from m3_get_movimientos_fidelizacion.
        /// Unlike validate_doc_fidelizacion, success strips the RESPUESTA wrapper and returns its
        /// inner content as the document, so callers read the procedure's own root element; an
        /// empty result is error 1111.
        /// </summary>
        public XmlDocument m3_get_movimientos_fidelizacion(string documento, string sNomCuenta)
        {
            string sQuery = "";
            Int64 lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sQuery);
            XmlDocument xmlResp = new XmlDocument();
            try
            {
                SqlParameter sqlParam;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_get_movimientos_fidelizacion";

                sqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmdEjecutar.Parameters.Add("@DOCUMENTO", System.Data.SqlDbType.VarChar);
                sqlParam.Value = documento;

                sqlParam = oCmdEjecutar.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = sNomCuenta;


                xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sQuery, false, false);
                if (lError == 0)
                {
                    if (xmlResp.SelectSingleNode("RESPUESTA").InnerXml == "")
                    {
                        lError = 1111;
                    }
                    else
                    {
                        XmlDocument xmlTemp = new XmlDocument();
                        // LoadXml accepts a single root element, so the inner content must be
                        // exactly one top-level element; several siblings make it throw, which the
                        // catch reports as 9999.
                        xmlTemp.LoadXml(xmlResp.SelectSingleNode("RESPUESTA").InnerXml);
                        xmlResp = xmlTemp;
                    }
                }
                if (lError != 0) //error
                {
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sQuery + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex) //error
            {
                lError = lError != 0 ? lError : 9999;
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>"); //bare catch de error
            }
            loSQL.closeConnection();
            return xmlResp;
        }
        /// <summary>
        /// Creates or tops up a return bond in one transaction opened here: resolves the bond
        /// number, inserts or updates its balance, posts a parent diary entry under
        /// proceso.IDDiario and saves the header with M3_AddEncItems, committing only when each
        /// step answers ERROR 0. An empty nomCuenta stores the balance and the detail under
        /// BONO_DEVOLUCION. The success answer carries the bond number in BONO.
        /// </summary>
        public XmlDocument m3_generar_bono_devolucion(Models.Registro.M3Procesos proceso, double valor, string docBonoDevolucion,string nomCuenta)
        {
            Trace.we7Trace.GetInstance.escribir(1, "m3_generar_bono_devolucion", "Entro valor-docBono-nomCuenta: " + valor + "-" + docBonoDevolucion + "-" + nomCuenta);
            // The response starts as a success so the checks below pass unless a step replaces it.
            XmlDocument xmlResp = oError.GetXmlError("0", ""); ; string sQueryMaster = "";
            Int64 lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sQueryMaster);
            
            string id_trans_admin;
            string sRespDiario = "";

            double dIdDetalle = 1;
            try
            {
                id_trans_admin = goRNM3.GetIdTrxPPalByName("DEFAULT", "GEN_BONO_DEVOLUCION");
                 
                // For a supplied number, null means it is already taken (under any account when
                // nomCuenta is empty), "Existe-" plus the number means a row exists for the given
                // account, and an unused number comes back unchanged. For an empty number a fresh
                // one with prefix "BD" is generated.
                docBonoDevolucion = generate_documento_saldo("BD", docBonoDevolucion, oCmdEjecutar, ref lError, ref sQueryMaster, loSQL,nomCuenta);

                Trace.we7Trace.GetInstance.escribir(1, "m3_generar_bono_devolucion", "genero docbono: " + docBonoDevolucion);

                bool bDocExiste = false;
                // null becomes error 3, which skips the remaining steps and leads to the rollback.
                if (docBonoDevolucion == null)
                {
                    xmlResp = oError.GetXmlError("3", "El número de bono ya fue utilizado"); // error existente
                }
                else if (docBonoDevolucion.Contains("Existe-"))
                {
                    bDocExiste = true;
                    // An existing bond for this account is updated rather than inserted, after
                    // stripping the marker to get the plain number.
                    docBonoDevolucion = docBonoDevolucion.Replace("Existe-", "");
                }

                if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    if (bDocExiste)
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "m3_generar_bono_devolucion", "existe, lo actualizo");
                        xmlResp = goRNM3.m3_update_saldo_x_cuenta(docBonoDevolucion, valor, nomCuenta, oCmdEjecutar, loSQL); //INSERTO SALDO POR DOC
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "m3_generar_bono_devolucion", "no existe lo creo con nomcuenta: " + nomCuenta);
                        // The same empty-name fallback is applied in the detail's Memo below, so
                        // balance and detail agree.
                        xmlResp = goRNM3.m3_insert_saldo_x_cuenta(docBonoDevolucion, valor, nomCuenta == "" ? "BONO_DEVOLUCION" : nomCuenta, oCmdEjecutar, loSQL); //INSERTO SALDO POR DOC
                    }
                }

                if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") //si todo bien
                {
                    RNDiario oDiario = new RNDiario(gsIdkatios);
                    // The bond's diary entry is created as a child of proceso.IDDiario, and its id
                    // comes back in sRespDiario for the header.
                    xmlResp = crearTransaccionDiario_padre(id_trans_admin, valor, proceso, "Generar Bono Devolucion", oCmdEjecutar, ref sRespDiario);
                    
                    if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    {                        
                        Models.Procesamiento.M3_ProcEncItems oM3_ProcEncItems = LoadProcesamientoEncabezado(proceso, docBonoDevolucion, sRespDiario, 1, valor, "Generacion bono devolucion");

                        LoadProcesamientoDetalle(ref oM3_ProcEncItems, docBonoDevolucion, valor, ref dIdDetalle, nomCuenta == "" ? "BONO_DEVOLUCION" : nomCuenta);

                        xmlResp = goRNM3.M3_AddEncItems(proceso, oM3_ProcEncItems, oCmdEjecutar, ref lError, ref sQueryMaster, loSQL);
                    }
                }

                if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") //todo paso
                {
                    
                    xmlResp = new System.Xml.XmlDocument();
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><BONO>" + docBonoDevolucion + "</BONO></RESPUESTA>");
                    // The answer is built before the commit; the rollback branch keeps whatever
                    // error the failing step returned.
                    oCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            catch (Exception ex) //error inesperado
            {
                lError = lError == 0 ? 9999 : lError;
                xmlResp = new XmlDocument();
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                // Any exception also rolls back, so no balance change from a partial run is kept.
                oCmdEjecutar.Transaction.Rollback();
            }
            loSQL.closeConnection();
            return xmlResp;
        }
        /// <summary>
        /// Creates a new balance under a generated number in its own transaction: the first two
        /// characters of nombreDoc become the prefix and "RM_" + nombreDoc the account name. When
        /// the balance insert, diary entry and header all answer ERROR 0 it commits and returns
        /// DOCUMENTO and NOMDOC; otherwise it rolls back.
        /// </summary>
        public XmlDocument m3_generar_M3SXC_aleatorio(Models.Registro.M3Procesos proceso, string nombreDoc, double valor)
        {
            string sQueryMaster = "";
            Int64 lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sQueryMaster);
            XmlDocument xmlResp=new XmlDocument();
            string id_trans_admin;
            string docSaldo;
            string sRespDiario = "";

            double dIdDetalle = 1;
            try
            {
                id_trans_admin = goRNM3.GetIdTrxPPalByName("DEFAULT", "GEN_SXC_ALEATORIO");

                // No account name is passed, so the uniqueness check covers any account. nombreDoc
                // "PUNTOS" gives prefix "PU" and account "RM_PUNTOS"; a nombreDoc shorter than two
                // characters makes Substring throw, ending in the catch with 9999 and a rollback.
                docSaldo = generate_documento_saldo(nombreDoc.Substring(0, 2), "", oCmdEjecutar, ref lError, ref sQueryMaster, loSQL);

                xmlResp = goRNM3.m3_insert_saldo_x_cuenta(docSaldo,valor,"RM_" + nombreDoc, oCmdEjecutar, loSQL); //INSERTO SALDO POR DOC

                if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") //si todo bien
                {
                    RNDiario oDiario = new RNDiario(gsIdkatios);
                    xmlResp = crearTransaccionDiario_padre(id_trans_admin,valor,proceso,"Generar Saldo Aleatorio", oCmdEjecutar, ref sRespDiario);

                    if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    {
                        Models.Procesamiento.M3_ProcEncItems oM3_ProcEncItems = LoadProcesamientoEncabezado(proceso, docSaldo, sRespDiario, 1, valor, "Generacion saldo aleatorio");

                        LoadProcesamientoDetalle(ref oM3_ProcEncItems, docSaldo, valor, ref dIdDetalle, "RM_" + nombreDoc);

                        xmlResp = goRNM3.M3_AddEncItems(proceso, oM3_ProcEncItems, oCmdEjecutar, ref lError, ref sQueryMaster, loSQL);
                    }
                }

                if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") //todo paso
                {
                    xmlResp = new System.Xml.XmlDocument();
                    xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DOCUMENTO>"+ docSaldo +"</DOCUMENTO><NOMDOC>RM_"+ nombreDoc + "</NOMDOC></RESPUESTA>");
                    oCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            catch (Exception ex) //error inesperado
            {
                lError = lError == 0 ? 9999 : lError;
                xmlResp = new XmlDocument();
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }
            loSQL.closeConnection();
            return xmlResp;
        }
        /// <summary>
        /// Creates a diary transaction under proceso.IDDiario on the caller's command; when ERROR
        /// is 0 and both Ctivo and IdDiario exist, IdDiario goes into id_diario and the answer is a
        /// bare ERROR 0. Otherwise it answers 555 and id_diario keeps its previous value. Unlike
        /// the entries in actualizar_saldo_fidelizacion, the active TDoc and NDoc are passed as
        /// empty strings.
        /// </summary>
        public XmlDocument crearTransaccionDiario_padre(string id_trx, double valor, Models.Registro.M3Procesos proceso, string descripcion, SqlCommand oCmdEjecutar, ref string id_diario)
        {
            XmlDocument xmlResp = new XmlDocument();
            RNDiario oDiario = new RNDiario(gsIdkatios);
            xmlResp = oDiario.crearTransaccionDiario(id_trx, valor, proceso.TDoc + "-" + proceso.NDoc, descripcion, "6901", "", "", oCmdEjecutar, "H", proceso.IDDiario, "", "", "", "", "", "", "", "<CATEGORIAS></CATEGORIAS>", proceso.Ubic1.ToString(), proceso.IDHub.ToString(), "", null);

            if (xmlResp.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && xmlResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && xmlResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
            {
                id_diario = xmlResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;
                // The diary response is replaced so callers see only the status; the id travels
                // through id_diario.
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            }
            else
            {
                xmlResp.LoadXml(@"<RESPUESTA><ERROR>555</ERROR><DESCRIPCION>ERROR A CREAR EL DIARIO</DESCRIPCION></RESPUESTA>");
            }
            return xmlResp;
        }
        /// <summary>
        /// Returns a balance document number using the caller's command and transaction. With an
        /// empty documento it builds prefix + random number + timestamp digits cut to 13
        /// characters, drawing again recursively while that number already exists in
        /// M3SaldosXCuenta for the tenant. A supplied documento comes back unchanged when unused;
        /// when taken the result is null, or "Existe-" plus the number when nomcuenta was given and
        /// the row has a Documento. lError and sError receive the GSQL error of the lookup.
        /// </summary>
        public string generate_documento_saldo(string prefix, string documento,SqlCommand oCmdEjecutar, ref Int64 lError, ref string sError, GSQL loSQL,string nomcuenta="")
        {
            bool bEsconocido = documento != "" ? true : false;
            if (!bEsconocido) //si es desconocido
            {
                byte[] bytesAleatorios = new byte[4];
                using (System.Security.Cryptography.RNGCryptoServiceProvider oRng = new System.Security.Cryptography.RNGCryptoServiceProvider())
                {
                    oRng.GetBytes(bytesAleatorios);
                }
                // fffffff yields seven fraction digits, so the timestamp adds 13 characters. With
                // prefix "BD" and random 12345 the first seven characters are "BD12345" and the
                // cut keeps only six timestamp digits (month, day, seconds); an eight-digit random
                // value leaves three.
                documento = prefix + (BitConverter.ToUInt32(bytesAleatorios, 0) % 99999999).ToString() + DateTime.Now.ToString("MMddssfffffff");
                if (documento.Length > 13)
                {
                    documento = documento.Substring(0, 13);
                }
            }
            //comprobar que no exista
            string sQuerycomp = @"SELECT * FROM M3SaldosXCuenta M3S WITH(NOLOCK) WHERE IDKATIOS=@IDKATIOS AND Documento=@DOCUMENTO ";
            // Without nomcuenta the lookup matches a row for this document under any account.
            if (!nomcuenta.Equals(""))
                sQuerycomp += " AND NOMCUENTA=@NOMCUENTA";
            // FOR XML AUTO names each row element after the alias M3S, which is the node read
            // below.
            sQuerycomp += " FOR XML AUTO, TYPE";

            // The shared command is reset to plain text with fresh parameters, since earlier steps
            // may have left a stored procedure and its parameters on it.
            oCmdEjecutar.CommandType = System.Data.CommandType.Text;
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandText = sQuerycomp;
            oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", Convert.ToString(gsIdkatios));
            oCmdEjecutar.Parameters.AddWithValue("@DOCUMENTO", Convert.ToString(documento));
            if (!nomcuenta.Equals(""))
                oCmdEjecutar.Parameters.AddWithValue("@NOMCUENTA", nomcuenta);
            XmlDocument xmlResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            // Non-empty RESPUESTA means a row for this document already exists.
            if (xmlResp.SelectSingleNode("RESPUESTA").InnerXml != "")
            {
                // A supplied number is never regenerated; only generated numbers retry. The retry
                // passes no account name, so a clash under any account triggers another draw.
                if (bEsconocido) //es el bono
                {
                    if (nomcuenta.Equals(""))//en este caso no entra con nomcuenta
                    {
                        return null;
                    }
                    else
                    {
                        if (xmlResp.SelectSingleNode("RESPUESTA/M3S") != null && xmlResp.SelectSingleNode("RESPUESTA/M3S").Attributes["Documento"] != null && !xmlResp.SelectSingleNode("RESPUESTA/M3S").Attributes["Documento"].Value.Equals(""))
                        {
                            return "Existe-"+xmlResp.SelectSingleNode("RESPUESTA/M3S").Attributes["Documento"].Value;
                        }else
                            return null;
                    }
                }
                else
                    documento = generate_documento_saldo(prefix, "", oCmdEjecutar, ref lError, ref sError, loSQL); //se va recursivo de nuevo
            }
            return documento;
        }
        /// <summary>
        /// Returns balances for a holder document and account as JSON: after
        /// m3_getSaldosByNdocAndNomCuenta runs, the first column of every row is concatenated and
        /// parsed as one JSON text stored under "data". With no rows the object stays empty; a
        /// failure yields only an "Error" message. The connection is closed after both outcomes.
        /// </summary>
        public JObject getSaldosByNdocAndNomCuenta(string nDoc, string tDoc, string nomCuenta)
        {
            Trace.we7Trace.GetInstance.escribir(1, "getSaldosByNdocAndNomCuenta","Entro");
            JObject retorno = new JObject();

            GSQL loSQL = new GSQL(gsConexion);
            string sQuery = "";
            Int64 lError = 0;
            SqlCommand oCmd = loSQL.crearComando(ref lError, ref sQuery);
            try
            {
                SqlParameter sqlParam;
                oCmd.Parameters.Clear();
                oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                oCmd.CommandText = "m3_getSaldosByNdocAndNomCuenta";

                sqlParam = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmd.Parameters.Add("@NDOC", System.Data.SqlDbType.VarChar);
                sqlParam.Value = nDoc;

                sqlParam = oCmd.Parameters.Add("@TDOC", System.Data.SqlDbType.VarChar);
                sqlParam.Value = tDoc;

                sqlParam = oCmd.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = nomCuenta;

                loSQL.sql_EjecutaSPQuery(oCmd, ref lError, ref sQuery);

                SqlDataReader dr = oCmd.ExecuteReader();
                // lError is checked after the reader is opened, so a GSQL error surfaces as an
                // exception and lands in "Error".
                if (lError != 0)
                    throw new Exception("Error en comando: " + sQuery);

                if (dr.HasRows)
                {
                    string sJDRetorno = "";
                    // Joining the first column of all rows before parsing rebuilds a JSON text
                    // that arrives split across several rows.
                    while (dr.Read())
                        sJDRetorno += dr.GetString(0);

                    retorno["data"] = JToken.Parse(sJDRetorno);
                }
                dr.Close();

                Trace.we7Trace.GetInstance.escribir(0, "getSaldosByNdocAndNomCuenta: RN", "Sale");

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(-1, "getSaldosByNdocAndNomCuenta: RN", "Error: Catch"+ex.Message);
                retorno["Error"] = ex.Message;
            }

            loSQL.closeConnection();
            return retorno;
        }
        /// <summary>
        /// Same pattern as getSaldosByNdocAndNomCuenta, for m3_getSaldoConsolidadoByTercero
        /// filtered only by tenant and account name.
        /// </summary>
        public JObject getSaldoConsolidadoByTercero(string nomCuenta)
        {
            Trace.we7Trace.GetInstance.escribir(1, "getSaldoConsolidadoByTercero", "Entro");
            JObject retorno = new JObject();

            GSQL loSQL = new GSQL(gsConexion);
            string sQuery = "";
            Int64 lError = 0;
            SqlCommand oCmd = loSQL.crearComando(ref lError, ref sQuery);
            try
            {
                SqlParameter sqlParam;
                oCmd.Parameters.Clear();
                oCmd.CommandType = System.Data.CommandType.StoredProcedure;
                oCmd.CommandText = "m3_getSaldoConsolidadoByTercero";

                sqlParam = oCmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                sqlParam.Value = gsIdkatios;

                sqlParam = oCmd.Parameters.Add("@NOMCUENTA", System.Data.SqlDbType.VarChar);
                sqlParam.Value = nomCuenta;

                loSQL.sql_EjecutaSPQuery(oCmd, ref lError, ref sQuery);

                SqlDataReader dr = oCmd.ExecuteReader();
                if (lError != 0)
                    throw new Exception("Error en comando: " + sQuery);

                if (dr.HasRows)
                {
                    string sJDRetorno = "";
                    while (dr.Read())
                        sJDRetorno += dr.GetString(0);

                    retorno["data"] = JToken.Parse(sJDRetorno);
                }
                dr.Close();

                Trace.we7Trace.GetInstance.escribir(0, "getSaldosByNdocAndNomCuenta: RN", "Sale");

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(-1, "getSaldosByNdocAndNomCuenta: RN", "Error: Catch" + ex.Message);
                retorno["Error"] = ex.Message;
            }

            loSQL.closeConnection();
            return retorno;
        }
        /// <summary>
        /// Applies a batch of balance movements and an optional accounting entry in one
        /// transaction. Each item of jparams["cxc"] and then jparams["cxp"] goes through
        /// actualizar_saldo_fidelizacion with this method's loSQL and command, so that method
        /// neither commits nor closes. The first non-zero ERROR throws, which rolls back every
        /// movement already applied. An empty JObject means success; otherwise it holds "Error".
        /// </summary>
        public JObject actualizarSaldosFidelizacion(JObject jparams)
        {
            Trace.we7Trace.GetInstance.escribir(1, "actualizarSaldosFidelizacion", "Entro");
            JObject retorno = new JObject();

            XmlDocument xmlResp = new XmlDocument();

            GSQL loSQL = new GSQL(gsConexion);
            string sQuery = "";
            Int64 lError = 0;
            SqlCommand oCmd = loSQL.crearTransaccion(ref lError, ref sQuery);
            
            try
            {
                //CXC
                foreach (JObject cxc in jparams["cxc"])
                {
                    // Each item needs Documento, NomCuenta, ValAbono and proceso; ValAbono is
                    // parsed with double.Parse in the current culture and proceso is deserialized
                    // into M3Procesos, and a missing key or bad number throws and rolls back the
                    // batch. The sign of ValAbono picks the debit or credit label.
                    xmlResp = actualizar_saldo_fidelizacion(cxc["Documento"].ToString(), cxc["NomCuenta"].ToString(), double.Parse(cxc["ValAbono"].ToString()), cxc["proceso"].ToObject<Models.Registro.M3Procesos>(), loSQL, oCmd);
                    if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                    {
                        throw new Exception(xmlResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                    }
                }

                //CXP
                foreach (JObject cxp in jparams["cxp"])
                {
                    xmlResp = actualizar_saldo_fidelizacion(cxp["Documento"].ToString(), cxp["NomCuenta"].ToString(), double.Parse(cxp["ValAbono"].ToString()), cxp["proceso"].ToObject<Models.Registro.M3Procesos>(), loSQL, oCmd);
                    if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                    {
                        throw new Exception(xmlResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                    }
                }

                // The accounting step runs only when xmlTrxDef is present; xmlValores, TDocUsuario
                // and NDocUsuario are then required as well.
                if(jparams["xmlTrxDef"] != null)
                {
                    RenveRex.FRNLorrinix oLorrinix = new RenveRex.FRNLorrinix(gsIdkatios);
                    XmlDocument xmlTrxDef = new XmlDocument();
                    XmlDocument xmlModuloValores = new XmlDocument();
                    XmlDocument xmlContable = new XmlDocument();

                    xmlTrxDef.LoadXml(jparams["xmlTrxDef"].ToString());
                    xmlModuloValores.LoadXml(jparams["xmlValores"].ToString());

                    RNDiario oDiario = new RNDiario(gsIdkatios);
                    // IDTRX and CUENTA come from the TRX root; the amount and memo come from the
                    // PARAMETROS ATR entries with ID Valor and Memo, and the reference joins the
                    // CXC TDOC and NDOC with a dash.
                    string sTrxppal = xmlTrxDef.SelectSingleNode("/TRX/@IDTRX").InnerText;
                    // A missing or non-numeric Valor throws, which rolls back the whole batch,
                    // movements included.
                    double sValorDocumento = double.Parse(xmlModuloValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='Valor']").InnerText);
                    string sdocRef = xmlModuloValores.SelectSingleNode("/XMLVALORES/CXC/@TDOC").InnerText + "-" + xmlModuloValores.SelectSingleNode("/XMLVALORES/CXC/@NDOC").InnerText;
                    string sconcepto = xmlModuloValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='Memo']").InnerText;
                    string scuenta = xmlTrxDef.SelectSingleNode("/TRX/@CUENTA").InnerText;
                    string sDocRefDinam = "";
                    string sCuentLorrinixAsoc = "";
                    // The diary entry uses the same transaction command as the movements, so it
                    // commits or rolls back with them.
                    SqlCommand oCmdEjecutar = oCmd;

                    string iAporte = "P";
                    string idDia = "0";
                    string idDiaUtil = "0";
                    string undocjson = "";

                    // kAsociada is optional and becomes an empty string when absent.
                    string kAsoc = jparams["kAsociada"] != null ? jparams["kAsociada"].ToString() : "";

                    xmlContable = oDiario.crearTransaccionDiario(sTrxppal, sValorDocumento, sdocRef, sconcepto, scuenta, sDocRefDinam, sCuentLorrinixAsoc, oCmdEjecutar, iAporte, idDia, idDiaUtil, undocjson, jparams["TDocUsuario"].ToString(), jparams["NDocUsuario"].ToString(), "", "", "", "<CATEGORIAS></CATEGORIAS>", "", "", kAsoc, null); 

                    // AplicarContabilidad receives the IdDiario, CodCtivo and Ctivo attributes of
                    // the diary just created, linking the accounting to it; a diary response
                    // lacking them throws and rolls back.
                    xmlResp = oLorrinix.AplicarContabilidad(ref xmlTrxDef, xmlModuloValores, jparams["NDocUsuario"].ToString(), jparams["TDocUsuario"].ToString(), xmlTrxDef.SelectSingleNode("/TRX/@CUENTA").InnerText, "", oCmd, "P", "", xmlContable.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value, xmlContable.SelectSingleNode("/RESPUESTA/TRANSACCION/@CodCtivo").Value, xmlContable.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo").Value);
                    if (xmlResp.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                    {
                        throw new Exception(xmlResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                    }
                }
                
                // Reached only when every movement and the optional accounting answered ERROR 0.
                oCmd.Transaction.Commit();
            }
            catch (Exception ex)
            {
                oCmd.Transaction.Rollback();
                Trace.we7Trace.GetInstance.escribir(-1, "actualizarSaldosFidelizacion", "Error:"+ex.Message);
                retorno["Error"] = ex.Message;
            }
            loSQL.closeConnection();

            return retorno;
        }
    }
}
