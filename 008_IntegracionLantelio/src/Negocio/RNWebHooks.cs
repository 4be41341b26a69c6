/*
 * Reads business records through stored procedures, turns them into JSON and posts each one to a
 * webhook URL configured per action code. procesarAccionLantelio picks a flow by code. Each flow
 * loads the record, sets fixed fields, serializes it, reads the config, checks the ticket was not
 * already sent, and then posts. After a 200 or 201 reply the JSON is logged and the reply's
 * DocEntry is stored against the ticket, after which a follow-up action may run; with no process
 * id, a person is marked instead. Batch methods repeat this for each pending row. Results are XML
 * documents whose RESPUESTA/ERROR is "0" on success.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Web;
using System.Xml;
using IntegracionLantelio.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using WE8Generales;
using WE8Persistencia;
using Formatting = Newtonsoft.Json.Formatting;

namespace IntegracionLantelio.Negocio
{
    /// <summary>
    /// Each instance serves one tenant key. Flows pass a GSQL connection and its SqlCommand down
    /// the call chain, and a helper given none opens its own and closes it before returning.
    /// Failures mostly come back as result documents rather than thrown exceptions, because the
    /// catch blocks turn an exception into code 999 with its message.
    /// </summary>
    public class RNWebHooks
    {
        
        /// <summary>
        /// Tenant key sent as the first parameter of every procedure and query here, the UPDATE in
        /// marcarPersona included, so each read and write is limited to this tenant.
        /// </summary>
        private readonly string gsIdkatios;
        /// <summary>
        /// Used here only in the constructor, to look up the connection string for the tenant.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Connection string for every GSQL this class opens itself; when a caller passes a GSQL,
        /// that one is used instead.
        /// </summary>
        private readonly string gsConexion;

        /// <summary>
        /// Builds the result documents. Callers read RESPUESTA/ERROR, where "0" means success, and
        /// RESPUESTA/DESCRIPCION for the message text.
        /// </summary>
        private ClassError oError = new ClassError();

        /// <summary>
        /// Resolves the connection string once from the tenant key, so every later call that opens
        /// its own GSQL reaches the same database.
        /// </summary>
        public RNWebHooks(string sIdKatios)
        {
            this.gsIdkatios = sIdKatios;
            this.goConectBD = new conectBD(sIdKatios);
            this.gsConexion = this.goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Dispatches an action code to its flow and returns that flow's result. It is called from
        /// outside, from the batch methods with no connection, and again from procesarAccionPost
        /// with the connection and command of the post that just succeeded, so a chain of actions
        /// runs on one command.
        /// </summary>
        public XmlDocument procesarAccionLantelio(string idM3, string idProceso, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {

            XmlDocument processResult;

            try
            {

                // Matching is exact and case-sensitive: "DELIVERY" reaches the generic flow while
                // "delivery" falls to the default. Several codes share a flow and are told apart
                // later by completarGenericProcessOrder or completarPayment.
                switch (accion)
                {
                    case "ORDER":
                        // The order flow fixes its action to "ORDER" internally, so accion is not
                        // passed on.
                        processResult = this.procesarAccionSalesOrder(idM3, idProceso, loSQL, oCmdEjecutar);
                        break;
                    case "DELIVERY":
                    case "RETURN":
                    case "CREDITNOTE":
                    case "INVOICE":
                    case "RETURN-DEL":
                    case "CRAPARTADO":
                    case "LQAPARTADO":
                    case "SOLOINVOICE":
                        // These eight codes share one loader; the code is passed on and used for
                        // the procedure call, the line filtering and the config lookup.
                        processResult = this.procesarAccionGenericProcess(idM3, idProceso, accion, loSQL, oCmdEjecutar);
                        break;
                    case "PAYMENTNC":
                    case "PAYMENT":
                    case "ABAPARTADO":
                        // Payments load into a Payment rather than a GenericProcess, and the
                        // action code decides DocType in completarPayment.
                        processResult = this.procesarAccionPayment(idM3, idProceso, accion, loSQL, oCmdEjecutar);
                        break;
                    case "TRANSFER":
                    case "TRANSFROM200":
                    case "TRANSTO200":
                    case "SOLITRAS":
                        // Transfer codes differ only in what completion sets: DocType, or the
                        // "200" warehouse on the header and lines.
                        processResult = this.procesarAccionGenericProcessStockTransfer(idM3, idProceso, accion, loSQL, oCmdEjecutar);
                        break;
                    case "AJUSTEIN":
                    case "AJUSTEOUT":
                    case "AJUSTEPOSI":
                    case "AJUSTENEGA":
                        processResult = this.procesarAccionAjuste(idM3, idProceso, accion, loSQL, oCmdEjecutar);
                        break;
					case "INVOICEAGRP":
						// When called from generarInvoiceGenericoByFechas, idProceso carries the
						// IdDiario of the group and idM3 a comma-separated ticket list.
						processResult = this.procesarAccionGenericProcessAgrp(idM3, idProceso, accion, loSQL, oCmdEjecutar);
						break;
					case "PAYMENTEAGRP":
						// PAYMENTEAGRP sends idProceso to lantelio_getPaymentAgrp as @IDDIARIO.
						processResult = this.procesarAccionPaymentAgrp(idM3, idProceso, accion, loSQL, oCmdEjecutar);
						break;
					default:
                        // Unknown codes, an empty one included, give error "1" with the code in
                        // the message, and no database work is done.
                        processResult = this.oError.GetXmlError("1", "No existe accion " + accion);
                        break;
                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionLantelio", "Salio");

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionLantelio", "Excepcion: " + ex.Message);
                // Any exception escaping a flow is reported as code 999 with its message, so
                // callers of this method never see it thrown.
                processResult = this.oError.GetXmlError("999", ex.Message);
            }


            return processResult;
        }

        /// <summary>
        /// Adjustment flow: loads the record with lantelio_GetGeneericProcessAjuste, trims its
        /// lines by action, then posts it. AJUSTEPOSI keeps lines of quantity zero or more, and
        /// AJUSTENEGA keeps the others with their signs flipped. AJUSTEIN and AJUSTEOUT only get
        /// the fixed header values and the default warehouse.
        /// </summary>
        private XmlDocument procesarAccionAjuste(string idM3, string idProceso, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;
            var oGenericProcess  = new GenericProcess();

            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionAjuste", "Entro");
                processResult = this.getGeneericProcessAjuste(idM3, idProceso, accion, ref oGenericProcess,  loSQL, oCmdEjecutar);

                // The loader returns a GetXmlError document on every path, so the ERROR node
                // exists here; any value other than "0" is returned unchanged and nothing is
                // posted.
                if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
	                // Completion must come before serialization, because the JSON is a snapshot
	                // and changes made after SerializeObject would not be sent.
	                this.completarGenericProcessOrder( ref oGenericProcess, accion );
                    var jGenericProcess = JsonConvert.SerializeObject(oGenericProcess, Formatting.Indented);
                    // The config document replaces the load result. A found config has no
                    // RESPUESTA/ERROR node, which is how the next test tells it apart from an
                    // error document such as code 11 for a missing URL.
                    processResult = this.getConfigWebhooks(accion, loSQL, oCmdEjecutar);

                    if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        processResult = this.ejecutarPost(processResult, jGenericProcess, accion, idM3, idProceso, loSQL, oCmdEjecutar);
                    }
                  
                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionAjuste", "Salio");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionAjuste", "Excepcion: " + ex.Message);
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionAjuste", "idm3 : " + idM3 + " - idproceso : " + idProceso + " - accion : " + accion);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;
        }

        /// <summary>
        /// Payment flow for PAYMENT, PAYMENTNC and ABAPARTADO: it loads through
        /// lantelio_getPayment, sets currency, rate and document type, then posts under the same
        /// action code.
        /// </summary>
        private XmlDocument procesarAccionPayment(string idM3, string idProceso, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;
            Payment oPayment = new Payment();

            try
            {

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionPayment", "Entro");

                processResult = this.getPayment(idM3, idProceso, ref oPayment, accion, loSQL, oCmdEjecutar);

                if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    // Runs after a successful load, so these fixed values overwrite whatever
                    // cargarDesdeXML set for DocCurrency, DocRate and DocType.
                    this.completarPayment(ref oPayment, idM3, idProceso, accion);

                    var jPayment = JsonConvert.SerializeObject(oPayment, Formatting.Indented);

                    processResult = this.getConfigWebhooks(accion, loSQL, oCmdEjecutar);

                    if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        processResult = this.ejecutarPost(processResult, jPayment, accion, idM3, idProceso, loSQL, oCmdEjecutar);
                    }
                 
                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionPayment", "Salio");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionPayment", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;
        }

        /// <summary>
        /// Grouped payment flow. idDiario takes the place of idProceso all the way down: it is what
        /// ejecutarPost stores the DocEntry against, and, when not null, it keeps the post off the
        /// marcarPersona branch.
        /// </summary>
        private XmlDocument procesarAccionPaymentAgrp(string idM3, string idDiario, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
		{
			XmlDocument processResult;
			Payment oPayment = new Payment();

			try
			{

				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionPaymentAgrp", "Entro");

				processResult = this.getPaymentAgrp(idM3, idDiario, ref oPayment, accion, loSQL, oCmdEjecutar);

				if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
				{
                    // PAYMENTEAGRP matches no case in completarPayment, so only currency and rate
                    // are set and DocType stays as loaded.
                    this.completarPayment(ref oPayment, idM3, idDiario, accion);

					var jPayment = JsonConvert.SerializeObject(oPayment, Formatting.Indented);

					processResult = this.getConfigWebhooks(accion, loSQL, oCmdEjecutar);

					if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
					{
						processResult = this.ejecutarPost(processResult, jPayment, accion, idM3, idDiario, loSQL, oCmdEjecutar);
					}

				}

				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionPaymentAgrp", "Salio");
			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionPaymentAgrp", "Excepcion: " + ex.Message);
				processResult = this.oError.GetXmlError("999", ex.Message);
			}

			return processResult;
		}

		/// <summary>
		/// Sets the payment fields the loader does not decide. Currency "MXP" at rate 1 applies to
		/// every action, and DocType is chosen by action. Codes other than the three listed leave
		/// DocType as it was.
		/// </summary>
		private void completarPayment(ref Payment oPayment,string idM3,string idProceso, string accion = "")
        {
            oPayment.DocCurrency = "MXP";
            oPayment.DocRate = 1;

            // PAYMENT and ABAPARTADO give DocType 1, and PAYMENTNC gives 2.
            switch (accion)
            {
                case "PAYMENT":
                case "ABAPARTADO":
                    oPayment.DocType = 1;
                    break;
                case "PAYMENTNC":
                    oPayment.DocType = 2;
                    break;

            }        
        }

        /// <summary>
        /// Adjusts a loaded GenericProcess in place before it is serialized. The first switch sets
        /// header fields or filters lines by the sign of Quantity, and the loop then sets warehouse
        /// codes line by line. With an empty action, as from the sales order flow, only the fixed
        /// header values and the default warehouse apply.
        /// </summary>
        private void completarGenericProcessOrder(ref GenericProcess oGenericProcess, string accion = "")
        {
            // These four are set for every action and overwrite whatever the loader filled in.
            oGenericProcess.NumAtCard = "";
            oGenericProcess.DocCurrency = "MXP";
            oGenericProcess.DocRate = 1;
            oGenericProcess.Comments = "";

            switch (accion)
            {
                case "RETURN-DEL":
                case "LQAPARTADO":
                case "AJUSTEPOSI":
                    // Keeps lines with Quantity zero or more. Example: quantities 4, -1 and 0
                    // leave the lines with 4 and 0.
                    oGenericProcess.Lines.RemoveAll(x => x.Quantity < 0);
                    break;
                case "DELIVERY":
                case "AJUSTENEGA":
                    // Keeps lines with Quantity zero or less, then makes quantity and price
                    // positive. Example: quantities 3 and -2, with price -150 on the -2 line,
                    // leave one line with Quantity 2 and PriceAfterVAT 150; a zero line would also
                    // stay.
                    oGenericProcess.Lines.RemoveAll(x => x.Quantity > 0);
                    oGenericProcess.Lines.ForEach(x => { x.Quantity = Math.Abs(x.Quantity); x.PriceAfterVAT = Math.Abs(x.PriceAfterVAT); });
                    break;
                case "TRANSFER":
                    // TRANSFER and SOLITRAS differ only in DocType, 0 and 2.
                    oGenericProcess.DocType = 0;
                    break;
                case "SOLITRAS":
                    oGenericProcess.DocType = 2;
                    break;
                case "TRANSFROM200":
                    // Only the header side is set here; the loop below sets the same warehouse on
                    // each line.
                    oGenericProcess.FromWarehouse = "200";
                    break;
                case "TRANSTO200":
                    oGenericProcess.ToWarehouse = "200";
                    break;
                case "CRAPARTADO":
                    // CRAPARTADO only flags ReserveInvoice, and its lines keep their sign.
                    oGenericProcess.ReserveInvoice = true;
                    break;
            }

            // Runs after the filtering above, so removed lines are not touched. For TRANSFROM200 a
            // line's WarehouseCode is left as loaded and may still get the default below.
            foreach (var item in oGenericProcess.Lines)
            {
                switch (accion)
                {
                    case "TRANSFROM200":
                        item.FromWarehouseCode = "200";
                        break;
                    case "TRANSTO200":
                        item.WarehouseCode = "200";
                        break;
                }

                // Lines with a null or empty warehouse get "100" for every action; a TRANSTO200
                // line already holds "200" by this point.
                if (item.WarehouseCode == null || item.WarehouseCode == "") item.WarehouseCode = "100";
            }
        }
        /// <summary>
        /// Sends every person returned by lantelio_GetPersonasAMigrar. The config is read again for
        /// each person. The CardCode is passed as idM3 with no idProceso, which sends a successful
        /// post down the marcarPersona branch in ejecutarPost. The result is that of the last
        /// person, or the load error when there are none.
        /// </summary>
        public XmlDocument migrarPersonas()
        {
            XmlDocument processResult;
            List<Persona> oPersonas = new List<Persona>();

            try
            {

                processResult = this.getPersonasAMigrar(ref oPersonas);

                foreach (var item in oPersonas)
                {
                    var jPersona = JsonConvert.SerializeObject(item, Formatting.Indented);

                    // Read inside the loop with no connection passed, so each person costs a
                    // config query on a connection opened just for it.
                    processResult = this.getConfigWebhooks("PERSONA");

                    // A missing config does not stop the loop: that person is skipped and the
                    // error document becomes the current result.
                    if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        // The CardCode doubles as idM3. When the PERSONA config has DINAMICA,
                        // validarProcesado checks it with idProceso "*", and a successful post
                        // marks the person by this value.
                        processResult = this.ejecutarPost(processResult, jPersona, "PERSONA", item.CardCode);
                    }


                }


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionSalesOrder", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;
        }

        /// <summary>
        /// Sets PERIdUsuarioValidado to '1' on the tenant's Personas row whose NDoc matches, after
        /// that person's post has succeeded. It always uses a connection of its own, never the
        /// caller's command.
        /// </summary>
        private XmlDocument marcarPersona(string nDoc)
        {

            string sError = "";
            Int64 lError = 0;
            XmlDocument processResult;

            GSQL loSQL = new GSQL(this.gsConexion);

            try
            {
                // Both values are put in quotes with each ' doubled, so a value such as A'B is
                // sent as 'A''B', and null becomes an empty string. Only lError decides the
                // result; the number of changed rows is not checked.
                var query = "UPDATE Personas SET PERIdUsuarioValidado='1' WHERE IdKatios='" + (gsIdkatios ?? "").Replace("'", "''") + "' AND NDoc='" + (nDoc ?? "").Replace("'", "''") + "'";
                loSQL.SQL_EjecutaSentencia(query, ref lError, ref sError);

                if (lError != 0)
                {
                    processResult = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {
                    processResult = this.oError.GetXmlError("0", "");
                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.marcarPersona", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.marcarPersona", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            // Closed after the try and catch, so the connection is released whether the update
            // worked, failed or threw.
            loSQL.closeConnection();

            return processResult;
        }

        /// <summary>
        /// Loads the people to migrate with lantelio_GetPersonasAMigrar. On success the list is
        /// replaced by cargarDesdeXML over the whole result and a plain "0" document is returned.
        /// With no rows the list is left as passed in and code 1 is returned.
        /// </summary>
        private XmlDocument getPersonasAMigrar(ref List<Persona> oPersonas)
        {

            string sError = "";
            Int64 lError = 0;
            Persona p = new Persona();
            XmlDocument processResult;
            var loSQL = new GSQL(this.gsConexion);

            try
            {
                var cmd = loSQL.crearComando(ref lError, ref sError);
                SqlParameter param = new SqlParameter();

                cmd.Parameters.Clear();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "lantelio_GetPersonasAMigrar";
                param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = gsIdkatios;

                processResult = loSQL.sql_SeleccionRegistrosXMLExplicitV2(cmd, ref lError, ref sError, false, false);

                // An empty RESPUESTA with no database error is turned into code 1, "No hay
                // información", so callers treat no data as a failure.
                if (lError != 0 || processResult.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    processResult = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {

                    oPersonas = p.cargarDesdeXML(processResult);
                    processResult = this.oError.GetXmlError("0", "");

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getPersonasAMigrar", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getPersonasAMigrar", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            loSQL.closeConnection();

            return processResult;
        }

        /// <summary>
        /// Order flow: loads with lantelio_GetGeneericProcess under action "ORDER", completes with
        /// no action code, and posts under the "ORDER" config.
        /// </summary>
        private XmlDocument procesarAccionSalesOrder(string idM3, string idProceso, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;
            GenericProcess oGenericProcess = new GenericProcess();

            try
            {

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionSalesOrder", "Entro");


                processResult = this.getGeneericProcess(idM3, idProceso, "ORDER", ref oGenericProcess, loSQL, oCmdEjecutar);

                if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    // Called without accion, so the empty default applies: no line is filtered,
                    // and only the header values and the warehouse default change.
                    this.completarGenericProcessOrder(ref oGenericProcess);

                    var jGenericProcess = JsonConvert.SerializeObject(oGenericProcess, Formatting.Indented);

                    processResult = this.getConfigWebhooks("ORDER", loSQL, oCmdEjecutar);

                    if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        processResult = this.ejecutarPost(processResult, jGenericProcess, "ORDER", idM3, idProceso, loSQL, oCmdEjecutar);
                    }

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionSalesOrder", "Salio");


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionSalesOrder", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;
        }

		/// <summary>
		/// Grouped flow for INVOICEAGRP. It loads with lantelio_GetGenericProcessAgrp using
		/// idDiario, and idM3 may hold a comma-separated list of tickets. idDiario is passed as
		/// idProceso to ejecutarPost.
		/// </summary>
		private XmlDocument procesarAccionGenericProcessAgrp(string idM3, string idDiario, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;
            GenericProcess oGenericProcess = new GenericProcess();

            try
            {

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessAgrp", "Entro");
                processResult = this.getGenericProcessAgrp(idM3, idDiario, accion, ref oGenericProcess, loSQL, oCmdEjecutar);

                if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    this.completarGenericProcessOrder( ref oGenericProcess, accion );
                    var jGenericProcess = JsonConvert.SerializeObject(oGenericProcess, Formatting.Indented);
                   
                    processResult = this.getConfigWebhooks(accion, loSQL, oCmdEjecutar);

                    if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        processResult = this.ejecutarPost(processResult, jGenericProcess, accion, idM3, idDiario, loSQL, oCmdEjecutar);
                    }

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessAgrp", "Salio");


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessAgrp", "Excepcion: " + ex.Message);
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessAgrp", "idm3 : " + idM3 + " - uuid : " + idDiario + " - accion : " + accion);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;
        }

        /// <summary>
        /// Shared flow for DELIVERY, RETURN, CREDITNOTE, INVOICE and the other codes routed here,
        /// each loaded with lantelio_GetGeneericProcess under its own action code. At trace level 1
        /// it records the load result, the JSON before and after completion, and the post result.
        /// </summary>
        private XmlDocument procesarAccionGenericProcess(string idM3, string idProceso, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "Entro");
            XmlDocument processResult;
            GenericProcess oGenericProcess = new GenericProcess();

            try
            {
                processResult = this.getGeneericProcess(idM3, idProceso, accion, ref oGenericProcess, loSQL, oCmdEjecutar);
                Trace.we7Trace.GetInstance.escribir(1, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "rta getGeneericProcess: " + processResult.InnerXml);
                if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    // This first JSON only feeds the trace, showing the record as loaded; it is
                    // replaced before anything is posted.
                    var jGenericProcess = JsonConvert.SerializeObject(oGenericProcess, Formatting.Indented);
                    Trace.we7Trace.GetInstance.escribir(1, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "jGenericProcess 1: " + jGenericProcess);

                    this.completarGenericProcessOrder( ref oGenericProcess, accion );
                    // The second serialization is what gets posted, with lines filtered and header
                    // values set.
                    jGenericProcess = JsonConvert.SerializeObject(oGenericProcess, Formatting.Indented);
                    Trace.we7Trace.GetInstance.escribir(1, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "jGenericProcess 2: " + jGenericProcess);
                   
                    processResult = this.getConfigWebhooks(accion, loSQL, oCmdEjecutar);
                    Trace.we7Trace.GetInstance.escribir(1, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "rta getConfigWebhooks: " + processResult.InnerXml);
                    if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        processResult = this.ejecutarPost(processResult, jGenericProcess, accion, idM3, idProceso, loSQL, oCmdEjecutar);
                        Trace.we7Trace.GetInstance.escribir(1, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "rta ejecutarPost: " + processResult.InnerXml);
                    }

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "Salio");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "Excepcion: " + ex.Message);
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "idm3 : " + idM3 + " - idproceso : " + idProceso + " - accion : " + accion);
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcess", "Linea error: " + new StackTrace(ex, true).GetFrame(0).GetFileLineNumber());
                
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;
        }

        /// <summary>
        /// Transfer flow for TRANSFER, TRANSFROM200, TRANSTO200 and SOLITRAS. It loads with
        /// lantelio_GetGeneericProcessStockTransfer and relies on completarGenericProcessOrder for
        /// DocType or the "200" warehouse.
        /// </summary>
        private XmlDocument procesarAccionGenericProcessStockTransfer(string idM3, string idProceso, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;
            GenericProcess oGenericProcess = new GenericProcess();

            try
            {

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessStockTransfer", "Entro");
                processResult = this.getGeneericProcessStockTransfer(idM3, idProceso, accion, ref oGenericProcess, loSQL, oCmdEjecutar);

                if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    this.completarGenericProcessOrder(ref oGenericProcess, accion);
                    var jGenericProcess = JsonConvert.SerializeObject(oGenericProcess, Formatting.Indented);

                    processResult = this.getConfigWebhooks(accion, loSQL, oCmdEjecutar);

                    if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        processResult = this.ejecutarPost(processResult, jGenericProcess, accion, idM3, idProceso, loSQL, oCmdEjecutar);
                    }

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessStockTransfer", "Salio");


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessStockTransfer", "Excepcion: " + ex.Message);
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionGenericProcessStockTransfer", "idm3 : " + idM3 + " - idproceso : " + idProceso + " - accion : " + accion);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;
        }
        /// <summary>
        /// Takes a config document and the JSON to send. It reads URL and the optional TOKEN, then
        /// asks validarProcesado whether this ticket already has its dynamic value, and posts only
        /// when the answer is "0". Any other answer, such as code 2 "Ya procesado", becomes the
        /// result and no request is sent.
        /// </summary>
        private XmlDocument ejecutarPost(XmlDocument xConfig, string jData, string accion, string idM3 = null, string idProceso = null, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;
            string url;
            var token = "";

            try
            {
                // getConfigWebhooks turns a config without URL into an error document, so on the
                // paths that reach this line the node is present.
                url = xConfig.SelectSingleNode("RESPUESTA/CONFIG/URL").InnerText;

                // TOKEN is optional; when it is absent the token stays empty and the inner
                // ejecutarPost sends no Authorization header.
                if (xConfig.SelectSingleNode("RESPUESTA/CONFIG/TOKEN") != null)
                {
                    token = xConfig.SelectSingleNode("RESPUESTA/CONFIG/TOKEN").InnerText;
                }

                processResult = this.validarProcesado(xConfig, idM3, idProceso, loSQL, oCmdEjecutar);

                if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {

                    processResult = this.ejecutarPost(jData, url, xConfig, idM3, idProceso, accion, token, loSQL, oCmdEjecutar);

                }





            }
            catch (Exception ex)
            {

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.ejecutarPost", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }


            return processResult;
        }

        /// <summary>
        /// Decides whether a post may go ahead. With no idM3, or with a config that has no
        /// DINAMICA, there is nothing to check and "0" is returned. Otherwise the DINAMICA text
        /// names the value to look for in M3PDinamicas.
        /// </summary>
        private XmlDocument validarProcesado(XmlDocument xConfig, string idM3, string idProceso, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {

            if (idM3 == null || xConfig.SelectSingleNode("RESPUESTA/CONFIG/DINAMICA") == null)
                return this.oError.GetXmlError("0", "");

            // A null idProceso becomes "*", which in getMarcaProcesado matches rows of any
            // TMIdProceso. Example: idM3 "T1" with no idProceso finds a row stored for T1 under
            // any process.
            idProceso = idProceso == null ? "*" : idProceso;
            var nombre = xConfig.SelectSingleNode("RESPUESTA/CONFIG/DINAMICA").InnerText;

             return this.getMarcaProcesado(nombre, idM3, idProceso, loSQL, oCmdEjecutar);
        }

        /// <summary>
        /// Looks up the M3PDinamicas value named nombre for this tenant and idM3. It returns "0"
        /// when no row exists and "2" "Ya procesado" when one does. The process filter accepts rows
        /// whose TMIdProceso equals idProceso, or any row when idProceso is "*".
        /// </summary>
        public XmlDocument getMarcaProcesado(string nombre, string idM3, string idProceso, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {

            Int64 lError = 0;
            string sError = string.Empty;
            XmlDocument xmlEx;

            // Ownership flag: false means this call created the GSQL and must close it at the end,
            // while a GSQL passed in stays open for the caller.
            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {

                // The shared command may have just run a stored procedure for the caller, so its
                // type, parameters and text are all reset before use.
                oCmdEjecutar.CommandType = CommandType.Text;
                oCmdEjecutar.Parameters.Clear();
                // NOLOCK reads may see uncommitted rows. A record written by a concurrent post can
                // therefore already count as processed.
                // Prepare() asks a size of each text parameter: -1, any length.
                oCmdEjecutar.CommandText = "SELECT Valor '@Valor' FROM M3PDinamicas WITH(NOLOCK) WHERE IDKatios=@IDKATIOS AND IdM3=@IDM3 AND @IDPROCESO IN (TMIdProceso, '*') AND Nombre=@NOMBRE FOR XML PATH('RESPUESTA'), TYPE";
                SqlParameter param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar, -1);
                // A null value is sent as DBNull; an equality test against NULL matches no row, so
                // the lookup then reports not processed.
                param.Value = (object)this.gsIdkatios ?? DBNull.Value;
                param = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar, -1);
                param.Value = (object)idM3 ?? DBNull.Value;
                param = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar, -1);
                param.Value = (object)idProceso ?? DBNull.Value;
                param = oCmdEjecutar.Parameters.Add("@NOMBRE", SqlDbType.VarChar, -1);
                param.Value = (object)nombre ?? DBNull.Value;

                xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {

                    // FOR XML with TYPE gives no XML when no row matches, so an empty document
                    // means the value has not been stored yet.
                    if (xmlEx.InnerXml == "") {
                        xmlEx = this.oError.GetXmlError("0", "");
                    } else {
                        // Code 2 stops ejecutarPost from posting and becomes the flow's result.
                        xmlEx = this.oError.GetXmlError("2", "Ya procesado");
                    }

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getConfigWebhooks", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getConfigWebhooks", "Excepcion: " + ex.Message);
                xmlEx = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return xmlEx;
        }

        /// <summary>
        /// Sends the JSON body by POST and logs the outcome with addProcesoEa. On success it
        /// follows up: with an idProceso it stores the reply's DocEntry and runs any ACCIONPOST,
        /// and without one it marks the person. The result is that of the last follow-up step, or
        /// code 12 on an HTTP failure.
        /// </summary>
        private XmlDocument ejecutarPost(string jData, string url, XmlDocument xConfig, string idM3, string idProceso, string accion, string token = "", GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;

            // A new RestClient is built for each call, on the configured URL exactly as given.
            var client = new RestClient(url);

            IRestResponse response;
            var request = new RestRequest(Method.POST);

            try
            {
                request.AddHeader("cache-control", "no-cache");
                request.AddHeader("Accept", "application/   json");
                // Sends jData as the raw request body under content type application/json.
                request.AddParameter("application/json", jData, ParameterType.RequestBody);

                // Bearer authorization is added only when the config had a TOKEN; an empty token
                // sends no header.
                if (token != "")
                {
                    request.AddHeader("Authorization", "Bearer " + token);
                }
                // The timeout is in milliseconds: 90000 is 90 seconds.
                request.Timeout = 90000;

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.ejecutarPost", url);
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.ejecutarPost", jData);

                response = client.Execute(request);
                // Identifiers kept with the log row so the post can be sent again. The text is
                // built by string joining, so a null idProceso becomes an empty string: idM3 "T1"
                // yields { "idM3":"T1", "idProceso":""}.
                string dataReenvio = "{ \"idM3\":\"" + idM3 + "\", \"idProceso\":\"" + idProceso + "\"}";

                // Only 200 and 201 count as success; any other status, other 2xx codes included,
                // takes the error branch.
                if (response.StatusCode == HttpStatusCode.Created || response.StatusCode == HttpStatusCode.OK)
                {

                    // Logged with the caller's connection and command, and the log's own result is
                    // not checked, so a failed log does not change the outcome of the post.
                    this.addProcesoEa(jData, "TERMINADO", accion, dataReenvio, "", loSQL, oCmdEjecutar);

                    if (idProceso != null)
                    {


                        // Stores the DocEntry from the reply before any follow-up action, and the
                        // follow-up runs only when storing it returned "0".
                        processResult = this.agregarDinamicaAProceso(idM3, idProceso, xConfig, response.Content, loSQL, oCmdEjecutar);

                        if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                        {
                            processResult = this.procesarAccionPost(idM3, idProceso, xConfig, loSQL, oCmdEjecutar);
                        }
                    }
                    else
                    {
                        // A post made with no idProceso, as migrarPersonas does, marks the person
                        // whose NDoc equals idM3.
                        processResult = this.marcarPersona(idM3);
                    }

                    
                }
                else
                {

                    string sError;

                    if (response.StatusDescription != null)
                    {
                        // The message is the status name plus the server's description, joined by
                        // " - ".
                        sError = response.StatusCode.ToString() + " - " + response.StatusDescription.ToString();
                    } else {
                        sError = response.StatusCode.ToString();
                    }

                    // No connection is passed, so the error row is written on a connection that
                    // addProcesoEa opens and closes itself, apart from the caller's command.
                    this.addProcesoEa(jData, "ERROR", accion, dataReenvio, sError,null,null);
                    // Code 12 carries the status text to the caller.
                    processResult = this.oError.GetXmlError("12", sError);
                    Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.ejecutarPost", "ERROR: " + sError);
                }



            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.ejecutarPost", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            return processResult;

        }

		/// <summary>
		/// Loads a grouped payment through lantelio_getPaymentAgrp. It reuses the caller's
		/// connection and command when given, and otherwise opens its own and closes it at the end.
		/// </summary>
		private XmlDocument getPaymentAgrp(string idM3, string idDiario, ref Payment oPayment, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
		{
			string sError = "";
			Int64 lError = 0;
			XmlDocument xresult, xmlEx;

			bool bGSQL = true;
			if (loSQL == null) bGSQL = false;

			if (!bGSQL)
			{
				loSQL = new GSQL(this.gsConexion);
				oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
			}


			try
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getPaymentAgrp", "Entro");
				SqlParameter param = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "lantelio_getPaymentAgrp";
				param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
				param.Value = this.gsIdkatios;
				param = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
				param.Value = idM3;
				param = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar);
				param.Value = idDiario;
				param = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar);
				param.Value = accion;

				xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

				// No database error but an empty RESPUESTA means there is nothing to send, and it
				// is turned into code 1 "No hay información".
				if (lError != 0 || xmlEx.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
				{
					if (lError == 0)
					{
						lError = 1;
						sError = "No hay información";
					}

					xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
				}
				else
				{

					xresult = new XmlDocument();
					// The rows inside RESPUESTA are reloaded as a document of their own. LoadXml
					// accepts them only with a single root element; more than one root throws, and
					// the result ends as code 999.
					xresult.LoadXml(xmlEx.SelectSingleNode("/RESPUESTA").InnerXml);
					// cargarDesdeXML returns the object that replaces the caller's payment through
					// ref.
					oPayment = oPayment.cargarDesdeXML(xresult);

					xmlEx = this.oError.GetXmlError("0", "");

				}

				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getPaymentAgrp", "Salio: " + lError);


			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getPaymentAgrp", "Excepcion: " + ex.Message);
				xmlEx = this.oError.GetXmlError("999", ex.Message);
			}

			//fue creado localmente debe cerrarse
			if (!bGSQL) loSQL.closeConnection();

			return xmlEx;
		}

		/// <summary>
		/// Loads one payment with lantelio_getPayment for the tenant, ticket, process and action,
		/// and fills oPayment through ref. The result is "0", code 1 for no rows, the GSQL error
		/// code, or 999.
		/// </summary>
		private XmlDocument getPayment(string idM3,string idProceso, ref Payment oPayment, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null) 
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument xresult , xmlEx;

            // Ownership flag: a GSQL from the caller is reused with its command and left open;
            // otherwise one is created here and closed before returning.
            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {
                SqlParameter param = new SqlParameter();

                // Parameters are cleared because a shared command may still carry the previous
                // step's parameters.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "lantelio_getPayment";
                param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                param.Value = idM3;
                param = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                param.Value = idProceso;
                param = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar);
                param.Value = accion;

                xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0 || xmlEx.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {

                    xresult = new XmlDocument();

                    xresult.LoadXml(xmlEx.SelectSingleNode("/RESPUESTA").InnerXml);

                    oPayment = oPayment.cargarDesdeXML(xresult);

                    xmlEx = this.oError.GetXmlError("0", "");

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getPayment", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getPayment", "Excepcion: " + ex.Message);
                xmlEx = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return xmlEx;
        }

        private XmlDocument getGenericProcessAgrp(string idM3, string idDiario, string accion, ref GenericProcess oGenericProcess, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
		{
			string sError = "";
			Int64 lError = 0;
			XmlDocument xresult, xmlEx;

			bool bGSQL = true;
			if (loSQL == null) bGSQL = false;

			if (!bGSQL)
			{
				loSQL = new GSQL(this.gsConexion);
				oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
			}


			try
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGenericProcessAgrp", "Entro");
				SqlParameter param = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "lantelio_GetGenericProcessAgrp";
				param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
				param.Value = this.gsIdkatios;
				param = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
				param.Value = idM3;
				param = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar);
				param.Value = idDiario;
				param = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar);
				param.Value = accion;

				xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

				if (lError != 0 || xmlEx.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
				{
					if (lError == 0)
					{
						lError = 1;
						sError = "No hay información";
					}

					xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
				}
				else
				{

					xresult = new XmlDocument();
					xresult.LoadXml(xmlEx.SelectSingleNode("/RESPUESTA").InnerXml);
					oGenericProcess = oGenericProcess.cargarDesdeXML(xresult);

					xmlEx = this.oError.GetXmlError("0", "");

				}

				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGenericProcessAgrp", "Salio: " + lError);


			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGenericProcessAgrp", "Excepcion: " + ex.Message);
				xmlEx = this.oError.GetXmlError("999", ex.Message);
			}

			//fue creado localmente debe cerrarse
			if (!bGSQL) loSQL.closeConnection();

			return xmlEx;
		}

		/// <summary>
		/// Loads a GenericProcess for ORDER and the generic actions with
		/// lantelio_GetGeneericProcess; idProceso and accion are passed to the procedure as given.
		/// </summary>
		private XmlDocument getGeneericProcess(string idM3, string idProceso, string accion, ref GenericProcess oGenericProcess, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument xresult, xmlEx;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                // The new command belongs to this call's own connection and is closed with it at
                // the end.
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {
                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "lantelio_GetGeneericProcess";
                param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                param.Value = idM3;
                param = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                param.Value = idProceso;
                param = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar);
                param.Value = accion;

                xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                // A reported error and an empty answer both leave oGenericProcess as the caller
                // created it; only the result code tells them apart.
                if (lError != 0 || xmlEx.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {

                    xresult = new XmlDocument();
                    // Only the contents of RESPUESTA are parsed, so cargarDesdeXML sees the
                    // record's own root element.
                    xresult.LoadXml(xmlEx.SelectSingleNode("/RESPUESTA").InnerXml);
                    oGenericProcess = oGenericProcess.cargarDesdeXML(xresult);

                    xmlEx = this.oError.GetXmlError("0", "");

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGeneericProcess", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGeneericProcess", "Excepcion: " + ex.Message);
                xmlEx = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return xmlEx;
        }

        /// <summary>
        /// The same load as getGeneericProcess, but through lantelio_GetGeneericProcessAjuste, for
        /// the four adjustment actions.
        /// </summary>
        private XmlDocument getGeneericProcessAjuste(string idM3, string idProceso, string accion, ref GenericProcess oGenericProcess, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument xresult, xmlEx;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {
                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "lantelio_GetGeneericProcessAjuste";
                param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                param.Value = idM3;
                param = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                param.Value = idProceso;
                param = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar);
                param.Value = accion;

                xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0 || xmlEx.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {

                    xresult = new XmlDocument();
                    xresult.LoadXml(xmlEx.SelectSingleNode("/RESPUESTA").InnerXml);
                    oGenericProcess = oGenericProcess.cargarDesdeXML(xresult);

                    xmlEx = this.oError.GetXmlError("0", "");

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGeneericProcessAjuste", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGeneericProcessAjuste", "Excepcion: " + ex.Message);
                xmlEx = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return xmlEx;
        }

        /// <summary>
        /// The same load through lantelio_GetGeneericProcessStockTransfer, for the four transfer
        /// actions, with the action code passed on.
        /// </summary>
        private XmlDocument getGeneericProcessStockTransfer(string idM3, string idProceso, string accion, ref GenericProcess oGenericProcess, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument xresult, xmlEx;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {
                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                // Type and parameters are set again because a shared command may still hold the
                // previous step's settings.
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "lantelio_GetGeneericProcessStockTransfer";
                param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                param.Value = idM3;
                param = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                param.Value = idProceso;
                param = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar);
                param.Value = accion;

                xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0 || xmlEx.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {

                    xresult = new XmlDocument();
                    xresult.LoadXml(xmlEx.SelectSingleNode("/RESPUESTA").InnerXml);
                    oGenericProcess = oGenericProcess.cargarDesdeXML(xresult);

                    xmlEx = this.oError.GetXmlError("0", "");

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGeneericProcessStockTransfer", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getGeneericProcessStockTransfer", "Excepcion: " + ex.Message);
                xmlEx = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return xmlEx;
        }

        /// <summary>
        /// Lists tickets of one process type within a date range, for enviarProcesosFaltantes; the
        /// dates travel as text and are not parsed here. On success the raw query document is
        /// returned, and the caller reads its RESPUESTA/M3P rows with IdM3 and TMIdProceso
        /// attributes. That document has no ERROR node, which is how the caller tells it from a
        /// failure.
        /// </summary>
        private XmlDocument getProcesosSinIdInvoiceSAP(string fechaInicio, string fechaFin, string idProceso, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument processResult;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }

            try
            {
                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "lantelio_getProcesosSinIdInvoiceSAP";
                param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@FECHAINICIO", SqlDbType.VarChar);
                param.Value = fechaInicio;
                param = oCmdEjecutar.Parameters.Add("@FECHAFIN", SqlDbType.VarChar);
                param.Value = fechaFin;
                param = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                param.Value = idProceso;

                processResult = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                // Here an empty document, rather than an empty RESPUESTA, is what counts as no
                // data and becomes code 1.
                if (lError != 0 || processResult.OuterXml == "")
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    processResult = this.oError.GetXmlError(lError.ToString(), sError);
                }


                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getProcesosSinIdInvoiceSAP", "Salio: " + lError);

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getProcesosSinIdInvoiceSAP", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return processResult;
        }

        /// <summary>
        /// Transfer variant for enviarProcesosFaltantesTransfer. Its M3P rows also carry IdSAPEnvio
        /// and IdSAPRec, which the caller compares with the text "NULL".
        /// </summary>
        private XmlDocument getProcesosSinIdInvoiceSAPTransfer(string fechaInicio, string fechaFin, string idProceso, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument processResult;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }

            try
            {
                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "lantelio_getProcesosSinIdInvoiceSAPTransfer";
                param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@FECHAINICIO", SqlDbType.VarChar);
                param.Value = fechaInicio;
                param = oCmdEjecutar.Parameters.Add("@FECHAFIN", SqlDbType.VarChar);
                param.Value = fechaFin;
                param = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                param.Value = idProceso;

                processResult = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0 || processResult.OuterXml == "")
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    processResult = this.oError.GetXmlError(lError.ToString(), sError);
                }


                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getProcesosSinIdInvoiceSAP", "Salio: " + lError);

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getProcesosSinIdInvoiceSAP", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return processResult;
        }

        /// <summary>
        /// Lists tickets whose invoice or credit note is pending, by date range and dato2, for
        /// generarInvoiceoCNByFechas. It returns the raw query document, as
        /// getProcesosSinIdInvoiceSAP does.
        /// </summary>
        private XmlDocument getFEoNCPendientes(string fechaInicio, string fechaFin, string dato2, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument processResult;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }

            try
            {
                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "lantelio_getFEoNCPendientes";
                param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@FECHAINICIO", SqlDbType.VarChar);
                param.Value = fechaInicio;
                param = oCmdEjecutar.Parameters.Add("@FECHAFIN", SqlDbType.VarChar);
                param.Value = fechaFin;
                param = oCmdEjecutar.Parameters.Add("@DATO2", SqlDbType.VarChar);
                param.Value = dato2;

                processResult = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0 || processResult.OuterXml == "")
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "No hay información";
                    }

                    processResult = this.oError.GetXmlError(lError.ToString(), sError);
                }


                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getFEoNCPendientes", "Salio: " + lError);

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getFEoNCPendientes", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return processResult;
        }

		/// <summary>
		/// Lists grouped invoices for generarInvoiceGenericoByFechas. Each RESPUESTA/FE node holds
		/// a ticket list as its text, with IdDiario and UUID as attributes.
		/// </summary>
		private XmlDocument getFEAgrpGenerico(string fechaInicio, string fechaFin, string dato2, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
		{
			string sError = "";
			Int64 lError = 0;
			XmlDocument processResult;

			bool bGSQL = true;
			if (loSQL == null) bGSQL = false;

			Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getFEAgrpGenerico", "Entro");
			if (!bGSQL)
			{
				loSQL = new GSQL(this.gsConexion);
				oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
			}

			try
			{
				SqlParameter param = new SqlParameter();

				oCmdEjecutar.Parameters.Clear();
				oCmdEjecutar.CommandType = CommandType.StoredProcedure;
				oCmdEjecutar.CommandText = "lantelio_getFEAgrpGenerico";
				param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
				param.Value = this.gsIdkatios;
				param = oCmdEjecutar.Parameters.Add("@FECHAINICIO", SqlDbType.VarChar);
				param.Value = fechaInicio;
				param = oCmdEjecutar.Parameters.Add("@FECHAFIN", SqlDbType.VarChar);
				param.Value = fechaFin;
				param = oCmdEjecutar.Parameters.Add("@DATO2", SqlDbType.VarChar);
				param.Value = dato2;

				processResult = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

				if (lError != 0 || processResult.OuterXml == "")
				{
					if (lError == 0)
					{
						lError = 1;
						sError = "No hay información";
					}

					processResult = this.oError.GetXmlError(lError.ToString(), sError);
				}


				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getFEAgrpGenerico", "Salio: " + lError);

			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getFEAgrpGenerico", "Excepcion: " + ex.Message);
				processResult = this.oError.GetXmlError("999", ex.Message);
			}

			//fue creado localmente debe cerrarse
			if (!bGSQL) loSQL.closeConnection();

			return processResult;
		}

		/// <summary>
		/// Runs the follow-up action named by ACCIONPOST in the config, for the same idM3 and
		/// idProceso and on the same connection and command. Without ACCIONPOST the result stays
		/// "0". Because it calls procesarAccionLantelio, the chain continues through each config
		/// that names a next action.
		/// </summary>
		private XmlDocument procesarAccionPost(string idM3, string idProceso, XmlDocument xConfig, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;

            processResult = this.oError.GetXmlError("0", "");

            try
            {



                if (xConfig.SelectSingleNode("RESPUESTA/CONFIG/ACCIONPOST") != null)
                {
                    // The follow-up reuses the connection and command, so its load, config read,
                    // check and log all run through the same command.
                    processResult = this.procesarAccionLantelio(idM3, idProceso, xConfig.SelectSingleNode("RESPUESTA/CONFIG/ACCIONPOST").InnerText, loSQL, oCmdEjecutar);
                }



            }
            catch (Exception ex)
            {

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.procesarAccionPost", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }


            return processResult;
        }

        /// <summary>
        /// Stores the DocEntry of the webhook reply, through M3_AUDINAMICAS, as the dynamic value
        /// named by DINAMICA. Without DINAMICA nothing is stored and "0" is returned. A reply that
        /// is not JSON, or has no DocEntry, throws and ends as code 999.
        /// </summary>
        private XmlDocument agregarDinamicaAProceso(string idM3, string idProceso, XmlDocument xConfig, string response,  GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument processResult;

            processResult = this.oError.GetXmlError("0", "");

            try
            {

                if (xConfig.SelectSingleNode("RESPUESTA/CONFIG/DINAMICA") != null) 
                {
                    string nombreDin = xConfig.SelectSingleNode("RESPUESTA/CONFIG/DINAMICA").InnerText;
                    // Parsed once for all tickets; the DocEntry token is turned into text, so a
                    // number 57 is stored as "57".
                    JToken json = JToken.Parse(response);

                    // A comma in idM3 means a grouped post, and each ticket gets its own row with
                    // an empty process id. Example: "T10,T11" with a reply {"DocEntry": 57} stores
                    // "57" for T10 and for T11.
                    if (idM3.Contains(","))
                    {
                        string[] ticketM3;
                        ticketM3 = idM3.Split(new char[] { ',' });
                        foreach (string item in ticketM3)

                        {


                            processResult = this.m3_AUDINAMICAS(item, "", nombreDin, json["DocEntry"].ToString(), loSQL, oCmdEjecutar);

                            // A failing ticket is only traced, so the remaining tickets still get
                            // their value.
                            if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0") 
                            {
                                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.agregarDinamicaAProceso", "Error: " + item + " - " + processResult.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                            }

                        }

                        // The grouped path always ends as "0", whatever the single rows returned,
                        // so procesarAccionPost runs after it.
                        processResult = this.oError.GetXmlError("0", "");
                    }
                    else
                    {
                        // A single ticket is stored under its idProceso, and its result decides
                        // whether the follow-up action runs.
                        processResult = this.m3_AUDINAMICAS(idM3, idProceso, nombreDin, json["DocEntry"].ToString(), loSQL, oCmdEjecutar);
                    }
                   
                }

               

            }
            catch (Exception ex)
            {

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.agregarDinamicaAProceso", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }


            return processResult;
        }

        /// <summary>
        /// Writes one dynamic value for a tenant, ticket, process and name by calling
        /// M3_AUDINAMICAS. Only the error code is used; any XML the procedure returns is dropped.
        /// </summary>
        private XmlDocument m3_AUDINAMICAS(string idM3, string idProceso, string nombreDin, string valorDin, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument processResult;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {
                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUDINAMICAS";

                param = oCmdEjecutar.Parameters.Add("@iIdKatios", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                param = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                param.Value = idM3;
                param = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                // On the grouped path this is an empty string, sent as text rather than as NULL.
                param.Value = idProceso;
                param = oCmdEjecutar.Parameters.Add("@iNombre", SqlDbType.VarChar);
                param.Value = nombreDin;
                param = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.VarChar);
                param.Value = valorDin;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    processResult = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {

                    processResult = this.oError.GetXmlError("0", "");

                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.m3_AUDINAMICAS", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.m3_AUDINAMICAS", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return processResult;
        }

        /// <summary>
        /// Resends the tickets of one process type in a date range, as listed by
        /// getProcesosSinIdInvoiceSAP. It maps the process type to an action code and runs
        /// procesarAccionLantelio for each ticket with no shared connection. A failure on one
        /// ticket is traced and does not stop the loop.
        /// </summary>
        public XmlDocument enviarProcesosFaltantes(string fechaInicio, string fechaFin, string idProceso)
        {
            string accion = "";
            XmlDocument processResult;

            try
            {
                processResult = this.getProcesosSinIdInvoiceSAP(fechaInicio, fechaFin, idProceso);

                if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                {

                    // Case-insensitive through ToUpper. Example: "cft" maps to DELIVERY and "Epa"
                    // to AJUSTEIN. A type not listed leaves accion empty, so every ticket fails
                    // with "No existe accion " and is only traced.
                    switch (idProceso.ToUpper())
                    {
                        case "CFT":
                            accion = "DELIVERY";
                            break;
                        case "REGAR":
                            accion = "RETURN";
                            break;
                        case "TRASXALG":
                        case "DVCEDIS":
                            accion = "TRANSFER";
                            break;
                        case "TARREGALO":
                        case "AFIL":
                        case "PAFIL":
                        case "TVEMP":
                            accion = "INVOICE";
                            break;
                        case "CAFIL":
                            accion = "INVOICE";
                            break;
                        case "EPA":
                            accion = "AJUSTEIN";
                            break;
                        case "SALXAJUSTE":
                            accion = "AJUSTEOUT";
                            break;
                        case "CREAAP":
                            accion = "CRAPARTADO";
                            break;
                        case "ABONARAP":
                            accion = "ABAPARTADO";
                            break;
                        case "LIQAP":
                            accion = "LQAPARTADO";
                            break;
                        case "CANCAP":
                            accion = "CREDITNOTE";
                            break;
                        case "VMKP":
                        case "TVCRE":
                            accion = "SOLOINVOICE";
                            break;
                        case "PROCRIVF":
                        case "IVF":
                            accion = "AJUSTEPOSI";
                            break;
                        case "M3TRL":
                            accion = "TRANSTO200";
                            break;
                    }

                    // With no M3P rows the loop does nothing, and the raw query document is
                    // returned as it is.
                    foreach (XmlNode item in processResult.SelectNodes("RESPUESTA/M3P"))
                    {

                        // Attributes are read by name; a row without IdM3 or TMIdProceso throws,
                        // and the catch below ends the whole batch with 999.
                        processResult = this.procesarAccionLantelio(item.Attributes["IdM3"].Value, item.Attributes["TMIdProceso"].Value, accion);

                        if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.enviarProcesosFaltantes", idProceso + " Error ticket: " + item.Attributes["IdM3"].Value);
                            // Each failure is replaced by "0", so once rows have been handled the
                            // batch returns "0"; only a failed listing or an exception shows as an
                            // error.
                            processResult = this.oError.GetXmlError("0", "");
                        }

                    }

                }



            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.enviarProcesosFaltantes", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }


            return processResult;
        }

        /// <summary>
        /// Resends both legs of the transfers listed by getProcesosSinIdInvoiceSAPTransfer:
        /// TRANSTO200 for rows with no IdSAPEnvio, then TRANSFROM200 for rows with no IdSAPRec. The
        /// failure of either leg is traced and reset to "0".
        /// </summary>
        public XmlDocument enviarProcesosFaltantesTransfer(string fechaInicio, string fechaFin, string idProceso)
        {
            
            XmlDocument processResult;

            try
            {
                processResult = this.getProcesosSinIdInvoiceSAPTransfer(fechaInicio, fechaFin, idProceso);

                if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    foreach (XmlNode item in processResult.SelectNodes("RESPUESTA/M3P"))
                    {
                        var idM3 = item.Attributes["IdM3"].Value;
                        var idProc = item.Attributes["TMIdProceso"].Value;
                        // Reset for each row, so the checks below test only this row's calls.
                        processResult = this.oError.GetXmlError("0", "");

                        // The attribute holds the text "NULL" when the leg is missing. Example:
                        // IdSAPEnvio "NULL" with IdSAPRec "88" sends only TRANSTO200, while both
                        // "NULL" send TRANSTO200 and then TRANSFROM200.
                        if (item.Attributes["IdSAPEnvio"].Value.Equals("NULL")) 
                        {
                            processResult = this.procesarAccionLantelio(idM3, idProc, "TRANSTO200");
                        }

                        // When the outgoing leg was skipped, this checks the result that was
                        // reset to "0" at the start of the row.
                        if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.enviarProcesosFaltantes", idProceso + " Error ticket IdSAPEnvio: " + idM3);
                            processResult = this.oError.GetXmlError("0", "");
                        }

                        // The incoming leg is tried even when the outgoing one failed just above.
                        if (item.Attributes["IdSAPRec"].Value.Equals("NULL"))
                        {
                            processResult = this.procesarAccionLantelio(idM3, idProc, "TRANSFROM200");
                        }

                        // When the incoming leg was skipped, this sees the outgoing leg's result,
                        // which was already reset if it failed.
                        if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.enviarProcesosFaltantes", idProceso + " Error ticket IdSAPRec: " + idM3);
                            processResult = this.oError.GetXmlError("0", "");
                        }


                    }

                }



            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.enviarProcesosFaltantes", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }


            return processResult;
        }

        /// <summary>
        /// Sends the pending invoices or credit notes in a date range one ticket at a time, through
        /// procesarAccionLantelio with no shared connection.
        /// </summary>
        public XmlDocument generarInvoiceoCNByFechas(string fechaInicio, string fechaFin, string dato2)
        {
            XmlDocument processResult;

            

            try
            {
                processResult = this.getFEoNCPendientes(fechaInicio, fechaFin, dato2);
                // Only the exact text "FEGENERADA" selects INVOICE; any other dato2, null
                // included, selects CREDITNOTE.
                string accion = dato2 == "FEGENERADA" ? "INVOICE" : "CREDITNOTE";
               

                if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
                {

                    foreach (XmlNode item in processResult.SelectNodes("RESPUESTA/M3P"))
                    {

                        processResult = this.procesarAccionLantelio(item.Attributes["IdM3"].Value, item.Attributes["TMIdProceso"].Value, accion);

                        if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.generarInvoiceoCNByFechas", "Erro ticket: " + item.Attributes["IdM3"].Value);
                            // Failures are reset to "0", so the loop runs to the end and a batch
                            // that handled rows returns "0".
                            processResult = this.oError.GetXmlError("0", "");
                        }

                    }

                }



            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.generarInvoiceByFechas", "Excepcion: " + ex.Message);
                processResult = this.oError.GetXmlError("999", ex.Message);
            }


            return processResult;
        }

        /// <summary>
        /// Sends grouped invoices. Each FE row gives a list of tickets and an IdDiario, which are
        /// posted in one call. Empty rows are skipped, and failures are traced by UUID and reset to
        /// "0".
        /// </summary>
        public XmlDocument generarInvoiceGenericoByFechas(string fechaInicio, string fechaFin, string dato2)
		{
			XmlDocument processResult;



			try
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.generarInvoiceGenericoByFechas", "Entro");
				processResult = this.getFEAgrpGenerico(fechaInicio, fechaFin, dato2);
				// CREDITNOTEAGRP has no case in procesarAccionLantelio.
				string accion = dato2 == "FEGENERADA" ? "INVOICEAGRP" : "CREDITNOTEAGRP";
				string sIdsM3;

				if (processResult.SelectSingleNode("RESPUESTA/ERROR") == null)
				{

					foreach (XmlNode item in processResult.SelectNodes("RESPUESTA/FE"))
					{
                        // An empty text would make the Remove below ask for index -1 and throw.
                        if (item.InnerText != "")
                        {
                            sIdsM3 = item.InnerText;
                            // Drops the last character of the list and passes IdDiario as
                            // idProceso. Example: "T10,T11," becomes "T10,T11", which
                            // agregarDinamicaAProceso later splits into two tickets.
                            processResult = this.procesarAccionLantelio(sIdsM3.Remove(sIdsM3.Length - 1, 1), item.Attributes["IdDiario"].Value, accion);

                            if (processResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                            {
					            Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.generarInvoiceGenericoByFechas", "Error UUID: " + item.Attributes["UUID"].Value);
					            processResult = this.oError.GetXmlError("0", "");
                            }
                        }
						
					}

				}



			}
			catch (Exception ex)
			{
				Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.generarInvoiceGenericoByFechas", "Excepcion: " + ex.Message);
				processResult = this.oError.GetXmlError("999", ex.Message);
			}


			return processResult;
		}


		/// <summary>
		/// Reads the config for one webhook id, which is an action code or "PERSONA", cast to XML
		/// under a RESPUESTA root. The document is returned as it is when it has CONFIG/URL; the
		/// other nodes read elsewhere are CONFIG/TOKEN, CONFIG/DINAMICA and CONFIG/ACCIONPOST. A
		/// returned config has no ERROR node, and callers rely on that to tell it from an error.
		/// </summary>
		private XmlDocument getConfigWebhooks(string idWebhook, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {

            Int64 lError = 0;
            string sError = string.Empty;
            XmlDocument xmlEx;

            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {

                oCmdEjecutar.CommandType = CommandType.Text;
                oCmdEjecutar.Parameters.Clear();
                // Prepare() asks a size of each text parameter: -1, any length.
                oCmdEjecutar.CommandText = "SELECT CAST(Config AS XML) FROM ConfigWebhooks WITH(NOLOCK) WHERE IDKatios=@IDKATIOS AND IdWebhook=@IDWEBHOOK FOR XML PATH('RESPUESTA'), TYPE";
                SqlParameter param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar, -1);
                param.Value = (object)this.gsIdkatios ?? DBNull.Value;
                param = oCmdEjecutar.Parameters.Add("@IDWEBHOOK", SqlDbType.VarChar, -1);
                param.Value = (object)idWebhook ?? DBNull.Value;

                xmlEx = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
                }

                // No matching row, or a config without URL, ends as code 11 "No hay URL
                // configurada".
                if (xmlEx.SelectSingleNode("RESPUESTA/CONFIG/URL") == null)
                {
                    xmlEx = this.oError.GetXmlError("11", "No hay URL configurada");
                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getConfigWebhooks", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.getConfigWebhooks", "Excepcion: " + ex.Message);
                xmlEx = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return xmlEx;
        }

        private XmlDocument addProcesoEa(string json, string estado, string accion,string dataReenvio, string errDesc, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            Int64 lError = 0;
            XmlDocument xmlEx;
            
            bool bGSQL = true;
            if (loSQL == null) bGSQL = false;

            if (!bGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }


            try
            {

                SqlParameter param = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_ADDProceso";
                param = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                param.Value = this.gsIdkatios;
                // IdPlantilla, TDoc, NDoc and TipoArchivo are fixed values, the same for every row
                // written here.
                param = oCmdEjecutar.Parameters.Add("@IdPlantilla", SqlDbType.VarChar);
                param.Value = "2";
                param = oCmdEjecutar.Parameters.Add("@Data1", SqlDbType.VarChar);
                param.Value = json;
                param = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar);
                param.Value = "1";
                param = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar);
                param.Value = "1";
                param = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar);
                param.Value = estado;
                param = oCmdEjecutar.Parameters.Add("@TipoArchivo", SqlDbType.Int);
                param.Value = 1;
                param = oCmdEjecutar.Parameters.Add("@TipoProceso", SqlDbType.VarChar);
                param.Value = accion;
                param = oCmdEjecutar.Parameters.Add("@FechaI", SqlDbType.DateTime);
                // Local server time, read after the webhook reply has arrived.
                param.Value = DateTime.Now;
                param = oCmdEjecutar.Parameters.Add("@NombreArchivo", SqlDbType.VarChar);
                param.Value = dataReenvio;
                param = oCmdEjecutar.Parameters.Add("@TipoServicio", SqlDbType.VarChar);
                param.Value = "LANTELIO";
                param = oCmdEjecutar.Parameters.Add("@ErrDesc", SqlDbType.VarChar);
                // Empty on success; on failure, the status text from ejecutarPost.
                param.Value = errDesc;

                loSQL.sql_valorSPQuery(oCmdEjecutar, ref lError, ref sError);

                if (lError != 0)
                {
                    xmlEx = this.oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {
                    xmlEx = this.oError.GetXmlError("0", "");
                }

                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.addProcesoEa", "Salio: " + lError);


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "IntegracionLantelio.RNWebHooks.addProcesoEa", "Excepcion: " + ex.Message);
                xmlEx = this.oError.GetXmlError("999", ex.Message);
            }

            //fue creado localmente debe cerrarse
            if (!bGSQL) loSQL.closeConnection();

            return xmlEx;

        }

    }
}
