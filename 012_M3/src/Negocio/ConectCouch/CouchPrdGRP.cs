/*
 * Writes product groups for an idkatios value into one CouchDB document in the maestro database.
 * Unlike the other entities, the product data here is read from a fixed local file of XML text.
 * PutProductos reads the document first, creates it after a 404, and overwrites it with the
 * fetched _id and _rev when it exists. The create sends the typed Listm3Prdgrp list, while the
 * update sends EstructuraProductoCouch, which wraps the file's raw XML text in one string
 * property. PutDocument is a separate HttpWebRequest-based PUT that uses the Username and Password
 * from RNM3Couch.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Xml;
using WE8Generales;
using M3.Models.Maestro;

namespace M3.Negocio.ConectCouch
{
    public class CouchPrdGRP
    {
        /// <summary>
        /// Supplies the HTTP client (Client) for the HttpClient calls, plus the Username and
        /// Password that PutDocument uses.
        /// </summary>
        private RNM3Couch goRNM3Couch;
        private string gsIdkatios;
        private string gsIDCouch;
        private string sNameCouchDB;

        public CouchPrdGRP(string isIdkatios)
        {
            this.sNameCouchDB = "maestro";
            this.gsIdkatios = isIdkatios;
            this.goRNM3Couch = new RNM3Couch(System.Configuration.ConfigurationManager.AppSettings["couchDB"]);
            // The ID is the idkatios value plus ?PRD. Requests send the ? as %3F, giving
            // /maestro/42%3FPRD for idkatios 42.
            this.gsIDCouch = this.gsIdkatios + "?PRD";
        }

        #region Productos
        public JObject PutProductos()
        {
            JObject respuesta = GetProducto();

            // GetProducto adds NoError only to its own status objects. Without that key, the
            // response is the stored document.
            if (respuesta["NoError"] != null)
            {
                if (respuesta["NoError"].ToString() == "0")
                {
                    return AgregarNuevoProducto();
                }
                else
                {
                    return respuesta;
                }

            }
            else
            {
                // The update must carry the stored _rev for CouchDB to accept it.
                return ActualizarProducto(respuesta["_id"].ToString(), respuesta["_rev"].ToString());
            }


        }

        private JObject GetProducto()
        {
            try
            {
                
                string responseBody;
                JObject lcoListPersonas;
                var response = goRNM3Couch.Client.GetAsync("/" + sNameCouchDB + "/" + gsIDCouch.Replace("?", "%3F")).Result;
                if (response.IsSuccessStatusCode)
                {
                    responseBody = response.Content.ReadAsStringAsync().Result;
                    lcoListPersonas = JObject.Parse(responseBody);
                    return lcoListPersonas;
                }
                else
                {
                    // A 404 becomes code 0, which leads to a create. Other failed statuses become
                    // 1001 with the status name.
                    if (response.StatusCode == System.Net.HttpStatusCode.NotFound)
                    {
                        //No se encontro nada y debo agregar un nuevo registro
                        return JObject.Parse("{NoError:'0', Descripcion:''}");
                    }
                    else
                    {
                        return JObject.Parse("{NoError:'1001', Descripcion:'" + response.StatusCode.ToString() + "'}");
                    }



                }
            }
            catch (Exception ex)
            {
                // The inner exception's message, or the exception's own message when there is no
                // inner one, becomes the Descripcion of code 9999. Set as a property value, it is
                // kept as plain text and not parsed as JSON.
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }

        }

        public Listm3Prdgrp GetListM3Productos()
        {
            // The product list always comes from the file reader below.
            return GetListM3ProductosFROMFile(); 
        }

        public string GetListM3ProductosXML()
        {
            System.Xml.XmlDocument document = new System.Xml.XmlDocument();
            System.IO.StreamReader streamReader = new
                                      System.IO.StreamReader("G:\\BKP\\Test.csv");
            string MiXML = "";
            string text;
            // Each pass replaces MiXML, so the result is the file's last line, or the initial
            // value when the file has no lines.
            while ((text = streamReader.ReadLine()) != null)
            {
                MiXML = text;
            }

            return MiXML;
        }

        public Listm3Prdgrp GetListM3ProductosFROMFile()
        {
            Listm3Prdgrp ListProductos = new Listm3Prdgrp();
            try
            {
                System.Xml.XmlDocument document = new System.Xml.XmlDocument();
                ListProductos.M3GRP = new List<M3PrdGrp>();
                System.IO.StreamReader streamReader = new
                                          System.IO.StreamReader("G:\\BKP\\Test.csv");
                string text;
                // LoadXml replaces the document's content on every line, so only the last line's
                // XML remains. Every line must still parse as XML, or the exception makes the
                // method return null.
                while ((text = streamReader.ReadLine()) != null)
                {
                    document.LoadXml(text);
                }
                // Each /RESPUESTA/M3GRP node is deserialized from its outer XML into an M3PrdGrp.
                // An empty file leaves the document without a root, so the loop adds nothing and
                // an empty list is returned.
                foreach (XmlNode node in document.SelectNodes("/RESPUESTA/M3GRP"))
                {

                    M3PrdGrp grp = new M3PrdGrp();
                    grp = grp.serializarFromString(node.OuterXml);
                    ListProductos.M3GRP.Add(grp);

                }
                return ListProductos;
            }
            catch (Exception)
            {

                // Any exception, such as a missing file or a line that is not XML, returns null
                // instead of a list.
                return null;
            }
           
        }

        private JObject AgregarNuevoProducto()
        {
            try
            {
                // PutAsJsonAsync serializes the typed list, so a created document has the JSON
                // shape of Listm3Prdgrp. When the file read failed, the list is null.
                Listm3Prdgrp lcoListPersonas = GetListM3Productos();
                var response = goRNM3Couch.Client.PutAsJsonAsync("/" + sNameCouchDB + "/" + gsIDCouch.Replace("?", "%3F"), lcoListPersonas).Result;
                if (response.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + response.StatusCode.ToString() + "'}");


                }
            }
            catch (Exception ex)
            {
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }
        }

        public JObject ActualizarProducto(string id, string rev)
        {
            try
            {
                // The update body holds the last file line as raw XML text in M3ListProductos. An
                // updated document therefore has a different shape from a created one.
                string lcoListPersonas  = GetListM3ProductosXML();

                EstructuraProductoCouch otmp = new EstructuraProductoCouch { _id = id, _rev = rev ,M3ListProductos = lcoListPersonas };

                var response = goRNM3Couch.Client.PutAsJsonAsync("/" + sNameCouchDB + "/" + gsIDCouch.Replace("?", "%3F"), otmp).Result;

                if (response.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + response.StatusCode.ToString() + "'}");


                }
            }
            catch (Exception ex)
            {
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }
        }

        private void PutDocument(string postUrl, string document)
        {
            // The bytes serve only to compute ContentLength. The body itself is written through
            // the StreamWriter below.
            var bytes = new ASCIIEncoding().GetBytes(document);
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(postUrl);
            // CouchDB authentication here uses the RNM3Couch credentials, not the HttpClient used
            // by the other methods.
            httpWebRequest.Credentials = new NetworkCredential(goRNM3Couch.Username, goRNM3Couch.Password);
            httpWebRequest.Method = "PUT";
            httpWebRequest.ContentType = "text/json";
            httpWebRequest.ContentLength = bytes.Length;

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                try
                {
                    streamWriter.Write(document);
                    streamWriter.Flush();
                    streamWriter.Close();

                    // The response body is read and discarded. Any exception from the write or the
                    // response is caught and ignored, so the method gives no sign of the outcome.
                    var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                    using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                    {
                        var result = streamReader.ReadToEnd();
                        streamReader.Close();
                    }
                }catch (Exception)
                {

                }
            }
        } 



        #endregion



    }


    /// <summary>
    /// Update body for the product document. The property names _id and _rev serialize under
    /// CouchDB's own field names, so the revision reaches the server.
    /// </summary>
    public class EstructuraProductoCouch
    {
        public string M3ListProductos { get;set;}

        public string _id { get; set;}

        public string _rev { get; set;}

        public EstructuraProductoCouch()
        {

        }
    }
}
