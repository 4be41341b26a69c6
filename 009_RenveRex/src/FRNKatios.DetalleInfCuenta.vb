' Builds an XML summary of one account and its loan for the current gsIdKatios, plus a helper that
' resolves a loan to its accounting account and one that writes a single accounting entry as XML.
' empresa_DetalleInfCuentaV2 first resolves its input through getIDCuenta and then runs a chain of
' queries: account, account lines by the account's Numero, sale detail, the loan with its captured
' values, and loan balances. It adds the loan's initial amortization and nests everything under
' RESUMEN. Any query error other than "no rows" ends the chain with an ArmarRtaError response.
Imports PrisaDex
Imports System.Xml
Imports ElraZo
Imports System.Web.HttpContext
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Web
Imports Fachada
Imports System.Web.Configuration
Imports WE7EncCLV
Imports System.ServiceModel.Syndication
Imports System.Security.Cryptography
Imports wnvpdfmerge
Imports System.Drawing.Printing
Imports System.Transactions
Imports System.Net.Mail
Imports PrisaDex.Fachada_Datos_Katios.Home.Protecciones
Imports globales
Imports System.Math
Imports ElraZo.GestionarWeb
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.HttpServerUtility
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel.Channels
Imports Newtonsoft.Json.Linq
Imports RenveRex.KTS_CrearCartera
Imports System.Data.Odbc
Imports System.Runtime.InteropServices


Partial Public Class FRNKatios

