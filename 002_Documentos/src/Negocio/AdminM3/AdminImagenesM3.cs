/*
 * Moves product images from a source folder into a folder tree built from database product data,
 * then registers each moved image through a stored procedure. procesarImagenes scans the top level
 * of sPath for jpg, jpeg, png and webp files. For each file, procesarImagen derives a key from its
 * name, fetches the product TIPO, the SKP1 to SKP5 values and a level count through
 * getGeneralPlantilla, and builds a destination path from TIPO plus as many SKP values as NIVELES
 * gives. isFTP decides whether the file is uploaded to an FTP server (the source is kept) or
 * copied to a local folder and deleted from the source. actualizarDB then records it. Images whose
 * key matches no row stay where they are, and registration failures are only traced.
 */
using BitMiracle.LibTiff.Classic;
using System;
using Trace;
using System.Data;
using System.IO.Compression;
using System.Linq;
using System.IO;
using WE8Persistencia;
using System.Xml;
using System.Xml.Serialization;
using System.Net;
using System.Data.SqlClient;
using System.Web;
using Documentos.Models;

namespace Documentos.Negocio.AdminM3
{
    public class AdminImagenesM3
    {
        private conectBD goConectBD;
        private readonly string gsConexion;
        private readonly string gsIdkatios;
        private string sPath;
        /// <summary>
        /// cCaracter separates the parts of an image file name; sacarSKUParte splits on it.
        /// </summary>
        private char cCaracter;
        /// <summary>
        /// sPathDestino is the root of the destination tree: a local folder, or an FTP URL when
        /// isFTP is true, which crearDirectorioFTP strips from built paths.
        /// </summary>
        private string sPathDestino;
        /// <summary>
        /// fileSystem is overwritten on each actualizarDB call, so it only holds the last image
        /// registered.
        /// </summary>
        private FileSystem fileSystem;
        private string usuarioFTP;
        private string claveFTP;
        private bool isFTP;

        /// <summary>
        /// Resolves the company connection string once from the IdKatios value through conectBD;
        /// every other setting stays fixed for the object's lifetime.
        /// </summary>
        public AdminImagenesM3(string isIdkatios ,string sPath, char cCaracter,string sPathDestino, string usuarioFTP, string claveFTP , bool isFTP)
        {
            gsIdkatios = isIdkatios;
            goConectBD = new conectBD(isIdkatios);
            gsConexion = goConectBD.getEmpresaBDat();
            this.sPath = sPath;
            this.cCaracter = cCaracter;
            this.sPathDestino = sPathDestino;
            this.usuarioFTP = usuarioFTP;
            this.claveFTP = claveFTP;
            this.isFTP = isFTP;
        }

        public void procesarImagenes()
        {
            we7Trace.GetInstance.escribir(1, "procesarImagenes", "Entro");
            string[] extensiones = { "*.jpg","*.jpeg","*.png", "*.webp"};
            for (int x = 0; x < extensiones.Length; x++)
            {
                we7Trace.GetInstance.escribir(1, "procesarImagenes", extensiones[x]);
                // Only the top level of sPath is searched; images in subfolders are ignored.
                string[] imagenes = Directory.GetFiles(sPath, extensiones[x], SearchOption.TopDirectoryOnly);
                foreach (var imagen in imagenes)
                {
                    we7Trace.GetInstance.escribir(1, "procesarImagenes", imagen);
                    // For example, C:\in\ABC_12_3.jpg gives ABC_12_3, and the full path is kept
                    // for the local copy.
                    string nombreImagen = Path.GetFileNameWithoutExtension(imagen);
                    procesarImagen(nombreImagen, imagen);
                }
            }
        }

