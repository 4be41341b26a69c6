/*
 * Describes one loan disbursement and carries it out. The serialized fields, read from a row
 * element, supply the loan, source account, user, date and payment instruction.
 * desembolsarPrestamo turns them into a call to FRNKatios.prestamos_Desembolso. Before that call,
 * armarXMLGiro writes the giro XML into sXmlGiro from the payment instruction and the account,
 * escaping every attribute value, and getTipoComprobante picks the voucher type from CompraCC.
 * sXmlGiro is state shared between those methods and is rebuilt on each disbursement.
 */
using PrisaDex;
using RenveRex;
using System;
using System.Runtime.Serialization;
using System.Security;
using System.Xml;
using System.Xml.Serialization;

namespace Prestamos.Models
{
    [Serializable]
    [DataContract]
    [XmlRoot("row")]
    public class Desembolso
    {
        #region Atributos
        private string gsIdKatios;
        private string gsIdPrestamo;
        private string gsIdCuentaOrigen;
        private string gsUsuarioActivo;
        private string gsFecha;
        private string gsVentaAutomatica;
        private string gsCtivo;
        private string gsFondeador;
        private InstruccionGiroDetalleBD oInstruccionGiro;
        private PrstmsCC oCompraCC;
        /// <summary>
        /// Not exposed by any property, so data contract and XML serialization never carry it; it
        /// is only meaningful after armarXMLGiro has run.
        /// </summary>
        private string sXmlGiro;

        #endregion
        #region Propiedades

        [DataMember]
        [XmlAttribute("Fondeador")]
        public string Fondeador
        {
            get
            {
                return gsFondeador;
            }
            set
            {
                gsFondeador = value;
            }
        }

        [DataMember]
        [XmlAttribute("VentaAutomatica")]
        public string VentaAutomatica
        {
            get
            {
                return gsVentaAutomatica;
            }
            set
            {
                gsVentaAutomatica = value;
            }
        }

        [DataMember]
        [XmlAttribute("IdKatios")]
        public string IdKatios
        {
            get
            {
                return gsIdKatios;
            }
            set
            {
                gsIdKatios = value;
            }
        }

        [DataMember]
        [XmlAttribute("CtivoCredito")]
        public string CtivoCredito
        {
            get
            {
                return gsCtivo;
            }
            set
            {
                gsCtivo = value;
            }
        }

        [DataMember]
        [XmlAttribute("IdPrestamo")]
        public string IdPrestamo
        {
            get
            {
                return gsIdPrestamo;
            }
            set
            {
                gsIdPrestamo = value;
            }
        }

        [DataMember]
        [XmlAttribute("IdCuentaOrigen")]
        public string IdCuentaOrigen
        {
            get
            {
                return gsIdCuentaOrigen;
            }
            set
            {
                gsIdCuentaOrigen = value;
            }
        }

        [DataMember]
        [XmlAttribute("UsuarioActivo")]
        public string UsuarioActivo
        {
            get
            {
                return gsUsuarioActivo;
            }
            set
            {
                gsUsuarioActivo = value;
            }
        }

        /// <summary>
        /// Kept as text and parsed with DateTime.Parse under the current culture when disbursing,
        /// so the string must be in a format that culture accepts.
        /// </summary>
        [DataMember]
        [XmlAttribute("FechaDesembolso")]
        public string FechaDesembolso
        {
            get
            {
                return gsFecha;
            }
            set
            {
                gsFecha = value;
            }
        }
        /// <summary>
        /// Must be non-null before desembolsarPrestamo, which, directly and through armarXMLGiro,
        /// reads its value, memo, channel, bank and account data.
        /// </summary>
        [DataMember]
        [XmlElement("IntruccionGiro")]
        public InstruccionGiroDetalleBD IntruccionGiro
        {
            get
            {
                return oInstruccionGiro;
            }
            set
            {
                oInstruccionGiro = value;
            }
        }

        /// <summary>
        /// Optional: a null CompraCC makes the voucher type PRESTAMO, while a non-null value picks
        /// a type from its Tipo code.
        /// </summary>
        [DataMember]
        [XmlElement("CompraCC")]
        public PrstmsCC CompraCC
        {
            get
            {
                return oCompraCC;
            }
            set
            {
                oCompraCC = value;
            }
        }

        /// <summary>
        /// Builds the giro XML first, then passes the user, loan, amount and date to the
        /// disbursement call and returns that call's XmlDocument as is; the new XmlDocument
        /// assigned at the start is replaced by that result.
        /// </summary>
        public XmlDocument desembolsarPrestamo()
        {
            XmlDocument docReturn = new XmlDocument();

            FRNKatios oDesembolso = new FRNKatios(gsIdKatios);
            // Must run before the call below because sXmlGiro is passed as sXMLGiro; skipping it
            // would send whatever the field held before.
            armarXMLGiro();
            // UsuarioActivo is split on '-' and its first two pieces become the first two
            // arguments, so "X-7" gives "X" and "7", and a value with no '-' throws
            // IndexOutOfRangeException. The disbursement date is used both as the movement date
            // and as the initial date of the schedule.
            docReturn = oDesembolso.prestamos_Desembolso(UsuarioActivo.Split('-')[0], UsuarioActivo.Split('-')[1],
            "",
            IdPrestamo,
            (double)oInstruccionGiro.Valor,
            DateTime.Parse(gsFecha),
            oInstruccionGiro.DescripcionInstruccion,
            sXMLGiro: sXmlGiro,
            bCreaDiario: true,
            // Installment n falls due n months after FechaInicial.
            dFechaInicial: DateTime.Parse(gsFecha) //Para garantizar que la primera cuota se cobra un mes despues de la fecha de desembolso.
            );
            return docReturn;
        }

