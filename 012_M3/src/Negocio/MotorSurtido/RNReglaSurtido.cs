/*
 * Holds a base class of shared rule helpers and two surtido rules built on it. The base keeps the
 * id and the rule's PARAMETROS document. Its helpers read an item's CANTIDAD, compare it with a
 * limit, sum detail concepts, read the COMPLETO and TIENDAS parameters, and build a new "PKG"
 * picking process. Each rule calls its own stored procedure with the same three parameters and
 * compares the stock in the returned XML with the requested quantities. Items given to a new
 * process leave the caller's process. TIENDA_CP gathers items into a single location.
 * TIENDA_MAY_CANTIDAD keeps choosing the location that covers the most remaining items.
 */
using M3.Models.Registro;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;
using Trace;

namespace M3.Negocio.MotorSurtido
{

    public class RNReglaSurtido
    {
        protected readonly string gsIdkatios;
        /// <summary>
        /// May be null. The helpers then treat COMPLETO as false and accept every location.
        /// </summary>
        protected readonly XmlDocument gxParametros;
        protected WE8Persistencia.conectBD goConectBD; //conexión a BD general
        protected readonly string gsConexion;
        protected WE8Generales.ClassError oError = new WE8Generales.ClassError();
        public RNReglaSurtido(string sIdLorrinix, XmlDocument xParametros)
        {
            gsIdkatios = sIdLorrinix;
            gxParametros = xParametros;
            goConectBD = new WE8Persistencia.conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Builds a picking process at the given location, with a work front at hub 0 and -1 as the
        /// previous location and hub. It copies TDoc, NDoc and lM3PDinamicas from the source
        /// process. For two items with PRECIOTOTAL 10 and 5.5, ValorNeto is 15.5, and Valor is
        /// summed the same way from SUBTOTAL.
        /// </summary>
        protected M3Procesos crearProcesoSurtido(List<M3PEncItems> olM3PEncItems, double ubicacion, M3Procesos oM3Procesos)
        {
            Models.Registro.M3FTrabajo oM3FTrabajo = new M3FTrabajo();
            oM3FTrabajo.IdUbic = ubicacion;
            oM3FTrabajo.IdHub = 0;
            oM3FTrabajo.IdUbicPre = -1;
            oM3FTrabajo.IdHubPre = -1;

            Models.Registro.M3Procesos oM3ProcesoKIT = new M3Procesos();
            oM3ProcesoKIT.TMIdProceso = "PKG";
            oM3ProcesoKIT.M3ENC = olM3PEncItems;
            oM3ProcesoKIT.Ubic1 = ubicacion;
            oM3ProcesoKIT.EstadoDes = "Activo";
            oM3ProcesoKIT.SubEstadoDes = "Picking";
            oM3ProcesoKIT.TDoc = oM3Procesos.TDoc;
            oM3ProcesoKIT.NDoc = oM3Procesos.NDoc;
            oM3ProcesoKIT.lM3PDinamicas = oM3Procesos.lM3PDinamicas;
            oM3ProcesoKIT.M3FTrabajo = oM3FTrabajo;
            oM3ProcesoKIT.ValorNeto = getSumaDetalles(olM3PEncItems, "PRECIOTOTAL");
            oM3ProcesoKIT.Valor = getSumaDetalles(olM3PEncItems, "SUBTOTAL");

            return oM3ProcesoKIT;
        }

        /// <summary>
        /// The codes map to &gt;, &gt;=, &lt; and &lt;=, and any other code compares for equality.
        /// With MENIGU and a limit of 8, an item whose CANTIDAD is 5 passes because 5 &lt;= 8.
        /// </summary>
        protected bool getCantidadValida(Models.Registro.M3PEncItems oM3PEncItems, double comparador, string accion)
        {
            switch (accion)
            {
                case "MAY":
                    return getCantidad(oM3PEncItems) > comparador;
                case "MAYIGU":
                    return getCantidad(oM3PEncItems) >= comparador;
                case "MEN":
                    return getCantidad(oM3PEncItems) < comparador;
                case "MENIGU":
                    return getCantidad(oM3PEncItems) <= comparador;
                default:
                    return getCantidad(oM3PEncItems) == comparador;
            }
        }
        protected double getCantidad(Models.Registro.M3PEncItems oM3PEncItems)
        {
            // -1 stays only when the item has no CANTIDAD detail, and then "MAY" with 0 fails. An
            // unparsable value gives 0, because TryParse writes 0 to its out argument when it
            // fails.
            double cantidad = -1;
            M3PDetalleItems oM3PDetalleItems;
            oM3PDetalleItems = oM3PEncItems.DetalleItems.Find(y => y.NombreConcepto == "CANTIDAD");
            if (oM3PDetalleItems != null) double.TryParse(oM3PDetalleItems.Valor, out cantidad);
                return cantidad;
        }

        /// <summary>
        /// Items that lack the concept, or whose value does not parse, add 0. An empty list sums to
        /// 0.
        /// </summary>
        protected double getSumaDetalles (List<M3.Models.Registro.M3PEncItems> olM3PEncItems, string NombreConcepto) {
            double valor;
            M3PDetalleItems oM3PDetalleItems;
            double suma = 0;
            foreach (Models.Registro.M3PEncItems oM3PEncItems in olM3PEncItems) {
                valor = 0;
                oM3PDetalleItems = oM3PEncItems.DetalleItems.Find(y => y.NombreConcepto == NombreConcepto);
                if (oM3PDetalleItems != null) double.TryParse(oM3PDetalleItems.Valor, out valor);
                suma = suma + valor;
            }
            return suma;
        }
        public virtual List<M3Procesos> procesarRegla(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref XmlDocument xRta) {
            return null;
        }

        /// <summary>
        /// Reads PARAMETROS/COMPLETO with bool.TryParse. "true" in any letter case gives true. A
        /// missing node, empty text or any other text gives false.
        /// </summary>
        protected bool validarReglaCompleto()
        {
            bool completo = false;
            string regla = "false";
            if (gxParametros != null)
            {
                XmlNode oCompleto = gxParametros.SelectSingleNode("PARAMETROS/COMPLETO");
                if (oCompleto != null)
                {
                    regla = oCompleto.InnerText;

                }
            }
            bool.TryParse(regla, out completo);
            return completo;
        }

        /// <summary>
        /// Checks PARAMETROS/TIENDAS as a comma list of exact ids. With "10,12", "12" passes and
        /// "11" fails. A missing or empty node lets every location pass.
        /// </summary>
        protected bool validarReglaTiendas(string idUbicacion)
        {
            bool es_valido = true;
            if (gxParametros != null)
            {
                XmlNode oTiendas = gxParametros.SelectSingleNode("PARAMETROS/TIENDAS");
                if (oTiendas != null && oTiendas.InnerText != "")
                {
                    es_valido = oTiendas.InnerText.Split(',').Contains(idUbicacion);

                }
            }
            return es_valido;
        }
    }
    /// <summary>
    /// Rule that puts every item it can pick into one process at the location the procedure
    /// reports.
    /// </summary>
    public class RNReglaTIENDA_CP : RNReglaSurtido
    {
        public RNReglaTIENDA_CP(string sIdLorrinix, XmlDocument xParametros) : base(sIdLorrinix, xParametros)
        {
        }
        /// <summary>
        /// Walks the items with CANTIDAD &gt; 0 in order. An item whose stock covers its request
        /// joins the output. A short item, or one whose stock does not parse, stops the walk when
        /// COMPLETO is true and is only skipped otherwise. An item with no row stops the walk.
        /// Example: A asks 3 with 5 in stock, B asks 2 with 1 in stock. With COMPLETO false one
        /// process holds A; with COMPLETO true there is none.
        /// </summary>
        public override List<M3Procesos> procesarRegla(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref XmlDocument xRta)
        {
            XmlDocument xOperacion;
            List<M3Procesos> listaM3Procesos = new List<M3Procesos>();
            List<Models.Registro.M3PEncItems> listaProductosUbicArmar;
            List<Models.Registro.M3PEncItems> listaProductosUbicArmarSalida = new List<Models.Registro.M3PEncItems>();
            XmlNode oOperacion;
            double cantidad = 0;
            int i = 0;
            bool existeTodoEnUbic = true;
            string ubicacion = "";
            try
            {
                xOperacion = reglaTIENDA_CP(oM3Procesos, oCmdEjecutar, loSQL);
                // Success XML has no ERROR node, so an ERROR node means the procedure failed, and
                // that document becomes xRta.
                if (xOperacion.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    // With no Producto rows the rule gives nothing and the next configured rule
                    // gets its turn.
                    if (xOperacion.SelectNodes("RESPUESTA/Producto").Count > 0)
                    {
                        listaProductosUbicArmar = oM3Procesos.M3ENC.FindAll(x => getCantidadValida(x, 0, "MAY"));
                        while (i < listaProductosUbicArmar.Count & existeTodoEnUbic == true)
                        {
                            oOperacion = xOperacion.SelectSingleNode("RESPUESTA/Producto[@IdEnc='" + listaProductosUbicArmar[i].ID + "']");
                            if (oOperacion != null)
                            {

                                if (double.TryParse(oOperacion.Attributes["Cantidad"].Value, out cantidad))
                                {
                                    existeTodoEnUbic = getCantidadValida(listaProductosUbicArmar[i], cantidad, "MENIGU");
                                    if (existeTodoEnUbic == false)
                                    {
                                        existeTodoEnUbic = !validarReglaCompleto();
                                    }
                                    else
                                    {
                                        listaProductosUbicArmarSalida.Add(listaProductosUbicArmar[i]);
                                    }
                                    // Taken from every parsed row, short items included, so the
                                    // process uses the location of the last parsed row.
                                    ubicacion = oOperacion.Attributes["Ubicacion"].Value;
                                }
                                else
                                {
                                    existeTodoEnUbic = !validarReglaCompleto();
                                }

                            }
                            else
                            {
                                existeTodoEnUbic = false;
                            }
                            i++;
                        }
                    }
                    else
                    {
                        existeTodoEnUbic = false;
                    }
                }
                else
                {
                    existeTodoEnUbic = false;
                    xRta = xOperacion;
                }
                if (existeTodoEnUbic && listaProductosUbicArmarSalida.Count > 0)
                {
                    // At least one line was picked here, so ubicacion holds the location of a
                    // parsed row.
                    listaM3Procesos.Add(crearProcesoSurtido(listaProductosUbicArmarSalida, double.Parse(ubicacion), oM3Procesos));
                    foreach (M3PEncItems oM3PEncItems in listaProductosUbicArmarSalida)
                    {
                        // Because the process came by ref, the caller keeps only the items this
                        // rule did not assign.
                        oM3Procesos.M3ENC.Remove(oM3PEncItems);
                    }
                    Trace.we7Trace.GetInstance.escribir(E_TipoMensaje.toError, "RNReglaTIENDA_CP.reglaTIENDA_CP", oM3Procesos.IdM3 + " aplicó reglaCP");
                }

            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNReglaTIENDA_CP.reglaTIENDA_CP", "Exception:" + oE.Message);
                xRta = oError.GetXmlError("999", oE.Message);
                // An exception throws away any processes built so far and returns an empty list.
                listaM3Procesos = new List<M3Procesos>();
            }
            return listaM3Procesos;
        }

