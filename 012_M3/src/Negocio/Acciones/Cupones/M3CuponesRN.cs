/*
 * Generates, lists, looks up and redeems coupons against the company database, and records each
 * generation run in the daily journal and the process item log. m3_generate_cupon calls
 * generate_id_unico_cupon once per requested coupon and runs the m3_generate_cupon procedure; if
 * any coupon was created it calls crearTransaccionDiario, then passes the returned journal id to
 * create_enc_generacion_cupones. Methods that take a SqlCommand and GSQL reuse the caller's
 * command and overwrite its parameters, while m3_get_cupones_generados_by_proceso and
 * getCuponByIdDet open and close their own connection. Results come back as RESPUESTA XML, where
 * ERROR 0 means success.
 */
using M3.Models.Cupones;
using M3.Models.Procesamiento;
using M3.Models.Registro;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Xml;
using WE8Generales;
using WE8Persistencia;

namespace M3.Negocio.Acciones.Cupones
{
    public class M3CuponesRN
    {

        /// <summary>
        /// Journal id handed to RNDiario when a generation transaction is posted.
        /// </summary>
        private readonly string gsIdDiario;
        private readonly RNM3 goRNM3;
        private readonly string gsIdLorrinix;
        private conectBD goConectBD;
        private readonly string gsConexion;

