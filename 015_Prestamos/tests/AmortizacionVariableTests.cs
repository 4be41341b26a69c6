using System;
using System.Linq;
using Contable.Negocio;
using RenveRex;
using Xunit;

namespace Prestamos.Tests
{
    // calcularAmortizacionVar (PrstmsController) works out a loan's variable schedule through
    // PRSTSM.calcularAmortizacionVariable: one DetalleVar per installment.
    public class AmortizacionVariableTests
    {
        private static PRSTSM Prestamo(double dCapital, double dInteres, int iPlazo)
        {
            PRSTSM oPrestamo = new PRSTSM();
            oPrestamo.CapitalInicial = dCapital;
            oPrestamo.Interes = dInteres;
            oPrestamo.Plazo = iPlazo;
            oPrestamo.FechaInicial = new DateTime(2024, 1, 15);
            return oPrestamo;
        }

        private static double Concepto(DetalleVar oCuota, string sConcepto)
        {
            return double.Parse(oCuota.conceptos.Single(c => c.concepto == sConcepto).valor);
        }

        [Fact]
        public void CuotaFijaRepartidaEnElPlazo()
        {
            PRSTSM oPrestamo = Prestamo(1000000, 2, 12);

            oPrestamo.calcularAmortizacionVariable();

            Assert.Equal(12, oPrestamo.DetalleVar.Count);
            Assert.Equal(Enumerable.Range(1, 12), oPrestamo.DetalleVar.Select(d => d.NoCuota));
            Assert.Equal(new DateTime(2024, 2, 15), DateTime.Parse(oPrestamo.DetalleVar[0].FechaVencimiento));
            Assert.Equal(94560m, oPrestamo.ValorCuotaCorriente);
            Assert.Equal(20000, Concepto(oPrestamo.DetalleVar[0], "Interes"));
            Assert.All(oPrestamo.DetalleVar.Take(11), d => Assert.Equal(94560, Concepto(d, "Capital") + Concepto(d, "Interes"), 0));
        }

        [Fact]
        public void SinInteresCadaCuotaEsElCapitalEntreElPlazo()
        {
            PRSTSM oPrestamo = Prestamo(1200, 0, 12);

            oPrestamo.calcularAmortizacionVariable();

            Assert.Equal(12, oPrestamo.DetalleVar.Count);
            Assert.All(oPrestamo.DetalleVar, d => Assert.Equal(100, Concepto(d, "Capital")));
            Assert.All(oPrestamo.DetalleVar, d => Assert.Equal(0, Concepto(d, "Interes")));
        }
    }
}