#Region "Traer Informacion Producto"

    ''' <summary>
    ''' The input may be a loan id or an id used directly. Whichever value results is used as
    ''' IdCuenta in the Cuentas query and as IdPrestamo in every later query.
    ''' </summary>
    Public Function empresa_DetalleInfCuentaV2(isIdCuenta As String) As XmlDocument
        Dim lrDtsDatos As New XmlDocument
        Dim lrDtsAux As New XmlDocument
        Dim lrDtsAux1 As New XmlDocument
        Dim lrDtsAux2 As New XmlDocument
        Dim lrDtsAux3 As New XmlDocument
        Dim lrDtsDatos1 As New XmlDocument
        Dim oError As Long
        Dim sMsgError As String, sConsulta As String, sNumero As String
        Dim Global_Renamed As Globales
        Dim lrXml As AdminXml
        Dim ltDocTemp As XmlDocument
        Dim nodo As XmlNode

        Global_Renamed = Globales.GetInstance()
        Dim lgSQL As New GSQL(gsConexion)

        Dim IdPrestamo As Integer
        '
        Dim oprestamo As PRSTSM
        Dim xmlAmortizaciones As XmlDocument

        'VALIDAR SI ENVIARON EL ID DEL PRESTAMO O LA SOLICITUD
        If getIDCuenta(isIdCuenta) <> 0 Then
            ' A non-zero result means a matching accounting account was found for the input.
            ' Otherwise the input string is converted to Integer as is, and a non-numeric value
            ' raises a cast error.
            IdPrestamo = getIDCuenta(isIdCuenta)
        Else
            IdPrestamo = isIdCuenta
        End If

        '
        sConsulta = " SELECT * "
        sConsulta = sConsulta & " FROM Cuentas "
        sConsulta = sConsulta & " where IdCuenta = '" & IdPrestamo & "' and IdKatios='" & gsIdKatios & "'  for xml Auto "
        lrDtsAux = lgSQL.sql_SeleccionRegistros(sConsulta, oError, sMsgError)
        If oError = 0 Then
            lrXml = New AdminXml(lrDtsAux)
            ' The account's Numero is the only link to CuentasLinea, so that query depends on this
            ' one succeeding.
            sNumero = lrXml.XmlTraerValorAtributo("/RESPUESTA/Cuentas", "Numero", False)

            sConsulta = " SELECT * "
            sConsulta = sConsulta & " FROM CuentasLinea "
            ' Quotes in the number are doubled so the value stays inside its SQL string literal.
            sConsulta = sConsulta & " where Numero = '" & Replace(sNumero, "'", "''") & "' and Idkatios='" & gsIdKatios & "' for xml Auto "
            ' Each query resets the error holders, and its result is checked right after it; 1 only
            ' means no rows, which leaves that part of the summary empty.
            oError = 0
            sMsgError = ""
            lrDtsAux1 = lgSQL.sql_SeleccionRegistros(sConsulta, oError, sMsgError)
            If oError <> 0 And oError <> 1 Then
                Return Global_Renamed.ArmarRtaError("10003", oError & sMsgError)
            End If

            'SELECCIONAR LA EXPLICACION DE LAS LETRAS CON RESPECTO A LA VENTA DEL PRESTAMO A ANALIZAR
            sConsulta = " SELECT VXF.IdCuenta as CuentaOrden,VXF.FCompra,VXF.FPPago,VXF.Tasa,VXF.XMil,VXF.FondoR,VXF.TDocF,VXF.NDocF,VXF.ValorNegociacion,VXF.ValorFondoR,VXF.ValorCostos,"
            sConsulta = sConsulta & " VXF.ValorIngreso, VXF.SaldoNegociacion,"
            sConsulta = sConsulta & " VND.TipoDocumento, VND.FechaVencimiento, VND.NoDocumento, VND.Banco, VND.CuentaBancaria, VND.TDocOrigen, VND.NDocOrigen, VND.Dias, VND.ValorNegociacion,"
            sConsulta = sConsulta & " VND.ValorFondoR, VND.ValorCostos, VND.ValorIngreso, VND.Cuota, VND.CapitalAlVencimiento, VND.TipoF"
            sConsulta = sConsulta & " FROM"
            sConsulta = sConsulta & " VentaXFondo VXF"
            sConsulta = sConsulta & " INNER JOIN VentaDetalle VND ON VXF.IdCuenta=VND.IdCuenta AND  VXF.IdPrestamo=VND.IdPrestamo AND VXF.IdKatios=VND.IdKatios "
            sConsulta = sConsulta & " WHERE VXF.IDKatios='" & gsIdKatios & "' AND VXF.IdPrestamo='" & IdPrestamo & "'"
            ' TYPE returns the rows as typed XML. They are ordered by installment number, so sale
            ' details appear in Cuota order in the summary.
            sConsulta = sConsulta & " ORDER BY VND.Cuota ASC FOR XML AUTO, TYPE"
            oError = 0
            sMsgError = ""
            lrDtsAux2 = lgSQL.sql_SeleccionRegistrosXML(sConsulta, oError, sMsgError)
            If oError <> 0 And oError <> 1 Then
                Return Global_Renamed.ArmarRtaError("10003", oError & sMsgError)
            End If

            ' If no loan object comes back, xmlAmortizaciones stays Nothing and the AMORTIZACION
            ' block below is skipped.
            oprestamo = get_OPrestamo(IdPrestamo, tipo:="1")
            If oprestamo Is Nothing = False Then
                xmlAmortizaciones = oprestamo.getAmortizacionInicial
            End If

            'VALORES DINAMICOS
            sConsulta = " SELECT Prestamos.*, VCD.IdCaptura,VCD.Valor AS ValorVCD, VCD.Descripcion as DescripcionVCD  FROM Prstms Prestamos"
            ' With the LEFT JOIN, a loan without captured values still returns its row. A loan
            ' with several values repeats, and FOR XML AUTO nests the VCD elements under the
            ' Prestamos element named by the alias.
            sConsulta = sConsulta & " LEFT JOIN ValoresCapturasDinamicas VCD ON PRESTAMOS.Solicitud=VCD.NoProducto AND VCD.IdKatios=PRESTAMOS.IdKatios "
            sConsulta = sConsulta & " WHERE PRESTAMOS.IdPrestamo = '" & IdPrestamo & "' and  PRESTAMOS.IdKatios='" & gsIdKatios & "'"
            sConsulta = sConsulta & " FOR XML AUTO, TYPE"
            oError = 0
            sMsgError = ""
            lrDtsAux3 = lgSQL.sql_SeleccionRegistrosXML(sConsulta, oError, sMsgError)
            If oError <> 0 And oError <> 1 Then
                Return Global_Renamed.ArmarRtaError("10003", oError & sMsgError)
            End If

            sConsulta = " SELECT PrestamosSaldos.*  FROM PrstmsSaldos PrestamosSaldos "
            sConsulta = sConsulta & " WHERE PrestamosSaldos.IdPrestamo = '" & IdPrestamo & "' and  PrestamosSaldos.IdKatios='" & gsIdKatios & "'"
            sConsulta = sConsulta & " FOR XML AUTO, TYPE"
            oError = 0
            sMsgError = ""
            ' Unlike the earlier queries, this result is not checked here. Its oError is the value
            ' tested before the additional data is loaded.
            lrDtsDatos1 = lgSQL.sql_SeleccionRegistrosXML(sConsulta, oError, sMsgError)

            'ARMAR EL XML DE RESPUESTA CON TODAS LAS DATOS
            Dim sXml As String = String.Empty

            ' Fragment order is account, lines, loan, sale detail, then balances. The sale detail
            ' uses DocumentElement.InnerXml, so only its rows are added, without their wrapping
            ' element.
            sXml = "<RESUMEN>" & lrDtsAux.InnerXml & lrDtsAux1.InnerXml & lrDtsAux3.InnerXml & lrDtsAux2.DocumentElement.InnerXml & lrDtsDatos1.InnerXml

            If xmlAmortizaciones IsNot Nothing AndAlso xmlAmortizaciones.DocumentElement IsNot Nothing Then
                sXml = sXml & "<AMORTIZACION>" & xmlAmortizaciones.DocumentElement.InnerXml & "</AMORTIZACION>"
            End If

            sXml = sXml & "</RESUMEN>"

            ' LoadXml throws if the joined fragments do not form one well-formed document.
            lrDtsDatos.LoadXml(sXml)

            'CARGA LOS DATOS ADICIONALES
            If oError = 0 Then
                ltDocTemp = New XmlDocument
                ' The lookup below finds the first Prestamos element under any RESPUESTA child of
                ' RESUMEN, which is the loan row from the dynamic-values query. The nodo and
                ' ltDocTemp values read afterwards come from this call.
                armarXMLAdicionales(lrDtsDatos, "RESPUESTA/Prestamos", ltDocTemp, nodo)
                lrDtsDatos.DocumentElement.SelectSingleNode("RESPUESTA/Prestamos").AppendChild(nodo)
                ' nodo is reused here. ImportNode is required because a node owned by ltDocTemp
                ' cannot be appended to lrDtsDatos directly.
                nodo = lrDtsDatos.CreateElement("ADICIONALESGRUPO")
                nodo.AppendChild(lrDtsDatos.ImportNode(ltDocTemp.DocumentElement, True))
                lrDtsDatos.DocumentElement.SelectSingleNode("RESPUESTA/Prestamos").AppendChild(nodo)
            End If

            Return lrDtsDatos
        Else
            Return Global_Renamed.ArmarRtaError("10003", oError & sMsgError)
        End If

    End Function
