/*
 * Stamps a CFDI XML through the WSCFDI33 SOAP client, using the user, password and unique
 * reference given to the constructor. The endpoint depends on whether the tenant id is in the
 * comma-separated TimbradoProduccionIdLorrinix setting. TimbrarCFD returns a RESPUESTA status. On
 * success it stores the stamped XML from the service for XDocElectronico; on failure that field
 * keeps its previous value.
 */
using System;
using System.Xml;
using System.Configuration;
using M3.WSCFDI33;

namespace M3.Negocio.FE.TercerosCertif
{
    public class FoliosDigitales : TerceroCertificadorFE
    {
        string gsIdkatios;
        string usuarioTimbrado;
        string claveTimbrado;
        string refUnicaTimbrado;
        XmlDocument xDocElectronico;
        /// <summary>
        /// The client and reply are fields overwritten on every TimbrarCFD call, so concurrent
        /// calls on one instance share them.
        /// </summary>
        WSCFDI33.WSCFDI33Client oClientTimbrado;
        WSCFDI33.RespuestaTFD33 oRespuestaTimbrado;

        public XmlDocument XDocElectronico()
        {
            return xDocElectronico;
        }

        /// <summary>
        /// The TimbradoProduccionIdLorrinix setting must exist, or building the instance throws.
        /// </summary>
        readonly string[] sEmpresasTimbradoProduccion = ConfigurationManager.AppSettings["TimbradoProduccionIdLorrinix"].ToString().Split(',');

        public FoliosDigitales(string idkatios, string usuario, string clave, string refUnica)
        {
            gsIdkatios = idkatios;
            usuarioTimbrado = usuario;
            claveTimbrado = clave;
            refUnicaTimbrado = refUnica;
        }


        public string getEndPoint()
        {
            string sEndPoint = "soapHttpEndpoint1";

            // The comparison is trimmed and case-insensitive. For example, setting "abc, XYZ" with
            // id "xyz" selects soapHttpEndpoint3Https, while an unlisted id keeps
            // soapHttpEndpoint1.
            foreach (string idLorrinixProduccion in sEmpresasTimbradoProduccion)
            {
                if (idLorrinixProduccion.Trim().ToUpper().Equals(gsIdkatios.Trim().ToUpper()))
                {
                    sEndPoint = "soapHttpEndpoint3Https";
                    break;
                }
            }

            return sEndPoint;
        }

        public XmlDocument TimbrarCFD(XmlDocument docElectronicoIn)
        {
            XmlDocument xDoc = new XmlDocument();

            oClientTimbrado = new WSCFDI33Client(getEndPoint());
            oRespuestaTimbrado = new WSCFDI33.RespuestaTFD33();


            // The whole input is sent serialized with OuterXml. Exceptions from the service call
            // are not caught here.
            oRespuestaTimbrado = oClientTimbrado.TimbrarCFDI(usuarioTimbrado,
                                                                claveTimbrado,
                                                                docElectronicoIn.OuterXml,
                                                                refUnicaTimbrado);

            if (oRespuestaTimbrado.OperacionExitosa)
            {
                xDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                xDocElectronico = new XmlDocument();
                xDocElectronico.LoadXml(oRespuestaTimbrado.XMLResultado);
            }
            else
            {
                // The service's code and messages are XML-escaped before going into DESCRIPCION,
                // so characters such as < or & in them do not break LoadXml.
                xDoc.LoadXml("<RESPUESTA><ERROR>20004</ERROR><DESCRIPCION>" + System.Security.SecurityElement.Escape("ERROR generando FE, oClientTimbrado.TimbrarCFDI falló | | .CodigoRespuesta: " +
                    oRespuestaTimbrado.CodigoRespuesta + " | .MensajeError: " +
                    oRespuestaTimbrado.MensajeError + " | .MensajeErrorDetallado: " +
                    oRespuestaTimbrado.MensajeErrorDetallado) +
                "</DESCRIPCION></RESPUESTA>");

            }


            return xDoc;


        }
    }
}
