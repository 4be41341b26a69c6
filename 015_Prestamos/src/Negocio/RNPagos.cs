/*
 * Registers loan payments against a loan and reads a product's payment reference settings, keyed
 * by the identifier given to the constructor. For a payment, the loan XML is loaded through
 * FRNLorrinix, a parameter document is built from the payment data by armarParametros, and both
 * are passed to procesarPagoTRXWeb. The batch variant runs every payment through one SQL
 * transaction and commits only if the last result code is "00000". Every public method returns a
 * RESPUESTA XML document and turns exceptions into error code 10004 instead of throwing.
 */
using PrisaDex;
using RenveRex;
using Prestamos.Models.Pago;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Xml;
using WE8Persistencia;
using GSQL = WE8Persistencia.GSQL;

namespace Prestamos.Negocio
{
    /*
    Esta clase soporta los métodos de la api de Pagos
    */
    public class RNPagos
    {

        #region INICIALIZAR VARIABLES

        /// <summary>
        /// Used both as a filter value in SQL and as the identifier handed to each FRNLorrinix
        /// instance.
        /// </summary>
        string gsIdLorrinix;
        private conectBD goConectBD;
        /// <summary>
        /// Resolved once in the constructor; each method builds its own GSQL from it, so no
        /// connection is held between calls.
        /// </summary>
        private string gsConexion;

        private PRSTSM goPrestamo;

        private Parametros oloParametros;
        public Parametros loParametros{
            get { return this.oloParametros; }
            set { this.oloParametros = value; }
        }

        public PRSTSM OCPrestamo {
            get { return goPrestamo; }
            set { goPrestamo = value; }
        }

        #endregion

        #region REGION DE CONSTRUCTOR **************************************************************

