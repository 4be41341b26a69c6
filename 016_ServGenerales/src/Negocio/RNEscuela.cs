using System;
using System.Linq;
using WE8Persistencia;
using System.Data.SqlClient;
using System.Xml;


namespace ServGenerales.Negocio
{
    /// <summary>
    /// Reads data for a single business. Every query is scoped by the business id given to the
    /// constructor, and all results are returned as XML.
    /// </summary>
    public class RNEscuela
    {
        private string gsIdLorrinix = "";                             // Identificador único de negocio
        private string gsConexion;
        private conectBD goConectBD;

        public RNEscuela(string isIdLorrinix)
        {
            gsIdLorrinix = isIdLorrinix;
            // Obtenemos la conexión con la base de datos
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /**SP ESK_GETEVENTOS
        *Para obtener un listado de todos los eventos el cual se activaran los programadores
        */
        public XmlDocument getEventos()
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones            
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETEVENTOS";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // A nonzero return code means the procedure did not run, and callers get null. A
            // successful call with no rows still returns a document.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult; 
        }

        /// <summary>
        /// Devuelve las solicitudes activas con su producto, línea y titular
        /// </summary>
        /// <returns>Listado de solicitudes</returns>
        public XmlDocument getSolicitudesporProducto()
        {
            XmlDocument loResSql = new XmlDocument();
            XmlDocument loResultado = new XmlDocument();

            string lsRetorno;
            string lsCommand = "";
            long lnRetorno = 0;
            string lsMensaje = "";

            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);
            // No CommandType is set, so the command stays as text and runs the SQL built below.
            // @IDKATIOS is referenced twice in that SQL but bound once.
            SqlParameter loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            // An ADO.NET parameter whose Value is null is not sent to the server, so an empty
            // string is used in its place.
            loParam.Value = gsIdLorrinix ?? string.Empty;

            // Builds the display label from the trimmed request number plus the upper-cased
            // product, line and borrower names. For example, request " 123 ", product "Matricula",
            // line "a" and name "ana" give "123 MATRICULA A ANA". The loan id is exposed as value
            // and the instalment total as Valor.
            lsCommand = " select  * from (select  ltrim(rtrim(PRE.Solicitud)) Solicitud, ltrim(rtrim(PRE.Solicitud)) +' ' + upper(PRE.Producto)  +' '  + upper(PRE.linea )"
                            + " +' ' + upper(per.nombres) label,PRE.IdPrestamo value, PRE.ValorCuotaTotal Valor from Prstms PRE with(nolock) ";
            // A person matches on the same business id, or on any business id when this business's
            // PERSONAGLOBAL flag is 1. Document type and number must always match. With the flag
            // on, one loan yields one row per business that holds that person, so the same loan
            // value can appear more than once.
            lsCommand += " inner join Personas per with(nolock) on (per.IdLorrinix=pre.IdLorrinix OR (SELECT PERSONAGLOBAL FROM LorrinixConfiguracion WITH(NOLOCK) WHERE IDLorrinix=@IDKATIOS )=1) and per.tdoc=pre.tdoc and per.ndoc=pre.ndoc ";
            // The derived table alias Prstms becomes the element name under FOR XML AUTO, so
            // renaming it changes the XML that callers read. Only ACTIVO loans of this business
            // are listed. Ordering is on the trimmed request text, so it is string order: "10"
            // sorts before "9".
            lsCommand += " where PRE.IdLorrinix = @IDKATIOS and PRE.IdEstado = 'ACTIVO') Prstms order by Solicitud ";
            // FOR XML AUTO, TYPE returns one Prstms element per row, with the columns as
            // attributes and no single root element.
            lsCommand += " for xml auto, type ";

            // Ejecutamos la consulta
            lsRetorno = loSQL.sql_SeleccionValor(lsCommand, loCom, ref lnRetorno, ref lsMensaje);

            // Cerramos la Conexión
            loCom.Connection.Close();

            // The rows come back as a fragment with several top-level elements, so they are
            // wrapped in a RESPUESTA root before loading. When the query yields nothing, an empty
            // XmlDocument is returned rather than null, unlike the other methods in this class.
            if (lsRetorno.Trim() != string.Empty)
            {
                loResultado.LoadXml("<RESPUESTA>" + lsRetorno + "</RESPUESTA>");
            }

            return loResultado;
        }

        /// <summary>
        /// Devuelve todos los créditos con saldo a una fecha
        /// </summary>
        /// <param name="sFecha">Fecha de corte</param>
        /// <returns>Listado de créditos</returns>
        public XmlDocument getTodosCreditosconSaldo(string sFecha)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETTODOSCREDITOSCONSALDOS";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;
            // The cut-off date is sent as text, so its format must be one the procedure can
            // interpret.
            loParam = loCom.Parameters.Add("@FECHA", System.Data.SqlDbType.VarChar);
            loParam.Value = sFecha;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails, so callers must check for null before reading
            // the document.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Devuelve los creditos que el estudiante tiene para pagar
        /// </summary>
        /// <param name="tdoc">Tipo de documento del estudiante</param>
        /// <param name="ndoc">Número del documento del estudiante</param>
        /// <returns>Listado de créditos</returns>
        public XmlDocument getCreditosByEstudiante(string tdoc, string ndoc)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETCREDITOSBYESTUDIANTE";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;
            loParam = loCom.Parameters.Add("@TDOC", System.Data.SqlDbType.VarChar);
            loParam.Value = tdoc;
            loParam = loCom.Parameters.Add("@NDOC", System.Data.SqlDbType.VarChar);
            loParam.Value = ndoc;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails. A student with no credits still returns a
            // document.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }


