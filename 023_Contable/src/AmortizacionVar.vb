Namespace Negocio

    ''' <summary>A loan's payment type (PRSTSM.TipoPago); variable installments are kept in DetalleVar.</summary>
    Public Enum AmortizacionVar
        AmortizacionVariable = 1
    End Enum

End Namespace