        public RNPagos(string sIdLorrinix) {
            gsIdLorrinix = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        #endregion

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
        /// becomes O''Neil; null is returned unchanged.
        /// </summary>
        private static string escaparSQL(string sValor) {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Metodo que permite obtener las referencias de un prestamo
        /// </summary>
        /// <param name="sIdPrestamo"></param>
        /// <returns></returns>
        public XmlDocument getReferenciasPago(string sIdPrestamo) {

            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sDError = string.Empty;

            XmlDocument oXmlXRespuesta = new XmlDocument();
            XmlDocument oResultado = new XmlDocument();
            string sCadenaSQL = "";
            string sRetornar = "";

            try {
                // The query casts the stored xAPLPago text to XML and joins loans to products on
                // the identifier and product name. FOR XML AUTO names each row element after the
                // PxF alias, which is why the XPath below goes through PxF.
                sCadenaSQL = @"SELECT cast(xAPLPago as xml) FROM ProductosxFondo PxF WITH(NOLOCK) INNER JOIN PRSTMS P WITH(NOLOCK) on p.IdLorrinix=PxF.IdLorrinix and p.Producto=pxf.Nombre WHERE PxF.IdLorrinix='" + escaparSQL(gsIdLorrinix) + "' AND P.IdPrestamo ='" + escaparSQL(sIdPrestamo) + " ' FOR XML AUTO,TYPE";
                oXmlXRespuesta = goSQL.sql_SeleccionRegistrosXML(sCadenaSQL, ref lError, ref sDError); 
                //captura aca el nodo
                sRetornar = oXmlXRespuesta.SelectSingleNode("RESPUESTA/PxF/PAGOS/VALORES/VALOR[@NOMBRE='REFERENCIAS']").OuterXml;
                oResultado.LoadXml(sRetornar);
            }
            catch (Exception ex) {
                // Failures come back as data with code 10004 and the exception message, never as
                // an exception.
                oResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return oResultado;
        }

        public XmlDocument procesarPagoWeb(AlistamientoPago oAlistamientoPago) {
            string sURLStorage;
            string sParametros;
            XmlDocument sPrestamoEdit = new XmlDocument();
            FRNLorrinix cPrestamo = new FRNLorrinix(gsIdLorrinix);
            XmlDocument oResultado = new XmlDocument();

            try {
                // A missing URLStorage app setting makes ToString throw on null, which ends in the
                // 10004 response below.
                sURLStorage = System.Configuration.ConfigurationManager.AppSettings["URLStorage"].ToString();
                sPrestamoEdit = cPrestamo.get_OPrestamoXML(oAlistamientoPago.IdPrestamo, sURLStorage, "1", false, "", true);
                sParametros = armarParametros(oAlistamientoPago);
                // Only the first account's id is passed, so an empty oCuentas list throws here.
                // The null argument means no shared transaction is supplied.
                oResultado = cPrestamo.procesarPagoTRXWeb(oAlistamientoPago.TDocUsuarioActivo, oAlistamientoPago.IdUsuarioActivo, sURLStorage, sPrestamoEdit.OuterXml, sParametros, false, "", "", "", oAlistamientoPago.oCuentas[0].Idcuenta.ToString(), "", null);
            } catch (Exception ex) {
                oResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return oResultado;
        }



        public XmlDocument procesarNPagoWeb(List<AlistamientoPago> oListAlistamientoPago) {
            string sURLStorage;
            string sParametros;
            long lError = 0;
            string sDError = "";
            XmlDocument sPrestamoEdit = new XmlDocument();
            XmlDocument oResultado = new XmlDocument();
            FRNLorrinix cPrestamo = new FRNLorrinix(gsIdLorrinix);
            XmlDocument oResultado2 = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            string sIdTecnica = "";
            bool bIdTec = false;
            // The transaction is created before the loop so every payment in the list writes
            // through the same command and can be undone together.
            SqlCommand scTransacion = goSQL.crearTransaccion(ref lError, ref sDError);

            try {
                sURLStorage = System.Configuration.ConfigurationManager.AppSettings["URLStorage"].ToString();
                // Payments run in list order with one FRNLorrinix instance; the result of each
                // overwrites oResultado2.
                foreach (AlistamientoPago oAlistamientoPago in oListAlistamientoPago) {
                    sPrestamoEdit = cPrestamo.get_OPrestamoXML(oAlistamientoPago.IdPrestamo, sURLStorage, "1", false, "", true);
                    sParametros = armarParametros(oAlistamientoPago);
                    oResultado2 = cPrestamo.procesarPagoTRXWeb(oAlistamientoPago.TDocUsuarioActivo, oAlistamientoPago.IdUsuarioActivo, sURLStorage, sPrestamoEdit.OuterXml, sParametros, false, "", "", "", oAlistamientoPago.oCuentas[0].Idcuenta.ToString(), sIdTecnica, scTransacion);

                    // Stopping at the first non-"00000" code leaves the failing result in
                    // oResultado2 for the check after the loop and skips the remaining payments.
                    if (oResultado2.SelectSingleNode("RESPUESTA/ERROR").InnerText != "00000")
                        break;
                    
                    // Only the first successful result's TECNICA value is kept; e.g. with three
                    // payments, the first is sent an empty sIdTecnica and the second and third
                    // receive the value returned by the first.
                    if (bIdTec == false && oResultado2.SelectSingleNode("RESPUESTA/ERROR").InnerText == "00000") {
                        bIdTec = true;
                        sIdTecnica = oResultado2.SelectSingleNode("RESPUESTA/TECNICA").InnerText;
                    }
                }

                // The decision rests on the last processed result. With an empty list, oResultado2
                // has no RESPUESTA node, the lookup throws, and the catch rolls back.
                if (oResultado2.SelectSingleNode("RESPUESTA/ERROR").InnerText != "00000") {
                    // Rolls back every payment already written through scTransacion in this call;
                    // the description reports lError and sDError as they stand after
                    // crearTransaccion.
                    scTransacion.Transaction.Rollback();
                    goSQL.closeConnection();
                    oResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError.ToString() + sDError + "</DESCRIPCION></RESPUESTA>");
                } else {
                    scTransacion.Transaction.Commit();
                    goSQL.closeConnection();
                    // The success response uses code 0, unlike the "00000" codes returned per
                    // payment.
                    oResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                }
            } catch (Exception ex) {
                // Rollback has its own try because the transaction may already be committed or
                // rolled back, and a second exception must not escape the catch.
                try {
                    scTransacion.Transaction.Rollback();
                } catch (Exception) { }
                goSQL.closeConnection();
                oResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return oResultado;
        }


        /// <summary>
        /// Fills a fixed parameter template whose flags and defaults are the same for every
        /// payment, and returns it as a string for procesarPagoTRXWeb.
        /// </summary>
        public string armarParametros(AlistamientoPago oAlistamientoPago) {
            XmlDocument xmlDoc = new XmlDocument();
            string sPagos = "";
            int indice = 0;

            xmlDoc.LoadXml("<PARAMETROS><ATRIBUTO ID='APLContabilidad'>1</ATRIBUTO><ATRIBUTO ID='FPG'></ATRIBUTO><ATRIBUTO ID='VLR'></ATRIBUTO><ATRIBUTO ID='TFONDOR'></ATRIBUTO><ATRIBUTO ID='TIPOPAGO'>FONDO</ATRIBUTO><ATRIBUTO ID='REF'></ATRIBUTO><ATRIBUTO ID='ABC'>0</ATRIBUTO><ATRIBUTO ID='AEX'>0</ATRIBUTO><ATRIBUTO ID='ARET'>1</ATRIBUTO><ATRIBUTO ID='CONDONACIONES'><LIQUIDACIONES xmlns=''/></ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='PGTO'>0</ATRIBUTO><ATRIBUTO ID='FLAGS'><FLAG  NOMBRE='ASFCUOTA' APLICA='1' /><FLAG  NOMBRE='APFCAPITAL' APLICA='0' /><FLAG  NOMBRE='APVCAPITAL' APLICA='0' /><FLAG  NOMBRE='APAGOVEN' APLICA='1' /><FLAG  NOMBRE='APACAPITAL' APLICA='0' /><FLAG  NOMBRE='APAGOACT' APLICA='1' /><FLAG  NOMBRE='APAGOFUT' APLICA='1' /><FLAG  NOMBRE='ASFAVOR' APLICA='1' /><FLAG NOMBRE='AVAL'  TIPO='CUOTA'   APLICA='1'  MORA='1' SIGLA='AV' /><FLAG NOMBRE='APORTE'  TIPO='CUOTA'   APLICA='1'  MORA='1' SIGLA='A' /><FLAG NOMBRE='SEGURO'  TIPO='CUOTA'   APLICA='1'  MORA='1' SIGLA='S' /><FLAG NOMBRE='GCOBRANZA'  TIPO='TOTAL'   APLICA='0'  MORA='0' /><FLAG NOMBRE='AVAL'  TIPO='TOTAL'   APLICA='0'  MORA='0' /><FLAG NOMBRE='CXC'  TIPO='TOTAL'   APLICA='0'  MORA='0' /><FLAG NOMBRE='INTFINAL'  TIPO='TOTAL'   APLICA='0'  MORA='0' /><FLAG NOMBRE='CXCINTANT'  TIPO='TOTAL'   APLICA='0'  MORA='0' /><FLAG NOMBRE='CAPITAL'  TIPO='TOTAL'   APLICA='0'  MORA='0' /><FLAG NOMBRE='MADURADAS' TIPO='CUOTA' APLICA='1'><FLG NOMBRE='SEGURO' TIPO='CUOTA' APLICA='1'/></FLAG></ATRIBUTO><Pagos></Pagos><CuentasPuente/></PARAMETROS>");
            // Keeps the first ten characters of FechaPago; a shorter string throws
            // ArgumentOutOfRangeException, which the callers turn into 10004.
            xmlDoc.SelectSingleNode("PARAMETROS/ATRIBUTO[@ID='FPG']").InnerText = oAlistamientoPago.FechaPago.Substring(0, 10);
            xmlDoc.SelectSingleNode("PARAMETROS/ATRIBUTO[@ID='VLR']").InnerText = oAlistamientoPago.ValorPago.ToString();
            // TFONDOR receives the same amount as VLR.
            xmlDoc.SelectSingleNode("PARAMETROS/ATRIBUTO[@ID='TFONDOR']").InnerText = oAlistamientoPago.ValorPago.ToString();
            xmlDoc.SelectSingleNode("PARAMETROS/ATRIBUTO[@ID='REF']").InnerText = oAlistamientoPago.Referencia;

            // CODIGOML is added only when present, as the last child of PARAMETROS after
            // CuentasPuente.
            if(oAlistamientoPago.CodigoML != null) {
                XmlNode parametros = xmlDoc.SelectSingleNode("PARAMETROS");
                XmlElement campo = xmlDoc.CreateElement("ATRIBUTO");
                XmlAttribute atr = xmlDoc.CreateAttribute("ID");
                atr.Value = "CODIGOML";
                campo.Attributes.Append(atr);

                campo.InnerText = oAlistamientoPago.CodigoML;
                parametros.AppendChild(campo);
            }

            foreach (CuentasAlisPago cuenta in oAlistamientoPago.oCuentas) {
                // Each account becomes one Pago element numbered from zero in list order, e.g. two
                // accounts give ID='0' and ID='1'.
                sPagos += "<Pago ID='" + indice + "' Cuenta='" + cuenta.Idcuenta + "' Valor='" + cuenta.Valor + "' Memo='' />";
                indice++;
            }

            // Replacing the content of the empty Pagos element parses the built string; with no
            // accounts, Pagos stays empty.
            xmlDoc.SelectSingleNode("PARAMETROS/Pagos").InnerXml = sPagos;

            return xmlDoc.OuterXml;
        }
    }
}