        /// <summary>
        /// Devuelve el detalle de cobros de una solicitud
        /// </summary>
        /// <param name="idSolicitud">Identificador de la solicitud</param>
        /// <returns>Detalle de cobros</returns>
        public XmlDocument GetDetalleConceptos(string idSolicitud)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETDETALLECOBROS";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            loParam = loCom.Parameters.Add("@SOLICITUD", System.Data.SqlDbType.VarChar);
            loParam.Value = idSolicitud;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /**Busca el detalle de una invitación
        */
        public XmlDocument buscarInvitacion(string email, string celular)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_BUSQUEDAINVITACION";

            // Only email and mobile number are sent; the business id is not passed to this
            // procedure.
            loParam = loCom.Parameters.Add("@EMAIL", System.Data.SqlDbType.VarChar);
            loParam.Value = email;
            loParam = loCom.Parameters.Add("@CELULAR", System.Data.SqlDbType.VarChar);
            loParam.Value = celular;


            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Realiza una búsqueda para el home
        /// </summary>
        /// <param name="busqueda">Texto a buscar</param>
        /// <returns>Resultado de la búsqueda</returns>
        public XmlDocument getBusqueda(string busqueda)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_BUSQUEDAHOME";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;
            // The search text goes in as a parameter, never concatenated into the SQL.
            loParam = loCom.Parameters.Add("@BUSQUEDA", System.Data.SqlDbType.VarChar);
            loParam.Value = busqueda;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Devuelve el total de los prestamos que estan activos
        /// </summary>
        /// <returns>Listado de préstamos activos</returns>
        public XmlDocument getPrestamosActivos()
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETPRESTAMOSACTIVOS";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }


        /// <summary>
        /// Devuelve el discriminado del home por tipo y producto
        /// </summary>
        /// <param name="tipo">Tipo de discriminado</param>
        /// <param name="producto">Producto</param>
        /// <returns>Discriminado del home</returns>
        public XmlDocument GetDiscriminadoHome(string tipo,string producto )
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETDISCRIMINADOHOME";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            loParam = loCom.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
            loParam.Value = tipo;

            // The parameter name must match the procedure's declaration.
            loParam = loCom.Parameters.Add("@producto", System.Data.SqlDbType.VarChar);
            loParam.Value = producto;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Devuelve el detalle del home por tipo
        /// </summary>
        /// <param name="tipo">Tipo de detalle</param>
        /// <returns>Detalle del home</returns>
        public XmlDocument GetHomeDetalle(string tipo)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETDETALLEHOME";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            loParam = loCom.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
            loParam.Value = tipo;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Obtiene los totales del home
        /// </summary>
        /// <param name="Oficina">Oficina a consultar</param>
        /// <returns>Totales del home</returns>
        public XmlDocument GetHome(string Oficina)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETHOME";

            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            loParam = loCom.Parameters.Add("@OFICINA", System.Data.SqlDbType.VarChar);
            loParam.Value = Oficina;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Devuelve los créditos de un cliente
        /// </summary>
        /// <param name="sTdoc">Tipo de documento del tercero</param>
        /// <param name="sNdoc">Número del documento del tercero</param>
        /// <returns>Listado de Préstamos</returns>
        public XmlDocument getPrestamosPorPersonas(string sTdoc, string sNdoc)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_GETPRESTAMOS";

            // Los campos obligatorios
            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            loParam = loCom.Parameters.Add("@TDOC", System.Data.SqlDbType.VarChar);
            loParam.Value = sTdoc;

            loParam = loCom.Parameters.Add("@NDOC", System.Data.SqlDbType.VarChar);
            loParam.Value = sNdoc;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Devuelve las solicitudes agrupadas por estado
        /// </summary>
        /// <returns>Solicitudes por estado</returns>
        public XmlDocument SolicitudesxEstado()
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            loCom.CommandText = "ESK_SOLICITUDESXESTADO";

            // Los campos obligatorios
            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

        /// <summary>
        /// Devuelve las invitaciones pendientes que tiene un usuario
        /// </summary>
        /// <param name="usuario"> Usuario del que se quiere buscar sus invitaciones</param>
        /// <returns> Tabla con las invitaciones pendientes</returns>
        public XmlDocument getInvitacionesPendientes(string usuario)
        {
            GSQL loSQL = new GSQL(gsConexion);                          // Control SQL
            long lnRetorno = 0;                                         // Variable para el código devuelto
            string lsMensaje = string.Empty;                            // Para mensajes de vuelta de funciones
            XmlDocument loResult = new XmlDocument();
            SqlCommand loCom = loSQL.crearComando(ref lnRetorno, ref lsMensaje);    // Creamos el comando
            SqlParameter loParam = new SqlParameter();

            loCom.CommandType = System.Data.CommandType.StoredProcedure;
            // The procedure name uses the ESC_ prefix, and it must match the database name
            // exactly.
            loCom.CommandText = "ESC_GETINVITACIONESPENDIENTES";

            // Los campos obligatorios
            loParam = loCom.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            loParam.Value = gsIdLorrinix;
            loParam = loCom.Parameters.Add("@USUARIO", System.Data.SqlDbType.VarChar);
            loParam.Value = usuario;

            // Ejecutamos la consulta
            loResult = loSQL.sql_SeleccionRegistrosXMLExplicit(loCom, ref lnRetorno, ref lsMensaje, false, false);

            // Cerramos la conexión
            loSQL.closeConnection();

            // Returns null when the procedure fails.
            if (lnRetorno != 0)                                         // En caso de que no se ejecute la consulta, devuelve null.
                return null;
            else
                return loResult;
        }

       
    }
}
