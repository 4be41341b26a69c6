/*
 * Recomputes sales detail values of an M3 run from its tax totals. For each product, the summed
 * tax and average base lead to the item header on the run's closing journal. Four concepts in
 * m3_detalle are then overwritten. Order matters: the unit price without tax reads the tax total
 * just written, and the subtotal is rewritten last. Each query is SQL text with quotes doubled by
 * SqlTexto, run on a new GSQL against the company connection resolved in the constructor.
 */
using System;
using System.Linq;
using System.Xml;
using System.Data.SqlClient;
using WE8Persistencia;

namespace M3.Negocio.Auditorias
{
    public class AuditoriaImpuestos
    {
        private string gsIdkatios;
        /// <summary>
        /// Used only in the constructor to resolve the company connection string.
        /// </summary>
        conectBD goConectBD;
        /// <summary>
        /// Fixed at construction; every query in this class runs against it.
        /// </summary>
        private readonly string gsConexion;
        public AuditoriaImpuestos(string idkatios)
        {
            this.gsIdkatios = idkatios;
            goConectBD = new conectBD(this.gsIdkatios);
            this.gsConexion = this.goConectBD.getEmpresaBDat();
        }
        /// <summary>
        /// Does nothing if the tax query returns null, or if a product has no matching header. Any
        /// exception from the updates is rethrown unchanged.
        /// </summary>
        public void AuditarImpuestos(string idm3)
        {
            try
            {
                XmlDocument loXmlImpuesto = GetImpuestos(idm3);
                if (loXmlImpuesto != null)
                {
                    foreach (XmlNode lo in loXmlImpuesto.SelectNodes("/RESPUESTA/m3pimpuestos"))
                    {
                        // The product id is matched against the header's identidad column.
                        XmlDocument loXMLinfoenc = GetInfoEnc(idm3, lo.Attributes["IdProducto"].Value);
                        if (loXMLinfoenc != null)
                        {
                            string _iddiario = loXMLinfoenc.SelectSingleNode("/RESPUESTA/m3e").Attributes["iddiario"].Value;
                            string _idencabezado = loXMLinfoenc.SelectSingleNode("/RESPUESTA/m3e").Attributes["idencabezado"].Value;

                            // The quantity is read once, before any update, and is used to divide
                            // both the base and the tax total.
                            string _cantidad = getValorXConcepto(_iddiario, _idencabezado, "m3siu_CANTIDAD");
                            ActualizarDetalle(lo.Attributes["Valor"].Value, _iddiario, _idencabezado, "VEN_TOTALIMPUESTOS");
                            // Example: Base 100 and quantity 4 store 25 as the unit base price.
                            ActualizarDetalle(((double.Parse(lo.Attributes["Base"].Value)) / double.Parse(_cantidad)).ToString(), _iddiario, _idencabezado, "ven_PRECIOUNITBASE");

                            ActualizarPUNITSINIMPUESTO(_iddiario, _idencabezado, _cantidad);
                            ActualizarSUBTOTAL(_iddiario, _idencabezado);
                        }

                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Subtotal is the promotion total plus the total base price, e.g. 10 + 90 stores 100.
        /// </summary>
        public void ActualizarSUBTOTAL(string sIdDiario, string sIdEncabezado)
        {
            string _preciototalbase = getValorXConcepto(sIdDiario, sIdEncabezado, "VEN_PRECIOTOTALBASE");
            string _promo = getValorXConcepto(sIdDiario, sIdEncabezado, "VEN_TOTALPROMO");

            ActualizarDetalle((double.Parse(_promo) + double.Parse(_preciototalbase)).ToString(), sIdDiario, sIdEncabezado, "VEN_SUBTOTAL");
        }

        /// <summary>
        /// Net unit price minus tax per unit: with net 30, tax 8 and quantity 4 this stores 30 - 2
        /// = 28. The tax read here is the rounded Valor stored just before.
        /// </summary>
        public void ActualizarPUNITSINIMPUESTO(string sIdDiario, string sIdEncabezado, string sCantidad)
        {
            string _netounit = getValorXConcepto(sIdDiario, sIdEncabezado, "ven_PUNITNETO");
            string _imp = getValorXConcepto(sIdDiario, sIdEncabezado, "VEN_TOTALIMPUESTOS");
            ActualizarDetalle((double.Parse(_netounit) - (double.Parse(_imp) / double.Parse(sCantidad))).ToString(), sIdDiario, sIdEncabezado, "ven_PUNITSINIMPUESTO");
            
        }

        /// <summary>
        /// Throws if no row matches, or if the query helper returned null, because the node or
        /// attribute lookup then has nothing to read.
        /// </summary>
        public string getValorXConcepto(string sIdDiario, string sIdEncabezado, string concepto)
        {
            string lsSql = "select Valor from m3_detalle where idkatios='"+SqlTexto(this.gsIdkatios)+"' and iddiario='"+SqlTexto(sIdDiario)+"' and idencabezado='"+SqlTexto(sIdEncabezado) + "' and nombreconcepto='" + SqlTexto(concepto) + "' for xml auto, type";
            XmlDocument loXmlEncabezado = ejecutarsqlReturnXML(lsSql);
            return loXmlEncabezado.SelectSingleNode("/RESPUESTA/m3_detalle").Attributes["Valor"].Value;
        }

        /// <summary>
        /// Joins the run's closing journal id to item headers, so the result is the journal and
        /// header ids of the product's line.
        /// </summary>
        public XmlDocument GetInfoEnc(string sIdm3, string sIdproducto)
        {
            string lsSql = " select m3e.iddiario, m3e.idencabezado from m3procesos m3p with(nolock) "
                + " inner join M3_EncItems m3e with(nolock) "
                + " on m3p.iddiariocierre = m3e.iddiario where m3p.idm3='" + SqlTexto(sIdm3) + "' and identidad='" + SqlTexto(sIdproducto) + "' for xml auto, type ";

            return ejecutarsqlReturnXML(lsSql);
        }
        /// <summary>
        /// Valor is the sum of the product's tax amounts, while Base is their average.
        /// </summary>
        private XmlDocument GetImpuestos(string sIdm3)
        {
            // Grouped by product only, so each product returns a single row.
            string lsSql = " select IdProducto,sum(valor) as Valor,avg(Base) as Base from m3pimpuestos where idm3='" + SqlTexto(sIdm3) + "' group by idproducto  for xml auto, type ";
            return ejecutarsqlReturnXML(lsSql);
        }

        /// <summary>
        /// Valor gets the number rounded to two decimals with Math.Round's default midpoint-to-even
        /// rule, e.g. 33.3333 becomes 33.33. Credito keeps the unrounded text. Parsing and
        /// formatting use the current culture.
        /// </summary>
        public XmlDocument ActualizarDetalle(string sValor, string sIdDiario, string sIdEncabezado, string sConcepto)
        {
            string lsSql = " update m3_detalle set valor='" + Math.Round(double.Parse(sValor),2).ToString() + "',Credito='"+SqlTexto(sValor)+"' where idkatios='" + SqlTexto(this.gsIdkatios) + "' and iddiario='" + SqlTexto(sIdDiario) + "' "
                +"and idencabezado='" + SqlTexto(sIdEncabezado) + "' and nombreconcepto='"+SqlTexto(sConcepto)+"' ";
            return ejecutarsqlReturnXML(lsSql);
        }

        /// <summary>
        /// Doubles each single quote, so a'b becomes a''b; null stays null and concatenates as
        /// empty text.
        /// </summary>
        private static string SqlTexto(string sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Any exception yields null, and the error code and text from GSQL are discarded.
        /// </summary>
        private XmlDocument ejecutarsqlReturnXML(string sQuery)
        {
            try
            {
                long lError = 0;
                string sError = "";
                WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(this.gsConexion);
                return loSQL.sql_SeleccionRegistrosXML(sQuery, ref lError, ref sError);
            }
            catch
            {
                return null;
            }

        }
    }
}
