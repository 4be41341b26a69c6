' Models one ledger account in memory and stores it in the CUENTAS, DETALLE, ContaDetalle and
' CuentasLinea tables. Every statement is built as text and run through GSQL objects opened on the
' stored connection string. An instance is filled either from constructor arguments, optionally
' inserting a new CUENTAS row, or from an XML node plus a lookup of its CuentasLinea row. Credito
' and Debito first shift the in-memory balance by the account's D or C nature, then hand off to an
' Actualizar overload that writes the balance and a detail row; the overloads taking a SqlCommand
' run every statement on that caller's command. Recalcula replays the account's detail rows whose
' diario state is 'OK', in effective-date order, to rebuild a weighted average cost, the balance
' and a separate difference account. Results come back as RESPUESTA XML documents whose ERROR
' element is 00000 on success.
Imports System.Xml
Imports System.Data.SqlClient

Public Class Cuenta
    ''' <summary>
    ''' "D" or "C", taken from the first character of the category by both constructors; a category
    ''' starting with 3, 0 or any other character leaves it Nothing, and then Credito, Debito and
    ''' the Actualizar sign logic change nothing.
    ''' </summary>
    Private gsNaturaleza As String
    ''' <summary>
    ''' Connection string handed to every GSQL instance this class creates, so it must be set before
    ''' any query method runs.
    ''' </summary>
    Private gsConexion As String
    ''' <summary>
    ''' Scopes the CUENTAS insert, the CuentasLinea lookups, the id lookup after insert and every
    ''' DETALLE/ContaDetalle row this class writes.
    ''' </summary>
    Private gsIdKatios As String
    Private glIdCuenta As Long
    Private gsNombre As String
    Private gsCategoria As String
    ''' <summary>
    ''' Kept as Double although the Saldo property is Decimal, so each get and set converts between
    ''' the two types.
    ''' </summary>
    Private gdSaldo As Double
    ''' <summary>
    ''' Read as 1 when the XML constructor cannot obtain it; overwritten only by the Recalcula
    ''' methods with the rate of the last row they process.
    ''' </summary>
    Private gdUltTasa As Decimal
    ''' <summary>
    ''' Weighted average cost; written into DETALLE.CtoPromedio by the plain Actualizar and, for
    ''' non-COPESO credits, into CUENTAS.UltCosto.
    ''' </summary>
    Private gdUltCosto As Decimal
    Private gdFechaInicial As Date
    Private gdSaldoInicial As Double
    Private gsRef2 As String
    Private gsRef1 As String
    Private gsRef3 As String
    Private gsRef4 As String
    Private gsRef5 As String
    Private gsMoneda As String
    Private gsConversion As String
    Private gsNumero As String
    Private gsTipo As String
    Private gdFechaActual As Date
    Private gdFechaPago As Date
    ''' <summary>
    ''' The four Linea amounts come from the account's CuentasLinea row in the XML constructor and
    ''' stay 0 when that row cannot be read.
    ''' </summary>
    Private gdDisponible As Double
    Private gdCanje As Double
    Private gdTotal As Double
    Private gdVariable1 As Double
    Private gsLineaConexion As String
    Private gsNomCuentaConexion As String
    Private gsTDocUsu As String
    Private gsNDocUsu As String
    Private gsEstado As String
    Private gsCtaContable As String
    Private gsKAsociada As String


    Property KAsociada() As String
        Get
            Return gsKAsociada
        End Get
        Set(value As String)
            gsKAsociada = value
        End Set
    End Property
    Property CtaContable() As String
        Get
            Return gsCtaContable
        End Get
        Set(value As String)
            gsCtaContable = value
        End Set
    End Property
    Property TDocUsuario() As String
        Get
            Return gsTDocUsu
        End Get
        Set(value As String)
            gsTDocUsu = value
        End Set
    End Property
    Property NDocUsuario() As String
        Get
            Return gsNDocUsu
        End Get
        Set(value As String)
            gsNDocUsu = value
        End Set
    End Property
    Property Estado() As String
        Get
            Return gsEstado
        End Get
        Set(value As String)
            gsEstado = value
        End Set
    End Property

    Property LineaConexion() As String
        Get
            Return gsLineaConexion
        End Get
        Set(value As String)
            gsLineaConexion = value
        End Set
    End Property

    Property NomCuentaConexion() As String
        Get
            Return gsNomCuentaConexion
        End Get
        Set(value As String)
            gsNomCuentaConexion = value
        End Set
    End Property
    ''' <summary>
    ''' Exposed as Decimal over a Double field, like the other Linea amounts, so values pass through
    ''' a Decimal/Double conversion on each access.
    ''' </summary>
    Property LineaVariable1() As Decimal
        Get
            Return gdVariable1
        End Get
        Set(ByVal Value As Decimal)
            gdVariable1 = Value
        End Set
    End Property
    Property LineaTotal() As Decimal
        Get
            Return gdTotal
        End Get
        Set(ByVal Value As Decimal)
            gdTotal = Value
        End Set
    End Property
    Property LineaDisponible() As Decimal
        Get
            Return gdDisponible
        End Get
        Set(ByVal Value As Decimal)
            gdDisponible = Value
        End Set
    End Property
    Property LineaCanje() As Decimal
        Get
            Return gdCanje
        End Get
        Set(ByVal Value As Decimal)
            gdCanje = Value
        End Set
    End Property
    Property LineaFechaActual() As Date
        Get
            Return gdFechaActual
        End Get
        Set(ByVal Value As Date)
            gdFechaActual = Value
        End Set
    End Property
    Property LineaFechaPago() As Date
        Get
            Return gdFechaPago
        End Get
        Set(ByVal Value As Date)
            gdFechaPago = Value
        End Set
    End Property

    Property IdCuenta() As Long
        Get
            Return Me.glIdCuenta
        End Get
        Set(ByVal Value As Long)
            Me.glIdCuenta = Value
        End Set
    End Property
    Property Categoria() As String
        Get
            Return Me.gsCategoria
        End Get
        Set(ByVal Value As String)
            Me.gsCategoria = Value
        End Set
    End Property
    Property Nombre() As String
        Get
            Return Me.gsNombre
        End Get
        Set(ByVal Value As String)
            Me.gsNombre = Value
        End Set
    End Property
    Property Naturaleza() As String
        Get
            Return Me.gsNaturaleza
        End Get
        Set(ByVal Value As String)
            Me.gsNaturaleza = Value
        End Set
    End Property
    Property Ref1() As String
        Get
            Return Me.gsRef1
        End Get
        Set(ByVal Value As String)
            Me.gsRef1 = Value
        End Set
    End Property
    Property Ref2() As String
        Get
            Return Me.gsRef2
        End Get
        Set(ByVal Value As String)
            Me.gsRef2 = Value
        End Set
    End Property
    Property Ref3() As String
        Get
            Return Me.gsRef3
        End Get
        Set(ByVal Value As String)
            Me.gsRef3 = Value
        End Set
    End Property
    Property Ref4() As String
        Get
            Return Me.gsRef4
        End Get
        Set(ByVal Value As String)
            Me.gsRef4 = Value
        End Set
    End Property
    Property Numero() As String
        Get
            Return Me.gsNumero
        End Get
        Set(ByVal Value As String)
            Me.gsNumero = Value
        End Set
    End Property
    Property Tipo() As String
        Get
            Return Me.gsTipo
        End Get
        Set(ByVal Value As String)
            Me.gsTipo = Value
        End Set
    End Property
    Property Moneda() As String
        Get
            Return Me.gsMoneda
        End Get
        Set(ByVal Value As String)
            Me.gsMoneda = Value
        End Set
    End Property
    Property Conversion() As String
        Get
            Return Me.gsConversion
        End Get
        Set(ByVal Value As String)
            Me.gsConversion = Value
        End Set
    End Property
    ''' <summary>
    ''' Changing this only alters the object; CUENTAS is written when an Actualizar or Recalcula
    ''' method runs.
    ''' </summary>
    Property Saldo() As Decimal
        Get
            Return Me.gdSaldo
        End Get
        Set(ByVal Value As Decimal)
            Me.gdSaldo = Value
        End Set
    End Property
    Property UltTasa() As Decimal
        Get
            Return Me.gdUltTasa
        End Get
        Set(ByVal Value As Decimal)
            Me.gdUltTasa = Value
        End Set
    End Property
    Property UltCosto() As Decimal
        Get
            Return gdUltCosto
        End Get
        Set(ByVal Value As Decimal)
            gdUltCosto = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds an account from explicit values; the id actually used comes from sIdCuenta, converted
    ''' to Long, and the default "-1" makes the constructor throw, so callers must always pass a
    ''' real id. With bInserta left True, the private Insertar runs at once and its RESPUESTA result
    ''' is discarded, so a failed insert is only visible in the trace log.
    ''' </summary>
    Public Sub New(ByVal isConexion As String,
                   ByVal isIdKatios As String,
                   ByVal isIdCuenta As String,
                   ByVal isNombre As String,
                   ByVal isCategoria As String,
                   ByVal idSaldo As Double,
                   ByVal idFechaInicial As Date,
                   ByVal idSaldoIncial As Double,
                   ByVal isRef2 As String,
                   ByVal isRef1 As String,
                   ByVal isNumero As String,
                   ByVal isMoneda As String,
                   ByVal isConversion As String,
                   ByVal isTipo As String,
                   ByVal idUltTasa As Decimal,
                   ByVal isRef3 As String,
                   ByVal isRef4 As String,
                   ByVal isRef5 As String,
                   ByVal isTDocUsu As String,
                   ByVal isNDocUsu As String,
                   Optional ByVal bInserta As Boolean = True,
                   Optional ByVal sCtaContable As String = "",
                   Optional ByVal sKAsociado As String = "",
                   Optional ByVal sIdCuenta As String = "-1",
                   Optional ByVal sEstado As String = "Abierta")

        Dim sNaturaleza As String
        ' Starts tracing through the shared form singleton before any other work, so trace output
        ' from the insert below has somewhere to go.
        FormFicherosSingleton.GetInstance.iniciarTrace()
        Me.IdCuenta = sIdCuenta
        If Me.IdCuenta = -1 Then
            Throw New Exception("Error Consultando Cuenta")
        End If
        ' Example: category "2105" starts with "2" and makes the account credit-natured ("C");
        ' "1105" gives "D"; "3105" matches no case and leaves the nature unset.
        sNaturaleza = Left(isCategoria, 1)
        Select Case sNaturaleza
            Case "1"
                gsNaturaleza = "D"
            Case "2"
                gsNaturaleza = "C"
            Case "4"
                gsNaturaleza = "C"
            Case "5"
                gsNaturaleza = "D"
            Case "6"
                gsNaturaleza = "D"
            Case "7"
                gsNaturaleza = "D"
            Case "8"
                gsNaturaleza = "D"
            Case "9"
                gsNaturaleza = "C"
        End Select
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        gsNombre = isNombre
        gsCategoria = isCategoria
        gdSaldo = idSaldo
        gdUltTasa = idUltTasa
        gdFechaInicial = idFechaInicial
        gdSaldoInicial = idSaldoIncial
        gsRef2 = isRef2
        gsRef1 = isRef1
        gsRef3 = isRef3
        gsRef4 = isRef4
        gsRef5 = isRef5
        gsNumero = isNumero
        gsMoneda = isMoneda
        gsConversion = isConversion
        gsTipo = isTipo
        gsTDocUsu = isTDocUsu
        gsNDocUsu = isNDocUsu
        gsCtaContable = sCtaContable
        gsKAsociada = sKAsociado

        ' Only accounts with a line number seed the line total and current date from the initial
        ' balance and date; otherwise they keep their type defaults.
        If isNumero <> "" Then
            gdTotal = idSaldoIncial
            gdFechaActual = idFechaInicial
        End If
        Me.gsEstado = sEstado
        ' Insertar stores the row with Estado 'Abierta' whatever sEstado holds; gsEstado only
        ' lives in memory.
        If bInserta Then Insertar()
    End Sub
    ''' <summary>
    ''' Builds an account from the attributes of an XML node, then reads its CuentasLinea row,
    ''' matched by IdKatios and Numero, for the line amounts and dates. Nothing is written to the
    ''' database here.
    ''' </summary>
    Public Sub New(ByVal ixNodoDato As XmlNode, ByVal isConexion As String)
        Dim lRegistros As Long
        Dim sSql As String, sError As String
        Dim xmlRetorno As XmlDocument
        Dim xmlNodosRegistro As XmlNodeList
        Dim sPath As String
        Dim xmlAdmin As AdminXml
        Dim sNaturaleza As String
        Dim sFecha As String
        Dim oGsql As New GSQL(isConexion)
        Dim oAdminXml As New AdminXml(ixNodoDato)
        gsConexion = isConexion

        gsIdKatios = oAdminXml.XmlTraerValorAtributo("IdKatios")
        ' The attribute text is converted implicitly to Long, so a missing or non-numeric IdCuenta
        ' makes construction fail here.
        glIdCuenta = oAdminXml.XmlTraerValorAtributo("IdCuenta")
        gsNombre = oAdminXml.XmlTraerValorAtributo("Nombre")
        gsCategoria = oAdminXml.XmlTraerValorAtributo("Categoria")
        gsCtaContable = oAdminXml.XmlTraerValorAtributo("CtaContable")
        gdSaldo = oAdminXml.XmlTraerValorAtributo("Saldo")
        sNaturaleza = Left(gsCategoria, 1)
        Select Case sNaturaleza
            Case "1"
                gsNaturaleza = "D"
            Case "2"
                gsNaturaleza = "C"
            Case "4"
                gsNaturaleza = "C"
            Case "5"
                gsNaturaleza = "D"
            Case "6"
                gsNaturaleza = "D"
            Case "7"
                gsNaturaleza = "D"
            Case "8"
                gsNaturaleza = "D"
            Case "9"
                gsNaturaleza = "C"
        End Select
        ' UltTasa and UltCosto are optional: any failure reading or converting them falls back to
        ' 1 and 0 respectively instead of aborting construction.
        Try
            gdUltTasa = oAdminXml.XmlTraerValorAtributo("UltTasa")
        Catch ex As Exception
            gdUltTasa = 1
        End Try
        Try
            gdUltCosto = oAdminXml.XmlTraerValorAtributo("UltCosto")
        Catch ex As Exception
            gdUltCosto = 0
        End Try
        ' An empty FechaInicial keeps the 2000/01/01 default; a non-empty one is converted by the
        ' implicit String-to-Date conversion and fails the constructor if it cannot be parsed.
        sFecha = oAdminXml.XmlTraerValorAtributo("FechaInicial")
        gdFechaInicial = "2000/01/01"
        If sFecha <> "" Then
            gdFechaInicial = sFecha
        End If
        ' The local sFecha is reused here to hold the SaldoInicial text; empty means 0.
        sFecha = oAdminXml.XmlTraerValorAtributo("SaldoInicial")
        gdSaldoInicial = 0
        If sFecha <> "" Then
            gdSaldoInicial = sFecha
        End If
        gsRef2 = oAdminXml.XmlTraerValorAtributo("Ref2")
        gsRef1 = oAdminXml.XmlTraerValorAtributo("Ref1")
        gsRef3 = oAdminXml.XmlTraerValorAtributo("Ref3")
        gsRef4 = oAdminXml.XmlTraerValorAtributo("Ref4")
        gsRef5 = oAdminXml.XmlTraerValorAtributo("Ref5")
        gsNumero = oAdminXml.XmlTraerValorAtributo("Numero")
        gsMoneda = oAdminXml.XmlTraerValorAtributo("Moneda")
        gsConversion = oAdminXml.XmlTraerValorAtributo("CuentaConversion")
        gsEstado = oAdminXml.XmlTraerValorAtributo("Estado")
        gsTDocUsu = oAdminXml.XmlTraerValorAtributo("TDoc")
        gsNDocUsu = oAdminXml.XmlTraerValorAtributo("NDoc")
        gsTipo = oAdminXml.XmlTraerValorAtributo("Tipo")
        gdFechaActual = "1990/01/01"
        gdFechaPago = "1990/01/01"
        ' With FOR XML AUTO the result elements are named after the table, which is why the reads
        ' below address /RESPUESTA/cuentaslinea.
        sSql = "Select * from cuentaslinea where Idkatios = '" + SqlTexto(gsIdKatios) + "' and Numero='" + SqlTexto(gsNumero) + "' for xml auto"
        xmlRetorno = oGsql.sql_SeleccionRegistros(sSql, lRegistros, sError)
        ' Line amounts reset to 0 and both line dates to 2000/01/01 before the lookup, so a failed
        ' or empty query leaves these defaults.
        gdDisponible = 0
        gdCanje = 0
        gdTotal = 0
        gdVariable1 = 0
        gdFechaActual = "2000/01/01"
        gdFechaPago = "2000/01/01"
        ' The code treats lRegistros = 0 as a successful read, the same convention used by
        ' ValorConversion and Insertar.
        If lRegistros = 0 Then
            sPath = "/RESPUESTA/cuentas"
            xmlNodosRegistro = xmlRetorno.DocumentElement.SelectNodes(sPath)
            xmlAdmin = New AdminXml(xmlRetorno)
            Try
                ' The dates and the amounts sit in separate Try blocks, so a bad date does not
                ' stop the amounts from loading; inside each block the first failing attribute
                ' stops the ones after it, leaving them at their defaults.
                gdFechaActual = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "FechaActual", False)
                gdFechaPago = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "FechaPago", False)
            Catch ex As Exception

            End Try
            Try
                gdDisponible = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "Disponible", False)
                gdCanje = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "Canje", False)
                gdTotal = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "Total", False)
                gsLineaConexion = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "Conexion", False)
                gsNomCuentaConexion = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "NomCuenta", False)
                gdVariable1 = xmlAdmin.XmlTraerValorAtributo("/RESPUESTA/cuentaslinea", "Variable1", False)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Records a credit of Valor in journal entry ilidDiario. The in-memory balance moves only when
    ''' the currency is "COPESO": down for a D account, up for a C account. Other currencies keep
    ''' gdSaldo unchanged and rely on UltTasa/UltCosto being written alongside it.
    ''' </summary>
    Public Function Credito(ByVal Valor As Double, ByVal ilidDiario As Long) As XmlDocument

        If gsMoneda = "COPESO" Then
            Select Case gsNaturaleza
                Case "D"
                    gdSaldo = gdSaldo - Valor
                Case "C"
                    gdSaldo = gdSaldo + Valor
            End Select
        Else
        End If
        ' DBCR code 1 marks a credit for Actualizar, which stores it in DETALLE.Credito.
        Return Actualizar(ilidDiario, 1, Valor)
    End Function
    ''' <summary>
    ''' Records a debit; unlike Credito it moves the in-memory balance for every currency, up for D
    ''' and down for C, then hands off with DBCR code 2.
    ''' </summary>
    Public Function Debito(ByVal Valor As Decimal, ByVal ilidDiario As Long) As XmlDocument
        Select Case gsNaturaleza
            Case "D"
                gdSaldo = gdSaldo + Valor
            Case "C"
                gdSaldo = gdSaldo - Valor
        End Select
        Return Actualizar(ilidDiario, 2, Valor)
    End Function
    ''' <summary>
    ''' Returns the conversion factor for this account: the Total stored on the CuentasLinea row
    ''' whose Numero equals the Conversion account number. Example: Total 4100.5 read with status 0
    ''' returns 4100.5; a Total of 0, a negative Total, a non-zero status or any exception returns
    ''' 1.
    ''' </summary>
    Public Function ValorConversion() As Decimal
        Dim lRegistros As Long
        Dim sSql As String
        Dim sError As String
        Dim oGsql As New GSQL(gsConexion)
        Dim dTotal As Decimal
        ValorConversion = 1
        ' With no conversion account configured the factor is simply 1 and no query runs.
        If gsConversion <> "" Then
            sSql = "SELECT Total FROM CuentasLinea WHERE IdKatios='" + SqlTexto(gsIdKatios) + "' AND Numero ='" + SqlTexto(gsConversion) + "' "
            Try
                dTotal = oGsql.sql_SeleccionValor(sSql, lRegistros, sError)
            Catch ex As Exception
                Return 1
            End Try
            If lRegistros = 0 And dTotal > 0 Then
                ValorConversion = dTotal
            Else

                ValorConversion = 1
            End If

        End If
    End Function

    ''' <summary>
    ''' Rebuilds the account from its history: every detail row of a diario in state 'OK' is
    ''' replayed in fechaefectiva order. Credit rows feed a running quantity and a weighted average
    ''' cost. Other rows are bridge rows that compute an exchange difference and write it onto the
    ''' difference account's row in the same diario. Failures of the individual updates are not
    ''' reported to the caller.
    ''' </summary>
    Public Function Recalcula(ByVal isCtaDiferencia As String) As XmlDocument
        Dim lRegistros As Long
        Dim sSql As String
        Dim sError As String
        Dim oGsql As New GSQL(gsConexion)
        Dim sT As String
        Dim xmlRet As New XmlDocument
        Dim xmlRetorno As New XmlDocument
        Dim bTienePuente As Boolean
        Dim xmlNodosRegistro As XmlNodeList
        Dim xmlDetalle As XmlNode
        Dim iDBCR As Integer
        Dim dValor As Decimal
        Dim dCtoPromedio As Decimal
        Dim dTasa As Decimal
        Dim lIdDiario As Long
        Dim lIdDetalle As Long
        Dim dSaldo As Decimal
        Dim dDiferencia As Decimal
        Dim dVblCambio As Decimal
        Dim dCosto As Decimal
        Dim lConversion As Long
        Dim xmlDiferencia As XmlDocument

        ' Quantity, average and rate all start at zero, so the first credit row sets the average
        ' to its own rate.
        dSaldo = 0
        dCtoPromedio = 0
        dTasa = 0
        dVblCambio = 0
        ' FOR XML RAW returns one <row> element per detail line with these aliased columns as
        ' attributes.
        sT = "select detalle.DBCR as DBCR, detalle.Valor as Valor, Diario.Tasa as Tasa, diario.IdDiario as IdDiario, detalle.IdDetalle as IdDetalle from diario, detalle where diario.idTrxEstado = 'OK' and diario.iddiario = detalle.iddiario and detalle.idcuenta = '" & glIdCuenta & "' order by fechaefectiva for xml raw"
        xmlRetorno = oGsql.sql_SeleccionRegistros(sT, lRegistros, sError)
        xmlNodosRegistro = xmlRetorno.DocumentElement.SelectNodes("/RESPUESTA/row")
        For Each xmlDetalle In xmlNodosRegistro
            ' A row whose attributes fail to convert is skipped silently, yet the updates below
            ' still run with the values left from the previous row.
            Try
                iDBCR = Trim(xmlDetalle.Attributes("DBCR").InnerText)
                dValor = Trim(xmlDetalle.Attributes("Valor").InnerText)
                dTasa = Trim(xmlDetalle.Attributes("Tasa").InnerText)
                lIdDiario = Trim(xmlDetalle.Attributes("IdDiario").InnerText)
                lIdDetalle = Trim(xmlDetalle.Attributes("IdDetalle").InnerText)
                bTienePuente = False
                If iDBCR = 1 Then
                    ' When the running quantity plus this amount is zero, the average restarts at
                    ' this row's rate.
                    If dSaldo + dValor = 0 Then
                        dCtoPromedio = dTasa
                    Else
                        ' Example: 10 units at rate 3000 give average 3000 and quantity 10; a
                        ' second credit of 5 at 3300 gives (10*3000 + 5*3300) / 15 = 3100, rounded
                        ' to 6 decimals, and quantity 15.
                        dCtoPromedio = Math.Round(((dSaldo * dCtoPromedio) + (dValor * dTasa)) / (dSaldo + dValor), 6)
                    End If
                    dSaldo = dSaldo + dValor
                Else
                    'Puente contable
                    bTienePuente = True
                    dDiferencia = 0
                    ' The stored value is sign-flipped before use; a bridge row stored as -4 is
                    ' handled as 4 and lowers the quantity from 15 to 11.
                    dValor = dValor * (-1)
                    ' Categories starting with 1 or 4 keep the sign of (rate - average) * amount;
                    ' all others invert it. Example: 4 units at rate 3200 against average 3100
                    ' gives 400.00, or -400.00 for other categories. An empty category makes
                    ' Substring throw, which the empty Catch swallows.
                    If gsCategoria.Substring(0, 1) = "1" Or gsCategoria.Substring(0, 1) = "4" Then
                        dDiferencia = Math.Round(((dValor * dTasa) - (dValor * dCtoPromedio)), 2)
                    Else
                        dDiferencia = Math.Round(((dValor * dTasa) - (dValor * dCtoPromedio)), 2) * (-1)
                    End If
                    dSaldo = dSaldo - dValor
                End If
            Catch ex As Exception

            End Try
            ' Every processed row, credit or bridge, is stamped with the average as it stands
            ' after that row.
            sSql = "UPDATE detalle set CtoPromedio = " & dCtoPromedio
            sSql = sSql & "  where IdDetalle =" & lIdDetalle & ""
            If oGsql.SQL_EjecutaSentencia(sSql, lRegistros, sError) Then

            Else

            End If
            ' The difference goes to both Credito and Valor of the difference account's row in the
            ' same diario, so the sum below picks it up.
            If bTienePuente = True Then
                sSql = "UPDATE detalle set Credito = " & dDiferencia
                sSql = sSql & ", Valor = " & dDiferencia
                sSql = sSql & "  where IdDiario =" & lIdDiario & " and IdCuenta= '" & SqlTexto(isCtaDiferencia) & "'"
                If oGsql.SQL_EjecutaSentencia(sSql, lRegistros, sError) Then

                Else

                End If
            End If
        Next
        Dim sValor As String
        ' The difference account's balance is replaced by the sum of all its detail values in 'OK'
        ' diarios, including the ones just rewritten.
        sSql = "select  sum(detalle.Valor) as Suma from diario, detalle where diario.idTrxEstado = 'OK' and diario.iddiario = detalle.iddiario and detalle.idcuenta = '" + SqlTexto(isCtaDiferencia) + "' "
        sValor = oGsql.sql_SeleccionValor(sSql, lRegistros, sError)
        sSql = "UPDATE cuentas set Saldo = " + sValor
        sSql = sSql + "  where IdCuenta ='" + SqlTexto(isCtaDiferencia) + "'"
        If oGsql.SQL_EjecutaSentencia(sSql, lRegistros, sError) Then

        Else

        End If
        ' UltTasa ends up as the rate of the last row in date order, UltCosto as the final
        ' average, and Saldo as the replayed quantity, replacing whatever CUENTAS held.
        sSql = "UPDATE cuentas set UltCosto = " & dCtoPromedio
        sSql = sSql & " , UltTasa = " & dTasa
        sSql = sSql & " , Saldo = " & dSaldo
        sSql = sSql & "  where IdCuenta =" & glIdCuenta & ""
        If oGsql.SQL_EjecutaSentencia(sSql, lRegistros, sError) Then

        Else

        End If

    End Function
    ''' <summary>
    ''' Returns the IdDiario of this account's most recent detail row by fechaefectiva; unlike
    ''' Recalcula it does not filter on the diario state.
    ''' </summary>
    Public Function IdDiarioUltimaTransaccion() As Long
        Dim lRegistros As Long
        Dim sSql As String
        Dim sError As String
        Dim oGsql As New GSQL(gsConexion)
        Dim dTotal As Decimal
        sSql = "select top 1 diario.IdDiario from diario, detalle where diario.iddiario = detalle.iddiario and detalle.idcuenta = '" & glIdCuenta & "' order by fechaefectiva desc "
        IdDiarioUltimaTransaccion = oGsql.sql_SeleccionValor(sSql, lRegistros, sError)
    End Function
    ''' <summary>
    ''' Inserts this account into CUENTAS on the caller's SqlCommand and then reads back its id.
    ''' Returns 00000 with the id, 10003 when the insert fails or 10009 when the id cannot be read.
    ''' CtaContable and KAsociada are not part of this insert.
    ''' </summary>
    Public Function Insertar(ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim sSql As String
        Dim lRegistros As Long
        Dim sError As String
        Dim oXML As XmlDocument
        Dim oGsql As New GSQL(gsConexion)

        ' Numeric fields are concatenated with &, so their text form follows the current culture's
        ' number format.
        sSql = "INSERT INTO CUENTAS ( IdKatios, idCuenta, Categoria, Nombre, Saldo, Ref2, Ref1, Ref3, Ref4, Ref5, Numero, FechaInicial, SaldoInicial, Moneda, CuentaConversion, Tipo, UltTasa, TDoc , NDoc, Estado ) Values ("
        sSql = sSql + "'" + SqlTexto(gsIdKatios) + "',"
        sSql = sSql & "'" & Me.IdCuenta & "',"
        sSql = sSql + "'" + SqlTexto(gsCategoria) + "',"
        sSql = sSql + "'" + SqlTexto(gsNombre) + "',"
        sSql = sSql & "" & gdSaldo & ","
        sSql = sSql + "'" + SqlTexto(gsRef2) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef1) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef3) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef4) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef5) + "',"
        sSql = sSql + "'" + SqlTexto(gsNumero) + "',"
        sSql = sSql + "'" + Format(gdFechaInicial, "yyyy/MM/dd HH:mm:ss") + "',"
        sSql = sSql & "" & gdSaldoInicial & ","
        sSql = sSql + "'" + SqlTexto(gsMoneda) + "',"
        sSql = sSql + "'" + SqlTexto(gsConversion) + "',"
        sSql = sSql + "'" + SqlTexto(gsTipo) + "',"
        sSql = sSql & "" & gdUltTasa & ","
        sSql = sSql + "'" + SqlTexto(gsTDocUsu) + "',"
        sSql = sSql + "'" + SqlTexto(gsNDocUsu) + "',"
        sSql = sSql + "'Abierta')"

        oXML = New XmlDocument
        Dim sRespuesta As String
        ' Both failure paths put the status count and the GSQL message text into DESCRIPCION and
        ' log the message through the trace singleton.
        If oGsql.SQL_EjecutaSentencia(sSql, oCmdEjecutar, lRegistros, sRespuesta) = False Then
            oXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lRegistros & sRespuesta & "</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(1, "ERROR DE CREAR CUENTA  : " + sRespuesta, "sALIO")
            Return oXML
        Else
            Dim lIdCuenta As Long
            ' Looks the row up by IdKatios and Nombre; when several accounts share a name the
            ' descending order puts the highest IdCuenta first.
            sSql = "SELECT IdCuenta FROM Cuentas WHERE IdKatios='" + SqlTexto(gsIdKatios) + "' AND Nombre ='" + SqlTexto(gsNombre) + "' ORDER BY idCuenta DESC"
            lIdCuenta = CLng(oGsql.sql_SeleccionValor(sSql, oCmdEjecutar, lRegistros, sRespuesta))
            ' glIdCuenta is replaced only when the read status is 0 and the id is positive;
            ' otherwise the object keeps the id it was built with.
            If lRegistros = 0 And lIdCuenta > 0 Then
                glIdCuenta = lIdCuenta
                oXML.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & glIdCuenta & "</DESCRIPCION></RESPUESTA>")

                Return oXML
            Else
                Trace.we7Trace.GetInstance.escribir(1, "ERROR DE CREAR CUENTA  : " + sRespuesta, "sALIO")
                oXML.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>" & lRegistros & sRespuesta & "</DESCRIPCION></RESPUESTA>")

                Return oXML
            End If
        End If

    End Function

    ''' <summary>
    ''' Same insert and id read-back as the public Insertar, but on its own connection and also
    ''' storing CtaContable and KAsociada. It is called by the first constructor when bInserta is
    ''' True.
    ''' </summary>
    Private Function Insertar() As XmlDocument
        Dim sSql As String
        Dim lRegistros As Long
        Dim sError As String
        Dim oXML As XmlDocument
        Dim oGsql As New GSQL(gsConexion)

        ' The column list must stay in step with the value order built below, one value per
        ' column, ending with CtaContable and KAsociada.
        sSql = "INSERT INTO CUENTAS ( IdKatios, idCuenta, Categoria, Nombre, Saldo, Ref2, Ref1, Ref3, Ref4, Ref5, Numero, FechaInicial, SaldoInicial, Moneda, CuentaConversion, Tipo, UltTasa, TDoc , NDoc, Estado, CtaContable, KAsociada ) Values ("
        sSql = sSql + "'" + SqlTexto(gsIdKatios) + "',"
        sSql = sSql & "'" & glIdCuenta & "',"
        sSql = sSql + "'" + SqlTexto(gsCategoria) + "',"
        sSql = sSql + "'" + SqlTexto(gsNombre) + "',"
        sSql = sSql & "" & gdSaldo & ","
        sSql = sSql + "'" + SqlTexto(gsRef2) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef1) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef3) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef4) + "',"
        sSql = sSql + "'" + SqlTexto(gsRef5) + "',"
        sSql = sSql + "'" + SqlTexto(gsNumero) + "',"
        sSql = sSql + "'" + Format(gdFechaInicial, "yyyy/MM/dd HH:mm:ss") + "',"
        sSql = sSql & "" & gdSaldoInicial & ","
        sSql = sSql + "'" + SqlTexto(gsMoneda) + "',"
        sSql = sSql + "'" + SqlTexto(gsConversion) + "',"
        sSql = sSql + "'" + SqlTexto(gsTipo) + "',"
        sSql = sSql & "" & gdUltTasa & ","
        sSql = sSql + "'" + SqlTexto(gsTDocUsu) + "',"
        sSql = sSql + "'" + SqlTexto(gsNDocUsu) + "',"
        sSql = sSql + "'Abierta',"
        sSql = sSql + "'" + SqlTexto(gsCtaContable) + "',"
        sSql = sSql + "'" + SqlTexto(gsKAsociada) + "')"

        oXML = New XmlDocument
        Dim sRespuesta As String
        If oGsql.SQL_EjecutaSentencia(sSql, lRegistros, sRespuesta) = False Then
            Trace.we7Trace.GetInstance.escribir(1, "ERROR DE CREAR CUENTA  : " + sRespuesta, "sALIO")
            oXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lRegistros & sRespuesta & "</DESCRIPCION></RESPUESTA>")
            Return oXML
        Else
            Dim lIdCuenta As Long
            sSql = "SELECT IdCuenta FROM Cuentas WHERE IdKatios='" + SqlTexto(gsIdKatios) + "' AND Nombre ='" + SqlTexto(gsNombre) + "' ORDER BY idCuenta DESC"
            lIdCuenta = CLng(oGsql.sql_SeleccionValor(sSql, lRegistros, sRespuesta))
            If lRegistros = 0 And lIdCuenta > 0 Then
                glIdCuenta = lIdCuenta
                oXML.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & glIdCuenta & "</DESCRIPCION></RESPUESTA>")

                Return oXML
            Else
                Trace.we7Trace.GetInstance.escribir(1, "ERROR DE CREAR CUENTA  : " + sRespuesta, "sALIO")
                oXML.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>" & lRegistros & sRespuesta & "</DESCRIPCION></RESPUESTA>")

                Return oXML
            End If
        End If

    End Function
    ''' <summary>
    ''' Writes the in-memory balance to CUENTAS, then adds a DETALLE row for the movement. Returns
    ''' 10004 if the balance update fails, 10003 if the detail insert fails, and 00000 otherwise.
    ''' </summary>
    Private Function Actualizar(ByVal ilIdDiario As Long, ByVal iiDBCR As Integer, ByVal idValor As Double) As XmlDocument
        Dim sSql As String
        Dim lRegistros As Long
        Dim sError As String
        Dim dCredito As Decimal
        Dim dDebito As Decimal
        Dim GSQL As New GSQL(gsConexion)
        Dim oXmlRetorno As New XmlDocument
        Dim oXml As New XmlDocument
        ' COPESO accounts store only the balance. Other currencies also store rate and cost on
        ' credits (DBCR 1), so those values must be set on the object before Credito is called.
        If gsMoneda = "COPESO" Then
            sSql = "UPDATE CUENTAS set Saldo = " & gdSaldo & " where IdCuenta =" & glIdCuenta & ""
        Else
            If iiDBCR = 1 Then
                sSql = "UPDATE CUENTAS set Saldo = " & gdSaldo
                sSql = sSql & " , UltTasa = " & gdUltTasa
                sSql = sSql & " , UltCosto = " & gdUltCosto
                sSql = sSql & "  where IdCuenta =" & glIdCuenta & ""
            Else
                sSql = "UPDATE CUENTAS set Saldo = " & gdSaldo & " where IdCuenta =" & glIdCuenta & ""
            End If
        End If
        ' The detail row is inserted only after the balance update succeeds, so a 10004 result
        ' means no DETALLE row was written.
        If GSQL.SQL_EjecutaSentencia(sSql, lRegistros, sError) Then
            dDebito = 0
            dCredito = 0
            ' Code 2 fills the Debito column and code 1 fills Credito; the other column stays 0,
            ' while Valor always carries the full amount.
            If iiDBCR = 2 Then
                dDebito = idValor
            End If
            If iiDBCR = 1 Then
                dCredito = idValor
            End If
            ' Amounts here are written with the invariant culture so the decimal separator is
            ' always a point; CtoPromedio records the current UltCosto.
            sSql = "INSERT INTO DETALLE ( IdKatios, IdDiario, IdCuenta, DBCR, Valor, Debito, Credito, CtoPromedio ) values ("
            sSql = sSql + "'" + SqlTexto(gsIdKatios) + "',"
            sSql = sSql & "" & ilIdDiario & ","
            sSql = sSql & "" & glIdCuenta & ","
            sSql = sSql & "" & iiDBCR & ","
            sSql = sSql & "" & idValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            sSql = sSql & "" & dDebito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            sSql = sSql & "" & dCredito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            sSql = sSql & "" & gdUltCosto & " )"
            If GSQL.SQL_EjecutaSentencia(sSql, lRegistros, sError) Then
                oXml.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
                Return oXml
            Else
                oXml.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
                Return oXml
            End If
        Else
            oXml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
            Return oXml
        End If
    End Function
    ''' <summary>
    ''' Transactional credit: adjusts the in-memory balance exactly as the two-argument Credito
    ''' does, then runs everything on the caller's SqlCommand. The extra arguments end up in the
    ''' ContaDetalle row.
    ''' </summary>
    Public Function Credito(ByVal Valor As Double, ByVal ilidDiario As Long, ByVal oCmdEjecutar As SqlCommand, ByVal isNDocT As String,
                            ByVal isTDocT As String, ByVal isIDProducto As String, ByVal isMemo As String, ByVal isCtaContable As String, ByVal isCNombre As String,
                            ByVal ilidEncabezado As Long, ByVal isIdDiario As String) As XmlDocument

        If gsMoneda = "COPESO" Then
            Select Case gsNaturaleza
                Case "D"
                    gdSaldo = gdSaldo - Valor
                Case "C"
                    gdSaldo = gdSaldo + Valor
            End Select
        Else
        End If
        Return Actualizar(ilidDiario, 1, Valor, oCmdEjecutar, isNDocT, isTDocT, isIDProducto, isMemo, isCtaContable, isCNombre, ilidEncabezado, isIdDiario)
    End Function
    ''' <summary>
    ''' Adjusts the sign of idValor in place from the first digit of CtaContable; an empty or
    ''' Nothing CtaContable is treated as "1". Digits 1, 5, 6, 7 and 8 negate only for C accounts,
    ''' and 2, 3, 4 and 9 negate only for D accounts. Example: CtaContable "2105" on a D account
    ''' turns 100 into -100; "0" matches no case and leaves the value as it was.
    ''' </summary>
    Public Sub contabilidadSegunContable(ByRef idValor As Double)

        Dim sTmp As String
        If CtaContable Is Nothing OrElse CtaContable.ToCharArray().Length <= 0 Then
            sTmp = 1
        Else
            sTmp = CtaContable.Substring(0, 1)
        End If

        ' sTmp is a String compared against Integer Case values, so the first character is
        ' converted to a number before matching.
        Select Case sTmp
            Case 1, 5, 6, 7, 8
                Select Case gsNaturaleza
                    Case "D"
                        ' Mantienen su valor
                    Case "C"
                        idValor = idValor * (-1)
                End Select
            Case 2, 3, 4, 9
                Select Case gsNaturaleza
                    Case "D"
                        idValor = idValor * (-1)
                    Case "C"
                        '' Mantienen su valor

                End Select
        End Select


    End Sub
    ''' <summary>
    ''' Transactional write used by the second Credito and Debito. It adds a signed amount to the
    ''' stored balance, then, when a diario id is given, adds a ContaDetalle row. Every statement
    ''' runs on oCmdEjecutar. Returns 10004 if the balance update fails, 10003 if the ContaDetalle
    ''' insert fails, and 00000 otherwise.
    ''' </summary>
    Private Function Actualizar(ByVal ilIdDiario As Long, ByVal iiDBCR As Integer, ByVal idValor As Double, ByVal oCmdEjecutar As SqlCommand,
                               ByVal isNDocT As String, ByVal isTDocT As String, ByVal isIDProducto As String, ByVal isMemo As String, ByVal isCtaContable As String,
                               ByVal isCNombre As String, ByVal ilidEncabezado As Long, ByVal isIdDiario As String) As XmlDocument
        Dim sSql As String
        Dim lRegistros As Long
        Dim sError As String
        Dim dCredito As Decimal
        Dim dDebito As Decimal
        Dim dnValor As Double
        Dim GSQL As New GSQL(gsConexion)
        Dim oXmlRetorno As New XmlDocument
        Dim oXml As New XmlDocument
        dCredito = 0
        dDebito = 0
        ' dCredito holds debit amounts and dDebito credit amounts, but the INSERT below writes
        ' dCredito into Debito and dDebito into Credito. So a DBCR 2 amount lands in the Debito
        ' column, as in the other overload.
        If iiDBCR = 2 Then
            dCredito = idValor
        End If
        If iiDBCR = 1 Then
            dDebito = idValor
        End If
        ' dnValor is the amount added to CUENTAS.Saldo; only a debit on a D account or a credit on
        ' a C account goes through contabilidadSegunContable. The other combinations add the
        ' amount with its sign as given.
        dnValor = idValor
        Select Case gsNaturaleza
            Case "D"
                If iiDBCR = 2 Then
                    contabilidadSegunContable(dnValor)
                End If
            Case "C"
                If iiDBCR = 1 Then
                    contabilidadSegunContable(dnValor)
                    ' For credits on C accounts the value written to ContaDetalle.Valor is also
                    ' negated, independently of what contabilidadSegunContable did to dnValor.
                    idValor = idValor * (-1)
                End If
        End Select
        ' The balance is updated relative to the stored value (Saldo + amount), not from gdSaldo.
        ' So the in-memory adjustment done by Credito/Debito does not reach the database on this
        ' path.
        sSql = "UPDATE CUENTAS set Saldo = Saldo +" & dnValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where IdCuenta =" & glIdCuenta & ""
        If GSQL.SQL_EjecutaSentencia(sSql, oCmdEjecutar, lRegistros, sError) Then
            ' A negative diario id means balance-only: the method reports success without writing
            ' ContaDetalle.
            If ilIdDiario < 0 Then
                oXml.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
                Return oXml
            Else
                ' An empty or missing product id is stored as 0.
                If Trim(isIDProducto).Equals(String.Empty) Then
                    isIDProducto = "0"
                End If
                ' Estado is written empty and Retoma as NULL; IdDiario and IDPrestamo are stored
                ' as quoted text taken from isIdDiario and the product id.
                sSql = "INSERT INTO ContaDetalle ( IdKatios, IdEncabezado, IdCuenta, Valor, Debito, Credito,NDocT, TDocT,Memo,NombreCuenta,CuentaContable, Estado, Retoma, IdDiario, IDPrestamo ) values ("
                sSql = sSql + "'" + SqlTexto(gsIdKatios) + "',"
                sSql = sSql & "" & ilidEncabezado & ","
                sSql = sSql & "" & glIdCuenta & ","
                sSql = sSql & "" & idValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                sSql = sSql & "" & dCredito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                sSql = sSql & "" & dDebito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                sSql = sSql + "'" + SqlTexto(isNDocT) + "', "
                sSql = sSql + "'" + SqlTexto(isTDocT) + "', "
                sSql = sSql + "'" + SqlTexto(isMemo) + "', "
                sSql = sSql + "'" + SqlTexto(isCNombre) + "', "
                sSql = sSql + "'" + SqlTexto(isCtaContable) + "', "
                sSql = sSql + "'', "
                sSql = sSql + "NULL, "
                sSql = sSql + "'" + SqlTexto(isIdDiario) + "', "
                sSql = sSql + "'" + SqlTexto(isIDProducto) + "' )"
                If GSQL.SQL_EjecutaSentencia(sSql, oCmdEjecutar, lRegistros, sError) Then
                    oXml.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
                    Return oXml
                Else
                    oXml.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
                    Return oXml
                End If
            End If
        Else
            oXml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
            Return oXml
        End If
    End Function
    ''' <summary>
    ''' Transactional debit: moves the in-memory balance up for D and down for C for every currency,
    ''' then passes DBCR code 2 to the transactional Actualizar.
    ''' </summary>
    Public Function Debito(ByVal Valor As Decimal, ByVal ilidDiario As Long, ByVal oCmdEjecutar As SqlCommand, ByVal isNDocT As String,
                           ByVal isTDocT As String, ByVal isIDProducto As String, ByVal isMemo As String, ByVal isCtaContable As String,
                           ByVal isCNombre As String, ByVal ilidEncabezado As Long, ByVal isIdDiario As String) As XmlDocument
        Select Case gsNaturaleza
            Case "D"
                gdSaldo = gdSaldo + Valor
            Case "C"
                gdSaldo = gdSaldo - Valor
        End Select
        Return Actualizar(ilidDiario, 2, Valor, oCmdEjecutar, isNDocT, isTDocT, isIDProducto, isMemo, isCtaContable, isCNombre, ilidEncabezado, isIdDiario)
    End Function
    ''' <summary>
    ''' Same replay as the other Recalcula, but on the caller's SqlCommand and stricter about
    ''' errors. A failed read throws "Consulta sin datos", a bad row rethrows its exception, and the
    ''' first failed UPDATE or sum read returns a 10004 document. Updates already run on the command
    ''' by then are left to the caller.
    ''' </summary>
    Public Function Recalcula(ByVal isCtaDiferencia As String, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim lRegistros As Long
        Dim sSql As String
        Dim sError As String
        Dim oGsql As New GSQL(gsConexion)
        Dim sT As String
        Dim xmlRet As New XmlDocument
        Dim iDBCR As Integer
        Dim dValor As Decimal
        Dim dCtoPromedio As Decimal
        Dim dTasa As Decimal
        Dim lIdDiario As Long
        Dim lIdDetalle As Long
        Dim dSaldo As Decimal
        Dim dDiferencia As Decimal
        Dim dVblCambio As Decimal
        Dim dCosto As Decimal
        Dim lConversion As Long
        Dim xmlDiferencia As XmlDocument
        Dim xmlRetorno As New XmlDocument
        Dim bTienePuente As Boolean
        Dim xmlNodosRegistro As XmlNodeList
        Dim xmlDetalle As XmlNode
        Dim xmlRespuesta As New XmlDocument

        dSaldo = 0
        dCtoPromedio = 0
        dTasa = 0
        dVblCambio = 0
        sT = "select detalle.DBCR as DBCR, detalle.Valor as Valor, Diario.Tasa as Tasa, diario.IdDiario as IdDiario, detalle.IdDetalle as IdDetalle from diario, detalle where diario.idTrxEstado = 'OK' and diario.iddiario = detalle.iddiario and detalle.idcuenta = '" & glIdCuenta & "' order by fechaefectiva for xml raw"
        xmlRetorno = oGsql.sql_SeleccionRegistros(sT, oCmdEjecutar, lRegistros, sError)
        ' Only a read status of 0 lets the replay start; any other status throws instead of
        ' returning an error document.
        If lRegistros = 0 Then
            xmlNodosRegistro = xmlRetorno.DocumentElement.SelectNodes("/RESPUESTA/row")
            For Each xmlDetalle In xmlNodosRegistro
                Try
                    ' Same row parsing and average-cost arithmetic as the first Recalcula; see the
                    ' worked numbers there.
                    iDBCR = Trim(xmlDetalle.Attributes("DBCR").InnerText)
                    dValor = Trim(xmlDetalle.Attributes("Valor").InnerText)
                    dTasa = Trim(xmlDetalle.Attributes("Tasa").InnerText)
                    lIdDiario = Trim(xmlDetalle.Attributes("IdDiario").InnerText)
                    lIdDetalle = Trim(xmlDetalle.Attributes("IdDetalle").InnerText)
                    bTienePuente = False
                    If iDBCR = 1 Then
                        If dSaldo + dValor = 0 Then
                            dCtoPromedio = dTasa
                        Else
                            dCtoPromedio = Math.Round(((dSaldo * dCtoPromedio) + (dValor * dTasa)) / (dSaldo + dValor), 6)
                        End If
                        dSaldo = dSaldo + dValor
                    Else
                        'Puente contable
                        bTienePuente = True
                        dDiferencia = 0
                        dValor = dValor * (-1)
                        If gsCategoria.Substring(0, 1) = "1" Or gsCategoria.Substring(0, 1) = "4" Then
                            dDiferencia = Math.Round(((dValor * dTasa) - (dValor * dCtoPromedio)), 2)
                        Else
                            dDiferencia = Math.Round(((dValor * dTasa) - (dValor * dCtoPromedio)), 2) * (-1)
                        End If
                        dSaldo = dSaldo - dValor
                    End If
                Catch ex As Exception
                    ' Unlike the first version, a row that cannot be parsed aborts the whole
                    ' recalculation.
                    Throw ex

                End Try
                sSql = "UPDATE detalle set CtoPromedio = " & dCtoPromedio
                sSql = sSql & "  where IdDetalle =" & lIdDetalle & ""
                ' lRegistros and sError are reused by each statement, so the 10004 description
                ' shows the status of the statement that just failed.
                If oGsql.SQL_EjecutaSentencia(sSql, oCmdEjecutar, lRegistros, sError) Then

                Else
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
                    Return xmlRespuesta
                End If
                If bTienePuente = True Then
                    sSql = "UPDATE detalle set Credito = " & dDiferencia
                    sSql = sSql & ", Valor = " & dDiferencia
                    sSql = sSql & "  where IdDiario =" & lIdDiario & " and IdCuenta= '" & SqlTexto(isCtaDiferencia) & "'"
                    If oGsql.SQL_EjecutaSentencia(sSql, oCmdEjecutar, lRegistros, sError) Then

                    Else
                        xmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
                        Return xmlRespuesta
                    End If
                End If
            Next
        Else
            Throw New Exception("Consulta sin datos")
        End If
        Dim sValor As String
        sSql = "select  sum(detalle.Valor) as Suma from diario, detalle where diario.idTrxEstado = 'OK' and diario.iddiario = detalle.iddiario and detalle.idcuenta = '" + SqlTexto(isCtaDiferencia) + "' "
        sValor = oGsql.sql_SeleccionValor(sSql, oCmdEjecutar, lRegistros, sError)
        ' A non-zero read status on the sum stops before either account's balance is overwritten.
        If lRegistros <> 0 Then
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
        End If
        sSql = "UPDATE cuentas set Saldo = " + sValor
        sSql = sSql + "  where IdCuenta ='" + SqlTexto(isCtaDiferencia) + "'"
        If oGsql.SQL_EjecutaSentencia(sSql, oCmdEjecutar, lRegistros, sError) Then

        Else
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
        End If
        ' Runs last, after the difference account's balance has been written, so both accounts
        ' reflect the same replay.
        sSql = "UPDATE cuentas set UltCosto = " & dCtoPromedio
        sSql = sSql & " , UltTasa = " & dTasa
        sSql = sSql & " , Saldo = " & dSaldo
        sSql = sSql & "  where IdCuenta =" & glIdCuenta & ""
        If oGsql.SQL_EjecutaSentencia(sSql, oCmdEjecutar, lRegistros, sError) Then

        Else
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lRegistros & sError & "</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
        End If

    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal; for example a'b
    ''' becomes a''b. Nothing is returned unchanged and is joined into the statement as empty text.
    ''' </summary>
    Private Shared Function SqlTexto(ByVal isValor As String) As String
        If isValor Is Nothing Then
            Return isValor
        End If
        Return isValor.Replace("'", "''")
    End Function

End Class
