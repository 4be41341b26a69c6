/*
 * Reads a text file named in an XML template, turns it into an XML document of records through
 * ProcesaPlantilla, and then builds SQL UPDATE statements from those records. ProcesaArchivoQuery
 * opens the file with CargarArchivo, passes the reader to GeneraXmlImportado, and hands the result
 * to GeneraScripts, which answers with a RESPUESTA document holding either a QUERY or an ERROR
 * element. procesaArchivoInsUpd skips the file reader and lets ProcesaPlantilla build its script
 * straight from the template. Exceptions in the public methods are not rethrown but become an
 * error document with code 10.
 */
using System;
using System.Text;
using System.Xml;
using ImportarEngine.Clases;
using Trace;
using System.IO;


namespace ImportarEngine.Clases
{
    public class MigrarQuery
    {
        // Referencia a la clase para generar los xml de errores
        XmlError oXmlError = new XmlError();

        public MigrarQuery()
        {
            we7Trace.GetInstance.escribir(0, "ImpEngine - MigrarQuery", "Entra, instancia clase");
            we7Trace.GetInstance.escribir(0, "ImpEngine - MigrarQuery", "Sale OK");
        }

        /// <summary>
        /// The template must have a PARAMETROS/PathArchivo node under its root element; if it is
        /// missing, the resulting exception is caught below and returned as an error document.
        /// </summary>
        public XmlDocument ProcesaArchivoQuery(XmlDocument xDocArchivoPlantilla)
        {
            XmlDocument xDocRetorno = new XmlDocument();
            XmlDocument xDocGenerado = new XmlDocument();

            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine -  ProcesaArchivoQuery", "Entra");

                ProcesaPlantilla planImport = new ProcesaPlantilla(xDocArchivoPlantilla);
                //Cargar Archivo Txt
                StreamReader swrReader = CargarArchivo(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PathArchivo").InnerText.Trim());



                xDocGenerado = planImport.GeneraXmlImportado(swrReader);
                xDocRetorno = GeneraScripts(xDocGenerado);
                swrReader.Close();
                we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaArchivoQuery", "Sale OK");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaArchivoQuery", "RTE Error: " + ex.Message);
                // Exceptions rethrown by CargarArchivo or raised by GeneraScripts before its own
                // try block also end up here.
                xDocRetorno = oXmlError.GetXmlError("10", "RTE Error: " + ex.Message);
            }

            return xDocRetorno;
        }

        /// <summary>
        /// Opens the file with the Windows-1252 code page, unlike the UTF-8 reader in MigrarTexto.
        /// Any failure is logged and rethrown with the function name prefixed, so the caller's
        /// catch reports it.
        /// </summary>
        private StreamReader CargarArchivo(string sRutaArchivo)
        {
            StreamReader sReader;

            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "Entra");

                sReader = new StreamReader(sRutaArchivo, Encoding.GetEncoding(1252));

