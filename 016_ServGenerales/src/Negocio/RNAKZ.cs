/*
 * Wraps a set of read-only stored procedure calls and one inline query, each returning its rows as
 * an XmlDocument for the id given at construction. The constructor resolves gsConexion once
 * through conectBD. Every method then builds its own GSQL on that value, gets a command from
 * crearComando, binds @IDKATIOS to the stored id plus its own VarChar arguments, runs the select
 * and closes the connection before checking the error code. The fields are not reassigned after
 * construction, so one instance can serve several calls in sequence, each with its own command and
 * connection.
 */
using System;
using WE8Persistencia;
using Newtonsoft.Json.Linq;
using System.Xml;
using System.Data.SqlClient;

namespace ServGenerales.Negocio
{
    /// <summary>
    /// An instance is bound to one id; a different id needs a new RNAKZ.
    /// </summary>
    public class RNAKZ
    {
        private string gsIdLorrinix;
        /// <summary>
        /// Value returned by getEmpresaBDat and handed to each new GSQL; set only in the
        /// constructor.
        /// </summary>
        private string gsConexion;
        private conectBD goConectBD;

        /// <summary>
        /// Resolves gsConexion eagerly, so anything conectBD or getEmpresaBDat throws surfaces here
        /// rather than in a later query.
        /// </summary>
        public RNAKZ(string isIdLorrinix)
        {
            gsIdLorrinix = isIdLorrinix;
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        /// <summary>
        /// Runs GARRIREX_GETfACTURACION with the stored id, Proyecto and mes, all bound as VarChar,
        /// so the month must already be in the text form the procedure expects. Returns the
        /// procedure's XML, or null when glError is nonzero after the select.
        /// </summary>
        public XmlDocument getFacturacionById(string Proyecto, string mes)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            // glError and gsIdConexion go by ref to both crearComando and the select, so the value
            // tested below is whatever remains after both calls.
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GARRIREX_GETfACTURACION";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@PROYECTO", System.Data.SqlDbType.VarChar);
            oParm.Value = Proyecto;
            oParm = goComando.Parameters.Add("@MES", System.Data.SqlDbType.VarChar);
            oParm.Value = mes;
            // The XmlDocument created above is replaced by the select's result. The connection is
            // closed before the error check, so a nonzero glError still releases it.
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            // Callers must treat null as failure; no error detail is passed back to them.
            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }
        /// <summary>
        /// Looks up by document type and number through GET_ENCABEZADOAKZ, using the same pattern
        /// and the same null-on-error contract as getFacturacionById.
        /// </summary>
        public XmlDocument getEncabezadoGARRIREX(string tdoc, string ndoc)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GET_ENCABEZADOAKZ";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@TDOC", System.Data.SqlDbType.VarChar);
            oParm.Value = tdoc;
            oParm = goComando.Parameters.Add("@NDOC", System.Data.SqlDbType.VarChar);
            oParm.Value = ndoc;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }
        /// <summary>
        /// Runs GARRIREX_GETTODOSCREDITOSCONSALDOS for the stored id, with sFecha passed as text;
        /// the procedure, not this code, interprets the date format.
        /// </summary>
        public XmlDocument getTodosCreditosconSaldo(string sFecha)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GARRIREX_GETTODOSCREDITOSCONSALDOS";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@FECHA", System.Data.SqlDbType.VarChar);
            oParm.Value = sFecha;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }
        /// <summary>
        /// Takes no argument besides the stored id, and returns the GET_INFOGRAFICAAKZ output
        /// unchanged, or null on error.
        /// </summary>
        public XmlDocument getInfoGraficaGARRIREX()
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GET_INFOGRAFICAAKZ";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }
        public XmlDocument GET_DETALLEHOMEAKZ(string tipo, string tdoc, string ndoc)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GET_DETALLEHOMEAKZ";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
            oParm.Value = tipo;
            oParm = goComando.Parameters.Add("@TDOC", System.Data.SqlDbType.VarChar);
            oParm.Value = tdoc;
            oParm = goComando.Parameters.Add("@NDOC", System.Data.SqlDbType.VarChar);
            oParm.Value = ndoc;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }

        public XmlDocument getDetalleDiscriminadoHomeGARRIREX(string tipo, string producto, string tdoc, string ndoc)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GET_DETALLEDISCRIMINADOHOMEAKZ";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
            oParm.Value = tipo;
            oParm = goComando.Parameters.Add("@Concepto", System.Data.SqlDbType.VarChar);
            oParm.Value = producto;
            oParm = goComando.Parameters.Add("@TDOC", System.Data.SqlDbType.VarChar);
            oParm.Value = tdoc;
            oParm = goComando.Parameters.Add("@NDOC", System.Data.SqlDbType.VarChar);
            oParm.Value = ndoc;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }

        /// <summary>
        /// Returns the GET_UNIDADESAKZ rows for the stored id, or null on error.
        /// </summary>
        public XmlDocument getAllUnidades()
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GET_UNIDADESAKZ";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }

        public XmlDocument getCExUnidad(string idPrestamo)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GARRIREX_GetCuotaExtraordinaria";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@IDPRESTAMO", System.Data.SqlDbType.VarChar);
            oParm.Value = idPrestamo;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }

        public XmlDocument getFacturasxUnidad(string idPrestamo)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GARRIREX_GetFacturasPendiente";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@IDPRESTAMO", System.Data.SqlDbType.VarChar);
            oParm.Value = idPrestamo;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }

        /// <summary>
        /// The free-text busqueda is passed as a parameter to GET_BUSQUEDAHOMEAKZ, so no quoting is
        /// done here; the matching rules are in the procedure.
        /// </summary>
        public XmlDocument getBusqueda(string busqueda)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GET_BUSQUEDAHOMEAKZ";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@BUSQUEDA", System.Data.SqlDbType.VarChar);
            oParm.Value = busqueda;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }

        public XmlDocument getValoresAPagar(string solicitud, string fecha)
        {
            GSQL goBD = new GSQL(gsConexion);
            long glError = 0;
            string gsIdConexion = string.Empty;
            XmlDocument goXMLRetorno = new XmlDocument();
            SqlCommand goComando = goBD.crearComando(ref glError, ref gsIdConexion);
            SqlParameter oParm = new SqlParameter();
            goComando.CommandType = System.Data.CommandType.StoredProcedure;
            goComando.CommandText = "GARRIREX_GETVALORPAGARBYCREDITO";
            oParm = goComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParm.Value = this.gsIdLorrinix;
            oParm = goComando.Parameters.Add("@SOLICITUD", System.Data.SqlDbType.VarChar);
            oParm.Value = solicitud;
            oParm = goComando.Parameters.Add("@FECHA", System.Data.SqlDbType.VarChar);
            oParm.Value = fecha;
            goXMLRetorno = goBD.sql_SeleccionRegistrosXMLExplicit(goComando, ref glError, ref gsIdConexion);
            goBD.closeConnection();

            if (glError != 0)
            {
                return null;
            }

            else

                return goXMLRetorno;
        }

        /// <summary>
        /// Unlike the other methods, this one builds its query inline, reads it with
        /// sql_SeleccionValor, and never returns null. An empty or whitespace-only result gives an
        /// XmlDocument with no root element; otherwise the row fragments are wrapped in one
        /// RESPUESTA root.
        /// </summary>
        public XmlDocument getSolicitudesporProducto()
        {
            XmlDocument goXMLRetorno = new XmlDocument();
            string gsSQL;

            string gsIdConexion = "";
            long glConexion = 0;
            GSQL goBD = new GSQL(gsConexion);
            SqlCommand goComando = goBD.crearComando(ref glConexion, ref gsIdConexion);

           

            // Each active row becomes one element with the attributes label, value and Valor.
            // label joins the trimmed Solicitud and Producto with a space: Solicitud ' 0042 ' and
            // Producto 'LIBRE' give '0042 LIBRE'.
            gsSQL = "" 
            + " select ltrim(rtrim(Solicitud)) +' ' +Producto label,IdPrestamo value, ValorCuotaTotal Valor from Prstms with(nolock) ";
            // A null id is treated as empty, and each single quote is doubled so the id stays
            // inside the T-SQL literal: O'B becomes O''B.
            gsSQL += " where IdLorrinix = '" + (gsIdLorrinix ?? "").Replace("'", "''") + "' and IdEstado = 'ACTIVO' order by Solicitud ";
            // FOR XML AUTO, TYPE returns the rows as one XML value, which sql_SeleccionValor hands
            // back as a string of sibling elements with no common root.
            gsSQL += " for xml auto, type ";

            string sFilasXML = goBD.sql_SeleccionValor(gsSQL, goComando, ref glConexion, ref gsIdConexion);
            // Closed through the command's own connection rather than closeConnection, before the
            // string is parsed.
            goComando.Connection.Close();
            if (sFilasXML.Trim() != String.Empty)
            {
                // LoadXml throws XmlException if the returned fragments are not well-formed.
                goXMLRetorno.LoadXml("<RESPUESTA>" + sFilasXML + "</RESPUESTA>");
            }

            return goXMLRetorno;
        }

    }
}
