Imports System.Data.SqlClient
Imports System.Xml

' What CausacionMX's accrual job uses of a loan inside its transaction: the accrual and statement
' of one loan, its balance statement on a date, its status change, and what was paid of one
' variable installment.
Partial Public Class FRNKatios

    ''' <summary>
    ''' Accrues loan sIdPrestamo through the cut date dFechaCorte (procesarCausarTrx, with its
    ''' CAUSACION journal entry) and returns its statement as of dFechaPago (getSaldoPrestamo).
    ''' Everything runs on oCmdEjecutar; errors are left in lError and sError.
    ''' </summary>
    Public Function CausacionXPeriodosConceptos(ByVal dFechaPago As Date, ByVal sIdPrestamo As String, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByRef sError As String, ByVal dFechaCorte As Date) As XmlDocument
        Dim oPrestamo As PRSTSM = get_OPrestamo(sIdPrestamo, oCmdEjecutar, lError, "1")
        If oPrestamo Is Nothing Then
            lError = 1
            sError = "No existe el prestamo " & sIdPrestamo
            Return Globales.GetInstance.ArmarRtaError("10004", sError)
        End If
        OCPrestamo = oPrestamo
        Try
            procesarCausarTrx(dFechaCorte, TDocUsuarioActual, gsUsuarioActual, "", "", oCmdEjecutar, lError, "", "", "", "")
        Finally
            OCPrestamo = Nothing
        End Try
        Return armarSaldoPrestamo(dFechaPago, oPrestamo, oCmdEjecutar, lError)
    End Function

    ''' <summary>
    ''' The statement of loan sIdPrestamo as of dFecha, read on oCmdEjecutar: PRESTAMO with the
    ''' loan summary (ENCABEZADO, the debtor under DEUDOR) and CUOTAAPAGAR, whose Total attributes
    ''' (TotalCapital, TotalInteres, one per concept of the product) are what is due on that date.
    ''' </summary>
    Public Function getSaldoPrestamo(ByVal dFecha As Date, ByVal sIdPrestamo As String, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As XmlDocument
        Return armarSaldoPrestamo(dFecha, get_OPrestamo(sIdPrestamo, oCmdEjecutar, lError, "1"), oCmdEjecutar, lError)
    End Function

    Private Function armarSaldoPrestamo(ByVal dFecha As Date, ByVal oPrestamo As PRSTSM, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As XmlDocument
        Dim sParametros As String = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFecha.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" &
            "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='FLAGS'>" & getFlagsDefecto(0, False, oPrestamo) & "</ATRIBUTO></PARAMETROS>"
        Dim xSaldo As XmlDocument
        OCPrestamo = oPrestamo
        Try
            xSaldo = cuotaAPagar(TDocUsuarioActual, gsUsuarioActual, "", "", sParametros, oCmdEjecutar, lError)
        Finally
            OCPrestamo = Nothing
        End Try
        ' The loan summary (ENCABEZADO, charges, ...) goes before CUOTAAPAGAR.
        Dim xResumen As XmlDocument = oPrestamo.generarXMLResumen(oCmdEjecutar, True)
        Dim nPrimero As XmlNode = xSaldo.DocumentElement.FirstChild
        For Each nResumen As XmlNode In xResumen.DocumentElement.ChildNodes
            xSaldo.DocumentElement.InsertBefore(xSaldo.ImportNode(nResumen, True), nPrimero)
        Next
        Return xSaldo
    End Function

    ''' <summary>
    ''' Records a status change of the credit inside the caller's transaction, as
    ''' cambioEstadoPresentacion does in its own: the CAMBIOESTADO journal entry dated today and the
    ''' loan's status movement. The caller commits or rolls back.
    ''' </summary>
    Public Function cambioEstadoCredito(ByRef prestamo As PRSTSM, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim lError As Long
        Dim sIdDiario As String = ""
        Dim sParametros As String = "<PARAMETROS><ATRIBUTO ID='FPG'>" & Now.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='REF'></ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO></PARAMETROS>"
        Dim oXMLRespuesta As New XmlDocument
        procesarCambioEstadoTRX(prestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, "", sParametros, oCmdEjecutar, lError, "", "", "", sIdDiario)
        If lError = 0 Then
            oXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DIARIO>" & sIdDiario & "</DIARIO></RESPUESTA>")
        Else
            oXMLRespuesta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>ERROR AL CAMBIAR ESTADO " & lError & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oXMLRespuesta
    End Function

    ''' <summary>
    ''' What has been paid of installment iCuota of the loan's variable amortization under the
    ''' detail account sCuenta (KPAGADO capital, IPAGADO interest, BPAGADO blindaje, VPAGADO
    ''' overdue, SPAGADO insurance): the sum of its debits in the loan's journal details of that
    ''' installment, read on its own connection. An empty string means nothing was paid.
    ''' </summary>
    Public Function prestamo_GetValorPagadoAmortizacionVariable(ByVal sIdPrestamo As String, ByVal iCuota As Integer, ByVal sCuenta As String) As String
        Dim oGsql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String = ""
        Dim parametro As SqlParameter
        Dim oCmdEjecutar As SqlCommand = oGsql.crearComando(lError, sError)
        If oCmdEjecutar Is Nothing Then Return ""
        ' The header keeps the loan id in IdProducto and the installment in CUOTA.
        Dim sSql As String = " SELECT SUM(DET.Debito) FROM PRSTMSENC ENC WITH(NOLOCK) INNER JOIN PrstmsDetalle DET WITH(NOLOCK) " &
            " ON DET.IdPrestamo = ENC.IdProducto AND DET.IdDiario = ENC.IdDiario AND DET.IdEncabezado = ENC.IdEncabezado AND DET.IdKatios = ENC.IdKatios " &
            " WHERE ENC.IdKatios = @IdKatios AND ENC.IdProducto = @IdPrestamo AND ENC.CUOTA = @Cuota AND DET.NombreCuenta = @NombreCuenta "
        ' Prepare needs a size on every variable-length parameter.
        parametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar, 50)
        parametro.Value = gsIdKatios
        parametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar, 50)
        parametro.Value = sIdPrestamo
        parametro = oCmdEjecutar.Parameters.Add("@Cuota", SqlDbType.Int)
        parametro.Value = iCuota
        parametro = oCmdEjecutar.Parameters.Add("@NombreCuenta", SqlDbType.VarChar, 50)
        parametro.Value = sCuenta
        Dim sValor As String = oGsql.sql_SeleccionValor(sSql, oCmdEjecutar, lError, sError)
        oGsql.closeConnection()
        Return sValor
    End Function

End Class