                we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "Sale OK");

            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion CargarArchivo(): " + e.Message);
            }

            return sReader;
        }


        /// <summary>
        /// Each child of RESPUESTA becomes one UPDATE on a table named after the element:
        /// attributes whose name starts with LLAVE build the WHERE clause and all others build the
        /// SET clause. Example: &lt;CLIENTES LLAVE_ID="5" NOMBRE="Ana"/&gt; gives "UPDATE CLIENTES
        /// SET NOMBRE = 'Ana' WHERE ID = '5'", one statement per line.
        /// </summary>
        private XmlDocument GeneraScripts(XmlDocument xGenerado)
        {
            we7Trace.GetInstance.escribir(0, "ImpEngine - GeneraScripts", "ENTRO: " + xGenerado.SelectSingleNode("RESPUESTA").InnerText);
            XmlDocument xDocRetorno = new XmlDocument();
            String sNombreCampo = "";
            string sWhere;
            string sSet;
            int iWhere = 0;
            int iSet = 0;

            try
            {
                // The counters are reset for every record, so the check after the loop sees only
                // the last record processed.
                foreach (XmlNode nodo in xGenerado.SelectSingleNode("RESPUESTA"))
                {
                    sSet     = " SET ";
                    sWhere   = " WHERE ";
                    iWhere = 0;
                    iSet = 0;

                    foreach (XmlAttribute attr in nodo.Attributes)
                    {
                        // Single quotes are doubled so the value fits inside a quoted SQL literal,
                        // e.g. O'Hara becomes O''Hara.
                        string sValor = attr.Value.Replace("'", "''");

                        // Only the text before the first underscore is compared, and the column
                        // name is everything after it, so LLAVE_COD_CLI becomes column COD_CLI. A
                        // bare LLAVE attribute keeps its full name, because IndexOf returns -1.
                        if (attr.Name.Split('_')[0] == "LLAVE")
                        {
                            if (iWhere == 0) 
                            {
                                sWhere = sWhere + attr.Name.Substring(attr.Name.IndexOf('_') + 1) + " = '" + sValor + "'";
                            } 
                            else 
                            {
                                sWhere = sWhere + " AND " + attr.Name.Substring(attr.Name.IndexOf('_') + 1) + " = '" + sValor + "'";
                            }
                            iWhere += 1;

                        }
                        else
                        {
                            if (iSet == 0)
                            {
                                sSet = sSet + attr.Name + " = '" + sValor + "'";
                            }
                            else
                            {
                                sSet = sSet + ", " + attr.Name + " = '" + sValor + "'";
                            }
                            iSet += 1;
                        }

                    }

                    // A record with no key or no SET attribute stops the loop. Its zero counter
                    // then makes the check below return an ERROR, and statements already built are
                    // dropped.
                    if (iWhere == 0 || iSet == 0) break;
                    sNombreCampo = sNombreCampo + "UPDATE " + nodo.Name + " " + sSet + sWhere + "\n";
                }
                // Also false when RESPUESTA has no children, because both counters stay at zero.
                if (iWhere != 0 && iSet != 0)
                {
                    we7Trace.GetInstance.escribir(0, "ImpEngine - GeneraScripts", "Query: " + sNombreCampo);
                    // Escape turns characters such as <, > and & into entities so the SQL text
                    // loads as element content.
                    xDocRetorno.LoadXml("<RESPUESTA><QUERY>" + System.Security.SecurityElement.Escape(sNombreCampo) + "</QUERY></RESPUESTA>");
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "ImpEngine - GeneraScripts", "ERROR: WHERE:" + iWhere.ToString() + " - SET: " + iSet.ToString());
                    xDocRetorno.LoadXml("<RESPUESTA><ERROR>WHERE:" + iWhere.ToString() + " - SET: " + iSet.ToString() + "</ERROR></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - GeneraScripts", "RTE Error: " + e.Message);
                xDocRetorno.LoadXml("<RESPUESTA><ERROR>" + e.Message + "</ERROR></RESPUESTA>");
                
            }

            return xDocRetorno;
        }


        /// <summary>
        /// Needs no file reader. The same template goes to both the constructor and
        /// generarScriptInsUpd, and any exception becomes a code 10 error document.
        /// </summary>
        public XmlDocument procesaArchivoInsUpd(XmlDocument xDocArchivoPlantilla)
        {
            XmlDocument xDocRetorno = new XmlDocument();

            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine -  procesaArchivoInsUpd", "Entra");

                ProcesaPlantilla planImport = new ProcesaPlantilla(xDocArchivoPlantilla);

                xDocRetorno = planImport.generarScriptInsUpd(xDocArchivoPlantilla);

                we7Trace.GetInstance.escribir(0, "ImpEngine - procesaArchivoInsUpd", "Sale OK");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - procesaArchivoInsUpd", "RTE Error: " + ex.Message);
                xDocRetorno = oXmlError.GetXmlError("10", "RTE Error: " + ex.Message);
            }

            return xDocRetorno;
        }


    }


   
}