#End Region

#Region "Tomar el Id de la Cuenta de contabilidad"

    ''' <summary>
    ''' Returns 0 when no account is found, so callers treat 0 as "not resolved".
    ''' </summary>
    Public Function getIDCuenta(isIdPrestamo As Object) As Long
        Dim Lngretorno As Long
        Dim sCodigo As String
        Dim oerror As Long
        Dim sMsgError As String

        Dim lgSQL As New GSQL(gsConexion)

        ' A non-numeric input returns the default Long value, 0, without touching the database.
        If Not IsNumeric(isIdPrestamo) Then
            Return Lngretorno
        End If

        ' The loan's Descripcion is the key used to find its account by name.
        sCodigo = "SELECT Descripcion FROM Prstms WHERE IDPRESTAMO=" & isIdPrestamo & ""
        Dim sTemp As String = lgSQL.sql_SeleccionValor(sCodigo, oerror, sMsgError)

        If sTemp <> "" Then
            ' An empty description skips this lookup. Otherwise, ordering by IdCuenta descending
            ' makes the newest account with that Nombre the one returned.
            sCodigo = "SELECT IdCuenta FROM Cuentas WHERE IdKatios='" & gsIdKatios & "' AND Nombre ='" + Replace(sTemp, "'", "''") + "' ORDER BY idCuenta DESC"
            Lngretorno = lgSQL.sql_SeleccionValor(sCodigo, oerror, sMsgError)
        End If


        Return Lngretorno
    End Function
#End Region

    Function addContabilidad(ByVal I As Integer, ByVal Naturaleza As String, IdCuenta As Long, ByVal Valor As Decimal, TDocTercero As String, NDocTercero As String, IDProducto As String, sCuentaContable As String, sClasificacion As String, sNombreCuenta As String, Optional ByVal Memo As String = "") As String
        Dim debito, credito As Double
        debito = 0
        credito = 0
        ' Only "DB" counts as a debit; any other value, including an empty one, is booked as a
        ' credit. For example, Valor 1500 with "CR" gives Debito="0" and Credito="1500".
        If Naturaleza = "DB" Then
            debito = Convert.ToDouble(Valor)
        Else
            credito = Convert.ToDouble(Valor)
        End If

        ' Text arguments are escaped for XML attributes, while the numeric values are concatenated
        ' as is. Their decimal separator therefore follows the current culture.
        Return "<CATEGORIAS Id=" & Chr(34) & I & Chr(34) & " Operacion=" & Chr(34) & System.Security.SecurityElement.Escape(Naturaleza) & Chr(34) & " Categoria=" & Chr(34) & IdCuenta & Chr(34) & " Memo=" & Chr(34) & System.Security.SecurityElement.Escape(Memo) & Chr(34) & " Debito=" & Chr(34) & debito & Chr(34) & " Credito=" & Chr(34) & credito & Chr(34) & " Valor=" & Chr(34) & Valor & Chr(34) & " TDocT=" & Chr(34) & System.Security.SecurityElement.Escape(TDocTercero) & Chr(34) & " NDocT=" & Chr(34) & System.Security.SecurityElement.Escape(NDocTercero) & Chr(34) & " IDProducto=" & Chr(34) & System.Security.SecurityElement.Escape(IDProducto) & Chr(34) & " Clasificacion=" & Chr(34) & System.Security.SecurityElement.Escape(sClasificacion) & Chr(34) & " CuentaContable=" & Chr(34) & System.Security.SecurityElement.Escape(sCuentaContable) & Chr(34) & " NombreCuenta=" & Chr(34) & System.Security.SecurityElement.Escape(sNombreCuenta) & Chr(34) & " ></CATEGORIAS>"
    End Function

End Class