        private void procesarImagen(string nombreImagen, string nombreConExtesion)
        {
            XmlDocument documentoX;
            int nivelesT;
            string pathDestino, pathDestinoBD; 
            string extension = Path.GetExtension(nombreConExtesion);

            // With '_' as cCaracter, ABC_12_3 becomes the lookup key ABC12, which
            // getGeneralPlantilla matches as a SKU prefix.
            string skpPrincipal = sacarSKUParte(nombreImagen);
            documentoX = getGeneralPlantilla(skpPrincipal);
            // An empty TIPO list means the query returned no row for this key.
            XmlNodeList tipo = documentoX.GetElementsByTagName("TIPO");
            string imagenesErradas = "";

            we7Trace.GetInstance.escribir(1, "procesarImagen", "Entro completo:" + skpPrincipal + " extension:" + extension +" nombreimagen:"+nombreImagen);
            we7Trace.GetInstance.escribir(2, "procesarImagen", "niveles:" + documentoX.InnerText);

            // si no existe no puede subir la imagen a M3 nunca se habia hecho mantenimiento de esa referencia 
            if (tipo.Count > 0)
            { 
                 // This is reached only when a row came back; otherwise the image stays in sPath
                 // untouched. NIVELES is the number of template rows flagged CLAImagenes = 1 for
                 // this TIPO.
                 nivelesT = int.Parse(documentoX.GetElementsByTagName("NIVELES")[0].InnerText);

                 pathDestino = this.sPathDestino + "/" + documentoX.GetElementsByTagName("TIPO")[0].InnerText + "/";
                 pathDestinoBD = documentoX.GetElementsByTagName("TIPO")[0].InnerText + "/";

                // y is always x + 1 and names the SKP element to read. For example, TIPO T1,
                // NIVELES 2, SKP1 A and SKP2 B give sPathDestino + "/T1/A/B" and T1/A/B for the
                // database, with no slash after the last level.
                for (int x = 0, y = 1; x < nivelesT; x++)
                {
                    var skp = "SKP" + y;
                    if (x == nivelesT - 1 )
                    {
                        pathDestino += documentoX.GetElementsByTagName(skp)[0].InnerText;
                        pathDestinoBD += documentoX.GetElementsByTagName(skp)[0].InnerText;
                    }
                    else
                    {
                        pathDestino += documentoX.GetElementsByTagName(skp)[0].InnerText + "/";
                        pathDestinoBD += documentoX.GetElementsByTagName(skp)[0].InnerText + "/";
                    }
                    y++;
                }
                
                // The FTP branch rebuilds the source from sPath, file name and extension, while
                // the local branch uses the enumerated full path.
                if (isFTP)
                {
                    crearDirectorioFTP(pathDestino);
                    copiarImagenFTP((this.sPath + "\\" + nombreImagen + extension), (pathDestino + "/" + nombreImagen + extension));
                }
                else
                {
                    crearDirectorio(pathDestino);
                    copiarImagen(nombreConExtesion, (pathDestino + "/" + nombreImagen + extension));
                }

                // The trailing slash added here is removed again inside actualizarDB, so the
                // stored procedure receives SKP1 alone.
                var skp1 = documentoX.GetElementsByTagName("SKP1")[0].InnerText + "/";
                
                // The file has already been moved or uploaded when registration runs, so a
                // database failure leaves it at its destination. A non-zero error number and an
                // exception are handled alike: both add the name to imagenesErradas, which holds
                // at most this one image.
                try { 
                    var respuesta = actualizarDB(skp1, nombreImagen, pathDestinoBD, extension);
                    if (respuesta != 0)
                    {
                        imagenesErradas += nombreImagen + "-";
                    }
                }catch(Exception e)
                {
                    imagenesErradas += nombreImagen + "-";
                }

                if (imagenesErradas != "")
                {
                    we7Trace.GetInstance.escribir(2, "procesarImagen", imagenesErradas);
                }

            }
        
        }
        
        // extraer el skp (SKp1 - SKP2) sin la imagen
        private String sacarSKUParte(String nombreImagen)
        {
            // Splits on backslash and keeps the last segment, so a full path also yields just the
            // file name, then splits that segment on cCaracter.
            String valISKP = "";

            //si las imagenes vienen en camino extrae el sku 
            string[] textoSinDocs = nombreImagen.Split('\\');
            // extraer la imagen 
            String imagen = textoSinDocs[textoSinDocs.Length -1];

            //separa el skp1 - skp2 de la imagen 
            var textoSeparado = imagen.Split(cCaracter);
            //guarda en valor ISKP
            if (textoSeparado.Length > 2)
            {
                // With three or more parts the first two are joined with no separator, so ABC_12_3
                // gives ABC12; with one or two parts only the first is kept, so ABC_12 gives ABC.
                for (int x = 0; x < 2; x++)
                {
                    valISKP += textoSeparado[x];
                }
            }
            else
            {
                valISKP += textoSeparado[0];
            }

                return valISKP;

        }
        
        // mueve la imagen de la carpeta inicial hasta la carpeta destino 
        private void copiarImagen(string pathInicio , string pathFinal)
        {
            // Copying with overwrite and then deleting turns this into a move that replaces any
            // file of the same name; if Copy throws, the source is left in place.
            System.IO.File.Copy(pathInicio, pathFinal, true);

            //despues de copiarla borra de la carpeta inicio
            System.IO.File.Delete(pathInicio);
        }

