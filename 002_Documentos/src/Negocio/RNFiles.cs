/*
 * Records physical documents in a file-system table inside a SQL transaction, tying each batch to
 * one journal entry created through RNDiario. FS_ProcesarDocumento handles one document, either on
 * a caller's command and transaction or on its own, and FS_AddFileSystem runs the FS_AUProceso
 * stored procedure for it. update_file_system handles a batch from an XML request in its own
 * transaction: it creates one journal entry, inserts a header row with an empty memo, adds each
 * document, builds an XML memo with loan data per credit, checks title-delivery rules against paid
 * instalments, then stores the memo and commits, or rolls everything back. The private helpers
 * share the caller's SqlCommand, GSQL and lError/sError by ref, clearing the command's parameters
 * before each stored procedure, so every step runs on the same transaction and reports failure
 * through lError. Answers are RESPUESTA XML documents whose ERROR element is 0 on success.
 */
using Documentos.Models;
using System;
using System.Data.SqlClient;
using System.Xml;
using WE8Generales;
using WE8Persistencia;

namespace Documentos.Negocio
{
    /// <summary>
    /// Holds the company identifier, its connection string and the active user's document type and
    /// number, all set once in the constructor and read by the methods below.
    /// </summary>
    public class RNFiles
    {

        /// <summary>
        /// Company identifier passed to conectBD, RNDiario and FRNKatios and sent as a parameter to
        /// most stored procedures below.
        /// </summary>
        private string gsIdKatios;
        /// <summary>
        /// Connection string resolved from conectBD in the constructor; each public call builds a
        /// new GSQL from it.
        /// </summary>
        private string gsConexion;
        private WE8Persistencia.conectBD goConectBD;
        
        /// <summary>
        /// Active document type and number: joined as type-number for the journal reference, passed
        /// to crearTransaccionDiario, and sent to SP_GETPersona to find the user's name.
        /// </summary>
        private string gsTDocActivo;
        private string gsNDocActivo;

        /// <summary>
        /// The connection string is read right after conectBD is built from the identifier, so the
        /// instance stays bound to that company's database.
        /// </summary>
        public RNFiles(string isIdKatios, string giTdocActivo, string giNdocActivo)
        {
            this.gsIdKatios = isIdKatios;
            goConectBD = new WE8Persistencia.conectBD(this.gsIdKatios);
            this.gsConexion = goConectBD.getEmpresaBDat();
            this.gsTDocActivo = giTdocActivo;
            this.gsNDocActivo = giNdocActivo;
        }