        public M3CuponesRN(string sIDDiario, string idLorrinix, RNM3 ioRnM3)
        {


            gsIdDiario = sIDDiario;

            goRNM3 = ioRnM3;

            gsIdLorrinix = idLorrinix;
            goConectBD = new conectBD(gsIdLorrinix);
            // Connection string for the methods that create their own GSQL; resolved once here.
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Builds a candidate id and, while an M3DetCupon row with that id already exists for the
        /// tenant, calls itself again for a new one; each attempt clears and overwrites the shared
        /// command's parameters.
        /// </summary>
        public string generate_id_unico_cupon(SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {

            byte[] randomBytes = new byte[4];
            using (var randum = RandomNumberGenerator.Create())
            {
                randum.GetBytes(randomBytes);
            }
            XmlDocument oXML;
            string sql;

            // The candidate is C, a random number below 99999999, then month, day, seconds and
            // seven fractional-second digits; e.g. random 4821 on 03-14 at second 07 with fraction
            // 1234567 gives C48210314071234567, 18 characters.
            string id_cupon = "C" + (BitConverter.ToUInt32(randomBytes, 0) % 99999999).ToString() + DateTime.Now.ToString("MMddssfffffff");

            // Keeps the first 13 characters, so the example becomes C482103140712; with an 8-digit
            // random part only month and day survive, and uniqueness rests on the lookup below.
            if (id_cupon.Length > 13) { id_cupon = id_cupon.Substring(0, 13); }

            sql = "SELECT * FROM M3DetCupon WITH(NOLOCK) WHERE IDKATIOS=@IDKATIOS AND IdDetCupon=@IDDETCUPON FOR XML AUTO, TYPE";
            oCmdEjecutar.CommandType = CommandType.Text;
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandText = sql;
            oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = (object)gsIdLorrinix ?? DBNull.Value;
            oCmdEjecutar.Parameters.Add("@IDDETCUPON", SqlDbType.VarChar).Value = id_cupon;
            oXML = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
            // Any content inside RESPUESTA means the id is taken, so a fresh candidate replaces
            // it.
            if (oXML.SelectSingleNode("RESPUESTA").InnerXml != "")
            {
                id_cupon = generate_id_unico_cupon(oCmdEjecutar, ref lError, ref sError, loSQL);
            }
            return id_cupon;



        }

        /// <summary>
        /// Creates detalle_cupon.Cantidad coupons under header IdCupon, then journals and logs the
        /// ones the procedure confirmed. With Cantidad 0 the loop never runs, result stays an empty
        /// document, and reading RESPUESTA/ERROR throws, which the catch turns into error 9999.
        /// </summary>
        public XmlDocument m3_generate_cupon(M3Procesos proceso, M3PDetalleCupon detalle_cupon, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            var result = new XmlDocument();


            try
            {
                SqlParameter oParam = new SqlParameter();
                var idCupon = "";
                List<string> cupones_generados = new List<string>();
                var id_trx_gen_cupon = goRNM3.GetIdTrxPPalByName("DEFAULT", "GEN_CUPON");
                var id_diario = "";

                // Each pass reuses oCmdEjecutar, so the id lookup and the insert take turns
                // overwriting its command text and parameters.
                for (int i = 0; i < detalle_cupon.Cantidad; i++)
                {
                    idCupon = generate_id_unico_cupon(oCmdEjecutar, ref lError, ref sError, loSQL);

                    // When the id lookup set lError, this pass skips the insert and result keeps
                    // whatever the previous pass wrote.
                    if (lError == 0)
                    {
                        oCmdEjecutar.Parameters.Clear();
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                        oCmdEjecutar.CommandText = "m3_generate_cupon";

                        oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                        oParam.Value = gsIdLorrinix;
                        oParam = oCmdEjecutar.Parameters.Add("@ID_DET_CUPON", SqlDbType.VarChar);
                        oParam.Value = idCupon;
                        oParam = oCmdEjecutar.Parameters.Add("@ID_ENC_CUPON", SqlDbType.Int);
                        // IdCupon is a string bound to an Int parameter; it is converted when the
                        // procedure runs, and a non-numeric value raises an exception handled by
                        // the catch.
                        oParam.Value = detalle_cupon.IdCupon;
                        oParam = oCmdEjecutar.Parameters.Add("@ID_M3_GEN", SqlDbType.VarChar);
                        oParam.Value = proceso.IdM3;
                        oParam = oCmdEjecutar.Parameters.Add("@ID_PROCESO_GEN", SqlDbType.VarChar);
                        oParam.Value = proceso.TMIdProceso;

                        var query_resp = loSQL.sql_valorSPQuery(oCmdEjecutar, ref lError, ref sError);


                        // Every pass overwrites result, so after the loop it reflects only the
                        // last coupon attempted; an earlier failure followed by a success reads as
                        // success.
                        if (lError != 0) { result.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>"); }
                        else
                        {
                            result.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                            // Only a scalar reply of exactly "1" counts the id as created; any
                            // other reply leaves it out of the journal and log.
                            if (query_resp == "1") cupones_generados.Add(idCupon);

                        }

                    }

                }



                // Journal and log entries are made only when the last pass succeeded and at least
                // one coupon was created.
                if (result.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0" && cupones_generados.Count > 0)
                {
                    // The journal amount is the number of coupons created, e.g. 4 confirmed out of
                    // 5 requested posts 4; id_diario is filled by ref.
                    result = crearTransaccionDiario(id_trx_gen_cupon, cupones_generados.Count, proceso, "Generación cupones", oCmdEjecutar, ref id_diario);

                    if (result.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    {
                        // Runs only after the journal succeeded, because every log header needs
                        // id_diario.
                        result = create_enc_generacion_cupones(cupones_generados, proceso, id_diario, oCmdEjecutar, ref lError, ref sError, loSQL);
                    }

                }


                return result;

            }
            catch (Exception ex)
            {

                // Keeps a database error code if one is already set, otherwise reports 9999 with
                // the exception message.
                lError = lError != 0 ? lError : 9999;
                result.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");

                return result;
            }

        }

        /// <summary>
        /// Posts a journal transaction through RNDiario with reference TDoc-NDoc, fixed code 6901,
        /// and the process's location and hub, then reduces the reply to a plain ERROR 0 or ERROR
        /// 555 document.
        /// </summary>
        public XmlDocument crearTransaccionDiario(string id_trx, double valor, M3Procesos proceso, string descripcion, SqlCommand oCmdEjecutar, ref string id_diario)
        {
            XmlDocument oXML = new XmlDocument();
            RNDiario oRNDiario = new RNDiario(gsIdLorrinix);


            oXML = oRNDiario.crearTransaccionDiario(id_trx, valor, proceso.TDoc + "-" + proceso.NDoc, descripcion, "6901", "", "", oCmdEjecutar, "H", gsIdDiario, "", "", "", "", "", "", "", "<CATEGORIAS></CATEGORIAS>", proceso.Ubic1.ToString(), proceso.IDHub.ToString(), "");
            // Success needs ERROR 0 plus both the Ctivo and IdDiario attributes on TRANSACCION;
            // anything less becomes 555 and the underlying message is dropped.
            if (oXML.SelectSingleNode("/RESPUESTA/ERROR") != null && oXML.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && oXML.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && oXML.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
            {
                // id_diario is set only on success; on failure the caller's value is left as it
                // was.
                id_diario = oXML.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;
                oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            }
            else
            {
                oXML.LoadXml("<RESPUESTA><ERROR>555</ERROR><DESCRIPCION>ERROR A CREAR EL DIARIO</DESCRIPCION></RESPUESTA>");
            }
            return oXML;
        }

        /// <summary>
        /// Writes one log header per created coupon through RNM3.M3_AddEncItems, each holding a
        /// single detail row, and returns the first reply whose ERROR is not 0.
        /// </summary>
        public XmlDocument create_enc_generacion_cupones(List<string> cupones_generados, M3Procesos proceso, string id_diario, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            XmlDocument oXML;
            double idIDDetalle;
            double idIDEncabezado = 1;
            M3_ProcEncItems orProcesamiento;

            foreach (var id_cupon in cupones_generados)
            {

                // Header ids run 1, 2, 3 across coupons while the detail id restarts at 1 for
                // every header; three coupons give headers 1 to 3, each with detail 1.
                idIDDetalle = 1;


                // Every header carries the total coupon count as its amount, not 1 per coupon.
                orProcesamiento = LoadProcesamientoEncabezado(proceso, id_diario, idIDEncabezado, "Generación cupones", cupones_generados.Count);
                idIDEncabezado += 1;

                // The detail stores the coupon id as concept name and state "0" as its value.
                LoadProcesamientoDetalle(ref orProcesamiento, id_cupon, "0", ref idIDDetalle);

                oXML = goRNM3.M3_AddEncItems(proceso, orProcesamiento, oCmdEjecutar, ref lError, ref sError, loSQL);

                if (oXML.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                    return oXML;

            }

            // Reached when every header succeeded, or when the list is empty and nothing was
            // written.
            oXML = new System.Xml.XmlDocument();
            oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            return oXML;
        }

        /// <summary>
        /// Builds the header for one coupon with entity CUPON, the journal id, the process ids and
        /// the given id and amount; detail rows are appended afterwards.
        /// </summary>
        private M3_ProcEncItems LoadProcesamientoEncabezado(M3Procesos proceso, string id_diario, double idIDEncabezado, string referencia, double valor)
        {
            M3_ProcEncItems item = new M3_ProcEncItems();

            item.IdEncabezado = idIDEncabezado;
            item.IdDiario = id_diario;
            item.Referencia = referencia;
            item.IdEntidad = "CUPON";

            item.IdM3 = proceso.IdM3;
            item.IdProceso = proceso.TMIdProceso;

            item.Valor = valor;

            return (item);
        }

        /// <summary>
        /// Appends one ACT detail with zero debit and credit and advances the caller's detail
        /// counter by one through ref.
        /// </summary>
        private void LoadProcesamientoDetalle(ref M3_ProcEncItems oM3_ProcEncItems, string id_cupon, string estado, ref double dIdDetalle)
        {
            M3_ProcDetalle oM3_ProcDetalle = new M3_ProcDetalle();

            oM3_ProcDetalle.Valor = estado;
            oM3_ProcDetalle.NombreConcepto = id_cupon;
            oM3_ProcDetalle.IdDetalle = dIdDetalle;
            oM3_ProcDetalle.Memo = "";
            oM3_ProcDetalle.Credito = "0";
            oM3_ProcDetalle.Debito = "0";
            oM3_ProcDetalle.Accion = "ACT";

            dIdDetalle = dIdDetalle + 1;

            oM3_ProcEncItems.Detalles.Add(oM3_ProcDetalle);
        }

        /// <summary>
        /// Lists the coupons a process generated, on its own connection, returning the rows
        /// unwrapped from RESPUESTA, or an ERROR document: the database error, 1001 when no rows
        /// came back, or 9999 for any exception.
        /// </summary>
        public XmlDocument m3_get_cupones_generados_by_proceso(string id_m3, string id_proceso)
        {
            try
            {
                XmlDocument oXML;
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";

                var oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_get_cupones_generados_by_proceso";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                oParam.Value = id_m3;
                oParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                oParam.Value = id_proceso;

                oXML = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                loSQL.closeConnection();

                if (lError != 0 || oXML.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
                {
                    oXML = new XmlDocument();

                    if (lError != 0)
                    {
                        oXML.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        oXML.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - m3_get_cupones_generados_by_proceso</DESCRIPCION></RESPUESTA>");
                    }
                }
                else
                {
                    // LoadXml accepts a single root element, so RESPUESTA's inner XML must be one
                    // element; otherwise the exception leads to error 9999.
                    oXML.LoadXml(oXML.SelectSingleNode("/RESPUESTA").InnerXml);
                }


                return oXML;
            }
            catch
            {
                var oXML = new XmlDocument();
                oXML.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>"); ;
                return (oXML);
            }
        }

        /// <summary>
        /// Looks up a coupon by detail id on its own connection; returns null on a database error
        /// or any exception, and an empty M3EncCupon when the reply's OuterXml is empty.
        /// </summary>
        public M3EncCupon getCuponByIdDet(string idDetCupon)
        {

            M3EncCupon oM3EncCupon = new M3EncCupon();
            XmlDocument oXML;
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";

            try
            {
                var oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getCuponByIdDet";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@IDDETCUPON", SqlDbType.VarChar);
                oParam.Value = idDetCupon;

                oXML = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);

                loSQL.closeConnection();

                // Throwing routes database errors into the catch, which turns them into a null
                // return.
                if (lError != 0) { throw new Exception(sError); }

                if (oXML.OuterXml != "" ) { oM3EncCupon = oM3EncCupon.serializarFromXML(oXML); }                

            }
            catch (Exception)
            {
                oM3EncCupon = null;                
            }


            return oM3EncCupon;
        }

        /// <summary>
        /// Redeems the coupon whose id is the Valor of the process's dynamic entry named CUPON;
        /// with no such entry it returns ERROR 0 without touching the database.
        /// </summary>
        public XmlDocument redimirCupon( M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            long lError = 0;
            string sError = "";
            // Runs before the try, so a null lM3PDinamicas makes Find throw straight to the caller
            // instead of producing an ERROR document.
            M3PDinamicas oM3PDinamicas = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "CUPON");

            try
            {

                if ( oM3PDinamicas == null )
                {
                    XmlDocument respuesta = new XmlDocument();
                    respuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                    return respuesta;
                }

                SqlParameter oParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "redimirCupon";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@IDDETCUPON", SqlDbType.VarChar);
                oParam.Value = oM3PDinamicas.Valor ;

            
                // Only the error outcome matters here; the returned document is discarded.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);


                XmlDocument oXML = new XmlDocument();

                if (lError == 0)
                    oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>"); 
                else
                    oXML.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>"+ sError+ "</DESCRIPCION></RESPUESTA>");


                return oXML;

            }
            catch ( Exception ex) {

                // Exceptions map to 999 unless a database code was already set.
                lError = lError == 0 ? 999 : lError;
                XmlDocument oXML = new XmlDocument();
                oXML.LoadXml("<RESPUESTA><ERROR>"+ lError+ "</ERROR><DESCRIPCION>"+ex.Message+"</DESCRIPCION></RESPUESTA>");
                return oXML;
            }
      

            
        }

    }
}
