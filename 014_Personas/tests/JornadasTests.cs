using System.Reflection;
using Newtonsoft.Json.Linq;
using Personas.Negocio;
using Xunit;

namespace Personas.Tests
{
    // postJornadas (JornadasController) saves each worker's hours through RNJornadas.udpjornadas,
    // which splits the clock entries into hour classes with HorasExtras before the inserts; the
    // split's rules are checked here on their own.
    // Result order: HL, HED, HEN, RN, FHED, FHEN, FRN, FHL.
    public class JornadasTests
    {
        private static double[] Horas(params string[] entradasSalidas)
        {
            var detalle = new JArray();
            for (int i = 0; i < entradasSalidas.Length; i += 2)
                detalle.Add(new JObject { ["fhentrada"] = entradasSalidas[i], ["fhsalida"] = entradasSalidas[i + 1] });
            MethodInfo horasExtras = typeof(RNJornadas).GetMethod("HorasExtras", BindingFlags.NonPublic | BindingFlags.Static);
            return (double[])horasExtras.Invoke(null, new object[] { new JObject { ["detallehoras"] = detalle } });
        }

        [Fact]
        public void UnDiaHabilPasaDeLaJornadaAHorasExtras()
        {
            // Monday: 8.5 ordinary hours, the rest is daytime overtime.
            Assert.Equal(new double[] { 8.5, 1.5, 0, 0, 0, 0, 0, 0 }, Horas("2024-03-04 07:00", "2024-03-04 17:00"));
            // Wednesday's quota is 7 hours.
            Assert.Equal(new double[] { 7, 3, 0, 0, 0, 0, 0, 0 }, Horas("2024-03-06 07:00", "2024-03-06 17:00"));
        }

        [Fact]
        public void UnFestivoVaALasColumnasDeFestivo()
        {
            // 8 January 2024: Epiphany, moved to Monday in Colombia.
            Assert.Equal(new double[] { 0, 0, 0, 0, 1.5, 0, 0, 8.5 }, Horas("2024-01-08 07:00", "2024-01-08 17:00"));
        }

        [Fact]
        public void UnTurnoQueCruzaLaMedianocheSeparaLasHorasNocturnas()
        {
            // 18:00-21:00 day, 21:00-02:30 night ordinary, the last 1.5 hours night overtime.
            Assert.Equal(new double[] { 3, 0, 1.5, 5.5, 0, 0, 0, 0 }, Horas("2024-03-07 18:00", "2024-03-08 04:00"));
        }

        [Fact]
        public void UnDiaCortoDejaElFaltanteNegativoSalvoEnFestivo()
        {
            double[] habil = Horas("2024-03-04 08:00", "2024-03-04 14:00");
            Assert.Equal(5.5, habil[0]);
            Assert.Equal(-2.5, habil[1]);

            Assert.Equal(0, Horas("2024-01-08 08:00", "2024-01-08 14:00")[1]);
        }
    }
}