        private void copiarImagenFTP(string pathInicio , string pathFinal)
        {
             // pathFinal is a full FTP URL here; backslashes become slashes so the URI is valid.
             pathFinal = pathFinal.Replace("\\", "/");

            //subir imagen al servidor ftp
            FtpWebRequest reqFTP = (FtpWebRequest)FtpWebRequest.Create(pathFinal);
            reqFTP.Method = WebRequestMethods.Ftp.UploadFile;
            reqFTP.Credentials = new NetworkCredential(this.usuarioFTP, this.claveFTP);
            reqFTP.UsePassive = true;
            reqFTP.UseBinary = true;
            // KeepAlive false closes the control connection after this upload, whereas
            // crearDirectorioFTP keeps its connections open.
            reqFTP.KeepAlive = false;
            reqFTP.Proxy = null;

            // The whole file is read into one buffer with a single Read before the upload; unlike
            // the local branch, the source file is not deleted afterwards.
            var fs = System.IO.File.OpenRead(pathInicio);
            var buffer = new byte[fs.Length];
            fs.Read(buffer, 0, buffer.Length);
            using (var requestStream = reqFTP.GetRequestStream())
            {
                requestStream.Write(buffer, 0, buffer.Length);
                requestStream.Close();
            }

            fs.Close();

        }

        // valida si eciste un directorio y lo crea
        private void crearDirectorio(string path)
        {
            // CreateDirectory also creates any missing parents, so the whole level chain appears
            // in one call.
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }
        }

        private void crearDirectorioFTP(string path)
        {
            // el nombre completo del archivo es path, los directorios estan separados entonces por /
            var pathLimpio = path.Replace(sPathDestino, "");
            string[] directorios = pathLimpio.Split('/');
            var validaPath = "";
            for (int indice = 0; indice < directorios.Length; indice++)
            {
                // Each MakeDirectory request creates one level, parent before child. Any error,
                // such as the directory already existing, is swallowed and the loop moves on to
                // the next level.
                try
                {
                    // solicita la creacion del directorio, si no existe da error y la siguiente vez lo quiere crear de nuevo y de nuevo sale error 
                    var request = (FtpWebRequest)WebRequest.Create(sPathDestino + validaPath + directorios[indice] + "/");
                    validaPath = validaPath + directorios[indice] + "/";
                    request.Credentials = new NetworkCredential(this.usuarioFTP, this.claveFTP);
                    request.UsePassive = true;
                    request.UseBinary = true;
                    request.KeepAlive = true;
                    request.Method = WebRequestMethods.Ftp.MakeDirectory;
                    var response = (FtpWebResponse)request.GetResponse();
                }
                catch (Exception exp)
                {
                }
            }
        }