        /// <summary>
        /// Returns the journal response when that step fails, the FS_AUProceso response otherwise,
        /// or a 9999 response on an exception. When oCmdEjecutarRef is given the caller owns the
        /// transaction, and this method neither commits, rolls back nor closes the connection.
        /// </summary>
        public XmlDocument FS_ProcesarDocumento(string sFechaDocumento, FileSystem oFileSystem, FileSDetalle oFileSDetalle, SqlCommand oCmdEjecutarRef)
        {
            GSQL goSQL;
            SqlCommand goCmdE;
            bool boEsTransaccionExterna;
            long lError = 0;
            string sError = "";
            System.Xml.XmlDocument xrespuesta;

            try
            {
                goSQL = new WE8Persistencia.GSQL(gsConexion);

                // External command: its transaction is reused, so the insert joins the caller's
                // unit of work.
                if (oCmdEjecutarRef != null)
                {
                    goCmdE = oCmdEjecutarRef;
                    boEsTransaccionExterna = true;
                }
                else
                {
                    // Own transaction: created here and ended in this method by commit or
                    // rollback.
                    goCmdE = goSQL.crearTransaccion(ref lError, ref sError);
                    boEsTransaccionExterna = false;
                }

                try
                {
                    //Llamado a RNDIARIO
                    WE8Generales.RNDiario oDiario = new WE8Generales.RNDiario(gsIdKatios);
                    xrespuesta = oDiario.crearTransaccionDiario("0301", 0, gsTDocActivo + "-" + gsNDocActivo, "ADMFILE", oFileSystem.IdProducto, "", sFechaDocumento, goCmdE, "P", "0", oFileSystem.Nombre + "-" + oFileSystem.UbicFisica, "", this.gsTDocActivo, this.gsNDocActivo, "", "", "", "<CATEGORIAS></CATEGORIAS>", "");//FECHA DEBE SER EN LA QUE SE ARMÓ EL XML
                    // A journal entry counts as created only when ERROR is "0" and both Ctivo and
                    // IdDiario are present. Otherwise the journal response is returned as it is,
                    // and an internal transaction is rolled back and its connection closed.
                    if (xrespuesta.SelectSingleNode("/RESPUESTA/ERROR") != null && xrespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && xrespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && xrespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                    {

                        // IdDiario becomes the @IDDIARIO of the file-system row, linking the row
                        // to the entry just created.
                        String sIdDiario = xrespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;
                        //Adicionar los campos a los XML del FS_AUProceso
                        xrespuesta = FS_AddFileSystem(oFileSystem, oFileSDetalle, sIdDiario, ref goCmdE, ref lError, ref sError, ref goSQL);//Inserta en la tabla FileSystem
                    }
                    else
                    {
                        if (!boEsTransaccionExterna)
                        {
                            goCmdE.Transaction.Rollback();
                            goSQL.closeConnection();
                        }
                        return xrespuesta;
                    }
                }
                catch
                {
                    // Any exception from the journal or insert step lands here; only an internal
                    // transaction is rolled back, and an external one is left for the caller to
                    // end.
                    if (!boEsTransaccionExterna)
                    {
                        goCmdE.Transaction.Rollback();
                        goSQL.closeConnection();
                    }
                    xrespuesta = new System.Xml.XmlDocument();
                    xrespuesta.LoadXml(@"<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO registroM3</DESCRIPCION></RESPUESTA>");
                    return xrespuesta;
                }

                // Reached only after FS_AddFileSystem, whose response always carries an ERROR
                // element; a nonzero lError or ERROR rolls back, both zero commit.
                if (lError != 0 || xrespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                {
                    if (!boEsTransaccionExterna)
                    {
                        goCmdE.Transaction.Rollback();
                        goSQL.closeConnection();
                    }
                }
                else
                {
                    if (!boEsTransaccionExterna)
                    {
                        goCmdE.Transaction.Commit();
                        goSQL.closeConnection();
                    }
                }
            }
            catch
            {
                // Catches failures outside the inner block, such as from building GSQL or opening
                // the transaction, without touching any transaction.
                xrespuesta = new System.Xml.XmlDocument();
                xrespuesta.LoadXml(@"<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ProcesamientoM3</DESCRIPCION></RESPUESTA>");
                return xrespuesta;
            }

            return xrespuesta;
        }

        /// <summary>
        /// Points the shared command at FS_AUProceso with a fresh parameter list and runs it on the
        /// caller's transaction. The answer mirrors the lError/sError set by sql_EjecutaSPQuery as
        /// a RESPUESTA document; on an exception it answers 10002 without changing lError.
        /// </summary>
        private System.Xml.XmlDocument FS_AddFileSystem(FileSystem oFileSystem, FileSDetalle oFileSDetalle, string sIdDiario, ref SqlCommand oCmdEjecutar, ref long lError, ref string sError, ref GSQL loSQL)
        {
            System.Xml.XmlDocument oRespuesta = new System.Xml.XmlDocument();
            System.Data.SqlClient.SqlParameter oParametro = new SqlParameter();

            try
            {
                // Clearing is needed because the same command still carries the parameters of the
                // previous procedure run on it.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "FS_AUProceso";

                oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParametro.Value = this.gsIdKatios;
                oParametro = oCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                oParametro.Value = oFileSystem.Tipo;
                oParametro = oCmdEjecutar.Parameters.Add("@NOMBRE", System.Data.SqlDbType.NChar);
                oParametro.Value = oFileSystem.Nombre;
                oParametro = oCmdEjecutar.Parameters.Add("@IDPRODUCTO", System.Data.SqlDbType.NChar);
                oParametro.Value = oFileSystem.IdProducto;
                // sIdDiario is a string while the parameter is Decimal, so SqlClient converts it
                // when the command runs and a non-numeric value fails there.
                oParametro = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.Decimal);
                oParametro.Value = sIdDiario;
                oParametro = oCmdEjecutar.Parameters.Add("@UBICFISICA", System.Data.SqlDbType.VarChar);
                oParametro.Value = oFileSystem.UbicFisica;
                oParametro = oCmdEjecutar.Parameters.Add("@FILEIDDETALLE", System.Data.SqlDbType.VarChar);
                oParametro.Value = oFileSDetalle.IdDetalle;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // Code and description are concatenated into the markup, so a description
                    // holding XML special characters makes LoadXml throw and the catch replaces
                    // the answer with 10002.
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                return oRespuesta;
            }
            catch (Exception)
            {
                oRespuesta = new System.Xml.XmlDocument();
                oRespuesta.LoadXml(@"<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN FS_AddFileSystem</DESCRIPCION></RESPUESTA>");
            }

            return oRespuesta;
        }

        /// <summary>
        /// Processes a batch of codebars in one own transaction: the answer is ERROR 0 after
        /// commit, the journal response if the entry fails, or the lError/sError pair after
        /// rollback. Each step depends on the one before, since lError is checked after each and
        /// any failure ends in rollback.
        /// </summary>
        public XmlDocument update_file_system(XmlDocument doc_archivos, String fecha_doc)
        {
            FileSystem oFileSystem = new FileSystem();
            FileSDetalle oFileSDetalle = new FileSDetalle();
            FileSEnc oFileS_enc;
            long lError = 0;
            String sError = "";
            GSQL loSQL = new GSQL(this.gsConexion);
            // The transaction is opened before the try, so the catch below can roll it back.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            RNDiario oRNDiario = new RNDiario(this.gsIdKatios);

            System.Xml.XmlDocument oRespuesta = new System.Xml.XmlDocument();

            try
            {
                // Only direct children of the root named jsonDocs count; each must carry
                // docUbiDesc and docCodebar and may carry docMigracion.
                System.Xml.XmlNodeList xmlArchivos = doc_archivos.DocumentElement.SelectNodes("jsonDocs");
                if (!xmlArchivos.Count.Equals(0))
                {
                    // One journal entry covers the whole batch, with a fixed product code and no
                    // description, unlike the single-document path; every row below shares its
                    // IdDiario.
                    oRespuesta = oRNDiario.crearTransaccionDiario("0301", 0, gsTDocActivo + "-" + gsNDocActivo, "ADMFILE", "6901", "", fecha_doc, oCmdEjecutar, "P", "0", "", "", this.gsTDocActivo, this.gsNDocActivo, "", "", "", "<CATEGORIAS></CATEGORIAS>", "");
                    if (oRespuesta.SelectSingleNode("/RESPUESTA/ERROR") != null && oRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && oRespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && oRespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                    {
                        // The header row is inserted next with an empty memo and updated with the
                        // full memo at the end, all inside the same transaction.
                        String sIdDiario = oRespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;
                        //Guardar en tabla _enc
                        oRespuesta = this.insert_enc_update_file_system(sIdDiario, "", ref oCmdEjecutar, ref lError, ref sError, ref loSQL);
                        if (lError.Equals(0))
                        {
                            //Llenar el memo
                            XmlDocument xMemo_files = new XmlDocument();
                            // Memo layout: MEMO holds FECHA, USER and one Prestamo per credit,
                            // each Prestamo holding NoCredito, NoCreditoReal, its Documento
                            // entries and the loan RESPUESTA.
                            xMemo_files.AppendChild(xMemo_files.CreateElement("MEMO"));
                            XmlNode nodo_mesaje;
                            nodo_mesaje = xMemo_files.DocumentElement.AppendChild(xMemo_files.CreateElement("FECHA"));
                            nodo_mesaje.InnerText = fecha_doc;
                            //Obtener el nombre del usuario quien hace la transaccion
                            XmlDocument xPersona = this.get_persona(ref oCmdEjecutar, ref lError, ref sError, ref loSQL);
                            
                            // get_persona reused the shared command after the header insert, so
                            // its lError also decides whether the loop runs.
                            if (lError.Equals(0))
                            {
                                nodo_mesaje = xMemo_files.DocumentElement.AppendChild(xMemo_files.CreateElement("USER"));
                                // Names and surnames are trimmed and joined, and double spaces
                                // become single ones; a missing attribute throws and the outer
                                // catch answers 2000.
                                nodo_mesaje.InnerText = (xPersona.DocumentElement.SelectSingleNode("PNGENERAL/@PERNombres").InnerText.Trim()
                                + " " + xPersona.DocumentElement.SelectSingleNode("PNGENERAL/@PERApellidos").InnerText.Trim()).Replace("  "," ").Trim();
                                // oFileSystem and oFileSDetalle are reused for every node, so
                                // their fields are overwritten each pass; any failure sets lError
                                // and breaks out, skipping the remaining nodes.
                                foreach (XmlNode xml_node in xmlArchivos)
                                {
                                    string sDocUbiDesc, sDocCodebar;
                                    //CODEBAR que viene del front-end
                                    sDocUbiDesc = xml_node.SelectSingleNode("docUbiDesc").InnerText.Trim();
                                    // Codebar layout as the code reads it: characters 0-1 are the
                                    // title type, 2-7 the product id, 8-10 the instalment number.
                                    // For 01000123005 that gives type 01, product 000123 and
                                    // instalment 005.
                                    sDocCodebar = xml_node.SelectSingleNode("docCodebar").InnerText.Trim();
                                    //agregar en filesystem y _enc_
                                    oFileSystem.Nombre = sDocCodebar;
                                    // Substring(2, 6) throws for a codebar shorter than 8
                                    // characters; the outer catch then rolls back with 2000.
                                    oFileSystem.IdProducto = sDocCodebar.Substring(2, 6);
                                    oFileSystem.UbicFisica = sDocUbiDesc; oFileSystem.Tipo = "ADMFILE";
                                    // IdDetalle is changed before each insert so the rows of one
                                    // batch carry different detail values.
                                    oFileSDetalle.IdDetalle = oFileSDetalle.IdDetalle + 1;
                                    oRespuesta = this.FS_AddFileSystem(oFileSystem, oFileSDetalle, sIdDiario, ref oCmdEjecutar, ref lError, ref sError, ref loSQL);
                                    // Both checks are needed: FS_AddFileSystem can answer a
                                    // nonzero ERROR after an exception without setting lError.
                                    if (lError.Equals(0) && oRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                                    {
                                        //Obtener el numero de credito del codebar
                                        RenveRex.FRNKatios oRNkatios = new RenveRex.FRNKatios(this.gsIdKatios);
                                        // The loan lookup uses I- plus the padded product id and
                                        // takes the Ctivo attribute as the real credit number kept
                                        // in the memo.
                                        string sCreditoreal = oRNkatios.get_PrestamoxPersona(this.gsIdKatios, "I-" + oFileSystem.IdProducto).SelectSingleNode("/RESPUESTA/Prstms/@Ctivo").InnerText;
                                        //nodo de credito
                                        this.armar_enc_update_fs(oFileSystem.IdProducto, sCreditoreal, oFileSystem.Nombre, ref xMemo_files, ref oCmdEjecutar, ref lError, ref sError, ref loSQL);
                                        if (lError.Equals(0))
                                        {
                                            bool isMigracion = false;
                                            // docMigracion is optional and defaults to false;
                                            // bool.Parse accepts true or false in any letter case
                                            // and throws on other text.
                                            if (xml_node.SelectSingleNode("docMigracion") != null)
                                                isMigracion = bool.Parse(xml_node.SelectSingleNode("docMigracion").InnerText.Trim());
                                            String tipo_titulo = oFileSystem.Nombre.Substring(0, 2);
                                            // Title-delivery checks apply only to type 01
                                            // documents placed at CLIENTETIT and not flagged as
                                            // migration.
                                            if (tipo_titulo.Equals("01") && sDocUbiDesc.Equals("CLIENTETIT") && !isMigracion)
                                            {
                                                int cuota_titulo = int.Parse(oFileSystem.Nombre.Substring(8, 3));
                                                // int.Parse drops leading zeros, so 000123 becomes
                                                // 123, the same key armar_enc_update_fs stored in
                                                // NoCredito.
                                                String NoCredito = int.Parse(oFileSystem.IdProducto).ToString();
                                                int cuotas_pagadas =
                                                    int.Parse(xMemo_files.DocumentElement.SelectSingleNode("Prestamo[NoCredito='" + NoCredito + "']" + "/RESPUESTA"
                                                    + "/AMORTIZACION/PST/PS/@Cpagadas").InnerText.Trim());
                                                // A loan with no paid instalments cannot release any
                                                // title; the break stops the batch and rollback
                                                // follows.
                                                if (cuotas_pagadas.Equals(0))
                                                {
                                                    lError = 1;
                                                    sError = "No se pueden entregar titulos porque no se han pagado cuotas a la fecha.";
                                                    break;
                                                }
                                                //comparamos las cuotas pagadas con la cuota del titulo.
                                                DateTime fechaInicialAmort =
                                                    DateTime.Parse(xMemo_files.DocumentElement.SelectSingleNode("Prestamo[NoCredito='" + NoCredito + "']" + "/RESPUESTA"
                                                    + "/AMORTIZACION/PST/@FechaInicial").InnerText.Trim());
                                                DateTime fechaVencAmort =
                                                    DateTime.Parse(xMemo_files.DocumentElement.SelectSingleNode("Prestamo[NoCredito='" + NoCredito + "']" + "/RESPUESTA"
                                                    + "/AMORTIZACION/PST/PS/Am[@Cuota=" + cuota_titulo + "]/@FechaVencimiento").InnerText.Trim());
                                                // DateDiff by month counts calendar-month boundaries
                                                // crossed, so an instalment due three months after
                                                // the amortization start gives 3 whatever the day of
                                                // month.
                                                long sCuotaActual = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Month, fechaInicialAmort, fechaVencAmort, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
                                                String estadoCrédito = oRNkatios.get_PrestamoxPersona(this.gsIdKatios, "I-" + oFileSystem.IdProducto).SelectSingleNode("/RESPUESTA/Prstms/@IdEstado").InnerText;
                                                // Example: the title's instalment falls 5 months
                                                // after the start and 3 are paid, so 3 < 5 and
                                                // delivery is refused unless the loan state is
                                                // TERMINADO.
                                                if (cuotas_pagadas < sCuotaActual)
                                                {
                                                    if (estadoCrédito.ToUpper().Trim() != "TERMINADO")
                                                    {
                                                        lError = 1;
                                                        sError = "No se puede entregar el titulo: " + oFileSystem.Nombre
                                                            + " porque no se ha pagado la cuota respectiva." + estadoCrédito;
                                                        break;
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            //error
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        //error
                                        if (lError != 0)
                                            lError = lError;
                                        else
                                        {
                                            // A failed ERROR with lError still 0 is given code
                                            // 1000 so the checks after the loop see a failure.
                                            lError = 1000;
                                            lError = lError;
                                        }
                                        break;
                                    }
                                }
                            }

                            //guardar el memo
                            if (lError.Equals(0))
                            {
                                // Runs only when every document passed; the header row for this
                                // IdDiario is updated with the memo's full XML text.
                                oFileS_enc = new FileSEnc(decimal.Parse(sIdDiario), xMemo_files.OuterXml);
                                this.update_FileSEnc(oFileS_enc, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                            }
                        }
                        else
                        {
                            //marcar error
                            lError = 1; sError = "No existen documentos a procesar.";
                        }
                        // Commit happens only here, after all inserts, the title checks and the
                        // memo update succeeded.
                        if (lError.Equals(0))
                        {
                            oRespuesta = new System.Xml.XmlDocument();
                            oRespuesta.LoadXml(@"<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                            oCmdEjecutar.Transaction.Commit();
                            loSQL.closeConnection();
                        }
                        else
                        {
                            oRespuesta = new System.Xml.XmlDocument();
                            oRespuesta.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                            oCmdEjecutar.Transaction.Rollback();
                            loSQL.closeConnection();
                        }
                    }
                    else
                    {
                        // Journal entry failed, so nothing else ran; the transaction is rolled
                        // back and the journal response returned as it is.
                        oCmdEjecutar.Transaction.Rollback();
                        loSQL.closeConnection();
                        return oRespuesta;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, including parse failures on codebar or memo values, rolls back
                // the whole batch; the exception message is placed into the response text.
                oRespuesta = new System.Xml.XmlDocument();
                oRespuesta.LoadXml(@"<RESPUESTA><ERROR>2000</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
                loSQL.closeConnection();
            }
            return oRespuesta;
        }
        /// <summary>
        /// Writes the finished memo to the header row of the IdDiario through update_FileSEnc on
        /// the shared transaction. Unlike FS_AddFileSystem, an exception here sets lError to 999 so
        /// the caller's lError check sees it.
        /// </summary>
        private XmlDocument update_FileSEnc(FileSEnc oFileS_enc, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref String sError)
        {
            System.Xml.XmlDocument oRespuesta = new System.Xml.XmlDocument();
            System.Data.SqlClient.SqlParameter oParametro = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "update_FileSEnc";

                oParametro = oCmdEjecutar.Parameters.Add("@ID_KATIOS", System.Data.SqlDbType.VarChar);
                oParametro.Value = this.gsIdKatios;
                oParametro = oCmdEjecutar.Parameters.Add("@ID_DIARIO", System.Data.SqlDbType.Decimal);
                oParametro.Value = oFileS_enc.IdDiario;
                oParametro = oCmdEjecutar.Parameters.Add("@MEMO", System.Data.SqlDbType.Text);
                oParametro.Value = oFileS_enc.Memo;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception)
            {
                lError = 999;
                oRespuesta = new System.Xml.XmlDocument();
                oRespuesta.LoadXml(@"<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN update_FileSEnc</DESCRIPCION></RESPUESTA>");
            }

            return oRespuesta;
        }

        /// <summary>
        /// Inserts the batch header for the journal entry with the given memo through the shared
        /// command. Answer and lError follow the FS_AddFileSystem pattern: on an exception it
        /// answers 10002 and leaves lError unchanged.
        /// </summary>
        private System.Xml.XmlDocument insert_enc_update_file_system(String id_diario, String memo, ref SqlCommand oCmdEjecutar, ref long lError, ref string sError, ref GSQL loSQL)
        {
            System.Xml.XmlDocument oRespuesta = new System.Xml.XmlDocument();
            System.Data.SqlClient.SqlParameter oParametro = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "insert_enc_update_file_system";

                oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParametro.Value = this.gsIdKatios;
                oParametro = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.Decimal);
                // id_diario goes as a string into a Decimal parameter and is converted when the
                // command runs.
                oParametro.Value = id_diario;
                oParametro = oCmdEjecutar.Parameters.Add("@MEMO", System.Data.SqlDbType.Text);
                oParametro.Value = memo;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                return oRespuesta;
            }
            catch (Exception)
            {
                oRespuesta = new System.Xml.XmlDocument();
                oRespuesta.LoadXml(@"<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN FS_AddFileSystem</DESCRIPCION></RESPUESTA>");
            }

            return oRespuesta;
        }

        /// <summary>
        /// Reads the loan data for one credit number as XML through get_enc_update_fs; its root is
        /// what armar_enc_update_fs imports as the Prestamo's RESPUESTA. On failure lError is
        /// nonzero and the document holds the error instead.
        /// </summary>
        private XmlDocument get_enc_update_fs(String idPrestamo, ref SqlCommand oCmdEjecutar, ref long lError, ref String sError, ref GSQL loSQL)
        {
            System.Xml.XmlDocument oRespuesta = new System.Xml.XmlDocument();
            System.Data.SqlClient.SqlParameter oParametro = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_enc_update_fs";
                oParametro = oCmdEjecutar.Parameters.Add("@ID_KATIOS", System.Data.SqlDbType.VarChar);
                oParametro.Value = this.gsIdKatios;
                oParametro = oCmdEjecutar.Parameters.Add("@IDPRESTAMO", System.Data.SqlDbType.VarChar);
                oParametro.Value = idPrestamo;
                oRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception)
            {
                lError = 9999;
                oRespuesta = new System.Xml.XmlDocument();
                oRespuesta.LoadXml(@"<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN FS_AddFileSystem</DESCRIPCION></RESPUESTA>");
            }

            return oRespuesta;
        }

        /// <summary>
        /// Reads the active user's person record as XML through SP_GETPersona, looked up by the
        /// stored document type and number as a natural person without detail; update_file_system
        /// reads the PNGENERAL names from it.
        /// </summary>
        private XmlDocument get_persona(ref SqlCommand oCmdEjecutar, ref long lError, ref String sError, ref GSQL loSQL)
        {
            System.Xml.XmlDocument oRespuesta = new System.Xml.XmlDocument();
            System.Data.SqlClient.SqlParameter oParametro = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_GETPersona";
                oParametro = oCmdEjecutar.Parameters.Add("@ISTDOC", System.Data.SqlDbType.Char);
                oParametro.Value = this.gsTDocActivo;
                oParametro = oCmdEjecutar.Parameters.Add("@ISNDOC", System.Data.SqlDbType.Char);
                oParametro.Value = this.gsNDocActivo;
                oParametro = oCmdEjecutar.Parameters.Add("@IDKatios", System.Data.SqlDbType.Char);
                oParametro.Value = this.gsIdKatios;
                oParametro = oCmdEjecutar.Parameters.Add("@Detalle", System.Data.SqlDbType.Bit);
                oParametro.Value = 0;
                oParametro = oCmdEjecutar.Parameters.Add("@TIPOPERSONA", System.Data.SqlDbType.VarChar);
                oParametro.Value = "NATURAL";
                oRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    oRespuesta.LoadXml(@"<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception)
            {
                lError = 9999;
                oRespuesta = new System.Xml.XmlDocument();
                oRespuesta.LoadXml(@"<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN get_persona</DESCRIPCION></RESPUESTA>");
            }

            return oRespuesta;
        }
        /// <summary>
        /// Adds one Documento entry for a codebar under the memo's Prestamo node for its credit,
        /// creating that node and fetching its loan data only the first time the credit is seen.
        /// Any exception sets lError to 999.
        /// </summary>
        private void armar_enc_update_fs(String idPrestamo, String sCreditoreal, String file_system_nombre, ref XmlDocument xDocMemoFileEnc, ref SqlCommand oCmdEjecutar, ref long lError, ref string sError, ref GSQL loSQL)
        {
            try
            {
                // Turns 000123 into 123 so the same credit matches whatever its padding; a
                // non-numeric id throws and lands in the catch.
                idPrestamo = int.Parse(idPrestamo).ToString();
                System.Xml.XmlDocument oRespuesta2 = new System.Xml.XmlDocument();
                System.Xml.XmlNode xnodePrestamo = xDocMemoFileEnc.DocumentElement.SelectSingleNode("Prestamo[NoCredito='" + idPrestamo + "']");
                if (xnodePrestamo == null)
                {
                    xnodePrestamo = xDocMemoFileEnc.DocumentElement.AppendChild(xDocMemoFileEnc.CreateElement("Prestamo"));
                    System.Xml.XmlNode xnodePrestamo_child = xnodePrestamo.AppendChild(xDocMemoFileEnc.CreateElement("NoCredito"));
                    xnodePrestamo_child.InnerText = idPrestamo;
                    xnodePrestamo_child = xnodePrestamo.AppendChild(xDocMemoFileEnc.CreateElement("NoCreditoReal"));
                    xnodePrestamo_child.InnerText = sCreditoreal;
                }
                System.Xml.XmlNode xnodeRESPUESTAEnc = xnodePrestamo.SelectSingleNode("RESPUESTA");
                // Loan data is fetched once per credit; if the fetch fails or returns no root, the
                // Prestamo keeps no RESPUESTA and later reads of its AMORTIZACION nodes find
                // nothing.
                if (xnodeRESPUESTAEnc == null)
                {
                    oRespuesta2 = this.get_enc_update_fs(idPrestamo, ref oCmdEjecutar, ref lError, ref sError, ref loSQL);
                    if (lError.Equals(0))
                    {
                        XmlNode oRoot = oRespuesta2.DocumentElement;
                        if (oRoot != null)
                            xnodeRESPUESTAEnc = xnodePrestamo.AppendChild(xDocMemoFileEnc.ImportNode(oRoot, true));
                    }
                }
                // InsertBefore keeps Documento entries ahead of RESPUESTA; when RESPUESTA is null
                // the entry is appended at the end.
                System.Xml.XmlNode xnodeDocumento = xnodePrestamo.InsertBefore((xDocMemoFileEnc.CreateElement("Documento")), xnodeRESPUESTAEnc);
                System.Xml.XmlNode xnodeDocumento_child = xnodeDocumento.AppendChild(xDocMemoFileEnc.CreateElement("TipoTitulo"));
                xnodeDocumento_child.InnerText = file_system_nombre.Substring(0, 2);
                xnodeDocumento_child = xnodeDocumento.AppendChild(xDocMemoFileEnc.CreateElement("IdentificadorFS"));
                // Characters 8-10 give the instalment number, the same slice update_file_system
                // uses for the title check; a codebar shorter than 11 characters throws here after
                // the Prestamo node was already added.
                xnodeDocumento_child.InnerText = file_system_nombre.Substring(8, 3);
            }
            catch (Exception)
            {
                lError = 999;
            }
        }
    }
}