        /// <summary>
        /// Concatenates one RESPUESTA element holding one self-closing CUENTA element. Every
        /// dynamic value goes through EscaparAtributo, so quotes, ampersands and angle brackets in
        /// names or memos cannot break the markup.
        /// </summary>
        private void armarXMLGiro()
        {
            sXmlGiro = "<RESPUESTA" + " IDCUENTA=\"" + EscaparAtributo(gsIdCuentaOrigen) + "\" TIPO_COMPROBANTE=\"" + EscaparAtributo(getTipoComprobante()) + "\">";
            sXmlGiro += "<CUENTA ";

            sXmlGiro += "DESC_CANAL=\"" + EscaparAtributo(oInstruccionGiro.DescripcionCanal) + "\" ";
            sXmlGiro += "CANAL=\"" + EscaparAtributo(oInstruccionGiro.Canal) + "\" ";
            sXmlGiro += "MEMO=\"" + EscaparAtributo(oInstruccionGiro.DescripcionInstruccion) + "\" ";
            sXmlGiro += "VALOR=\"" + EscaparAtributo(oInstruccionGiro.Valor) + "\" ";
            sXmlGiro += "BENEFICIARIO=\"" + EscaparAtributo(oInstruccionGiro.Nombre) + "\" ";
            sXmlGiro += "NCUENTA=\"" + EscaparAtributo(oInstruccionGiro.NumeroCuenta) + "\" ";
            sXmlGiro += "TIPOC=\"" + EscaparAtributo(oInstruccionGiro.TipoCuenta) + "\" ";
            sXmlGiro += "IDBANCO=\"" + EscaparAtributo(oInstruccionGiro.IdBanco) + "\" ";
            sXmlGiro += "CTIVO=\"" + EscaparAtributo(gsCtivo) + "\" ";
            sXmlGiro += "BANCO=\"" + EscaparAtributo(oInstruccionGiro.Banco) + "\" ";
            // The source account id is written twice, as IDCUENTA on RESPUESTA and as
            // IDCUENTADDESEMBOLSODESTINO on CUENTA.
            sXmlGiro += "IDCUENTADDESEMBOLSODESTINO=\"" + EscaparAtributo(gsIdCuentaOrigen) + "\" ";

            sXmlGiro += "NDOC=\"" + EscaparAtributo(oInstruccionGiro.TDoc) + "\" ";
            sXmlGiro += "TDOC=\"" + EscaparAtributo(oInstruccionGiro.TDoc) + "\" ";
            sXmlGiro += "TDOCAUTORIZADO=\"" + EscaparAtributo(oInstruccionGiro.TDoc) + "\" ";
            sXmlGiro += "NDOCAUTORIZADO=\"" + EscaparAtributo(oInstruccionGiro.TDoc) + "\" ";

            sXmlGiro += "NOMBRE_AUTORIZADO=\"" + EscaparAtributo(oInstruccionGiro.Nombre) + "\" ";
            sXmlGiro += "DESCRIPCIONCUENTA=\"" + EscaparAtributo(oInstruccionGiro.NombreCuenta) + "\" ";
            // VALORPENDIENTE, TOTALRETANQUEOS and DII are always written as 0.
            sXmlGiro += "VALORPENDIENTE=\"" + 0 + "\" ";
            sXmlGiro += "TOTALRETANQUEOS=\"" + 0 + "\" ";
            sXmlGiro += "DII=\"" + 0 + "\" ";
            sXmlGiro += "/></RESPUESTA>";
        }

        /// <summary>
        /// Turns null into an empty attribute and otherwise escapes the ToString form with
        /// SecurityElement.Escape, which replaces &lt;, &gt;, &amp;, " and ' with entities; for
        /// example, A&amp;B becomes A&amp;amp;B.
        /// </summary>
        private static string EscaparAtributo(object valor)
        {
            return valor == null ? "" : SecurityElement.Escape(valor.ToString());
        }

        /// <summary>
        /// Maps CompraCC to the voucher type: null gives PRESTAMO, Tipo CC gives COMPRA CARTERA,
        /// Tipo CP gives RETANQUEO, and any other Tipo, including null, gives an empty string,
        /// which armarXMLGiro writes as TIPO_COMPROBANTE="".
        /// </summary>
        private string getTipoComprobante()
        {
            if (oCompraCC != null)
            {
                if (oCompraCC.Tipo == "CC")
                {
                    return "COMPRA CARTERA";
                }
                else
                {
                    if (oCompraCC.Tipo == "CP")
                    {
                        return "RETANQUEO";
                    }
                    else
                    {
                        return "";
                    }
                }
            }
            else
            {
                return "PRESTAMO";
            }
        }
        #endregion
    }
}
