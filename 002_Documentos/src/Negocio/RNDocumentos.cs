/*
 * Manages stored documents for one tenant key: it copies uploaded or local files into folders
 * under the SYNC or pathBase settings, records them in the FileSystem table through FRNKatios or
 * stored procedures, and works out sequential image names. It also merges identity-card front and
 * back images into a PDF that it posts to an upload service, converts TIFF, JPG and PNG files to
 * PDF, and reads report and signature lists. Database methods either join a caller's GSQL and
 * SqlCommand transaction or open their own, and commit or roll back only what they opened. Built
 * paths are passed to ComprobarRutaEnCarpeta, which throws when a path leaves its base folder.
 * Failures mostly come back as RESPUESTA XML or a JObject "Error" entry.
 */
using WE8Persistencia;
using RenveRex;
using PrisaDex;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Xml;
using System.Data.SqlClient;
using System.Data;
using System.Configuration;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using WE8Generales;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Microsoft.VisualBasic;
using BitMiracle.LibTiff;
using BitMiracle.LibTiff.Classic;
using BitMiracle.TiffCP;
using WE7CodeBarReader;
using restSharp = RestSharp;
using System.Net.Http;
using RestSharp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Documentos.Negocio.AdminM3;
using System.Web.Http;
using GSQL = WE8Persistencia.GSQL;

namespace Documentos.Negocio
{
    using Trace = global::Trace.we7Trace;
    using AdminXml = WE8Generales.AdminXml;
    /// <summary>
    /// Each instance is bound to one tenant key and its connection string. ComprobarRutaEnCarpeta
    /// is static, so it can be called without an instance.
    /// </summary>
    public class RNDocumentos
    {
        /// <summary>
        /// Tenant key sent to every query, stored procedure, FRNKatios call and built folder path.
        /// It is set only in the constructor.
        /// </summary>
        private string gsIdKatios;
        /// <summary>
        /// Connection string resolved once at construction. Every GSQL created in this class opens
        /// against it.
        /// </summary>
        private string gsConexion;
        /// <summary>
        /// Instance used only by the constructor to look up the tenant's connection string.
        /// </summary>
        private WE8Persistencia.conectBD goConectBD;

        public RNDocumentos(string isIdKatios)
        {
            // The key is stored before conectBD is built, because conectBD receives it to resolve
            // the tenant database.
            this.gsIdKatios = isIdKatios;
            goConectBD = new WE8Persistencia.conectBD(this.gsIdKatios);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Copies a file that is already on disk (isPathLocal) to
        /// SYNC\carpetaRaiz\tenant\isPath\isNombre+isExtension, replacing any earlier copy, and
        /// then registers it through FRNKatios.insertUpdateArchivo with the copy's byte size. The
        /// optional command and GSQL are passed straight through, so a caller's open transaction
        /// covers the insert. If SYNC is not configured, or any step throws, an XML reply with
        /// ERROR 9999 is returned. The copy happens before the registration, so if the registration
        /// call throws, the copied file stays in place.
        /// </summary>
        public XmlDocument insertUpdateArchivoLocalv2(
            string idNdoc,
            string isTipo,
            string isMemo,
            string isFecha,
            string isPath,
            string isPathLocal,
            string carpetaRaiz,
            string isNInterno,
            string isExtension,
            string isTDoc,
            string isFechaMod,
            string isNombre,
            string isTag,
            string isTipoProd,
            string isIdProducto,
            string isOrigen,
            string isTipoEjecucion,
            string isKAsociada, SqlCommand oCmdEjecutar = null, GSQL oSql = null)
        {
            FRNKatios oFRNKatios = new FRNKatios(gsIdKatios);
            XmlDocument oXmlRta = new XmlDocument();
            string sNomCarpetaFinal;
            long size = 0;
            Trace.GetInstance.escribir(0, "insertUpdateArchivoLocalv2", "Entro");
            if (ConfigurationManager.AppSettings["SYNC"] != null)
            {
                try
                {
                    // Example: SYNC "D:\Sync", carpetaRaiz "Imagenes", tenant "K1" and isPath
                    // "Persona\1\99" give "D:\Sync\Imagenes\K1\Persona\1\99\". The file name is
                    // appended two lines below.
                    sNomCarpetaFinal = ConfigurationManager.AppSettings["SYNC"] + "\\" + carpetaRaiz + "\\" + gsIdKatios + "\\" + isPath + "\\";
                    if (Directory.Exists(sNomCarpetaFinal) == false) { Directory.CreateDirectory(sNomCarpetaFinal); }
                    sNomCarpetaFinal = sNomCarpetaFinal + isNombre + isExtension;
                    // File.Copy without the overwrite flag throws when the target exists, so an
                    // earlier copy with the same name is removed first.
                    if (File.Exists(sNomCarpetaFinal)) { File.Delete(sNomCarpetaFinal); }
                    File.Copy(isPathLocal, sNomCarpetaFinal);
                    FileInfo info = new FileInfo(sNomCarpetaFinal);
                    // The size comes from the copied file, not the source, and is passed to the
                    // registration call.
                    size = info.Length;
                    Trace.GetInstance.escribir(0, "insertUpdateArchivoLocalv2", "InsertUdate" + isPath);
                    // The name sent is isNombre + isExtension, which matches the file name written
                    // to disk above.
                    oXmlRta = oFRNKatios.insertUpdateArchivo(idNdoc, gsIdKatios, isTipo, isMemo, isFecha, isPath, isNInterno,
                        isExtension, isTDoc, isFechaMod, isNombre + isExtension, isTag, isTipoProd, isIdProducto, isOrigen, isTipoEjecucion,
                        isKAsociada, size, oCmdEjecutar, oSql);
                    Trace.GetInstance.escribir(0, "insertUpdateArchivoLocalv2", "InsertUdate " + oXmlRta.OuterXml);
                }
                catch (Exception e)
                {
                    Trace.GetInstance.escribir(0, "insertUpdateArchivoLocalv2", "Error" + e.Message);
                    // Any failure in folder creation, copy or registration ends here. The
                    // exception text goes into DESCRIPCION.
                    oXmlRta.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                        "<DESCRIPCION>Error: " + e.Message + "</DESCRIPCION></RESPUESTA>");
                }
            }
            else
            {
                Trace.GetInstance.escribir(0, "insertUpdateArchivoLocalv2", "SYNC NO CONFIGURADO");
                oXmlRta.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                        "<DESCRIPCION>Error: SYNC no configurado</DESCRIPCION></RESPUESTA>");
            }
            Trace.GetInstance.escribir(0, "insertUpdateArchivoLocalv2", "Salio");
            return oXmlRta;
        }

        /// <summary>
        /// Builds the next image name for a product folder in the form carpeta_product_n. Here n is
        /// one more than the highest Cons among this tenant's FileSystem rows whose stored folder
        /// equals isCarpeta and that match the execution type, product type, product id and
        /// KAsociada. Example: isCarpeta "Pagare", isNProd "45" and a highest Cons of 2 give
        /// "Pagare_45_3"; with no matching rows, ISNULL yields 0 and the result is "Pagare_45_1".
        /// On any exception the method returns an empty string, so callers must treat "" as
        /// failure.
        /// </summary>
        public string GetNombreImagenProducto(string isTipoProd, string isNProd, string isTipoEjecucion, string isCarpeta, string isKAsociada, GSQL oSQL = null, SqlCommand oCmdEjecutar = null)
        {
            Trace.GetInstance.escribir(0, "GetNombreImagenProducto", "Entro: isTipoProd - " + isTipoProd + " - isNProd - " + isNProd + " - isTipoEjecucion - " + isTipoEjecucion + " - isCarpeta - " + isCarpeta + " - isKAsociada - " + isKAsociada);
            string sQuery = string.Empty;
            int iValor;
            long contErr = 0;
            string msgErr = "";
            string ret = "";
            bool commit = false;
            bool closeConnection = false;
            try
            {
                // The method creates, and later closes, only the GSQL and transaction it was not
                // given. A caller-supplied command keeps its transaction open for the caller to
                // finish.
                if (oSQL == null)
                {
                    oSQL = new GSQL(gsConexion);
                    closeConnection = true;
                }
                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref contErr, ref msgErr);
                    commit = true;
                }

