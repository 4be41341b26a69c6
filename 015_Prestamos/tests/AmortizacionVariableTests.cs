using System;
using System.Linq;
using Contable.Negocio;
using RenveRex;
using Xunit;

namespace Prestamos.Tests
{
    // calcularAmortizacionVar (PrstmsController) works out a loan's variable schedule through
    // PRSTSM.calcularAmortizacionVariable: one DetalleVar per installment (the running app's test
    // takes the fixed installment; this one the branch without interest).
    public class AmortizacionVariableTests
    {
        private static double Concepto(DetalleVar oCuota, string sConcepto)
        {
            return double.Parse(oCuota.conceptos.Single(c => c.concepto == sConcepto).valor);
        }

        [Fact]
        public void SinInteresCadaCuotaEsElCapitalEntreElPlazo()
        {
            PRSTSM oPrestamo = new PRSTSM();
            oPrestamo.CapitalInicial = 1200;
            oPrestamo.Interes = 0;
            oPrestamo.Plazo = 12;
            oPrestamo.FechaInicial = new DateTime(2024, 1, 15);

            oPrestamo.calcularAmortizacionVariable();

            Assert.Equal(12, oPrestamo.DetalleVar.Count);
            Assert.All(oPrestamo.DetalleVar, d => Assert.Equal(100, Concepto(d, "Capital")));
            Assert.All(oPrestamo.DetalleVar, d => Assert.Equal(0, Concepto(d, "Interes")));
        }
    }
}
