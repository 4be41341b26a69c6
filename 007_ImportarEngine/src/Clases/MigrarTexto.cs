/*
 * Loads a text file named in an XML template and returns the XML of records that ProcesaPlantilla
 * builds from it, without generating SQL. ProcesaArchivoTxt builds ProcesaPlantilla from the
 * template, opens the file at PARAMETROS/PathArchivo through CargarArchivo, passes the reader to
 * GeneraXmlImportado and closes it. On any exception it closes the reader if one was opened and
 * returns a code 10 error document.
 */
using System;
using System.Text;
using System.Xml;
using ImportarEngine.Clases;
using Trace;
using System.IO;


namespace ImportarEngine.Clases
{
    class MigrarTexto
    {
        // Referencia a la clase para generar los xml de errores
        XmlError oXmlError = new XmlError();

        public MigrarTexto()
        {
            we7Trace.GetInstance.escribir(0, "ImpEngine - MigrarTexto", "Entra, instancia clase");
            we7Trace.GetInstance.escribir(0, "ImpEngine - MigrarTexto", "Sale OK");
        }

        public XmlDocument ProcesaArchivoTxt(XmlDocument xDocArchivoPlantilla)
        {
            XmlDocument xDocRetorno = new XmlDocument();
            ProcesaPlantilla planImport;
            // Starts as null so the catch block can tell whether the file was opened before the
            // failure.
            StreamReader swrReader = null;
           
            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine -  ProcesaArchivoTxt", "Entra");
                        
                planImport = new ProcesaPlantilla(xDocArchivoPlantilla);
                swrReader = CargarArchivo(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PathArchivo").InnerText.Trim());
                
                
                xDocRetorno = planImport.GeneraXmlImportado(swrReader);
                swrReader.Close();
                we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaArchivoTxt", "Sale OK");
            }
            catch (Exception ex)
            {
                // Closing here releases the file when GeneraXmlImportado or a later step throws.
                if(swrReader !=null)swrReader.Close();
                we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaArchivoTxt", "RTE Error: " + ex.Message);
                xDocRetorno = oXmlError.GetXmlError("10", "RTE Error: " + ex.Message);
            }
            
            return xDocRetorno;
        }

        /// <summary>
        /// Reads the file as UTF-8, unlike the Windows-1252 reader in MigrarQuery. Failures are
        /// logged and rethrown with the function name so ProcesaArchivoTxt reports them.
        /// </summary>
        private StreamReader CargarArchivo(string sRutaArchivo)
        {
            StreamReader sReader;

            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "Entra");

                sReader = new StreamReader(sRutaArchivo, Encoding.UTF8);

                we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "Sale OK");

            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion CargarArchivo(): " + e.Message);
            }

            return sReader;
        }



    }
}
