/*
 * Runs two document-folder stored procedures against a company database whose connection string
 * the constructor reads once from conectBD for the given id. Each method creates its own GSQL
 * helper from that string and builds a stored-procedure command with the id as @IDKATIOS plus its
 * own arguments. It runs the command through sql_SeleccionRegistrosXMLExplicit and then closes the
 * connection. A nonzero error number from the helper is turned into a RESPUESTA document with
 * ERROR and DESCRIPCION elements.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using WE8Persistencia;

namespace Documentos.Negocio
{
	public class RNAdminDocs
	{		
		private string gsIdKatios;
		private string gsConexion;
		private conectBD goConectBD;

		public RNAdminDocs(string isIdKatios)
		{			  
			gsIdKatios = isIdKatios;
			// The connector has to exist before the next line reads the connection string from it,
			// and every later query uses gsConexion.
			goConectBD = new conectBD(gsIdKatios);
			gsConexion = goConectBD.getEmpresaBDat(); 			
		}

		
		/// <summary>
		/// Returns the procedure's XML result, or a RESPUESTA error document when the helper
		/// reports a nonzero error number.
		/// </summary>
		public XmlDocument getCarptasByAccion(string entidad, string accion, string tdoc, string ndoc, string sSolicitud, string perfilDocumentos, string producto = "")
		{
			GSQL GSQL = new GSQL(gsConexion);
			long liErrorNumber = 0;
			string lsErrorDescripcion = string.Empty;
			XmlDocument xmlGSQL = new XmlDocument();
			SqlCommand cmd = GSQL.crearComando(ref liErrorNumber, ref lsErrorDescripcion);
			SqlParameter cmdPrm = new SqlParameter();

			cmd.CommandType = CommandType.StoredProcedure;
			cmd.CommandText = "DOC_GETCARPETASBYACCION";

			cmdPrm = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
			cmdPrm.Value = gsIdKatios;

			cmdPrm = cmd.Parameters.Add("@ENTIDAD", SqlDbType.VarChar);
			cmdPrm.Value = entidad;

			cmdPrm = cmd.Parameters.Add("@ACCION", SqlDbType.VarChar);
			cmdPrm.Value = accion;

			//Si se identifica el tipo y numero de documento
			cmdPrm = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
			cmdPrm.Value = tdoc;
			cmdPrm = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
			cmdPrm.Value = ndoc;

			//Si se identifica el numero de solicitud
			cmdPrm = cmd.Parameters.Add("@SOLICITUD", SqlDbType.VarChar);
			cmdPrm.Value = sSolicitud;

			cmdPrm = cmd.Parameters.Add("@PERDOCUMENTOS", SqlDbType.VarChar);
			cmdPrm.Value = perfilDocumentos;

			//Si se esta usando el producto
			if (producto != "")
			{
				cmdPrm = cmd.Parameters.Add("@PRODUCTO", SqlDbType.VarChar);
				cmdPrm.Value = producto;
			}
				

			// The helper reports failures through the ref liErrorNumber and lsErrorDescripcion,
			// and the check below reads them after the connection is closed.
			xmlGSQL = GSQL.sql_SeleccionRegistrosXMLExplicit(cmd, ref liErrorNumber, ref lsErrorDescripcion, false, false);
			GSQL.closeConnection();

			//SE GENERA EL ERROR
            if (liErrorNumber != 0)
            {
                xmlGSQL = new XmlDocument();
                xmlGSQL.LoadXml("<RESPUESTA><ERROR>" + liErrorNumber + "</ERROR><DESCRIPCION>" + lsErrorDescripcion + "</DESCRIPCION></RESPUESTA>");			
			}

			return xmlGSQL;
		}

        /*
         * Actualiza el estado de la carpeta en la que se almacenan los FS
        */
        public XmlDocument updateEstadoFileSystemByCodigo(string codigo, string estado)
        {
            GSQL GSQL = new GSQL(gsConexion);
            long liErrorNumber = 0;
            string lsErrorDescripcion = string.Empty;
            XmlDocument xmlGSQL = new XmlDocument();
            try
            {
                SqlCommand cmd = GSQL.crearComando(ref liErrorNumber, ref lsErrorDescripcion);
                SqlParameter cmdPrm = new SqlParameter();

                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "DOC_updateEstadoFileSystemByCodigo";

                cmdPrm = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                cmdPrm.Value = gsIdKatios;

                cmdPrm = cmd.Parameters.Add("@CODIGO", SqlDbType.BigInt);
                // long.Parse turns a code such as "42" into 42; non-numeric text throws, and the
                // catch below reports that as error 9999.
                cmdPrm.Value = long.Parse(codigo);

                cmdPrm = cmd.Parameters.Add("@ESTADO", SqlDbType.VarChar);
                cmdPrm.Value = estado;

                xmlGSQL = GSQL.sql_SeleccionRegistrosXMLExplicit(cmd, ref liErrorNumber, ref lsErrorDescripcion, false, false);

                // The query's XML is replaced, so callers get only a status document, which on
                // success is ERROR 0 with an empty DESCRIPCION.
                xmlGSQL = new XmlDocument();

                if (liErrorNumber != 0)
                {
                    xmlGSQL.LoadXml("<RESPUESTA><ERROR>" + liErrorNumber + "</ERROR><DESCRIPCION>" + lsErrorDescripcion + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlGSQL.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + "" + "</DESCRIPCION></RESPUESTA>");

                }
            }
            catch (Exception e)
            {
                xmlGSQL = new XmlDocument();
                xmlGSQL.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN updateEstadoFileSystemByCodigo: " + e.Message + "" + "</DESCRIPCION></RESPUESTA>");
            }

            // Reached after both the normal path and the catch block.
            GSQL.closeConnection();

            return xmlGSQL;
        }
	}
}