        /// <summary>
        /// Calls the reglaTIENDA_CP procedure with the id, IdM3 and process id and returns its XML.
        /// An exception gives code "9999".
        /// </summary>
        private XmlDocument reglaTIENDA_CP(Models.Registro.M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            XmlDocument xRta;
            SqlParameter oSqlParam = new SqlParameter();
            long lnNroError = 0;
            string gcErrorProcedimiento = "";
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "reglaTIENDA_CP";

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oSqlParam.Value = gsIdkatios;

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                oSqlParam.Value = oM3Procesos.IdM3;

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                oSqlParam.Value = oM3Procesos.TMIdProceso;

                xRta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lnNroError, ref gcErrorProcedimiento, false, false);

                if (lnNroError != 0) xRta = oError.GetXmlError(lnNroError.ToString(), gcErrorProcedimiento);

            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(E_TipoMensaje.toError, "RNReglaTIENDA_CP.reglaTIENDA_CP", "Exception:" + oE.Message);
                xRta = oError.GetXmlError("9999", oE.Message);
            }
            return xRta;
        }

    }
    /// <summary>
    /// Rule that spreads items over one or more locations, each time taking the one that covers the
    /// most of the remaining items.
    /// </summary>
    public class RNReglaTIENDA_MAY_CANTIDAD : RNReglaSurtido
    {
        public RNReglaTIENDA_MAY_CANTIDAD(string sIdLorrinix, XmlDocument xParametros) : base(sIdLorrinix, xParametros) { 
        
        }
        public override List<M3Procesos> procesarRegla(ref M3Procesos oM3ProcesosOriginal, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref XmlDocument xRta)
        {
            // Works on the Clone result. The caller's reference is replaced only when the rule
            // succeeds.
            M3Procesos oM3Procesos = oM3ProcesosOriginal.Clone();
            XmlDocument xOperacion;
            List<M3Procesos> listaM3Procesos = new List<M3Procesos>();
            List<Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido> listaUbicaciones = new List<Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido>();
            try
            {
                // The procedure is called before the quantity filter, with the clone's IdM3 and
                // process id.
                xOperacion = reglaTIENDA_MAY_CANTIDAD(oM3Procesos, oCmdEjecutar, loSQL);
                // FindAll builds a new list, so the removals made later touch only the clone's
                // items. Items with CANTIDAD 0 or none are dropped, and after success they are
                // gone from the caller's process as well.
                oM3Procesos.M3ENC = oM3Procesos.M3ENC.FindAll(x => getCantidadValida(x, 0, "MAY"));
                if (xOperacion.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    listaUbicaciones = getUbicMayProductos(ref oM3Procesos, xOperacion, ref xRta);
                    foreach (Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido item in listaUbicaciones)
                    {
                        // Locations that end up with no items create no process. idUbicacion must
                        // be numeric for double.Parse.
                        if (item.olM3PEncItems.Count > 0) listaM3Procesos.Add(crearProcesoSurtido(item.olM3PEncItems, double.Parse(item.idUbicacion), oM3Procesos));
                    }
                    // With COMPLETO true and any item left uncovered, every location is discarded
                    // and the caller's process is left as it was. Otherwise the caller receives
                    // the clone, which holds only the uncovered items.
                    if (validarReglaCompleto() && oM3Procesos.M3ENC.Count > 0)
                    {
                        listaM3Procesos = new List<M3Procesos>();
                        Trace.we7Trace.GetInstance.escribir(E_TipoMensaje.toError, "RNReglaTIENDA_MAY_CANTIDAD.procesarRegla", "No se cumple regla de completo");
                    }
                    else
                    {
                        oM3ProcesosOriginal = oM3Procesos;
                    }
                }
                else
                {
                    xRta = xOperacion;
                }

            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNReglaTIENDA_MAY_CANTIDAD.procesarRegla", "Exception:" + oE.Message);
                xRta = oError.GetXmlError("999", oE.Message);
                listaM3Procesos = new List<M3Procesos>();
            }
            return listaM3Procesos;
        }



        /// <summary>
        /// reglas listado de productos  y listado de ubicaciones, ubicaciones seleccionadas dependen si es completo o no,
        /// si lo solicitado es menor a ubicaciones disponibles se debe quedar con las ubicaciones con mayores cantidades
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="xProductos"></param>
        /// <returns></returns>
        public List<Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido> getUbicMayProductos(ref M3Procesos oM3Procesos, XmlDocument xProductos, ref XmlDocument xRta)
        {
            List<Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido> listaUbicaciones = new List<Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido>();
            List<Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido> listaUbicacionesRestantes;
            Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido oUbicacion;
            XmlNode oXProducto;
            double cantidad = 0;
            try
            {
                foreach (XmlNode oUbicacionXml in xProductos.SelectNodes("RESPUESTA/Ubicacion"))
                {
                    oUbicacion = new Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido();
                    // Each Ubicacion element must carry IDUbicacion. A missing one throws and
                    // yields error "999".
                    oUbicacion.idUbicacion = oUbicacionXml.Attributes["IDUbicacion"].Value;
                    if (validarReglaTiendas(oUbicacion.idUbicacion))
                    {
                        foreach (M3PEncItems oM3PEncItems in oM3Procesos.M3ENC)
                        {
                            oXProducto = oUbicacionXml.SelectSingleNode("Producto[@IdEnc='" + oM3PEncItems.ID + "']");
                            if (oXProducto != null)
                            {

                                if (double.TryParse(oXProducto.Attributes["Cantidad"].Value, out cantidad))
                                {
                                    if (getCantidadValida(oM3PEncItems, cantidad, "MENIGU"))
                                    {
                                        oUbicacion.olM3PEncItems.Add(oM3PEncItems);
                                    }

                                }
                            }
                        }
                        // Allowed locations are kept even with no items. One with zero items can
                        // win only if every location has zero.
                        listaUbicaciones.Add(oUbicacion);
                    }
                }
                if (listaUbicaciones.Count > 0)
                {
                    oUbicacion = listaUbicaciones.OrderByDescending(x => x.olM3PEncItems.Count).First();
                    listaUbicaciones = new List<Models.Motor_Surtido.reglaTIENDA_MAY_CANTIDAD.UbicacionReglaSurtido>();
                    foreach (M3PEncItems oM3PEncItems in oUbicacion.olM3PEncItems)
                    {
                        // Once removed, an item can't be given to a later location.
                        oM3Procesos.M3ENC.Remove(oM3PEncItems);
                    }
                    // The method recurses only after at least one item was removed, so the
                    // recursion is never deeper than the number of items.
                    if (oUbicacion.olM3PEncItems.Count > 0)
                    {
                        listaUbicaciones.Add(oUbicacion);

                        listaUbicacionesRestantes = getUbicMayProductos(ref oM3Procesos, xProductos, ref xRta);
                        if (xRta.SelectSingleNode("RESPUESTA/ERROR") != null)
                        {
                            listaUbicaciones = listaUbicaciones.Concat(listaUbicacionesRestantes).ToList();
                        }

                        Trace.we7Trace.GetInstance.escribir(E_TipoMensaje.toError, "RNReglaTIENDA_MAY_CANTIDAD.getUbicMayProductos", oM3Procesos.IdM3 + " aplicó reglaCP");
                    }
                }


            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNReglaTIENDA_MAY_CANTIDAD.getUbicMayProductos", "Exception:" + oE.Message);
                xRta = oError.GetXmlError("999", oE.Message);
            }
            return listaUbicaciones;
        }

        /// <summary>
        /// Runs the reglaTIENDA_MAY_CANTIDAD procedure with the same parameters. Its result is read
        /// as Ubicacion elements with IDUbicacion, each holding Producto rows with IdEnc and
        /// Cantidad.
        /// </summary>
        private XmlDocument reglaTIENDA_MAY_CANTIDAD(Models.Registro.M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            XmlDocument xRta;
            SqlParameter oSqlParam = new SqlParameter();
            long lnNroError = 0;
            string gcErrorProcedimiento = "";
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "reglaTIENDA_MAY_CANTIDAD";

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oSqlParam.Value = gsIdkatios;

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                oSqlParam.Value = oM3Procesos.IdM3;

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                oSqlParam.Value = oM3Procesos.TMIdProceso;

                xRta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lnNroError, ref gcErrorProcedimiento, false, false);

                if (lnNroError != 0) xRta = oError.GetXmlError(lnNroError.ToString(), gcErrorProcedimiento);

            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(E_TipoMensaje.toError, "RNReglaTIENDA_MAY_CANTIDAD.reglaTIENDA_CP", "Exception:" + oE.Message);
                xRta = oError.GetXmlError("9999", oE.Message);
            }
            return xRta;
        }


    }
}
