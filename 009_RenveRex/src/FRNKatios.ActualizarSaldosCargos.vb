' Saves a loan's recalculated balances, rewrites the charge list stored in a product row's XML,
' and fixes number and date formatting for the current thread. The first function builds a PRSTSM
' from the caller's XML and command. It copies its PRSTMSSALDOS values into the parameters of
' SP_UPDPRESTAMOSSALDOS, runs the procedure within the caller's transaction and returns a
' RESPUESTA document with ERROR 0 or 10004. The second function reads an XML string held in one
' attribute of the first product row, sets the insurance and bond amounts, zeroes the other
' amounts and writes the string back.
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Management
Imports System.Security.Cryptography
Imports System.Math
Imports System.Globalization
Imports System.Web
Imports mxparser


Partial Public Class FRNKatios

#Region "PRESTAMOS"

    ''' <summary>
    ''' lError is passed to the PRSTSM constructor and again to the execution call, and only its
    ''' value after execution decides which response is built.
    ''' </summary>
    Public Function prestamos_updSaldos(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As Xml.XmlDocument
        Dim sResultado As String
        Dim xmlResp, xmlDocResp As New XmlDocument
        Dim sqlCon As New GSQL(Me.gsConexion)
        Dim oG As Globales = Globales.GetInstance
        Dim sqlParameter As New SqlParameter
        Dim sError As String


        ' The loan is loaded through the shared command, so this must run before the command is
        ' cleared and pointed at the update procedure.
        Dim u_prestamo As New PRSTSM(Me.gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, True, oCmdEjecutar, lError, True, "", "", "", Nothing)
        ' Clearing drops any parameters the constructor left on the shared command, so
        ' SP_UPDPRESTAMOSSALDOS receives only the ones added below.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_UPDPRESTAMOSSALDOS"
        sqlParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        sqlParameter.Value = Me.gsIdKatios
        sqlParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        sqlParameter.Value = u_prestamo.IdPrestamo
        sqlParameter = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.Decimal)
        sqlParameter.Value = u_prestamo.Ctivo
        sqlParameter = oCmdEjecutar.Parameters.Add("@Ccausadas", SqlDbType.Int)
        ' Without PRSTMSSALDOS the three instalment counts are sent as 0, while the date and every
        ' amount below are set to Nothing.
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.Ccausadas
        Else
            sqlParameter.Value = 0
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@Cpagadas", SqlDbType.Int)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.Cpagadas
        Else
            sqlParameter.Value = 0
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@Cvencidas", SqlDbType.Int)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.Cvencidas
        Else
            sqlParameter.Value = 0
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@FechaUltimoPago", SqlDbType.Date)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.FechaUltimoPago
        Else
            sqlParameter.Value = Nothing
        End If

        sqlParameter = oCmdEjecutar.Parameters.Add("@CapitalVencido", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.CapitalVencido
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@SaldoAFavor", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.SaldoAFavor
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@SCActual", SqlDbType.Decimal)
        ' SCActual alone is also checked for Nothing, so it is the one amount that may be absent
        ' even when PRSTMSSALDOS exists.
        If u_prestamo.PRSTMSSALDOS IsNot Nothing AndAlso u_prestamo.PRSTMSSALDOS.SCActual IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.SCActual
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@InteresesCapital", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.InteresesCapital
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@SaldoCapital", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.SaldoCapital
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@SCAK", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.SCAK
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@SCAI", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.SCAI
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@IMTOTAL", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.IMTOTAL
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@KPAGADO", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.KPAGADO
        Else
            sqlParameter.Value = Nothing
        End If
        sqlParameter = oCmdEjecutar.Parameters.Add("@IPAGADO", SqlDbType.Decimal)
        If u_prestamo.PRSTMSSALDOS IsNot Nothing Then
            sqlParameter.Value = u_prestamo.PRSTMSSALDOS.IPAGADO
        Else
            sqlParameter.Value = Nothing
        End If

        ' A zero lError after this call means the procedure succeeded, and the connection is
        ' closed on both branches.
        sResultado = sqlCon.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            sqlCon.closeConnection()
            xmlDocResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            sqlCon.closeConnection()
            ' The code and message are joined without a separator, so 547 and "x" become "547x",
            ' and they are escaped so characters such as < or & remain valid XML.
            xmlDocResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xmlDocResp
    End Function

#End Region
#Region "autoIni y Autosave"
    ''' <summary>
    ''' valor names an attribute of the first RESPUESTA/row whose value is itself XML text, and path
    ''' is an XPath into that inner document. The whole outer document is returned with that
    ''' attribute replaced.
    ''' </summary>
    Public Function getCargos(ByVal producto As String, ByVal valor As String, ByVal path As String, ByVal dSeguroV As Double, ByVal dFianza As Double) As String
        Try
            Dim sdoc As String
            Dim xmlDoc, xmlD As New XmlDocument
            xmlDoc = empresa_DProductosxFondo(producto)
            sdoc = xmlDoc.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem(valor).Value
            xmlD.LoadXml(sdoc)
            For Each xn As XmlNode In xmlD.SelectNodes(path)
                ' Names are compared upper-cased, so "SeguroVehiculo" matches. Assigning the
                ' Double to the string attribute uses the current culture, so after culture()
                ' 1500.5 is written as "1500.5".
                If xn.Attributes("Nombre").Value.ToUpper = "SEGUROVEHICULO" Then
                    xn.Attributes("Valor").Value = dSeguroV

                ElseIf xn.Attributes("Nombre").Value.ToUpper = "FIANZA" Then
                    xn.Attributes("Valor").Value = dFianza
                ElseIf xn.Attributes("Valor") IsNot Nothing Then
                    xn.Attributes("Valor").Value = 0
                End If

                ' Both attributes are stored upper-cased whatever case the product data used.
                If xn.Attributes("IncluidoC") IsNot Nothing Then
                    xn.Attributes("IncluidoC").Value = xn.Attributes("IncluidoC").Value.ToUpper
                End If
                If xn.Attributes("Nombre") IsNot Nothing Then
                    xn.Attributes("Nombre").Value = xn.Attributes("Nombre").Value.ToUpper
                End If
            Next
            ' The edited inner document is written back as text, and it is escaped when the outer
            ' document is serialized.
            xmlDoc.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem(valor).Value = xmlD.OuterXml
            Return xmlDoc.OuterXml


        Catch ex As Exception

        End Try


    End Function

#End Region
    ''' <summary>
    ''' Only the current thread's CurrentCulture changes, and CurrentUICulture is left as it was.
    ''' The short date pattern puts year, month and day in that order with slashes, and the
    ''' separators are set explicitly so decimals use a dot and groups a comma for both currency and
    ''' plain numbers.
    ''' </summary>
    Public Sub culture()
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
    End Sub
End Class
