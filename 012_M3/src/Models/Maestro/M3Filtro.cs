/*
 * Holds one attribute name and value pair, set together through the only constructor.
 */
namespace M3.Models.Maestro
{
    public class M3Filtro
    {
        public M3Filtro(string iAtributo, string iValor)
        {

            this.Atributo = iAtributo;
            this.Valor = iValor;
        }
        public string Atributo { get; set; }
        public string Valor { get; set; }
    }
}