                // The command may be shared with earlier calls in the same transaction, so
                // parameters left over from those calls are removed first.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.Text;
                // The WHERE clause reduces the stored PATH to a bare folder name. It turns " \"
                // into "\", strips the prefix Producto\KASOCIADA\TipoProd\idProducto\ built from
                // the row's own trimmed columns, and removes the remaining backslashes. For
                // example, "Producto\A\B\45\Pagare\" becomes "Pagare", which is then compared with
                // @Carpeta.
                sQuery = "SELECT ISNULL(MAX(Cons),0) + 1 FROM FileSystem WITH(NOLOCK) WHERE IdKatios=@IdKatios AND "
                    + " REPLACE(REPLACE(REPLACE(PATH,' \\','\\'),'Producto\\'+RTRIM(LTRIM(KASOCIADA))+'\\'+RTRIM(LTRIM(TipoProd))+'\\'+RTRIM(LTRIM(idProducto))+'\\',''),'\\','')=@Carpeta AND " +
                    "TipoEjecucion=@TipoEjecucion AND TipoProd=@TipoProd AND idProducto=@IdProducto AND KASOCIADA= @KAsociada ";
                // Null arguments become empty strings, because SqlClient treats a parameter whose
                // value is null as not supplied.
                oCmdEjecutar.Parameters.AddWithValue("@IdKatios", gsIdKatios ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@Carpeta", isCarpeta ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@TipoEjecucion", isTipoEjecucion ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@TipoProd", isTipoProd ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@IdProducto", isNProd ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@KAsociada", isKAsociada ?? "");

                // Convert.ToInt16 caps the counter at 32767. A larger next value throws
                // OverflowException, which the catch below turns into an empty result.
                iValor = Convert.ToInt16(oSQL.sql_SeleccionValor(sQuery, oCmdEjecutar, ref contErr, ref msgErr));
                ret = isCarpeta + "_" + isNProd + "_" + iValor;
            }
            catch (Exception e)
            {
                Trace.GetInstance.escribir(0, "GetNombreImagenProducto", "Error: " + e.Message);
                // The transaction is rolled back only when this method opened it. A caller's
                // transaction is left for the caller to handle.
                if (commit)
                {
                    oCmdEjecutar.Transaction.Rollback();
                }
                if (closeConnection)
                {
                    oSQL.closeConnection();
                }

                return string.Empty;
            }
            // The query only reads, but the transaction this method opened still has to be ended.
            // Committing it here does that.
            if (commit)
            {
                oCmdEjecutar.Transaction.Commit();
            }
            if (closeConnection)
            {
                oSQL.closeConnection();
            }
            Trace.GetInstance.escribir(0, "GetNombreImagenProducto", "Salio: " + ret);
            return ret;
        }

        /// <summary>
        /// Works like GetNombreImagenProducto, but for person folders: it returns carpeta_ndoc_n
        /// with n one more than the highest matching Cons. Rows are matched by stored folder,
        /// execution type, document number, document type, and TipoProd compared with
        /// isTipoEntidad. The query has no IdKatios condition. On any exception the method returns
        /// an empty string, after rolling back and closing only what it created.
        /// </summary>
        public string GetNombreImagenPersona(string isTDoc, string isNDoc, string isTipoEjecucion, string isCarpeta, string isTipoEntidad, GSQL oSQL = null, SqlCommand oCmdEjecutar = null)
        {
            Trace.GetInstance.escribir(0, "GetNombreImagenPersona", "Entro: isTDoc - " + isTDoc + " - isNDoc - " + isNDoc + " - isTipoEjecucion - " + isTipoEjecucion + " - isCarpeta - " + isCarpeta + " - isTipoEntidad - " + isTipoEntidad);
            string sQuery = string.Empty;
            int iValor;
            long contErr = 0;
            string msgErr = "";
            string ret = "";
            bool commit = false;
            bool closeConnection = false;
            try
            {
                if (oSQL == null)
                {
                    oSQL = new GSQL(gsConexion);
                    closeConnection = true;
                }
                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref contErr, ref msgErr);
                    commit = true;
                }

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.Text;
                // The stored path loses its prefix Persona\tdoc\ndoc\TipoProd\ and then every
                // backslash. For example, "Persona\1\99\Cliente\CC\" with tdoc 1, ndoc 99 and
                // TipoProd Cliente reduces to "CC" before it is compared with @Carpeta.
                sQuery = "SELECT ISNULL(MAX(Cons),0) + 1 FROM FileSystem WITH(NOLOCK) WHERE "
                + "REPLACE(REPLACE(REPLACE(REPLACE(PATH,' \\','\\'),'Persona\\'+RTRIM(LTRIM(tdoc))+'\\'+RTRIM(LTRIM(ndoc))+'\\'+RTRIM(LTRIM(TipoProd))+'\\',''),'',''),'\\','')=@Carpeta "
                + "AND TipoEjecucion=@TipoEjecucion AND ndoc=@NDoc AND tdoc=@TDoc AND TipoProd = @TipoEntidad ";
                oCmdEjecutar.Parameters.AddWithValue("@Carpeta", isCarpeta ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@TipoEjecucion", isTipoEjecucion ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@NDoc", isNDoc ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@TDoc", isTDoc ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@TipoEntidad", isTipoEntidad ?? "");

                // Only the query text is traced; the bound parameter values are not.
                Trace.GetInstance.escribir(0, "getNombreImagenPersona Query: ", sQuery.ToString());
                // The same Int16 limit applies as for products. For example, isCarpeta "CC",
                // isNDoc "99" and a highest Cons of 3 give "CC_99_4".
                iValor = Convert.ToInt16(oSQL.sql_SeleccionValor(sQuery, oCmdEjecutar, ref contErr, ref msgErr));
                ret = isCarpeta + "_" + isNDoc + "_" + iValor;
            }
            catch (Exception e)
            {
                Trace.GetInstance.escribir(0, "GetNombreImagenPersona", "Error: " + e.Message);
                if (commit)
                {
                    oCmdEjecutar.Transaction.Rollback();
                }
                if (closeConnection)
                {
                    oSQL.closeConnection();
                }

                return string.Empty;
            }
            if (commit)
            {
                oCmdEjecutar.Transaction.Commit();
            }
            if (closeConnection)
            {
                oSQL.closeConnection();
            }
            Trace.GetInstance.escribir(0, "GetNombreImagenPersona", "Salio: " + ret);
            return ret;
        }

        /// <summary>
        /// Handles one uploaded identity-document image. A copy with a time-stamped name is always
        /// saved first in a tmp folder under the target directory. The method then branches on the
        /// upper-cased upload name. REVERSO reads the barcode and stores the image as
        /// R&lt;number&gt;.png. FRENTE needs that reverse file for the number given in datos,
        /// merges both sides into XU&lt;datos&gt;.pdf and posts it to URLUploads. Any other name
        /// reads the barcode and posts the temp copy. The gsIDKatios argument only feeds the
        /// empty-key check; the upload URL and payload use this instance's gsIdKatios.
        /// </summary>
        public XmlDocument saveFileToSystemURLStorageAnalizandoImagen(HttpPostedFile postedFile, string gsIDKatios, string sPathFile, bool analizar, string datos)
        {
            Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Entro : " + gsIDKatios + " sPath " + sPathFile + " arc:" + postedFile.FileName);
            XmlDocument xRta = new XmlDocument();
            string sID = "";
            string sPathFrente = "";
            // Upper-casing lets "frente.png" and "Frente.PNG" hit the same case label below.
            string sNomFile = postedFile.FileName.ToUpper();
            try
            {
                RNDocumentos oRNImagen = new RNDocumentos(gsIDKatios);
                // If pathBase is missing, ToString throws, and the outer catch returns ERROR 9999.
                string sPathBase = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString();
                // The time prefix runs from the year down to milliseconds, 17 digits, placed
                // before the client's file name. This keeps repeated uploads with the same name
                // apart.
                string nombreArchivo = DateTime.Now.ToString("yyyyMMddHHmmssfff") + postedFile.FileName;
                Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "nombreArchivo:" + nombreArchivo);
                XmlDocument xRtaArchivoCopia = new XmlDocument();
                // Compares the key of the instance created just above, which holds the gsIDKatios
                // argument.
                if (oRNImagen.gsIdKatios != "")
                {
                    try
                    {
                        // Forward slashes and '{' both become backslashes, so a client may use
                        // either as a folder separator. A result outside pathBase throws here and
                        // is answered by the inner catch with ERROR 2.
                        string sPath = ComprobarRutaEnCarpeta(sPathBase + "\\", ((sPathBase + "\\" + sPathFile + nombreArchivo).Replace('/', '\\')).Replace('{', '\\'));
                        string sPathOrig;
                        Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "sPath:" + sPath);
                        sPathOrig = ((sPathBase + "\\" + sPathFile).Replace('/', '\\')).Replace('{', '\\');
                        Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "sPathOrig:" + sPathOrig);
                        string path = "";
                        // Creates each missing folder of the target path in turn, skipping the
                        // last segment, which is the file name. Example: "D:\B\X\Y\f.png" splits
                        // into five parts, and i runs from 0 to 3, producing "D:\", "D:\B\",
                        // "D:\B\X\" and "D:\B\X\Y\".
                        for (int i = 0; i <= sPath.Split('\\').Length - 2; i++)
                        {
                            path = path + sPath.Split('\\').GetValue(i) + "\\";
                            if (Directory.Exists(path) == false) { Directory.CreateDirectory(path); }
                        }
                        // path already ends with a backslash, so this adds a doubled separator
                        // before tmp. Windows accepts that.
                        path = path + "\\tmp\\";
                        Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "sPathTmp2:" + path);
                        if (Directory.Exists(path) == false)
                        {
                            Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Crear Carpeta sPathTmp2:" + path);
                            Directory.CreateDirectory(path);
                        }
                        Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Archivo " + sPath);
                        // The temp copy is written before the switch so that the barcode branches
                        // can read from it. It is not deleted afterwards.
                        postedFile.SaveAs(ComprobarRutaEnCarpeta(sPathBase + "\\", path + nombreArchivo));
                        switch (sNomFile) 
                        {
                            case "FRENTE":
                            case "FRENTE.PNG":
                                try 
                                { 
                                    // datos must already hold the number read from the reverse
                                    // side. The reverse file is looked for as R<datos>.png
                                    // directly under sPathFile.
                                    sPath =  ComprobarRutaEnCarpeta(sPathBase + "\\", ((sPathBase  + "\\" + sPathFile + "R" + datos + ".png").Replace('/', '\\')).Replace('{', '\\'));
                                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Case Frente:" + sPath);
                                    if (File.Exists(sPath)) 
                                    { 
                                        // ComprobarRutaEnCarpeta is called only so that it throws;
                                        // its return value is not used.
                                        sPathFrente = ((sPathBase + "\\" + sPathFile + "XF" + datos).Replace('/', '\\')).Replace('{', '\\') + ".png";
                                        ComprobarRutaEnCarpeta(sPathBase + "\\", sPathFrente);
                                        if (File.Exists(sPathFrente)) { File.Delete(sPathFrente); }
                                        try 
                                        {
                                            Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Case Frente:" + sPathFrente + "-" + postedFile.FileName);
                                            // A failure to save the front image is only traced.
                                            // The merge below then uses whatever file is at
                                            // sPathFrente.
                                            postedFile.SaveAs(sPathFrente);
                                        }
                                        catch(Exception exx)
                                        {
                                            Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Error Granando Frente " + exx.Message);
                                        }
                                        // nombreArchivo is reused from here on to hold the path of
                                        // the merged PDF.
                                        nombreArchivo = ((sPathBase + "\\" + sPathFile + "XU" + datos).Replace('/', '\\')).Replace('{', '\\') + ".pdf";
                                        ComprobarRutaEnCarpeta(sPathBase + "\\", nombreArchivo);
                                        if (File.Exists(nombreArchivo)){File.Delete(nombreArchivo);}
                                        // datos is passed both as the document number and as the
                                        // barcode text. Only the barcode text is printed in the
                                        // PDF.
                                        if (unirDocIndentidad(sPathFrente,sPath,nombreArchivo,datos,datos)=="OK")
                                        {
                                            sID = datos;
                                            var client = new RestClient(ConfigurationManager.AppSettings["URLUploads"] + "Documentos/Documentos/UploadFileSolicitud/" + gsIdKatios);
                                            client.Timeout = -1;
                                            var request = new RestRequest(Method.POST);
                                            request.AddFile("uploadFile_1_0", nombreArchivo);
                                            // The JSON body is built by string concatenation. It
                                            // fixes the type to Persona, tdoc 1 and document CC,
                                            // and fills ndoc, nombre and Kasociada from datos and
                                            // the tenant. pathArchivo is
                                            // tenant\Persona\1\<datos>\Cliente\CC, with
                                            // backslashes doubled once for JSON and again for C#.
                                            request.AddParameter("data", "{\"data\":{\"Tipo\":\"Persona\",\"id\":\"1\",\"documento\":\"CC\",\"tdoc\":\"1\",\"ndoc\":\"" + datos + "\",\"IdProducto\":\"0\",\"TipoProducto\":\"\",\"Kasociada\":\"" + gsIdKatios + "\",\"archivoUpload\":{},\"nombre\":\"1-" + datos + "\",\"fileCargado\":{},\"pathArchivo\":\"" + gsIdKatios + "\\\\Persona\\\\1\\\\" + datos + "\\\\Cliente\\\\CC\",\"TipoArchivo\":\"1\"}}");
                                            request.AddParameter("unificar", "true");
                                            IRestResponse response = client.Execute(request);
                                            // ERROR 0 is returned whatever HTTP status the service
                                            // gave. The service's body is placed inside
                                            // DESCRIPCION.
                                            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>"+response.Content+"</DESCRIPCION></RESPUESTA>");
                                        }
                                        else
                                        {
                                            Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Error Uniendo Docs");
                                            // ERROR 99 means unirDocIndentidad reported "ERROR".
                                            // ERROR 998 below means no reverse image exists for
                                            // datos.
                                            xRta.LoadXml("<RESPUESTA><ERROR>99</ERROR><DESCRIPCION>Erro Uniendo documentos</DESCRIPCION></RESPUESTA>");    
                                        }
                                    }
                                    else 
                                    {
                                        Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "No ExisteReverso de documento");
                                        xRta.LoadXml("<RESPUESTA><ERROR>998</ERROR><DESCRIPCION>No ExisteReverso de documento</DESCRIPCION></RESPUESTA>");
                                    }
                                }
                                catch(Exception exx)
                                {
                                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "RestSharp" + exx.Message);
                                    xRta.LoadXml("<RESPUESTA><ERROR>99</ERROR><DESCRIPCION>Error procesando el frente del documento</DESCRIPCION></RESPUESTA>");
                                }

                                break;
                            case "REVERSO":
                            case "REVERSO.PNG":
                                Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Case Reverso:" + path+nombreArchivo);
                                // xRta is replaced by the barcode reader's reply. When the read
                                // fails, that reply is returned unchanged.
                                xRta = cargarImagenBarCode(path + nombreArchivo);
                                if (xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0") 
                                {
                                    // The number read from the barcode is not returned separately.
                                    // The caller finds it in the returned XML at CONTENIDO/CC and
                                    // sends it back as datos with the front image.
                                    datos = xRta.SelectSingleNode("/RESPUESTA/CONTENIDO/CC").InnerText;
                                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "LEE OK:" + datos);
                                    sPath = ((sPathBase + "\\" + sPathFile + "R" + datos).Replace('/', '\\')).Replace('{', '\\')+ ".png";
                                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "LEE OK: " + datos +"-->"+sPath);
                                    ComprobarRutaEnCarpeta(sPathBase + "\\", sPath);
                                    if (File.Exists(sPath)) { File.Delete(sPath); }
                                    // The reverse image is saved again from the posted stream, not
                                    // copied from the temp file, and replaces any earlier
                                    // R<number>.png.
                                    postedFile.SaveAs(sPath);
                                } 
                                break;
                            default:
                                try 
                                { 
                                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "COMPLETO " + datos);
                                    // Guards against the temp save having produced no file. In
                                    // that case ERROR 998 is returned.
                                    if (File.Exists(path + nombreArchivo)) 
                                    { 
                                        sID = datos;
                                        xRta = cargarImagenBarCode(path + nombreArchivo);
                                        if (xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")  
                                        {
                                            datos = xRta.SelectSingleNode("/RESPUESTA/CONTENIDO/CC").InnerText;
                                            Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "LEE OK:" + datos);

                                            var client = new RestClient(ConfigurationManager.AppSettings["URLUploads"] + "Documentos/Documentos/UploadFileSolicitud/" + gsIdKatios);
                                            client.Timeout = -1;
                                            var request = new RestRequest(Method.POST);
                                            request.AddFile("uploadFile_1_0", path + nombreArchivo);
                                            request.AddParameter("data", "{\"data\":{\"Tipo\":\"Persona\",\"id\":\"1\",\"documento\":\"CC\",\"tdoc\":\"1\",\"ndoc\":\"" + datos + "\",\"IdProducto\":\"0\",\"TipoProducto\":\"\",\"Kasociada\":\"" + gsIdKatios + "\",\"archivoUpload\":{},\"nombre\":\"1-" + datos + "\",\"fileCargado\":{},\"pathArchivo\":\"" + gsIdKatios + "\\\\Persona\\\\1\\\\" + datos + "\\\\Cliente\\\\CC\",\"TipoArchivo\":\"1\"}}");
                                            request.AddParameter("unificar", "true");
                                            // The service's response is not read here. The barcode
                                            // XML already in xRta stays as the result.
                                            IRestResponse response = client.Execute(request);
                                        }
                                        else
                                        {
                                            xRta.LoadXml("<RESPUESTA><ERROR>99</ERROR><DESCRIPCION>No se pudo cargar el documento</DESCRIPCION></RESPUESTA>");
                                        }
                                    }
                                    else 
                                    { 
                                        xRta.LoadXml("<RESPUESTA><ERROR>998</ERROR><DESCRIPCION>No ExisteReverso de documento</DESCRIPCION></RESPUESTA>");
                                    }
                                }
                                catch(Exception exx)
                                {
                                    // Exceptions in this branch are only traced. xRta keeps
                                    // whatever it held when the exception was thrown.
                                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "RestSharp" + exx.Message);
                                }
                                break;
                        }
                        Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "RTA:" + xRta.OuterXml);
                    }
                    catch (Exception e)
                    {
                        // ERROR 2 covers exceptions outside the branch-level catches, such as path
                        // checks, folder creation, the temp save or a barcode read in the REVERSO
                        // branch.
                        xRta.LoadXml("<RESPUESTA><ERROR>2</ERROR>" +
                   "<DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                        Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Salio Err" + e.Message);
                        return xRta;
                    }
                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Salio ok");
                    return xRta;
                }
                else
                {
                    // ERROR 1 is returned when the key of the created instance is an empty string.
                    xRta.LoadXml("<RESPUESTA><ERROR>1</ERROR>" +
                       "<DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>");
                    Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Salio");
                    xRta.LoadXml("<RESPUESTA><ERROR>1</ERROR>" +
                       "<DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>");
                    return xRta;
                }
            }
            catch (Exception)
            {
                // Catches failures before the inner try, such as a missing pathBase. The exception
                // text is not included in the reply.
                xRta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>Error no controlado, revisar trace.</DESCRIPCION></RESPUESTA>");
                return xRta;
            }
        }

        /// <summary>
        /// Writes an A4 PDF to sPathUnido with margins of 10 left and right, 100 top and 0 bottom.
        /// It contains barCode as a paragraph, followed by the front and back images, each centred
        /// (Alignment 1). Returns "ERROR" if an image cannot be loaded or added. Otherwise it
        /// returns "OK", even when the final Close fails, because that failure is only traced.
        /// </summary>
        public string unirDocIndentidad(  string frente,string reverso,string sPathUnido,string nDoc,string barCode )
        {
            iTextSharp.text.Document doc = new iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 10, 10, 100, 0);
            // FileMode.Create truncates an existing file. The writer is bound to doc, so doc.Close
            // in the finally block writes out and closes this stream.
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, new System.IO.FileStream(sPathUnido, System.IO.FileMode.Create));
            doc.Open();
            try {

                iTextSharp.text.Paragraph BC = new Paragraph(barCode);
                // Each image is loaded from its file path. A missing or unreadable file throws
                // here, the method returns "ERROR", and finally still closes the document.
                iTextSharp.text.Image gif1 = iTextSharp.text.Image.GetInstance(frente);
                iTextSharp.text.Image gif2 = iTextSharp.text.Image.GetInstance(reverso);
                // Fits each image into a box 40% of its own size, keeping its ratio. For example,
                // a 1000×600 image becomes 400×240 points.
                gif1.ScaleToFit(gif1.Width * 0.4f, gif1.Height * 0.4f);
                gif1.SpacingBefore = 10f; gif1.SpacingAfter = 1f; gif1.Alignment = 1;
                gif2.ScaleToFit(gif2.Width * 0.4f, gif2.Height * 0.4f);
                gif2.SpacingBefore = 10f; gif2.SpacingAfter = 1f; gif2.Alignment = 1;
                doc.Add(BC);
                doc.Add(gif1);
                doc.Add(gif2);
            }catch(Exception e ) 
            {
                Trace.GetInstance.escribir(0, "unirDocIndentidad", "Salio Err" + e.Message);
                return "ERROR";
            }
            finally 
            {
                try 
                { 
                    // This also runs after the early "ERROR" return. If nothing was added to the
                    // document, Close can throw; that case is only traced.
                    doc.Close(); 
                } 
                catch (Exception e) 
                {
                    Trace.GetInstance.escribir(0, "unirDocIndentidad", "Grabando doc Salio Err" + e.Message);
                }
            }

            return "OK";
        }
          /// <summary>
          /// Converts the file at sPath into sPathDejar + nombreArchivo + ".pdf" according to its
          /// upper-cased extension. TIF and TIFF go through convertTifToPDF; JPG, JPEG and PNG go
          /// through convertJPGToPDF; PDF is copied as is. The source file is deleted afterwards in
          /// every case. For any other extension no PDF is written, the source is still deleted,
          /// and the returned path names a file that was not created.
          /// </summary>
          public string convertirAPDF(string sPath, string sPathDejar,string nombreArchivo)
        {
            string sExtension = Path.GetExtension(sPath).ToUpper();
            switch (sExtension)
            {
                case ".TIF":
                    convertTifToPDF(sPathDejar, nombreArchivo, sPath);
                    break;
                case ".TIFF":
                    convertTifToPDF(sPathDejar, nombreArchivo, sPath);
                    break;
                case ".JPG":
                    convertJPGToPDF(sPathDejar, nombreArchivo, sPath);
                    break;
                case ".JPEG":
                    convertJPGToPDF(sPathDejar, nombreArchivo, sPath);
                    break;
                case ".PNG":
                    convertJPGToPDF(sPathDejar, nombreArchivo, sPath);
                    break;
                case ".PDF":
                    // File.Copy throws if the target PDF already exists. The exception reaches the
                    // caller before the source is deleted.
                    File.Copy(sPath, sPathDejar + nombreArchivo+".pdf");
                    break;
            }
            File.Delete(sPath);
            return sPathDejar + nombreArchivo + ".pdf";
        }

        /// <summary>
        /// Writes direccionDejar + name + ".pdf" from a TIFF. TiffCP extracts each TIFF directory
        /// into a temporary name.tiff file, which is loaded as a Bitmap. Every frame of that file
        /// is then drawn at the page origin, on its own page, scaled to 72 dpi. If the file
        /// extension is not TIF or TIFF, the method does nothing.
        /// </summary>
        private void convertTifToPDF(string direccionDejar, string name, string ubicacion)
        {
            int x = 0;
            if (Path.GetExtension(ubicacion).ToUpper() == ".TIFF" || Path.GetExtension(ubicacion).ToUpper() == ".TIF")
            {
                Tiff image = Tiff.Open(ubicacion, "r");
                bool borrar = false;
                string nomSinPDF = Path.GetFileNameWithoutExtension(name);
                // The first value of the compression tag is compared as text. When it contains
                // JPEG, the file goes through an external converter first.
                if (image.GetField(TiffTag.COMPRESSION)[0].ToString().ToUpper().Contains("JPEG"))
                {
                    string ejecPDF = @"C:\Program Files (x86)\docPrint";
                    if (System.Configuration.ConfigurationManager.AppSettings["ejecPDF"] != null)
                    {
                        ejecPDF = System.Configuration.ConfigurationManager.AppSettings["ejecPDF"].ToString();
                    }
                    // Runs a hidden shell in the folder taken from the ejecPDF setting, or the
                    // default folder, and waits for it to finish. It converts name into a copy
                    // whose base name gets "temp" appended. Example: name "Scan" becomes
                    // "Scantemp", and from here on the PDF is written as Scantemp.pdf. The TIFF
                    // pages themselves are still read from ubicacion.
                    Interaction.Shell("cmd.exe /c cd " + ejecPDF +" Pro v6.0 & doc2pdf -i \"" + name + "\" -o \"" + name.Replace(nomSinPDF, nomSinPDF + "temp") + "\"", AppWinStyle.Hide, true);
                    name = name.Replace(nomSinPDF, nomSinPDF + "temp");
                    borrar = true;
                }
                iTextSharp.text.Document doc1 = new iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 0, 0, 0, 0);
                try
                {
                    // Errors while removing an old PDF are ignored. FileMode.Create below
                    // truncates it anyway.
                    if (File.Exists(direccionDejar + name + ".pdf"))
                    {
                        File.Delete(direccionDejar + name + ".pdf");
                    }
                }
                catch (Exception) { }

                iTextSharp.text.pdf.PdfWriter writer1 = iTextSharp.text.pdf.PdfWriter.GetInstance(doc1, new FileStream(direccionDejar + name + ".pdf", FileMode.Create));
                writer1.CompressionLevel = 100;
                // Full compression is enabled on the writer before any page is written.
                writer1.SetFullCompression();
                // NumberOfDirectories is the count of images stored in the TIFF. x runs from 0 to
                // that count minus 1.
                for (x = 0; x <= image.NumberOfDirectories() - 1; x++)
                {
                    // The argument "file,x" makes TiffCP copy only directory x into the temporary
                    // .tiff file.
                    String[] parameters = new String[] { ubicacion + "," + x, direccionDejar + name + ".tiff" };
                    BitMiracle.TiffCP.Program.Main(parameters);
                    try
                    {                      
                        System.Drawing.Bitmap bit1 = new System.Drawing.Bitmap(direccionDejar + name + ".tiff");
                        int totalPages = bit1.GetFrameCount(FrameDimension.Page); 
                        doc1.Open();
                        iTextSharp.text.pdf.PdfContentByte cb = writer1.DirectContent;
                        for (int num = 0; num <= totalPages - 1; num++)
                        {
                            bit1.SelectActiveFrame(FrameDimension.Page, num);
                            iTextSharp.text.Image gif = iTextSharp.text.Image.GetInstance(bit1, System.Drawing.Imaging.ImageFormat.Tiff);
                            // Scales pixels to points at the image's horizontal dpi. For example,
                            // at 300 dpi the factor is 72/300×100 = 24%, so 300 pixels become 72
                            // points, one inch.
                            gif.ScalePercent(72f / gif.DpiX * 100);
                            gif.SetAbsolutePosition(0, 0);
                            cb.AddImage(gif);
                            // Starts a new page after each frame, so every frame gets its own
                            // page.
                            doc1.NewPage();
                        }
                        bit1.Dispose();
                        bit1 = null;

                    }
                    catch (Exception) { }                    
                    // Every directory reuses the same temporary file name, so the file is removed
                    // after each one. The Bitmap is disposed above so that the file is no longer
                    // in use.
                    File.Delete(direccionDejar + name + ".tiff");
                    GC.Collect();
                }
                image.Close();
                doc1.Close();
                doc1.Dispose();
                doc1 = null;
                GC.Collect();
                if (borrar)
                {
                    // Removes the file produced by the external converter. name is used as given,
                    // not combined with direccionDejar.
                    File.Delete(name);
                }
            }
        }

        /// <summary>
        /// Writes direccionDejar + name + ".pdf" from one raster image. Each of the image's frames
        /// is drawn at the page origin, on its own page, scaled to 72 dpi. Frames are passed to
        /// iTextSharp encoded as TIFF. The loop over x runs exactly once.
        /// </summary>
        private void convertJPGToPDF(string direccionDejar, string name, string ubicacion)
        {
            int x = 0;
            Bitmap bit1, bit2;
            iTextSharp.text.Document doc1 = new iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 0, 0, 0, 0);
            try
            {
                if (File.Exists(direccionDejar + name + ".pdf"))
                {
                    File.Delete(direccionDejar + name + ".pdf");
                }
            }
            catch (Exception) { }

            iTextSharp.text.pdf.PdfWriter writer1 = iTextSharp.text.pdf.PdfWriter.GetInstance(doc1, new FileStream(direccionDejar + name + ".pdf", FileMode.Create));
            writer1.CompressionLevel = 100;
            writer1.SetFullCompression();
            for (x = 0; x <= 0; x++)
            {               
                try
                {
                    
                    bit2 = new Bitmap(ubicacion);
                    // Images wider than 1200 pixels are resized to exactly 750×1000, whatever
                    // their ratio. For example, 1600×1200 becomes 750×1000, and 1000×800 is kept
                    // as is.
                    if (bit2.Width > 1200)
                    {
                        bit1 = new Bitmap(bit2, new Size(750, 1000));
                    }
                    else
                    {
                        // When no resize happens, bit1 and bit2 refer to the same Bitmap, and it
                        // is disposed through both variables below.
                        bit1 = bit2;
                    }
                    int totalPages = bit1.GetFrameCount(FrameDimension.Page); doc1.Open();
                    iTextSharp.text.pdf.PdfContentByte cb = writer1.DirectContent;
                    for (int num = 0; num <= totalPages - 1; num++)
                    {
                        bit1.SelectActiveFrame(FrameDimension.Page, num);
                        iTextSharp.text.Image gif = iTextSharp.text.Image.GetInstance(bit1, System.Drawing.Imaging.ImageFormat.Tiff);
                        gif.ScalePercent(72f / gif.DpiX * 100);
                        gif.SetAbsolutePosition(0, 0);
                        cb.AddImage(gif);
                        doc1.NewPage();
                    }
                    bit1.Dispose();
                    bit1 = null;
                    
                    bit2.Dispose();
                    bit2 = null;
                }
                catch (Exception ) { }
            }
            doc1.Close();
            doc1.Dispose();
            doc1 = null;
            GC.Collect();
        }

        /// <summary>
        /// Delegates to BareReader, passing the path by reference. Callers read /RESPUESTA/ERROR,
        /// where "0" means success, and /RESPUESTA/CONTENIDO/CC from the XML it returns.
        /// </summary>
        public XmlDocument cargarImagenBarCode(string sPath)
        {
            BareReader oBarReader = new BareReader();
            return  oBarReader.getInformacionCodigoBarras(ref sPath);
        }

        /// <summary>
        /// Finds the product name in one of two ways. When sForma is DETALLESOLICITUD, it reads the
        /// full request XML; otherwise it reads the loan object. It then reads the Documentos XML
        /// column of ProductosxFondo for this tenant and product, keeps the DOC nodes whose FORMA
        /// equals sForma, and returns them converted to JSON. When no node matches, the result is
        /// {"ERROR":"No se encontro informacion"}. Exceptions end up as jResult["Error"].
        /// </summary>
        public JObject getListaReportes(string sidPrstms, string sForma)
        {
            XmlDocument xMD, xResp = new XmlDocument();
            GSQL oSQL = new GSQL(this.gsConexion);
            JObject jResult = new JObject();
            FRNKatios oRNKatios; PRSTSM oPrestamo;
            long cod_Error = 0; string desc_Error = String.Empty;
            XmlDocument xSoli = new XmlDocument();
            try
            {
                oRNKatios = new FRNKatios(this.gsIdKatios);
                if (sForma.Trim().ToUpper() == "DETALLESOLICITUD")
                {
                    //obtener nombre prod
                    xSoli = oRNKatios.getXmlSolicitudCompleta(sidPrstms, this.gsIdKatios, "1-1", "");
                    //sacar fichas
                    string sQuery = @"select CAST(Documentos as xml) from ProductosxFondo with(nolock) "
                        + "where IdKatios = '" + this.gsIdKatios.Replace("'", "''") + "' and Nombre = '" + xSoli.SelectSingleNode("SolicitudesxFondo/@Producto").InnerText.Replace("'", "''") + "'";
                    // Single quotes in the tenant key and product name are doubled before they are
                    // placed in the query text. cod_Error from this call is checked only after the
                    // XML has been built.
                    xMD = oSQL.sql_SeleccionRegistrosXMLExplicit(sQuery, ref cod_Error, ref desc_Error);
                }
                else
                {
                    oPrestamo = oRNKatios.get_OPrestamo(sidPrstms, "1", null, null);
                    string sQuery = @"select CAST(Documentos as xml) from ProductosxFondo with(nolock) "
                        + "where IdKatios = '" + this.gsIdKatios.Replace("'", "''") + "' and Nombre = '" + (oPrestamo.Producto ?? "").Replace("'", "''") + "'";
                    // A null product name becomes an empty string before quoting.
                    xMD = oSQL.sql_SeleccionRegistrosXMLExplicit(sQuery, ref cod_Error, ref desc_Error);
                }

                String respFull = "<RESPUESTA>";
                // sForma is placed in the XPath exactly as given, while the branch test above
                // trims and upper-cases it. For example, "detalleSolicitud" takes the first branch
                // but matches only FORMA="detalleSolicitud". An apostrophe in sForma makes the
                // XPath invalid and leads to the catch.
                foreach (XmlNode o in xMD.SelectNodes("//RESPUESTA/DOC [@FORMA = '" + sForma + "']"))
                {
                    respFull += o.OuterXml;
                }

                // When nothing matched, the root element becomes ERROR instead of an empty
                // RESPUESTA.
                if (respFull == "<RESPUESTA>")
                    respFull = "<ERROR>No se encontro informacion</ERROR>";
                else
                    respFull += "</RESPUESTA>";

                xResp.LoadXml(respFull);

                if (cod_Error != 0)
                {
                    throw new Exception("Error no. " + cod_Error.ToString() + " -  " + desc_Error);
                }
                // SerializeXmlNode makes the root element a property. One DOC node becomes an
                // object, and several become an array under RESPUESTA.DOC.
                string json_text = JsonConvert.SerializeXmlNode(xResp);
                jResult = JObject.Parse(json_text);
            }
            catch (Exception ex)
            {
                jResult["Error"] = ex.Message;
            }

            return jResult;
        }

        /// <summary>
        /// Saves every uploaded file under the fixed folder G:\PDFPrueba\ with its client file
        /// name, replacing files that have the same name. Always returns an empty JObject. A name
        /// that leads outside that folder makes ComprobarRutaEnCarpeta throw, and that exception is
        /// not caught here.
        /// </summary>
        public JObject UploadPrstmsCCDoc(HttpContext HTTPRequest)
        {
            string sPathArchivo;
            JObject jResult = new JObject();// result data
            foreach (string file in HTTPRequest.Request.Files)
            {
                var fileUpload = HTTPRequest.Request.Files[file];
                sPathArchivo = ComprobarRutaEnCarpeta("G:\\PDFPrueba\\", "G:\\PDFPrueba\\" + fileUpload.FileName);
                fileUpload.SaveAs(sPathArchivo);
            }
            return jResult;
        }

        /// <summary>
        /// Builds a CFileSystem from the /Respuesta/data node whose id child equals sID. If no such
        /// node exists, it returns null. Tipo PRODUCTO, compared trimmed and case-insensitively,
        /// copies the path and product fields from the node. Any other Tipo produces a person
        /// record under Persona\tdoc\ndoc\Cliente\documento\. A missing child such as ndoc throws
        /// NullReferenceException to the caller.
        /// </summary>
        public CFileSystem getFileSystemSolicitud(XmlDocument xData, string sID)
        {
            CFileSystem oFileSistem = new CFileSystem();

            if (xData.SelectSingleNode("/Respuesta/data[id ='" + sID + "']") != null)
            {
                XmlNode nodo = xData.SelectSingleNode("/Respuesta/data[id ='" + sID + "']");

                if (nodo.SelectSingleNode("Tipo") != null && nodo.SelectSingleNode("Tipo").InnerText.ToUpper().Trim() == "PRODUCTO")
                {
                    oFileSistem.NDoc = nodo.SelectSingleNode("ndoc").InnerText;
                    oFileSistem.TDoc = nodo.SelectSingleNode("tdoc").InnerText;
                    oFileSistem.Tipo = nodo.SelectSingleNode("Tipo").InnerText;
                    oFileSistem.Memo = nodo.SelectSingleNode("documento").InnerText + " " + nodo.SelectSingleNode("ndoc").InnerText;
                    // Date and time are written as year/month/day with a 24-hour clock and
                    // hundredths of a second.
                    oFileSistem.Fecha = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.ff");
                    // A trailing backslash is added so that a file name can be appended directly.
                    oFileSistem.Path = nodo.SelectSingleNode("pathArchivo").InnerText + "\\";
                    oFileSistem.PathLocal = "";
                    oFileSistem.CarpetaRaiz = "Imagenes";
                    oFileSistem.NInterno = "NINTERNO";
                    oFileSistem.Extension = "";
                    oFileSistem.FechaModificacion = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.ff");
                    oFileSistem.Nombre = "";
                    oFileSistem.Tag = "";
                    oFileSistem.TipoProducto = nodo.SelectSingleNode("TipoProducto").InnerText;
                    oFileSistem.IdProducto = nodo.SelectSingleNode("IdProducto").InnerText;
                    oFileSistem.Origen = "WEB";
                    oFileSistem.TipoEjecucion = "1";
                    oFileSistem.KAsociada = nodo.SelectSingleNode("Kasociada").InnerText;
                }
                else
                {
                    oFileSistem.NDoc = nodo.SelectSingleNode("ndoc").InnerText;
                    oFileSistem.TDoc = nodo.SelectSingleNode("tdoc").InnerText;
                    oFileSistem.Tipo = "Persona";
                    oFileSistem.Memo = nodo.SelectSingleNode("documento").InnerText + " " + nodo.SelectSingleNode("ndoc").InnerText;
                    oFileSistem.Fecha = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.ff");
                    // Example: tdoc " 1 ", ndoc "99" and documento "CC" give
                    // "Persona\1\99\Cliente\CC\". The trims remove the spaces around each part.
                    oFileSistem.Path = "Persona\\" + oFileSistem.TDoc.Trim() + "\\" + oFileSistem.NDoc.Trim() + "\\Cliente\\" + nodo.SelectSingleNode("documento").InnerText.Trim() + "\\";
                    oFileSistem.PathLocal = "";
                    oFileSistem.CarpetaRaiz = "Imagenes";
                    oFileSistem.NInterno = "NINTERNO";
                    oFileSistem.Extension = "";
                    oFileSistem.FechaModificacion = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.ff");
                    oFileSistem.Nombre = "";
                    oFileSistem.Tag = "";
                    oFileSistem.TipoProducto = "Cliente";
                    oFileSistem.IdProducto = "";
                    oFileSistem.Origen = "WEB";
                    oFileSistem.TipoEjecucion = "1";
                    oFileSistem.KAsociada = "";
                }

                // TipoArchivo is optional. When the node lacks it, the object's default value is
                // kept.
                if (nodo.SelectSingleNode("TipoArchivo") != null)
                    oFileSistem.TipoArchivo = nodo.SelectSingleNode("TipoArchivo").InnerText;

                return oFileSistem;
            }
            else
                return null;
        }

        /// <summary>
        /// Converts the JSON text to XML with root Respuesta and has
        /// FRNKatios.generarReportefromXML write it to
        /// pathBase/Docs/tenant/Informes/Archivo_&lt;timestamp&gt;.xlsx. The XML that call returns
        /// is passed back. A missing pathBase gives ERROR 1, and any exception gives ERROR 1000.
        /// </summary>
        public XmlDocument generate_xlsx(string file)
        {
            string urlResult;
            XmlDocument xResult;
            ConvertJson oConvertJson = new ConvertJson();
            try
            {
                if (ConfigurationManager.AppSettings["pathBase"] != null)
                {
                    XmlDocument oXmlInforme = oConvertJson.convertJsonToXML(file, "Respuesta");
                    // The timestamp uses seven fractional-second digits, so two reports made in
                    // quick succession get different file names.
                    urlResult = ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdKatios.ToString() + "/Informes/Archivo_" + DateTime.Now.ToString("yyyy-MM-ddTHHmmssfffffff") + ".xlsx";
                    // The Informes folder is created the first time a report is generated for the
                    // tenant.
                    if (!Directory.Exists(ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdKatios.ToString() + "/Informes"))
                    {
                        Directory.CreateDirectory(ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdKatios.ToString() + "/Informes");
                    }
                    FRNKatios oRNKatios = new FRNKatios(gsIdKatios);
                    xResult = oRNKatios.generarReportefromXML(oXmlInforme, urlResult);
                }
                else
                {
                    xResult = new XmlDocument();
                    xResult.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error de configuración en el servidor</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception)
            {
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error no controlado al generar el archivo</DESCRIPCION></RESPUESTA>");
            }

            return xResult;
        }
        /// <summary>
        /// Saves only the first non-empty uploaded file into SYNC/sRutaComplemento and returns at
        /// once. Only .jpg and .png are accepted, compared case-insensitively. Reply codes: 0 with
        /// the saved path, 1001 for another extension, 1002 when no file has content, and 1003 for
        /// any exception.
        /// </summary>
        public XmlDocument UploadDocumentoToFolderSYNC(HttpRequest httpRequest, string sRutaComplemento)
        {
            AdminXml oAdminXml = new AdminXml();
            try
            {
                string finalPath;
                Trace.GetInstance.escribir(1, "UploadDocumentoToFolderSYNC", "Entro ");
                foreach (string file in httpRequest.Files)
                {
                    var fileUpload = httpRequest.Files[file];
                    if (fileUpload != null && fileUpload.ContentLength > 0)
                    {
                        Trace.GetInstance.escribir(1, "UploadDocumentoToFolderSYNC", "Existe img");
                        IList<string> AllowedFileExtensions = new List<string> { ".jpg", ".png" };
                        string nombreImagen = fileUpload.FileName;
                        // A file name without a dot gives LastIndexOf -1, and Substring(-1)
                        // throws. That case is answered with 1003.
                        string extension = nombreImagen.Substring(fileUpload.FileName.LastIndexOf('.'));
                        string extensionCompare = extension.ToLower();
                        if (!AllowedFileExtensions.Contains(extensionCompare))
                        {
                            return oAdminXml.ArmarRtaErrorV2("1001", "La extension no es permitida, para el archivo: " + nombreImagen);
                        }

                        // When SYNC is missing, this returns an error message instead of a path.
                        // SaveAs then rejects it as a path that is not rooted, and the reply is
                        // 1003.
                        finalPath = GetPathSaveFileSYNC(sRutaComplemento, nombreImagen);

                        fileUpload.SaveAs(finalPath);
                        Trace.GetInstance.escribir(1, "UploadDocumentoToFolderSYNC", "PATH:" + finalPath);
                        return oAdminXml.ArmarRtaErrorV2("0", "PATH:" + finalPath);
                    }
                }
                return oAdminXml.ArmarRtaErrorV2("1002", "No hubo información para cargar");
            }
            catch
            {
                return oAdminXml.ArmarRtaErrorV2("1003", "Error no controlado");
            }
        }

        /// <summary>
        /// Saves every non-empty uploaded file into SYNC/sRutaComplemento, with no extension check,
        /// and returns {"data":[saved paths]}. A request with no files gives an empty array. If one
        /// file fails, files already saved remain on disk, and the reply holds only Error.
        /// </summary>
        public JObject uploadfileCrud(HttpRequest httpRequest, string sRutaComplemento)
        {
            JObject jResult = new JObject();
            string finalPath, nombreArchivo;
            JArray jArchivos = new JArray();
            try
            {
                Trace.GetInstance.escribir(1, "uploadfileCrud", "Entro ");
                foreach (string file in httpRequest.Files)
                {
                    var fileUpload = httpRequest.Files[file];
                    if (fileUpload != null && fileUpload.ContentLength > 0)
                    {
                        Trace.GetInstance.escribir(1, "uploadfileCrud", "Existe img");
                        nombreArchivo = fileUpload.FileName;
                        finalPath = GetPathSaveFileSYNC(sRutaComplemento, nombreArchivo);
                        fileUpload.SaveAs(finalPath);
                        Trace.GetInstance.escribir(1, "uploadfileCrud", "PATH:" + finalPath);
                        jArchivos.Add(finalPath);
                    }
                }
                jResult["data"] = jArchivos;
            }
            catch (Exception ex)
            {
                // Frame 0 of a StackTrace created here is this method, taken inside the catch
                // block. Because the trace is built without file information, the line, column and
                // file name do not point at the line that threw.
                System.Diagnostics.StackFrame frame = new System.Diagnostics.StackTrace().GetFrame(0);
                string sError = "Error: " + ex.Message + ". Linea: " + frame.GetFileLineNumber() + ", " + frame.GetFileColumnNumber()
                    + ". " + frame.GetMethod() + " - " + frame.GetFileName();
                Trace.GetInstance.escribir(0, "uploadfileCrud", sError);
                jResult["Error"] = sError;
            }
            return jResult;
        }

        /// <summary>
        /// Uses the uploaded files only for their names. For the first non-empty one, it deletes
        /// the file of that name in SYNC/sRutaComplemento and returns 0. File.Delete does not throw
        /// when the file is absent, so 0 is returned even if nothing was removed. The folder is
        /// created by GetPathSaveFileSYNC if it is missing.
        /// </summary>
        public XmlDocument deleteDocumentoFromFolderSYNC(HttpRequest httpRequest, string sRutaComplemento)
        {
            AdminXml oAdminXml = new AdminXml();
            try
            {
                string finalPath;
                Trace.GetInstance.escribir(1, "deleteDocumentoFromFolderSYNC", "Entro ");

                foreach (string file in httpRequest.Files)
                {
                    var fileUpload = httpRequest.Files[file];
                    if (fileUpload != null && fileUpload.ContentLength > 0)
                    {
                        string nombreImagen = fileUpload.FileName;
                        finalPath = GetPathSaveFileSYNC(sRutaComplemento, nombreImagen);
                        File.Delete(finalPath);
                        Trace.GetInstance.escribir(1, "deleteDocumentoFromFolderSYNC", "PATH:" + finalPath);
                        return oAdminXml.ArmarRtaErrorV2("0", "PATH:" + finalPath);
                    }
                }
                return oAdminXml.ArmarRtaErrorV2("1002", "No hubo información para cargar");
            }
            catch
            {
                return oAdminXml.ArmarRtaErrorV2("1003", "Error no controlado");
            }
        }

        /// <summary>
        /// Saves the first non-empty uploaded file into pathBase/sRutaComplemento. It returns 0
        /// with the saved path as the description, 1002 when no file has content, and 1003 for any
        /// exception, including a missing pathBase.
        /// </summary>
        public XmlDocument UploadDocumentoToPathBase(HttpRequest httpRequest, string sRutaComplemento)
        {
            AdminXml oAdminXml = new AdminXml();
            try
            {
                string finalPath;

                foreach (string file in httpRequest.Files)
                {
                    var fileUpload = httpRequest.Files[file];
                    if (fileUpload != null && fileUpload.ContentLength > 0)
                    {
                        string nombreImagen = fileUpload.FileName;
                        finalPath = GetPathSaveFilePathBase(sRutaComplemento, nombreImagen);
                        fileUpload.SaveAs(finalPath);
                        return oAdminXml.ArmarRtaErrorV2("0", finalPath);
                    }
                }
                return oAdminXml.ArmarRtaErrorV2("1002", "No hubo información para cargar");
            }
            catch
            {
                return oAdminXml.ArmarRtaErrorV2("1003", "Error no controlado");
            }
        }

        /// <summary>
        /// Collects every uploaded file in a new temporary folder,
        /// pathBase/TEMP/&lt;random&gt;_&lt;guid&gt;/, and runs AdminImagenesM3.procesarImagenes
        /// over it. That processor is given '-' as its separator and SYNC/Imagenes/tenant as its
        /// destination. The temporary folder is then deleted. On an exception the reply is 1003 and
        /// the temporary folder is left in place.
        /// </summary>
        public XmlDocument uploadImagenesProductos(HttpRequest httpRequest)
        {
            AdminXml oAdminXml = new AdminXml();
            string finalPath;
            Random generator = new Random();
            // Next(0, 9999) excludes its upper bound, so the number ranges from 0 to 9998. The
            // GUID added after it keeps the folder name distinct either way.
            int ValorAleatorio = generator.Next(0, 9999);
            string pathBase = ConfigurationManager.AppSettings["pathBase"] + @"/TEMP/" + ValorAleatorio + "_" + Guid.NewGuid().ToString("N") + "/";
            AdminImagenesM3 oAdminImagenM3 = new AdminImagenesM3(gsIdKatios, pathBase, '-', ConfigurationManager.AppSettings["SYNC"] + "/Imagenes/" + gsIdKatios, "", "", false);
            try
            {
                Directory.CreateDirectory(pathBase);

                foreach (string file in httpRequest.Files)
                {
                    var fileUpload = httpRequest.Files[file];
                    if (fileUpload != null && fileUpload.ContentLength > 0)
                    {
                        // ".jpg" is always appended to the client name. For example, "A-1" becomes
                        // "A-1.jpg" and "A-1.jpg" becomes "A-1.jpg.jpg".
                        finalPath = ComprobarRutaEnCarpeta(pathBase, pathBase + fileUpload.FileName + ".jpg");
                        fileUpload.SaveAs(finalPath);
                    }
                }
                oAdminImagenM3.procesarImagenes();
                Directory.Delete(pathBase, true);
                return oAdminXml.ArmarRtaErrorV2("0", "");
            }
            catch (Exception)
            {
                return oAdminXml.ArmarRtaErrorV2("1003", "Error no controlado");
            }
        }

        /// <summary>
        /// Runs procesarImagenesPorBorrarFS once for each element of data["images"], with the
        /// tenant key and that element's Codigo, all in one transaction. Everything is committed
        /// only if every call succeeds; otherwise everything is rolled back. If images is not an
        /// array, nothing is executed and 0 is returned. A missing images key throws at the
        /// ToString call and gives 9999.
        /// </summary>
        public XmlDocument procesarImagenesPorBorrar(JObject data)
        {
            XmlDocument RTA;
            GSQL oSQL = new GSQL(this.gsConexion);
            long cod_Error = 0; string desc_Error = String.Empty;
            SqlCommand oCmdEjecutarSP = oSQL.crearTransaccion(ref cod_Error, ref desc_Error);
            AdminXml oAdminXml = new AdminXml();
            try
            {
                string images = data["images"].ToString();

                //Utilizado para argar en base de datos un json array
                if (data["images"].Type == JTokenType.Array)
                {
                    foreach (JToken o in data["images"])
                    {
                        SqlParameter parameter = new SqlParameter();
                        oCmdEjecutarSP.Parameters.Clear();
                        oCmdEjecutarSP.CommandType = CommandType.StoredProcedure;
                        oCmdEjecutarSP.CommandText = "procesarImagenesPorBorrarFS";
                        parameter = oCmdEjecutarSP.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                        parameter.Value = this.gsIdKatios;
                        parameter = oCmdEjecutarSP.Parameters.Add("@CODIGO", SqlDbType.VarChar);
                        parameter.Value = o["Codigo"];
                        oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutarSP, ref cod_Error, ref desc_Error, false);
                        // Stops at the first procedure error so that the catch marks the whole
                        // batch for rollback.
                        if (cod_Error != 0) { throw new Exception(desc_Error); }
                    }
                }
                RTA = oAdminXml.ArmarRtaErrorV2("0", "");
            }
            catch (Exception e)
            {
                // An exception raised before any database error still needs a non-zero code, so
                // that the transaction is rolled back below.
                cod_Error = cod_Error == 0 ? 9999 : cod_Error;
                RTA = oAdminXml.ArmarRtaErrorV2("9999", e.Message);
            }
            // Commit or rollback is decided only by cod_Error, then the connection is closed on
            // both paths.
            if (cod_Error == 0) { oCmdEjecutarSP.Transaction.Commit(); } else { oCmdEjecutarSP.Transaction.Rollback(); }
            oSQL.closeConnection();
            return RTA;
        }

        /// <summary>
        /// Runs SP_GetFirmasDocs for the tenant and document number and returns its XML result. On
        /// any error the transaction is rolled back and null is returned, because the error XML
        /// built in the catch is replaced by null below.
        /// </summary>
        public XmlDocument getFirmasDocumentos(string sNodoc)
        {
            XmlDocument RTA = new XmlDocument();
            GSQL oSQL = new GSQL(this.gsConexion);
            long cod_Error = 0; string desc_Error = String.Empty;
            SqlCommand oCmdEjecutarSP = oSQL.crearTransaccion(ref cod_Error, ref desc_Error);
            try
            {
                SqlParameter parameter = new SqlParameter();
                oCmdEjecutarSP.Parameters.Clear();
                oCmdEjecutarSP.CommandType = CommandType.StoredProcedure;
                oCmdEjecutarSP.CommandText = "SP_GetFirmasDocs";
                parameter = oCmdEjecutarSP.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = this.gsIdKatios;
                parameter = oCmdEjecutarSP.Parameters.Add("@NODOC", SqlDbType.VarChar);
                parameter.Value = sNodoc;
                RTA = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutarSP, ref cod_Error, ref desc_Error, false);
                if (cod_Error != 0) { throw new Exception(desc_Error); }
            }
            catch (Exception e)
            {
                cod_Error = cod_Error == 0 ? 9999 : cod_Error;
                RTA.LoadXml("<RESPUESTA><ERROR>1000</ERROR>" +
                    "<DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            // Because cod_Error is always non-zero after the catch, a failed call always ends here
            // with RTA set to null.
            if (cod_Error == 0) { oCmdEjecutarSP.Transaction.Commit(); } else { oCmdEjecutarSP.Transaction.Rollback(); RTA = null; }
            oSQL.closeConnection();
            return RTA;
        }

        /// <summary>
        /// Runs SP_GetFirmasDocsV2 for the tenant and document number and returns its result parsed
        /// as JSON under data. When there are no rows, the reply has Error "No data found" and the
        /// transaction is still committed. On any exception it rolls back, closes the connection
        /// and returns Error with the message.
        /// </summary>
        public JObject getFirmasDocumentosv2(string sNodoc)
        {
            JObject RTA = new JObject();
            GSQL oSQL = new GSQL(this.gsConexion);
            long cod_Error = 0; string desc_Error = String.Empty;
            SqlCommand oCmdEjecutarSP = oSQL.crearTransaccion(ref cod_Error, ref desc_Error);
            try
            {
                SqlParameter parameter = new SqlParameter();
                oCmdEjecutarSP.Parameters.Clear();
                oCmdEjecutarSP.CommandType = CommandType.StoredProcedure;
                oCmdEjecutarSP.CommandText = "SP_GetFirmasDocsV2";
                parameter = oCmdEjecutarSP.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parameter.Value = gsIdKatios;
                parameter = oCmdEjecutarSP.Parameters.Add("@NODOC", SqlDbType.VarChar);
                parameter.Value = sNodoc;

                // An error reported by sql_EjecutaSPQuery stops the method before the reader is
                // opened.
                oSQL.sql_EjecutaSPQuery(oCmdEjecutarSP, ref cod_Error, ref desc_Error);
                if (cod_Error != 0) throw new Exception("Error en comando: " + desc_Error);

                // The same command, with the same parameters, is then run with ExecuteReader to
                // read the result rows.
                SqlDataReader reader = oCmdEjecutarSP.ExecuteReader();
                if (reader.HasRows)
                {
                    string data = "";
                    // Column 0 of every row is joined before parsing, so JSON text split across
                    // several rows becomes one string. A non-string column makes GetString throw
                    // into the catch.
                    while (reader.Read())
                        data += reader.GetString(0);

                    RTA["data"] = JToken.Parse(data);
                }
                else
                    RTA["Error"] = "No data found";

                reader.Close();
            }
            catch (Exception e)
            {
                cod_Error = cod_Error != 0 ? cod_Error : 9999;
                RTA["Error"] = e.Message;
                // Rollback errors are ignored so that the connection is still closed and the
                // message still returned.
                try { oCmdEjecutarSP.Transaction.Rollback(); } catch (Exception) { }
                oSQL.closeConnection();
                return RTA;
            }
            oCmdEjecutarSP.Transaction.Commit();
            oSQL.closeConnection();
            Trace.GetInstance.escribir(0, "GetInformacion", "Salio");
            return RTA;
        }

        /// <summary>
        /// Runs procesarImagenesPorOrdenarFS once for each element of data["images"], with the
        /// tenant key, Codigo and Orden, all in one transaction. The batch is committed only if
        /// every call succeeds. An element without Codigo or Orden throws at ToString, and the
        /// whole batch is rolled back with reply 9999. If images is not an array, nothing is
        /// executed and 0 is returned.
        /// </summary>
        public XmlDocument procesarImagenesPorOrdenar(JObject data)
        {
            XmlDocument RTA;
            GSQL oSQL = new GSQL(this.gsConexion);
            long cod_Error = 0; string desc_Error = String.Empty;
            SqlCommand oCmdEjecutarSP = oSQL.crearTransaccion(ref cod_Error, ref desc_Error);
            AdminXml oAdminXml = new AdminXml();
            try
            {
                string images = data["images"].ToString();

                //Utilizado para argar en base de datos un json array
                if (data["images"].Type == JTokenType.Array)
                {
                    foreach (JToken o in data["images"])
                    {
                        SqlParameter parameter = new SqlParameter();
                        oCmdEjecutarSP.Parameters.Clear();
                        oCmdEjecutarSP.CommandType = CommandType.StoredProcedure;
                        oCmdEjecutarSP.CommandText = "procesarImagenesPorOrdenarFS";
                        parameter = oCmdEjecutarSP.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                        parameter.Value = this.gsIdKatios;
                        parameter = oCmdEjecutarSP.Parameters.Add("@CODIGO", SqlDbType.VarChar);
                        parameter.Value = o["Codigo"].ToString();
                        parameter = oCmdEjecutarSP.Parameters.Add("@ORDEN", SqlDbType.VarChar);
                        parameter.Value = o["Orden"].ToString();
                        oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutarSP, ref cod_Error, ref desc_Error, false);
                        if (cod_Error != 0) { throw new Exception(desc_Error); }
                    }
                }

                RTA = oAdminXml.ArmarRtaErrorV2("0", "");
            }
            catch (Exception e)
            {
                cod_Error = cod_Error == 0 ? 9999 : cod_Error;
                RTA = oAdminXml.ArmarRtaErrorV2("9999", e.Message);
            }

            if (cod_Error == 0) { oCmdEjecutarSP.Transaction.Commit(); } else { oCmdEjecutarSP.Transaction.Rollback(); }
            oSQL.closeConnection();

            return RTA;
        }

        /// <summary>
        /// Returns SYNC/sComplement/sNameFile and creates the folder if it is missing. Both the
        /// folder and the final file path are checked against the SYNC base. When SYNC is not set,
        /// it returns the text "Error: SYNC no configurado" instead of a path, and callers that
        /// pass this to SaveAs or File.Delete fail there. Example: SYNC "D:\S", complement
        /// "Imagenes/K1" and name "a.png" give "D:\S/Imagenes/K1/a.png".
        /// </summary>
        public string GetPathSaveFileSYNC(string sComplement, string sNameFile)
        {
            Trace.GetInstance.escribir(1, "GetPathSaveFileSYNC", "Entra");
            string sPath;
            if (ConfigurationManager.AppSettings["SYNC"] != null)
            {
                string sBaseSync = ConfigurationManager.AppSettings["SYNC"] + "/";
                sPath = ComprobarRutaEnCarpeta(sBaseSync, sBaseSync + sComplement + "/");
                if (!Directory.Exists(sPath))
                {
                    Directory.CreateDirectory(sPath);
                }
                // The file name is checked as well, because a name such as "..\x" could move a
                // valid folder path outside the base.
                sPath = ComprobarRutaEnCarpeta(sBaseSync, sPath + sNameFile);

            }
            else
            {
                sPath = "Error: SYNC no configurado";
            }
            Trace.GetInstance.escribir(1, "GetPathSaveFileSYNC", "path final:" + sPath);
            return sPath;
        }

        /// <summary>
        /// Builds a CFileSystem for a process record. "PQR", compared trimmed and
        /// case-insensitively, fills fixed values with path PQR/&lt;id&gt; and IdProducto set to
        /// id. "SOLICITUD" and any other value return an object whose fields are left unset. A null
        /// idProceso throws.
        /// </summary>
        public CFileSystem getFileSystemProceso(string id, string idProceso)
        {
            CFileSystem oFileSistem = new CFileSystem();

            switch (idProceso.ToUpper().Trim())
            {
                case "PQR":
                    oFileSistem.NDoc = "";
                    oFileSistem.TDoc = "";
                    oFileSistem.Tipo = "PQR";
                    oFileSistem.Memo = "Nuevo archvivo PQR: " + id;
                    oFileSistem.Fecha = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.ff");
                    oFileSistem.Path = "PQR/" + id;
                    oFileSistem.PathLocal = "";
                    oFileSistem.CarpetaRaiz = "Imagenes";
                    oFileSistem.NInterno = "NINTERNO";
                    oFileSistem.Extension = "";
                    oFileSistem.FechaModificacion = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.ff");
                    oFileSistem.Nombre = "";
                    oFileSistem.Tag = "";
                    oFileSistem.TipoProducto = "";
                    oFileSistem.IdProducto = id;
                    oFileSistem.Origen = "WEB";
                    oFileSistem.TipoEjecucion = "1";
                    oFileSistem.KAsociada = "";
                    break;
                case "SOLICITUD":
                    break;
            }

            return oFileSistem;
        }

        public JObject addImgToFileSystem(string SKP1, string SKP2, string TIPO, string Extension, string NInterno,
            string NDoc, string TDoc, string TipoProd, string Origen, string TipoEjecucion, string KASOCIADA, 
            string filesize, string Cons)
        {
            Trace.GetInstance.escribir(0, "addImgToFileSystem: RN", "Entra");
            JObject jResult = new JObject();
            string msgErr = "";
            long contErr = 0;
            GSQL oSQL = new GSQL(this.gsConexion);
            SqlCommand oComando = oSQL.crearComando(ref contErr, ref msgErr);
            XmlDocument xRTA = new XmlDocument();
            try
            {
                SqlParameter parameter = new SqlParameter();
                oComando.Parameters.Clear();
                oComando.CommandType = CommandType.StoredProcedure;
                oComando.CommandText = "nbx_ADDFileSystem";

                parameter = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                parameter.Value = gsIdKatios;
                parameter = oComando.Parameters.Add("@SKP1", SqlDbType.VarChar);
                parameter.Value = SKP1;
                parameter = oComando.Parameters.Add("@SKP2", SqlDbType.VarChar);
                parameter.Value = SKP2;
                parameter = oComando.Parameters.Add("@TIPO", SqlDbType.VarChar);
                parameter.Value = TIPO;
                parameter = oComando.Parameters.Add("@Extension", SqlDbType.VarChar);
                parameter.Value = Extension;
                parameter = oComando.Parameters.Add("@NInterno", SqlDbType.VarChar);
                parameter.Value = NInterno;
                parameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar);
                parameter.Value = NDoc;
                parameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar);
                parameter.Value = TDoc;
                parameter = oComando.Parameters.Add("@TipoProd", SqlDbType.VarChar);
                parameter.Value = TipoProd;
                parameter = oComando.Parameters.Add("@Origen", SqlDbType.VarChar);
                parameter.Value = Origen;
                parameter = oComando.Parameters.Add("@TipoEjecucion", SqlDbType.VarChar);
                parameter.Value = TipoEjecucion;
                parameter = oComando.Parameters.Add("@KASOCIADA", SqlDbType.VarChar);
                parameter.Value = KASOCIADA;
                parameter = oComando.Parameters.Add("@filesize", SqlDbType.VarChar);
                parameter.Value = filesize;
                // @Cons is typed Int but receives the string argument. SqlClient converts it when
                // the command runs, and non-numeric text fails the call.
                parameter = oComando.Parameters.Add("@Cons", SqlDbType.Int);
                parameter.Value = Cons;
                parameter = oComando.Parameters.Add("@respuesta", SqlDbType.Xml);
                // The procedure's answer comes back only through this output parameter. It is read
                // after execution.
                oComando.Parameters["@respuesta"].Direction = ParameterDirection.Output;

                oSQL.sql_EjecutaSPQuery(oComando, ref contErr, ref msgErr);
                if (contErr != 0) throw new Exception(msgErr);

                xRTA.LoadXml(oComando.Parameters["@respuesta"].Value.ToString());
                jResult = JObject.Parse(JsonConvert.SerializeXmlNode(xRTA));
                jResult = (JObject)jResult["RESPUESTA"]["IMG"];
                Trace.GetInstance.escribir(0, "addImgToFileSystem: RN", "Sale");
            }
            catch (Exception ex)
            {
                Trace.GetInstance.escribir(0, "addImgToFileSystem: RN", "Catch: " + ex.Message);
                jResult.Add("Error", "Error no controlado. " + ex.Message);
            }

            // The connection is closed on both the success and the error path.
            oSQL.closeConnection();
            return jResult;
        }

        /// <summary>
        /// Returns pathBase/complement/name_file, creating the folder first; CreateDirectory does
        /// nothing when the folder exists. Both the folder and the final file path are checked
        /// against pathBase. When pathBase is not set, a fixed error message is returned instead of
        /// a path.
        /// </summary>
        public string GetPathSaveFilePathBase(string complement, string name_file)
        {
            string finalPath;
            if (ConfigurationManager.AppSettings["pathBase"] != null)
            {
                string sBasePath = ConfigurationManager.AppSettings["pathBase"] + "/";
                finalPath = ComprobarRutaEnCarpeta(sBasePath, sBasePath + complement);
                Directory.CreateDirectory(finalPath);
                finalPath = ComprobarRutaEnCarpeta(sBasePath, finalPath + "/" + name_file);
            }
            else
            {
                finalPath = "Error: SYNC no configurado";
            }
            return finalPath;
        }

        /// <summary>
        /// Throws UnauthorizedAccessException unless sRuta resolves to sBase itself or to something
        /// beneath it. Otherwise it returns sRuta unchanged, not the normalised form.
        /// </summary>
        internal static string ComprobarRutaEnCarpeta(string sBase, string sRuta)
        {
            // GetFullPath resolves ".." and relative parts, relative ones against the process's
            // current folder. Trimming trailing separators lets "D:\B\" and "D:\B" compare equal.
            string sBaseCompleta = Path.GetFullPath(sBase).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            string sRutaCompleta = Path.GetFullPath(sRuta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            // The separator appended to the base is required. With base "D:\B", "D:\B\f" passes,
            // while "D:\BB\f" and "D:\B\..\C\f" (which resolves to "D:\C\f") both throw. The
            // comparison ignores case.
            if (!string.Equals(sRutaCompleta, sBaseCompleta, StringComparison.OrdinalIgnoreCase)
                && !sRutaCompleta.StartsWith(sBaseCompleta + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
            {
                throw new UnauthorizedAccessException("La ruta no pertenece a la carpeta base: " + sRuta);
            }
            return sRuta;
        }
    }
}
