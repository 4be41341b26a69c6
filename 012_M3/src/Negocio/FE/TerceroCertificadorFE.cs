/*
 * Declares an interface with one method that turns an input XML document into a returned one, and
 * another method that returns an XML document without taking input.
 */
namespace M3.Negocio.FE
{
    using System.Xml;
    using System.Security.Cryptography.X509Certificates;
    using System.Security.Cryptography;

    interface TerceroCertificadorFE
    {
        XmlDocument TimbrarCFD(XmlDocument docElectronicoIn);
        XmlDocument XDocElectronico();
    }
}