        /// <summary>
        /// Builds a FileSystem record for the image, calls SP_AdminImagenesM3 with the tenant,
        /// extension, name, path and SKP1, and returns the error number the SQL layer reports; the
        /// caller treats anything other than 0 as a failure.
        /// </summary>
        private long actualizarDB(string skp1 , string nombreImagen,string path,string extension)
        {
            GSQL sql = new GSQL(gsConexion);
            string mensajeErrorSql = "";
            long siNumeroErrorSql = 0;
            SqlCommand comando = sql.crearComando(ref siNumeroErrorSql, ref mensajeErrorSql);
            SqlParameter parametro = new SqlParameter();

            // For example, A/ becomes A.
            skp1 = skp1.Replace("/", "");

            // Most of these fields are not sent to the stored procedure; only Extension and Path
            // are read back from this object.
            fileSystem = new FileSystem() ;
            fileSystem.NDoc = null;
            fileSystem.Tipo = "CUNA_PRD";
            fileSystem.Memo = nombreImagen;
            fileSystem.Fecha = DateTime.Now;
            fileSystem.FechaSubida = DateTime.Now;
            fileSystem.Path = path;
            fileSystem.NInterno = nombreImagen;
            fileSystem.Extension = extension;
            fileSystem.IdProducto = skp1;
            fileSystem.Extension = extension;
            fileSystem.TDoc = "";
            fileSystem.FechaMod = DateTime.Now;
            fileSystem.Nombre = nombreImagen + extension;
            fileSystem.Tag = nombreImagen;
            fileSystem.TipoProd = null;
            fileSystem.IdProducto = skp1;
            fileSystem.Origen = null; 
            fileSystem.TipoEjecucion = "1";
            fileSystem.KASOCIADA = "";
            fileSystem.Estado = "ACT";
            fileSystem.fileSize = 0;
            fileSystem.EstadoFisico = null;
            fileSystem.Cons = 0;
            fileSystem.UbicFisica = null;

            // The command comes from crearComando; clearing its parameters ensures only the five
            // below are sent.
            comando.Parameters.Clear();
            comando.CommandType = System.Data.CommandType.StoredProcedure;
            comando.CommandText = "SP_AdminImagenesM3";

            parametro = comando.Parameters.Add("@IDKATIOS", SqlDbType.Char);
            parametro.Value = this.gsIdkatios;

            parametro = comando.Parameters.Add("@EXTENSION", SqlDbType.Char);
            parametro.Value = this.fileSystem.Extension;

            parametro = comando.Parameters.Add("@NOMBRE", SqlDbType.Char);
            parametro.Value = nombreImagen;

            parametro = comando.Parameters.Add("@PATH", SqlDbType.Char);
            parametro.Value = this.fileSystem.Path;

            parametro = comando.Parameters.Add("@SKP1", SqlDbType.Char);
            parametro.Value = skp1;

            
            // Errors come back through the ref number and message, which is why siNumeroErrorSql
            // is the return value.
            sql.sql_EjecutaSPQuery(comando, ref siNumeroErrorSql, ref mensajeErrorSql);

            sql.closeConnection();

            return siNumeroErrorSql;

        }
        
        // no borrar se pueden consumir 
        private int getNumeroNiveles(XmlDocument documentoX)
        {
            // Counts consecutive non-empty SKP elements from SKP1. For example, SKP1 A, SKP2 B and
            // SKP3 empty move valor to 3 before the loop stops, and the final decrement returns 2.
            int valor = 1;
            int indice = 1;
            var skp = "SKP" + indice;
            while (documentoX.GetElementsByTagName(skp)[0].InnerText != "")
            {
                indice++;
                skp = "SKP" + indice;
                valor++;
            }
            valor--;
            return valor;
        }
        
        private XmlDocument getGeneralPlantilla(string SKU)
        {
            String mensajeErrorSql = "";
            long lNumeroErrorSql = 0;

            GSQL loGSQL = new GSQL(gsConexion);
            XmlDocument documetoXML;
            // Doubling single quotes keeps each value inside its SQL string literal; the SKU is
            // used as a LIKE prefix, so % or _ in it still act as wildcards.
            string skuSeguro = (SKU ?? "").Replace("'", "''");
            string idKatiosSeguro = (gsIdkatios ?? "").Replace("'", "''");
            // traia el skp1, skp2,skp3,tipo y cantidad de niveles
            // consulta lo que tiene claimagenes
            string comando = "select top 1 GEN.TIPO,GEN.SKP1,GEN.SKP2,GEN.SKP3,GEN.SKP4,GEN.SKP5,COUNT(PLA.IDKATIOS) AS NIVELES from M3PRDGENERAL GEN WITH(NOLOCK)"+
                             " INNER JOIN M3SKPlantilla PLA WITH(NOLOCK) ON GEN.IDKATIOS = PLA.IdKatios AND GEN.TIPO = PLA.SKUID "+
                             "AND PLA.CLAImagenes = 1 where GEN.SKU LIKE '" + skuSeguro + "%' " + "AND GEN.IDKATIOS = '"+idKatiosSeguro+"' GROUP BY GEN.TIPO,GEN.SKP1,GEN.SKP2,GEN.SKP3,GEN.SKP4,GEN.SKP5"+
                             " FOR XML PATH ('M3PRDGENERAL'), ROOT ('RESPUESTA')";
            // The query joins product rows to the image-enabled template rows of the same type and
            // counts those template rows as NIVELES. FOR XML PATH wraps the row in M3PRDGENERAL
            // under a RESPUESTA root. TOP 1 has no ORDER BY, so when several product rows match,
            // nothing fixes which one is returned.
            documetoXML = loGSQL.sql_SeleccionRegistrosXMLV2(comando, ref lNumeroErrorSql, ref mensajeErrorSql);
            // The connection is closed before the document is handed back, since the caller only
            // reads the XML.
            loGSQL.closeConnection();
            return documetoXML;
        }



        


    }

   
}
