' Loads, computes and saves one loan row of the Prestamos table, working through GSQL for SQL
' access and AdminXml for reading the returned XML. The loading constructors fill the private
' fields from one row and then run CalcularCuota, while the two-argument constructor starts an
' empty object that Salvar inserts. CalcularCuota picks a formula by loan type code and sets the
' installment value and its interest and capital parts from the rate, counts, counter and
' outstanding balance; Salvar in insert mode, Actualizar, both reversals and the NumeroCuota
' setter also call it. ReversarPago and ReversarDesembolso only step back from the latest state
' and persist through Salvar, and the overloads that take a SqlCommand run their SQL on the
' caller's command. Listado and Listado_Clasificado return loan lists, the latter grouping active
' fixed-installment loans by due status through BuscarEstado and caching journal rows in axMovPago
' for BuscarPago.
Imports PrisaDex
Public Class Prestamo
    ''' <summary>
    ''' Connection string handed to every GSQL instance the class creates.
    ''' </summary>
    Private gsConexion As String
    ''' <summary>
    ''' IdKatios value that scopes the queries and writes; Listado drops this filter when Aplicacion
    ''' is "WPE7" and this value is "CC".
    ''' </summary>
    Private gsIdKatios As String
    ''' <summary>
    ''' Read only by Listado, where the value "WPE7" switches to filtering by the borrower's TDoc
    ''' and NDoc.
    ''' </summary>
    Private gsAplicacion As String
    
   ''' <summary>
   ''' Picks INSERT (True) or UPDATE (False) in both Salvar overloads; only the two-argument
   ''' constructor sets it True, and the loading constructors leave it False even when their read
   ''' fails.
   ''' </summary>
   Private asInsert As Boolean
    Private asTDoc As String
    Private asNDoc As String
    Private asProducto As String
    Private asLinea As String
    ''' <summary>
    ''' Written only into the ctivo column by the INSERT statements.
    ''' </summary>
    Private adCtivo As Decimal
    Private asPrestarDinero As Boolean
    Private asDescripcion As String
    Private afFechaEfectiva As Date
    ''' <summary>
    ''' Initial capital; it is a Double while the other amounts are Decimal, so CalcularCuota mixes
    ''' the two types in its arithmetic.
    ''' </summary>
    Private adCapital As Double
    ''' <summary>
    ''' Rate as a percentage applied per installment: CalcularCuota divides it by 100, so 2 means
    ''' 0.02.
    ''' </summary>
    Private adInteres As Decimal
    Private adInteresMora As Decimal
    ''' <summary>
    ''' Number of installments; it is the exponent of the annuity formula, the divisor of the
    ''' zero-rate and DTF branches, and the limit past which Salvar marks a loan TERMINADO.
    ''' </summary>
    Private aiCuotas As Integer
    ''' <summary>
    ''' Term; the Variable and Int Mes branches treat the installment whose number equals it as the
    ''' final one, and the PFIJASEG branch divides adHVPTotal by it.
    ''' </summary>
    Private aiPlazo As Integer
    ''' <summary>
    ''' Journal rows filled by Listado_Clasificado and searched by BuscarPago, which uses its
    ''' DocumentElement directly, so the listing has to run first.
    ''' </summary>
    Private axMovPago As New Xml.XmlDocument
    Private axSolidarios As New Xml.XmlDocument
    ''' <summary>
    ''' CalcularCuota's zero-rate branches read ChildNodes(0) without a check, so a root element
    ''' must exist there; when that root has children, the first and second must both carry a Valor
    ''' attribute.
    ''' </summary>
    Private axCExtras As New Xml.XmlDocument
    ''' <summary>
    ''' Filled only for PAVAL loans by the constructor without a command, with an empty
    ''' AmortizacionVenta root when the read fails.
    ''' </summary>
    Private axAmortizacion As New Xml.XmlDocument
    Private asTipoPrestamo As String
    ''' <summary>
    ''' Key of the loan in Prestamos and, in Actualizar, also the IdCuenta of its account row; 0
    ''' marks a constructor whose read failed.
    ''' </summary>
    Private alIdPrestamo As Long
    Private asEstado, asSubEstado As String
    ''' <summary>
    ''' Number of the installment now due; new loans start at 1, ReversarPago steps it back by one,
    ''' ReversarDesembolso needs it to be 1, and Salvar compares it with aiCuotas to finish the
    ''' loan.
    ''' </summary>
    Private aiNumeroCuota As Integer
    ''' <summary>
    ''' Once positive, the fixed-installment branches of CalcularCuota keep it as it is and only
    ''' recompute the interest and capital split.
    ''' </summary>
    Private adValorCuota As Decimal
    Private adValorInteresCuota As Decimal
    Private adValorCapitalCuota As Decimal
    ''' <summary>
    ''' 0 rounds computed installments to two decimals; any other value rounds to whole units and
    ''' then nudges a last digit of 9 or 1 to the nearest multiple of ten.
    ''' </summary>
    Private aiAproximacion As Integer
    Private adFechaSaldo As Date
    ''' <summary>
    ''' Outstanding capital; loaded from CapitalActual, or set to adCapital while the loan is
    ''' CREADO, and used as the interest base by several CalcularCuota branches.
    ''' </summary>
    Private adValorSaldoPrestamo As Decimal
    Private adSEGFactor As Decimal
    Private asSEGTApl, asEmpresa As String
    Private adValorAdmin As Decimal
    Private aiFAdminIncluido As Integer
    ''' <summary>
    ''' Used only by the PFIJASEG/CFIJASEG branch of CalcularCuota and stored as-is by the INSERT
    ''' and Actualizar statements.
    ''' </summary>
    Private adHVPTotal, adHVPParcial As Decimal
    Private adHVAdmin As Decimal
    Private adHVPlazo As Integer
    Private aiCuotasVencidas As Integer
    Private gsAsociado1 As String
    Private gsAsociado2 As String
    Private gsAsociado3 As String
    Private gsSolicitud As String
    ''' <summary>
    ''' Stored as ClaIntereses; both listings join it to Cuentas.IdCuenta to add the account Nombre,
    ''' so a loan whose value matches no account drops out of them.
    ''' </summary>
    Private adClasificacionIntereses As Long
    Private gsAcreedorP As String
    Private gsFondeador As String
    Private gsPGCodigo As String
    Private gsOFCodigo As String
    Private gsKAsociada As String
    Private gsComercial As String
    ''' <summary>
    ''' XML text with GRUPO and ESTRUCTURA children that registrarAdicionales turns into capture
    ''' rows; an empty value skips that step.
    ''' </summary>
    Private gsAdicionales As String
    '
    '----Constructor de la clase, con la conexion y la identificacion del cliente 
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        ' Prepares a new loan for insertion: no row is read, the counter starts at the first
        ' installment and asInsert routes Salvar to the INSERT branch, so every other value has to
        ' come through the properties.
        gsIdKatios = isIdKatios
        gsConexion = isConexion
        alIdPrestamo = 0
        aiNumeroCuota = 1
        asInsert = True
    End Sub
    ''' <summary>
    ''' Loads one existing loan by IdKatios and IdPrestamo, recomputes its installment and, for
    ''' PAVAL loans, also loads the sale amortization rows.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String, ByVal isIdPrestamo As String)
        Dim lError As Long
        Dim oDatos As New GSQL(isConexion)
        Dim xDoc As New Xml.XmlDocument
        Dim aReturn As String
        Dim oAdmin As AdminXml
        Dim asError As String

        ' SqlTexto doubles single quotes in the IdKatios text, while CLng raises an exception out
        ' of the constructor when isIdPrestamo is not numeric.
        aReturn = "SELECT * FROM PRESTAMOS WHERE IDKATIOS ='" & SqlTexto(isIdKatios) & "' and IdPrestamo=" & CLng(isIdPrestamo) & " for xml auto"
        '
        xDoc = oDatos.sql_SeleccionRegistros(aReturn, lError, asError)

        ' On a failed read only alIdPrestamo is set to 0; gsConexion and gsIdKatios stay unset
        ' here, unlike the overload that takes a command.
        If lError = 0 Then
            oAdmin = New AdminXml(xDoc)
            If lError = 0 Then
                asInsert = False
                gsConexion = isConexion
                gsIdKatios = isIdKatios
                ' Attribute values come back as text and VB converts them implicitly to each
                ' field's type, so text that does not parse as that type raises an exception out
                ' of the constructor.
                asPrestarDinero = CBool(Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "PrestarDinero", False)))
                asTDoc = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "TDoc", False))
                asNDoc = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "NDoc", False))
                asDescripcion = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Descripcion", False))
                afFechaEfectiva = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "FechaInicio", False))
                adCapital = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "CapitalInicial", False))
                adInteres = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Interes", False))
                adInteresMora = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "InteresMora", False))
                aiCuotas = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Cuotas", False))
                aiPlazo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Plazo", False))
                asTipoPrestamo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "IdTipoPrestamo", False))
                adValorCuota = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "ValorCuota", False))
                aiNumeroCuota = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "NumeroCuota", False))
                asEstado = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "IdEstado", False))
                asSubEstado = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "subEstado", False))
                adHVPTotal = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVPTotal", True))
                adHVPParcial = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVPParcial", True))
                adHVPlazo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVPLazo", True))
                adHVAdmin = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVAdmin", True))
                adValorCapitalCuota = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "ValorCapitalCuota", True))
                ' A CREADO loan has no payments yet, so its balance is the initial capital instead
                ' of the stored CapitalActual.
                If asEstado = "CREADO" Then
                    adValorSaldoPrestamo = adCapital
                Else
                    adValorSaldoPrestamo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "CapitalActual", True))
                End If
                alIdPrestamo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "IdPrestamo", False))
                adClasificacionIntereses = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "ClaIntereses", False))
                aiCuotasVencidas = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "CuotasVencidas", True))
                ' Runs after every field above is loaded, because it reads the type, rate, counts,
                ' counter and balance; a stored ValorCuota above zero is kept for the
                ' fixed-installment types.
                CalcularCuota()
                End If

        Else
            alIdPrestamo = 0
        End If
        ' When the loan read failed asTipoPrestamo is still Nothing, so this second query only
        ' runs for a loaded PAVAL loan.
        If asTipoPrestamo = "PAVAL" Then
            xDoc = Nothing
            aReturn = "SELECT * FROM AmortizacionVenta WHERE IDKATIOS ='" & SqlTexto(isIdKatios) & "' and IdPrestamo=" & CLng(isIdPrestamo) & " for xml auto"
            '
            xDoc = oDatos.sql_SeleccionRegistros(aReturn, lError, asError)
            If lError = 0 Then
                axAmortizacion = xDoc
            Else
                ' An empty root keeps axAmortizacion a document with an element, so callers
                ' reading it after a failed query still find a DocumentElement.
                axAmortizacion.LoadXml("<AmortizacionVenta/>")
            End If

        End If
    End Sub
    ''' <summary>
    ''' Same load as the constructor without a command, but every query runs on the caller's
    ''' SqlCommand, and the account balance from CUENTAS is read before the loan fields.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String, ByVal isIdPrestamo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand)
        Dim lError As Long
        Dim oDatos As New GSQL(isConexion)
        Dim xDoc As New Xml.XmlDocument
        Dim aReturn As String
        Dim oAdmin As AdminXml
        Dim asError As String

        aReturn = "SELECT * FROM PRESTAMOS WHERE IDKATIOS ='" & SqlTexto(isIdKatios) & "' and IdPrestamo=" & CLng(isIdPrestamo) & " for xml auto"
        '
        xDoc = oDatos.sql_SeleccionRegistros(aReturn, oCmdEjecutar, lError, asError)
        ' Stored before the result check, so later methods have a connection and IdKatios even
        ' when the loan could not be read.
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        If lError = 0 Then
            'Leer el saldo de la Cuenta directamente
            aReturn = "SELECT Saldo FROM CUENTAS WHERE IDKATIOS ='" & SqlTexto(isIdKatios) & "' and IdCuenta='" & SqlTexto(isIdPrestamo) & "' "
            ' This read also decides through lError whether the loan fields below are loaded; if
            ' it fails the object keeps its default values with asInsert False.
            adValorSaldoPrestamo = CDec(oDatos.sql_SeleccionValor(aReturn, oCmdEjecutar, lError, asError))

            oAdmin = New AdminXml(xDoc)
            ' Unlike the other loading constructor, subEstado and ValorCapitalCuota stay at their
            ' defaults here and no amortization rows are loaded for PAVAL loans.
            If lError = 0 Then
                asInsert = False
                asPrestarDinero = CBool(Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "PrestarDinero", False)))
                asTDoc = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "TDoc", False))
                asNDoc = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "NDoc", False))
                asDescripcion = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Descripcion", False))
                afFechaEfectiva = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "FechaInicio", False))
                adCapital = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "CapitalInicial", False))
                adInteres = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Interes", False))
                adInteresMora = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "InteresMora", False))

                aiCuotas = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Cuotas", False))
                aiPlazo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "Plazo", False))
                asTipoPrestamo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "IdTipoPrestamo", False))

                adValorCuota = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "ValorCuota", False))
                aiNumeroCuota = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "NumeroCuota", False))
                ' CapitalActual becomes the balance at this point, and for a CREADO loan adCapital
                ' replaces it again just below.
                adValorSaldoPrestamo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "CapitalActual", False))
                asEstado = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "IdEstado", False))
                adHVPTotal = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVPTotal", True))
                adHVPParcial = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVPParcial", True))
                adHVPlazo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVPLazo", True))
                adHVAdmin = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "HVAdmin", True))
                If asEstado = "CREADO" Then
                    adValorSaldoPrestamo = adCapital
                End If

                alIdPrestamo = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "IdPrestamo", False))
                adClasificacionIntereses = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "ClaIntereses", False))
                aiCuotasVencidas = Trim(oAdmin.XmlTraerValorAtributo("/RESPUESTA/PRESTAMOS", "CuotasVencidas", True))
                CalcularCuota()
            End If

        Else
            alIdPrestamo = 0
        End If
    End Sub
    '
    Function ReversarDesembolso() As Xml.XmlDocument
        ' Undoes a disbursement only while no installment has been paid (counter 1): the state
        ' goes back to CREADO, the installment is recomputed and the loaded row is updated through
        ' Salvar.
        Dim oDatos As New GSQL(gsConexion)

        ' With the counter at 3, for example, installments 1 and 2 have to be reversed first, so
        ' error 10019 comes back and nothing is written.
        If aiNumeroCuota = 1 Then
            asEstado = "CREADO"
            CalcularCuota()
            Return Salvar()
        Else
            Dim xError As Xml.XmlDocument
            xError = New Xml.XmlDocument
            xError.LoadXml("<RESPUESTA><ERROR>10019</ERROR><DESCRIPCION>Debe reversar primero las cuotas siguientes</DESCRIPCION></RESPUESTA>")
            Return xError
        End If
    End Function
    ''' <summary>
    ''' Undoes only the latest payment: NumeroPago must equal aiNumeroCuota - 1, so with the counter
    ''' at 5 only payment 4 is accepted and the counter returns to 4.
    ''' </summary>
    Function ReversarPago(ByVal NumeroPago As Integer) As Xml.XmlDocument
        Dim lError As Long
        '
        ' Actualizar las Obligaciones  
        ' --------------------------
        Dim oDatos As New GSQL(gsConexion)
        Dim aReturn As String
        '
        '
        If NumeroPago = aiNumeroCuota - 1 Then
            ' Only the counter and state move; adValorSaldoPrestamo is written back unchanged by
            ' Salvar.
            aiNumeroCuota = aiNumeroCuota - 1
            ' ACTIVO is set before Salvar, which can still mark the loan TERMINADO; reversing
            ' payment 12 of a 12-installment loan leaves the counter at 12, not above aiCuotas, so
            ' it stays ACTIVO.
            asEstado = "ACTIVO"
            CalcularCuota()
            Return Salvar()
        Else
            Dim xError As Xml.XmlDocument
            xError = New Xml.XmlDocument
            xError.LoadXml("<RESPUESTA><ERROR>10018</ERROR><DESCRIPCION>Debe reversar primero las cuotas siguientes</DESCRIPCION></RESPUESTA>")
            Return xError
        End If
    End Function
    ' 4.9.2.3 Prestamos Listado : ESTE PROCESO RETORNA XML DE TODOS LOS PRESTAMOS DE KATIOS
    Public Function Listado() As Xml.XmlDocument
        'ldError, internamente guadara el codigo de error   
        Dim lError As Long
        ' Construyendo una conexion con el Server 
        Dim oDatos As New GSQL(gsConexion)
        ' Returns loan rows with the Nombre of the account matched through ClaIntereses, as a raw
        ' XML document from GSQL.
        Dim xDoc As New Xml.XmlDocument
        Dim aReturn, asError As String

        ' Under WPE7 the list follows the borrower's document (TDoc and NDoc), and an IdKatios of
        ' "CC" lists that borrower's loans across every IdKatios; any other application lists all
        ' loans of the current IdKatios.
        If gsAplicacion = "WPE7" Then
            If gsIdKatios = "CC" Then
                aReturn = "SELECT PRESTAMOS.*, CUENTAS.Nombre " & _
                         " FROM PRESTAMOS, CUENTAS WHERE prestamos.TDoc ='" & SqlTexto(asTDoc) & "'" & _
                         " and prestamos.NDoc ='" & SqlTexto(asNDoc) & "' and prestamos.ClaIntereses = Cuentas.IdCuenta " & _
                         " FOR XML RAW, type "
            Else
                aReturn = "SELECT PRESTAMOS.*, CUENTAS.Nombre " & _
                         " FROM PRESTAMOS, CUENTAS WHERE prestamos.TDoc ='" & SqlTexto(asTDoc) & "' and prestamos.NDoc ='" & SqlTexto(asNDoc) & "'" & _
                         " and prestamos.ClaIntereses = Cuentas.IdCuenta and prestamos.IDKATIOS ='" & SqlTexto(gsIdKatios) & "'" & _
                         " FOR XML RAW, type "
            End If
        Else

            ' Creando un string para xquery
            aReturn = "SELECT PRESTAMOS.*, CUENTAS.Nombre " & _
                     " FROM PRESTAMOS, CUENTAS WHERE prestamos.IDKATIOS ='" & SqlTexto(gsIdKatios) & "'" & _
                     " and prestamos.ClaIntereses = Cuentas.IdCuenta " & _
                     " FOR XML RAW, type "
            '
        End If
        ' lError is not checked, so on failure the caller gets whatever sql_SeleccionRegistrosXML
        ' returns.
        xDoc = oDatos.sql_SeleccionRegistrosXML(aReturn, lError, asError)
        Return xDoc

    End Function
    '
    Public Function BuscarEstado(ByVal lxNodo As Xml.XmlNode) As String
        ' Classifies one listing row by comparing the calendar months elapsed since FechaInicio
        ' with its NumeroCuota; the locals shadow the same-named fields, so the object's own dates
        ' and counter are untouched.
        Dim afFechaEfectiva As Date
        Dim aiNumeroCuota As Integer
        Dim diffperiodos As Double
        Dim fechahoy As Date
        ' Both attributes must be present on the node and convertible to a date and an integer,
        ' otherwise the exception reaches the caller.
        afFechaEfectiva = CDate(lxNodo.Attributes("FechaInicio").InnerText)
        aiNumeroCuota = CInt(lxNodo.Attributes("NumeroCuota").InnerText)
        '
        fechahoy = Now()
        BuscarEstado = "Pendiente"
        ' A loan started in the current month and year is Creado whatever its counter says.
        If (afFechaEfectiva.Month = fechahoy.Month) And (afFechaEfectiva.Year = fechahoy.Year) Then
            BuscarEstado = "Creado"
        Else
            ' DateDiff by month counts month boundaries crossed, ignoring the day; 2 months
            ' elapsed with NumeroCuota 3 gives -1 (Recaudado), 4 months gives 1 (Pendiente or
            ' VencidoMes), and 6 months gives 3 (Vencido).
            diffperiodos = DateDiff(DateInterval.Month, afFechaEfectiva, fechahoy) - aiNumeroCuota
            If diffperiodos < 0 Then
                BuscarEstado = "Recaudado"
            ElseIf diffperiodos <= 1 Then
                BuscarEstado = "Pendiente"
                ' este control se hizo para poder buscar los vencidos del mes antes
                ' para operaciones segun el comercial 
                If fechahoy.Day > afFechaEfectiva.Day Then
                    BuscarEstado = "VencidoMes"
                End If
            Else
                BuscarEstado = "Vencido"
            End If
        End If
    End Function
    ''' <summary>
    ''' Tells whether axMovPago holds a journal row for this loan's client and loan id, so
    ''' Listado_Clasificado must already have filled axMovPago.
    ''' </summary>
    Public Function BuscarPago(ByVal lxNodo As Xml.XmlNode) As Boolean
        Dim lxListaSel As Xml.XmlNodeList
        Dim lxNodeSel As Xml.XmlNode
        '
        Dim asIdCliente As String
        Dim asDescripcionE As String
        Dim asDescripcionB As String
        '
        asIdCliente = Trim(lxNodo.Attributes("IdCliente").InnerText)
        ' The search text includes the quotes, so loan 57 matches Categoria="57" but not
        ' Categoria="157" or Categoria="570".
        asDescripcionB = "Categoria=""" & Trim(lxNodo.Attributes("IdPrestamo").InnerText) & """"
        BuscarPago = False
        ' Keeps rows whose Idtrx starts with 0009 or 0029, whose Nombre starts with the client id
        ' and whose IdTrxEstado starts with OK.
        lxListaSel = Me.axMovPago.DocumentElement.SelectNodes("/RESPUESTA/row[(starts-with(@Idtrx,'0009') or starts-with(@Idtrx,'0029')) and starts-with(@Nombre,'" & asIdCliente & "') and starts-with(@IdTrxEstado,'OK')]")
        For Each lxNodeSel In lxListaSel
            asDescripcionE = Trim(lxNodeSel.Attributes("Categoria").InnerText)
            ' InStr returns the match position, and any non-zero position counts as True, so the
            ' first matching row ends the search.
            If InStr(asDescripcionE, asDescripcionB) Then
                BuscarPago = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Builds a summary of active fixed-installment loans: each is classified by BuscarEstado,
    ''' counted with its ValorCuota at three levels (Cartera, its group, the root) and listed as a
    ''' Prestamo child of its Cartera.
    ''' </summary>
    Public Function Listado_Clasificado() As Xml.XmlDocument
        'ldError, internamente guadara el codigo de error   
        Dim lError As Long
        ' Construyendo una conexion con el Server 
        Dim oDatos As New GSQL(gsConexion)
        Dim xAux As New Xml.XmlDocument
        Dim ldFecha As Date
        Dim aReturn, aFechapgo, asError As String
        Dim xDoc As New Xml.XmlDocument
        Dim asXML As String
        Dim asFiltro As String
        Dim xSel As Xml.XmlDocument
        Dim lxListaS As Xml.XmlNodeList
        Dim lxNodo, lxNodo1, lxNodo2 As Xml.XmlNode
        Dim lxAtributo As Xml.XmlAttribute
        '
        Dim lsFecha, lsCaracteristica, lsPath As String
        '
        Dim lsIdPrestamo, lsNumerCuota As String
        Dim ldValor As Decimal


        ' Template with every counter at 0; the Cartera Descripcion values must match the status
        ' texts of BuscarEstado for the XPath lookups below.
        asXML = "<PRESTAMOS Cantidad='0' Valor='0'>"
        '  Armar la estructura del archivo 
        asXML = asXML & "    <VENCIDOS Cantidad='0' Valor='0'>"
        asXML = asXML & "       <Cartera Descripcion='Vencido' Cantidad='0' Valor='0'>"
        asXML = asXML & "       </Cartera>"
        asXML = asXML & "    </VENCIDOS>"
        asXML = asXML & "    <MES Descripcion='Mes' Cantidad='0' Valor='0'>"
        ' este control se hizo para poder buscar los vencidos del mes antes
        asXML = asXML & "       <Cartera Descripcion='Recaudado' Cantidad='0' Valor='0'>"
        asXML = asXML & "       </Cartera>"
        asXML = asXML & "       <Cartera Descripcion='VencidoMes' Cantidad='0' Valor='0'>"
        asXML = asXML & "       </Cartera>"
        asXML = asXML & "       <Cartera Descripcion='Pendiente' Cantidad='0' Valor='0'>"
        asXML = asXML & "       </Cartera>"
        asXML = asXML & "    </MES>"
        asXML = asXML & "</PRESTAMOS>"
        xSel = New Xml.XmlDocument
        xSel.LoadXml(asXML)

        ' Leyendo todos los Prestamos ACTIVOS
        aReturn = "SELECT PRESTAMOS.*, CUENTAS.Nombre " & _
                " FROM PRESTAMOS, CUENTAS WHERE prestamos.IDKATIOS ='" & SqlTexto(gsIdKatios) & "'" & _
                " and prestamos.ClaIntereses = Cuentas.IdCuenta " & _
                " FOR XML RAW, type "
        ' All loans of the IdKatios are read; the loop below keeps only the active
        ' fixed-installment ones.
        xDoc = oDatos.sql_SeleccionRegistrosXML(aReturn, lError, asError)
        aFechapgo = CStr(ldFecha.Year) & "/" & CStr(ldFecha.Month) & "/01"


        asFiltro = ""
        ' The journal rows, joined to TRX and Cuentas and ordered newest first, are kept in
        ' axMovPago for BuscarPago; this method does not read them itself.
        asFiltro = asFiltro & " SELECT Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, Diario.Cuenta, " _
                 & " Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo,  Diario.canal, diario.referencia, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado, Diario.Categoria   " _
                 & " FROM         Diario INNER JOIN " _
                 & " TRX ON Diario.IdTrx = TRX.IdTrx  and Diario.IdKatios = TRX.IdKatios INNER JOIN " _
                 & " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta "
        asFiltro = asFiltro & " WHERE     (Diario.FechaEfectiva >= '" & aFechapgo & "'" & _
            " AND Diario.IdKatios = '" & SqlTexto(gsIdKatios) & "') AND (Cuentas.IdKatios = '" & SqlTexto(gsIdKatios) & "') "
        asFiltro = asFiltro & " ORDER BY Diario.IdDiario DESC for xml raw, type "
        axMovPago = oDatos.sql_SeleccionRegistrosXML(asFiltro, lError, asError)
        ' Seleccionando prestamos con pagos atrasados 
        lxListaS = xDoc.DocumentElement.SelectNodes("/RESPUESTA/row[starts-with(@IdEstado,'ACTIVO') and (@IdTipoPrestamo='PFIJA' or @IdTipoPrestamo='Cuota Fija' or @IdTipoPrestamo='PFIJASEG') ]")
        For Each lxNodo1 In lxListaS
            Try
                lsFecha = Trim(lxNodo1.Attributes("FechaInicio").InnerText)
                lsNumerCuota = Trim(lxNodo1.Attributes("NumeroCuota").InnerText) & "/" & Trim(lxNodo1.Attributes("Cuotas").InnerText)
                lsCaracteristica = Trim(lxNodo1.Attributes("Descripcion").InnerText)
                ' ValorCuota is converted implicitly to Decimal; a value that does not parse falls
                ' into the Catch and ends the whole listing.
                ldValor = lxNodo1.Attributes("ValorCuota").InnerText
                ' Estado is the class's own property, so each classification overwrites asEstado
                ' and the last one stays on the object after the loop.
                Estado = BuscarEstado(lxNodo1)
                lsIdPrestamo = Trim(lxNodo1.Attributes("IdPrestamo").InnerText)
                ' Validar si esta en el listado de vencidos
                ' -----------------------------------------
                If Estado = "Vencido" Then
                    lsPath = "/PRESTAMOS/VENCIDOS/Cartera[@Descripcion='Vencido']"
                End If
                If Estado = "Recaudado" Then
                    lsPath = "/PRESTAMOS/MES/Cartera[@Descripcion='Recaudado']"
                End If
                If Estado = "Pendiente" Then
                    lsPath = "/PRESTAMOS/MES/Cartera[@Descripcion='Pendiente']"
                End If
                If Estado = "VencidoMes" Then
                    lsPath = "/PRESTAMOS/MES/Cartera[@Descripcion='VencidoMes']"
                End If
                lxNodo2 = xSel.SelectSingleNode(lsPath)
                If Not lxNodo2 Is Nothing Then
                    ' Counters are kept as attribute text, read back, incremented and written
                    ' again; two Pendiente loans of 100 and 250 leave that Cartera at Cantidad 2
                    ' and Valor 350, and MES and the root grow by the same amounts.
                    lxNodo2.Attributes("Cantidad").InnerText = CInt(lxNodo2.Attributes("Cantidad").InnerText) + 1
                    lxNodo2.Attributes("Valor").InnerText = CDec(lxNodo2.Attributes("Valor").InnerText) + ldValor
                    '
                    lxNodo2.ParentNode.Attributes("Cantidad").InnerText = CInt(lxNodo2.ParentNode.Attributes("Cantidad").InnerText) + 1
                    lxNodo2.ParentNode.Attributes("Valor").InnerText = CDec(lxNodo2.ParentNode.Attributes("Valor").InnerText) + ldValor
                    '
                    lxNodo2.ParentNode.ParentNode.Attributes("Cantidad").InnerText = CInt(lxNodo2.ParentNode.ParentNode.Attributes("Cantidad").InnerText) + 1
                    lxNodo2.ParentNode.ParentNode.Attributes("Valor").InnerText = CDec(lxNodo2.ParentNode.ParentNode.Attributes("Valor").InnerText) + ldValor
                    '
                    lxNodo = xSel.CreateNode(Xml.XmlNodeType.Element, "Prestamo", "")
                    lxAtributo = xSel.CreateAttribute("IdPrestamo")
                    lxAtributo.InnerText = Trim(lsIdPrestamo)
                    lxNodo.Attributes.Append(lxAtributo)
                    lxAtributo = xSel.CreateAttribute("FechaInicio")
                    lxAtributo.InnerText = Trim(lsFecha)
                    lxNodo.Attributes.Append(lxAtributo)
                    lxAtributo = xSel.CreateAttribute("NumeroCuota")
                    lxAtributo.InnerText = Trim(lsNumerCuota)
                    lxNodo.Attributes.Append(lxAtributo)
                    lxAtributo = xSel.CreateAttribute("Descripcion")
                    lxAtributo.InnerText = Trim(lsCaracteristica)
                    lxNodo.Attributes.Append(lxAtributo)
                    lxAtributo = xSel.CreateAttribute("ValorCuota")
                    lxAtributo.InnerText = Trim(CStr(ldValor))
                    lxNodo.Attributes.Append(lxAtributo)
                    lxNodo2.AppendChild(lxNodo)
                Else
                    ' No existe la cartera para el estado
                End If
            Catch ex As Exception
                ' -----------------
                ' Ningun registro 
                Dim xError As Xml.XmlDocument
                ' Any failure on any loan drops the partial summary and returns error 10018 with
                ' the exception text as the description.
                xError = New Xml.XmlDocument
                xError.LoadXml("<RESPUESTA><ERROR>10018</ERROR><DESCRIPCION>" & ex.ToString & "</DESCRIPCION></RESPUESTA>")
                Return xError
            End Try
        Next
        Return xSel

    End Function
    ''' <summary>
    ''' Picks a formula by exact match on asTipoPrestamo and sets adValorCuota, adValorInteresCuota
    ''' and adValorCapitalCuota; a type code matching no branch leaves all three as they were.
    ''' </summary>
    Public Sub CalcularCuota()
        ' este entidad lo que hace es calcular el valor de la cuota del presetamo , el valor 
        ' del interes y el valor del capital, 
        ' Si en este momento, se quisiera modificar el prestamo , y dejar el plazo constante 
        ' deberia tener en cuenta para el calculo de la cuota los abonos realizados y su fecha 
        ' esta rutina deberia validar si el pago de la cuota se hace antes de la fecha del cargo
        ' pues en este caso generaria una disminucion en el interes. 

        ' total de aportes solidarios 
        Dim adValorAporteSolidario As Decimal = 0D
        Dim adValorCExtra As Decimal = 0D
        Dim lsValor As String
        Dim ldCuota As Decimal
        Dim ldSaldo As Decimal

        ' VENCIDA X VALORES CONSTANTES DE CAPITAL EN INTERESES DESPUES DE PAGOS

        If asTipoPrestamo = "01" Or asTipoPrestamo = "Cuota Fija" Or asTipoPrestamo = "PFIJA" Or asTipoPrestamo = "CFIJA" Or asTipoPrestamo = "FIJA" Or asTipoPrestamo = "PAVAL" Then
            'R = Rata
            'i = Tasa de interés
            'n = Plazo 
            'CALCULO DE LA RATA
            'xMax = ^n
            'R = (C * i * xMax) / (xMax-1)

            Dim xMax As Double = 0
            ' xMax is (1 + i)^n; it stays 0 when the rate is not positive, and the annuity formula
            ' is only used with a positive rate, since a zero rate would make xMax - 1 zero.
            If adInteres > 0 Then
                xMax = ((1 + (adInteres / 100)) ^ aiCuotas)
            End If

            ' A positive stored installment is kept, so a fixed loan pays the same amount
            ' throughout and only its interest and capital split follows the balance.
            If adValorCuota > 0 Then
                'se quema prestamo
            Else
                If adInteres > 0 Then

                    If aiAproximacion = 0 Then
                        ' Annuity example: capital 1000, rate 2, 12 installments gives xMax about
                        ' 1.268242 and an installment of about 94.56.
                        adValorCuota = CDec((adCapital * (adInteres / 100) * xMax) / (xMax - 1))
                        adValorCuota = Math.Round(adValorCuota, 2)
                        lsValor = CStr(adValorCuota)
                    Else
                        adValorCuota = CDec((adCapital * (adInteres / 100) * xMax) / (xMax - 1))
                        ' Math.Round uses banker's rounding; the string is taken before any nudge,
                        ' so only one of the two adjustments applies: 119 becomes 120, 121 becomes
                        ' 120 and 95 stays 95.
                        adValorCuota = Math.Round(adValorCuota, 0)
                        lsValor = CStr(adValorCuota)
                        If lsValor.EndsWith("9") Then
                            adValorCuota = adValorCuota + 1
                        End If
                        If lsValor.EndsWith("1") Then
                            adValorCuota = adValorCuota - 1
                        End If

                    End If

                Else

                    ' With no rate the extras are subtracted from the capital first: capital 1300
                    ' with extras 60 and 50 over 10 installments gives 119, nudged to 120.
                    If axCExtras.ChildNodes(0).ChildNodes.Count > 0 Then
                        adValorAporteSolidario = CDec(axCExtras.ChildNodes(0).ChildNodes(0).Attributes("Valor").InnerText)
                        adValorCExtra = CDec(axCExtras.ChildNodes(0).ChildNodes(1).Attributes("Valor").InnerText)
                    End If

                    ' An aiCuotas of 0 makes this raise an exception, because the quotient cannot
                    ' be stored as a Decimal.
                    adValorCuota = (adCapital - adValorAporteSolidario - adValorCExtra) / aiCuotas

                    adValorCuota = Math.Round(adValorCuota, 0)
                    lsValor = CStr(adValorCuota)
                    If lsValor.EndsWith("9") Then
                        adValorCuota = adValorCuota + 1
                    End If
                    If lsValor.EndsWith("1") Then
                        adValorCuota = adValorCuota - 1
                    End If
                End If
            End If

            ' Interest follows the current balance and capital takes the rest: balance 1000 at
            ' rate 2 gives interest 20, so an installment of 94.56 holds 74.56 of capital; with no
            ' rate all of it is capital.
            adValorInteresCuota = adValorSaldoPrestamo * (adInteres / 100)
            adValorCapitalCuota = adValorCuota - adValorInteresCuota

        ElseIf asTipoPrestamo = "PFIJASEG" Or asTipoPrestamo = "CFIJASEG" Then

            'R = Rata
            'i = Tasa de interés
            'n = Plazo 
            'CALCULO DE LA RATA
            'xMax = ^n
            'R = (C * i * xMax) / (xMax-1)

            ' Control de Seguro 
            Dim xMax As Double = 0
            If adInteres > 0 Then
                xMax = ((1 + (adInteres / 100)) ^ aiCuotas)
            End If
            If adValorCuota > 0 Then
                'se quema prestamo
            Else
                If adInteres > 0 Then

                    If aiAproximacion = 0 Then
                        ' The annuity covers only capital minus adHVPTotal, and adHVPParcial is
                        ' added before rounding: 900 at rate 2 over 12 gives about 85.10, plus 5
                        ' makes 90.10.
                        ldSaldo = adCapital - adHVPTotal
                        adValorCuota = CDec((ldSaldo * (adInteres / 100) * xMax) / (xMax - 1))
                        adValorCuota = Math.Round(adValorCuota + adHVPParcial, 2)
                        lsValor = CStr(adValorCuota)
                    Else
                        ldSaldo = adCapital - adHVPTotal
                        adValorCuota = CDec((ldSaldo * (adInteres / 100) * xMax) / (xMax - 1))

                        adValorCuota = Math.Round(adValorCuota + adHVPParcial, 0)
                        lsValor = CStr(adValorCuota)
                        If lsValor.EndsWith("9") Then
                            adValorCuota = adValorCuota + 1
                        End If
                        If lsValor.EndsWith("1") Then
                            adValorCuota = adValorCuota - 1
                        End If
                    End If
                Else
                    ' Same zero-rate rule as the fixed branch above, including the 9/1 nudge, with
                    ' no adHVPParcial added.
                    If axCExtras.ChildNodes(0).ChildNodes.Count > 0 Then
                        adValorAporteSolidario = CDec(axCExtras.ChildNodes(0).ChildNodes(0).Attributes("Valor").InnerText)
                        adValorCExtra = CDec(axCExtras.ChildNodes(0).ChildNodes(1).Attributes("Valor").InnerText)
                    End If

                    adValorCuota = (adCapital - adValorAporteSolidario - adValorCExtra) / aiCuotas

                    adValorCuota = Math.Round(adValorCuota, 0)
                    lsValor = CStr(adValorCuota)
                    If lsValor.EndsWith("9") Then
                        adValorCuota = adValorCuota + 1
                    End If
                    If lsValor.EndsWith("1") Then
                        adValorCuota = adValorCuota - 1
                    End If
                End If
            End If
            ' aiPlazo must be non-zero here; ldCuota is the even share of adHVPTotal per term
            ' period and ldSaldo is what adHVPParcial adds over that share.
            ldCuota = Math.Round(adHVPTotal / aiPlazo, 0)
            ldSaldo = adHVPParcial - ldCuota
            ' A balance at or below zero charges no interest, so the whole installment counts as
            ' capital.
            If adValorSaldoPrestamo <= 0 Then
                adValorInteresCuota = 0
            Else
                ' Example: adHVPTotal 120 over a term of 12 gives ldCuota 10; adHVPParcial 15
                ' gives ldSaldo 5; a balance of 900 at counter 3 leaves 120 - 20 = 100 out, so
                ' (900 - 100) × 0.02 + 5 = 21 of interest.
                adValorInteresCuota = ((adValorSaldoPrestamo - (adHVPTotal - (ldCuota * (aiNumeroCuota - 1)))) * (adInteres / 100)) + ldSaldo
            End If
            adValorCapitalCuota = adValorCuota - adValorInteresCuota

        ElseIf asTipoPrestamo = "Variable" Or asTipoPrestamo = "PVAR" Or asTipoPrestamo = "CVAR" Then
            'suma libre
            adValorCuota = 0
            adValorInteresCuota = 0
            If aiNumeroCuota = aiPlazo Then
                adValorCapitalCuota = adValorSaldoPrestamo
            Else
                adValorCapitalCuota = 0
            End If

        ElseIf asTipoPrestamo = "02" Or asTipoPrestamo = "Int Anticipado" Or asTipoPrestamo = "PCVTFIA" Or asTipoPrestamo = "CCVTFIA" Then
            'cuotas variables
            'interes anticipado
            'se da toda la tajada al principio
            'R = Rata
            'i = Tasa de interés
            'n = Plazo 
            ' se determinada por el n umero de cuotas 
            ' el valor de la cuota inicial sera 
            If aiNumeroCuota = 1 Then
                'interes anticipado
                adValorInteresCuota = (adCapital * (adInteres / 100)) * aiPlazo
                adValorCapitalCuota = 0
                adValorCuota = adValorInteresCuota
            Else
                'capital con saldos pendiente, y lo mismo del plazo
                adValorInteresCuota = 0
                adValorCapitalCuota = adCapital
                adValorCuota = adCapital

            End If

        ElseIf asTipoPrestamo = "03" Or asTipoPrestamo = "Int Mes" Or asTipoPrestamo = "PCVTFIM" Or asTipoPrestamo = "CCVTFIM" Or asTipoPrestamo = "PCVTF" Or asTipoPrestamo = "CCVTF" Then
            'cuotas variables
            'al vencimiento
            'R = Rata
            'i = Tasa de interés
            'n = Plazo 
            adValorCuota = adCapital * (adInteres / 100)
            adValorInteresCuota = adValorCuota
            If aiNumeroCuota = aiPlazo Then
                adValorCapitalCuota = adValorSaldoPrestamo
            Else
                adValorCapitalCuota = 0
            End If


        ElseIf asTipoPrestamo = "04" Or asTipoPrestamo = "Int Vencido" Or asTipoPrestamo = "PCVTFIV" Or asTipoPrestamo = "CCVTFIV" Then
            'cuotas variables
            'interes vencido
            'se da toda la tajada al final
            'R = Rata
            'i = Tasa de interés
            'n = Plazo 
            adValorCuota = adCapital + adCapital * (adInteres / 100) * aiPlazo
            adValorInteresCuota = adCapital * (adInteres / 100) * aiPlazo
            adValorCapitalCuota = adCapital

        ElseIf asTipoPrestamo = "05" Or asTipoPrestamo = "DTF" Or asTipoPrestamo = "PDTF" Or asTipoPrestamo = "CDTF" Then
            'cuotas fijas de capital
            'interes menos el aporte solidario
            'R = Rata
            'i = Tasa de interés
            'n = Plazo 
            adValorInteresCuota = adValorSaldoPrestamo * (adInteres / 100)
            adValorCuota = (adCapital / aiCuotas) + adValorInteresCuota
            adValorCapitalCuota = (adCapital / aiCuotas)

        End If

    End Sub
    ' 
    ' 
    Public Sub actualizarEncabezados()

        ' Capital total del Prestamo 
        ' ---------------------------
        adValorSaldoPrestamo = adValorSaldoPrestamo - adValorCapitalCuota
    End Sub
    '
    ' En caso de PAVAL , se debe hacer tambien un descargue al encabezado de venta para controlar el disponible
    Public Function actualizarEncabezadoVenta(ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal isIdPrestamo As String, ByVal iiCuota As Integer) As Xml.XmlDocument
        ' saber que quedo vencida y cuales no 
        Dim lError As System.Int64
        ' Lowers the VentaXFondo SaldoNegociacion of this account by the CapitalAlVencimiento of
        ' the VentaDetalle row for the given installment, running on the caller's command.
        Dim xDocRet As Xml.XmlDocument
        Dim oDatos As New GSQL(gsConexion)
        ' Actualizo prestamos vencidos 
        ' -----------------------------
        Dim asSQl, sDesError As String
        xDocRet = New Xml.XmlDocument
        ' An empty account id means the installment belongs to the loan itself, so success 00000
        ' comes back with no update.
        If Not isIdPrestamo = String.Empty Then
            asSQl = "UPDATE VentaXFondo set "
            asSQl = asSQl & " SaldoNegociacion = SaldoNegociacion - (SELECT CapitalAlVencimiento " & _
                                       " FROM VentaDetalle WHERE IDCuenta='" & SqlTexto(isIdPrestamo) & "' AND Cuota='" & CStr(iiCuota) & "' AND IdKatios ='" & SqlTexto(gsIdKatios) & "')" & _
                            " WHERE IdKatios ='" & SqlTexto(gsIdKatios) & "' and IdCuenta ='" & SqlTexto(isIdPrestamo) & "'"
            If oDatos.SQL_EjecutaSentencia(asSQl, oCmdEjecutar, lError, sDesError) = True Then
                xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & CStr(lError) & sDesError & "</DESCRIPCION></RESPUESTA>")
                Return xDocRet
            Else
                ' Failure reports 10013 with the numeric code and the message run together as the
                ' description.
                xDocRet.LoadXml("<RESPUESTA><ERROR>10013</ERROR><DESCRIPCION>" & CStr(lError) & sDesError & "</DESCRIPCION></RESPUESTA>")
                Return xDocRet
            End If
        Else
            xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>No aplica descuento a venta, por ser cuota propia</DESCRIPCION></RESPUESTA>")
            Return xDocRet
        End If
    End Function
    '
    ' 4.9.2.1.5 Prestamos Actualizar : Este proceso actualiza el documento XML
    Public Function Salvar() As Xml.XmlDocument
        ' Actualizando un valor.
        Dim lError As Long
        '
        ' Actualizar las Obligaciones  
        ' --------------------------
        Dim oDatos As New GSQL(gsConexion)
        ' Writes the object through its own connection: a full INSERT when asInsert is True,
        ' otherwise an UPDATE of the state, counter, balance and installment split of the row
        ' keyed by IdKatios and IdPrestamo.
        Dim xDocRet As New Xml.XmlDocument
        Dim aTipoPrestamo As String
        Dim asError As String
        Dim aSql As String
        '
        ' Si se cambio el estado
        ' --------------------
        Select Case asInsert
            Case True
                ' Recomputed first so the stored installment, interest and capital match the
                ' current fields.
                Me.CalcularCuota()
                aSql = "INSERT INTO Prestamos (IdPrestamo, PrestarDinero,IdKatios, TDoc , NDoc, " & _
                                                " Descripcion, IdTipoPrestamo, FechaInicio, CapitalInicial, " & _
                                                " CapitalActual, Interes, InteresMora, Cuotas, Plazo, IdEstado, NumeroCuota, ValorCuota, ValorInteresCuota, ValorCapitalCuota, ClaIntereses, Solidarios, CExtras, Producto, Linea, ctivo, Facturacion, FechaCreacion, SEGFactor, SEGTApl, Empresa, ValorAdmin, FAdminIncluido, HVPTotal, HVPParcial, HVAdmin, HVPlazo, CuotasVencidas,Asociado1,Asociado2,Asociado3,Solicitud,SubEstado,PGCodigo,OFCodigo,KAsociada,EstadoPago,Comercial  ) " & _
                                             "values ("
                ' The id comes from the IdPrestamo property and is not generated here; the dates
                ' use a yyyy/MM/dd HH:mm:ss text, and FechaCreacion repeats the effective date.
                aSql = aSql & "" & CStr(alIdPrestamo) & ","
                ' CStr of a Boolean gives the text True or False, which is sent quoted.
                aSql = aSql & "'" & CStr(asPrestarDinero) & "',"
                aSql = aSql & "'" & SqlTexto(gsIdKatios) & "',"
                aSql = aSql & "'" & SqlTexto(asTDoc) & "',"
                aSql = aSql & "'" & SqlTexto(asNDoc) & "',"
                aSql = aSql & "'" & SqlTexto(asDescripcion) & "',"
                aSql = aSql & "'" & SqlTexto(asTipoPrestamo) & "',"
                aSql = aSql & "'" & Format(afFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
                aSql = aSql & "" & CStr(adCapital) & ","
                aSql = aSql & "" & CStr(adValorSaldoPrestamo) & ","
                aSql = aSql & "" & CStr(adInteres) & ","
                aSql = aSql & "" & CStr(adInteresMora) & ","
                aSql = aSql & "" & CStr(aiCuotas) & ","
                aSql = aSql & "" & CStr(aiPlazo) & ","
                aSql = aSql & "'" & SqlTexto(asEstado) & "',"
                aSql = aSql & "" & CStr(aiNumeroCuota) & ", "
                aSql = aSql & "" & CStr(adValorCuota) & ","
                aSql = aSql & "" & CStr(adValorInteresCuota) & ","
                aSql = aSql & "" & CStr(adValorCapitalCuota) & ","
                aSql = aSql & "" & CStr(adClasificacionIntereses) & ","
                aSql = aSql & "'" & SqlTexto(axSolidarios.OuterXml) & "',"
                aSql = aSql & "'" & SqlTexto(axCExtras.OuterXml) & "',"
                aSql = aSql & "'" & SqlTexto(asProducto) & "',"
                aSql = aSql & "'" & SqlTexto(asLinea) & "',"
                ' The literal 1 fills the Facturacion column.
                aSql = aSql & "" & CStr(adCtivo) & ", 1,"
                aSql = aSql & "'" & Format(afFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
                aSql = aSql & "" & CStr(adSEGFactor) & ", "
                aSql = aSql & "'" & SqlTexto(asSEGTApl) & "',"
                aSql = aSql & "'" & SqlTexto(asEmpresa) & "', "
                aSql = aSql & "" & CStr(adValorAdmin) & ", "
                aSql = aSql & "" & CStr(aiFAdminIncluido) & ", "
                aSql = aSql & "" & CStr(adHVPTotal) & ", "
                aSql = aSql & "" & CStr(adHVPParcial) & ", "
                aSql = aSql & "" & CStr(adHVAdmin) & ", "
                ' HVPLazo is converted to Integer, and the trailing 0 starts CuotasVencidas at
                ' zero.
                aSql = aSql & "" & CStr(CInt(HVPLazo)) & ",0, "
                aSql = aSql & "'" & SqlTexto(Asociado1) & "',"
                aSql = aSql & "'" & SqlTexto(Asociado2) & "',"
                aSql = aSql & "'" & SqlTexto(Asociado3) & "',"
                aSql = aSql & "'" & SqlTexto(Solicitud) & "',"
                aSql = aSql & "'" & SqlTexto(subEstado) & "',"
                aSql = aSql & "'" & SqlTexto(PGCodigo) & "',"
                aSql = aSql & "'" & SqlTexto(OFCodigo) & "',"
                aSql = aSql & "'" & SqlTexto(KAsociada) & "',"
                ' Every inserted loan starts with EstadoPago CR.
                aSql = aSql & "'" & "CR" & "',"
                aSql = aSql & "'" & SqlTexto(Comercial) & "'" & " )"
                If oDatos.SQL_EjecutaSentencia(aSql, lError, asError) = True Then
                    '
                    If lError = 0 And alIdPrestamo > 0 Then
                        ' Capture rows are written only after the loan row exists, and their
                        ' result comes back through lError.
                        Me.registrarAdicionales(lError, asError)
                        If lError <> 0 Then
                            xDocRet.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                            Return xDocRet
                        Else
                            xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                            Return xDocRet
                        End If
                    Else
                        xDocRet.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                        Return xDocRet
                    End If
                Else
                    xDocRet.LoadXml("<RESPUESTA><ERROR>10010</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                End If
            Case Else

                '
                ' Creando un string para xquery
                aTipoPrestamo = Me.asTipoPrestamo
                ' PCVTFIV and CCVTFIV finish once the counter reaches 2, PCVTFIA and CCVTFIA once
                ' it reaches 3, and every other type once the counter passes aiCuotas, for example
                ' 13 with 12 installments.
                Select Case aTipoPrestamo
                    Case "PCVTFIV", "CCVTFIV"
                        If aiNumeroCuota = 2 Then
                            asEstado = "TERMINADO"
                        End If
                    Case "PCVTFIA", "CCVTFIA"
                        If aiNumeroCuota = 3 Then
                            asEstado = "TERMINADO"
                        End If

                    Case Else
                        If aiNumeroCuota > aiCuotas Then
                            asEstado = "TERMINADO"
                        End If
                End Select

                ' ValorCuota is not written by this UPDATE, and the numeric columns are sent as
                ' quoted text.
                aSql = "UPDATE Prestamos set "
                aSql = aSql & " IdEstado = '" & SqlTexto(Me.asEstado) & "', "
                aSql = aSql & " FechaInicio = '" & Format(Me.afFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "', "
                aSql = aSql & " NumeroCuota = '" & Me.aiNumeroCuota & "', "
                aSql = aSql & " ValorInteresCuota = '" & CStr(Me.adValorInteresCuota) & "', "
                aSql = aSql & " CapitalActual = '" & Me.adValorSaldoPrestamo & "', "
                aSql = aSql & " ValorCapitalCuota = '" & Me.adValorCapitalCuota & "' "
                '
                aSql = aSql & " where IdKatios ='" & SqlTexto(gsIdKatios) & "' and IdPrestamo =" & CStr(alIdPrestamo)
                If oDatos.SQL_EjecutaSentencia(aSql, lError, asError) = True Then
                    xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                Else
                    xDocRet.LoadXml("<RESPUESTA><ERROR>10013</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                End If
        End Select
    End Function
    Private Sub registrarAdicionales(ByRef lError As Long, ByRef sError As String)
        ' Replaces the capture rows of the loan's Solicitud: one stored procedure deletes them,
        ' then one row is added per GRUPO child and per ESTRUCTURA attribute, all on the
        ' transaction from crearTransaccion.
        Dim objSQL As New GSQL(gsConexion)
        Dim parametros As New SqlClient.SqlParameter
        Dim xAdicionales As New Xml.XmlDocument
        Dim Transaccion_SP As SqlClient.SqlCommand
        Dim xNodo As Xml.XmlNode
        Dim lxNodo As Xml.XmlNode
        Dim lsNombre, xnombre As String
        Dim xAtributo As Xml.XmlAttribute
        '
        '-----------------------------------------------------------------------
        '   se debe verificar si existe el producto en los adicionales
        '-----------------------------------------------------------------------
        If Not gsAdicionales = String.Empty Then
            Transaccion_SP = objSQL.crearTransaccion(lError, sError)
            Try
                ' The text must be well-formed XML; a parse error falls into the Catch and rolls
                ' the transaction back.
                xAdicionales.LoadXml(gsAdicionales)
                If Transaccion_SP Is Nothing Then Throw New Exception(sError)

                '   elimina el detalle
                Transaccion_SP.Parameters.Clear()
                Transaccion_SP.CommandType = CommandType.StoredProcedure
                Transaccion_SP.CommandText = "SP_DELCapturasDProducto"
                parametros = Transaccion_SP.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                parametros.Value = gsIdKatios
                parametros = Transaccion_SP.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                parametros.Value = Solicitud
                parametros = Transaccion_SP.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                parametros.Value = Me.IdPrestamo

                objSQL.sql_EjecutaSPQuery(Transaccion_SP, lError, sError)
                If lError = 0 Then
                    '
                    '   grupos señalados en el XML
                    For Each xNodo In xAdicionales.DocumentElement.SelectNodes("GRUPO")
                        For Each lxNodo In xNodo.ChildNodes
                            Transaccion_SP.Parameters.Clear()
                            Transaccion_SP.CommandType = CommandType.StoredProcedure
                            Transaccion_SP.CommandText = "SP_ADDCapturasDProducto"
                            parametros = Transaccion_SP.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                            parametros.Value = gsIdKatios
                            parametros = Transaccion_SP.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                            parametros.Value = Solicitud
                            parametros = Transaccion_SP.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                            parametros.Value = lxNodo.Attributes.GetNamedItem("TIPO").Value & "_" & lxNodo.Attributes.GetNamedItem("codigo").Value
                            parametros = Transaccion_SP.Parameters.Add("@Valor", SqlDbType.VarChar)
                            If lxNodo.Attributes.GetNamedItem("Valor") Is Nothing Then
                                parametros.Value = ""
                            Else
                                parametros.Value = lxNodo.Attributes.GetNamedItem("Valor").Value
                            End If
                            parametros = Transaccion_SP.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                            If lxNodo.Attributes.GetNamedItem("DescripcionV") Is Nothing Then
                                parametros.Value = ""
                            Else
                                parametros.Value = lxNodo.Attributes.GetNamedItem("DescripcionV").Value
                            End If

                            objSQL.sql_EjecutaSPQuery(Transaccion_SP, lError, sError)
                            ' Any failed add throws, so the deletion and all rows added so far are
                            ' rolled back together.
                            If Not lError = 0 Then Throw New Exception(sError)
                        Next
                    Next
                    '
                    '   estructuras señaladas en el XML
                    For Each xNodo In xAdicionales.DocumentElement.SelectNodes("ESTRUCTURA")
                        ' An ESTRUCTURA with ID 3 reads its child EST3; a row Item="2" Monto="50"
                        ' becomes IdCaptura EST_3_2 with Valor 50 and Descripcion Monto.
                        lsNombre = "EST" & xNodo.Attributes.GetNamedItem("ID").Value
                        xnombre = "EST_" & xNodo.Attributes.GetNamedItem("ID").Value
                        ' A missing EST element makes SelectSingleNode return Nothing, and the
                        ' resulting exception rolls the transaction back.
                        For Each lxNodo In xNodo.SelectSingleNode(lsNombre).ChildNodes
                            For Each xAtributo In lxNodo.Attributes
                                If Not xAtributo.Name = "Item" Then
                                    Transaccion_SP.Parameters.Clear()
                                    Transaccion_SP.CommandType = CommandType.StoredProcedure
                                    Transaccion_SP.CommandText = "SP_ADDCapturasDProducto"
                                    parametros = Transaccion_SP.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                                    parametros.Value = gsIdKatios
                                    parametros = Transaccion_SP.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                                    parametros.Value = Solicitud
                                    parametros = Transaccion_SP.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                    parametros.Value = xnombre & "_" & lxNodo.Attributes.GetNamedItem("Item").Value
                                    parametros = Transaccion_SP.Parameters.Add("@Valor", SqlDbType.VarChar)
                                    parametros.Value = xAtributo.Value
                                    parametros = Transaccion_SP.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                    parametros.Value = xAtributo.Name

                                    objSQL.sql_EjecutaSPQuery(Transaccion_SP, lError, sError)
                                    If Not lError = 0 Then Throw New Exception(sError)
                                End If
                            Next
                        Next
                    Next
                    '
                    Transaccion_SP.Transaction.Commit()
                    objSQL.closeConnection()
                End If
            Catch ex As Exception
                Transaccion_SP.Transaction.Rollback()
                objSQL.closeConnection()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Recomputes the installment, then rewrites the loan's editable columns, then copies its
    ''' description and document to the account with the same id, then rewrites the capture rows;
    ''' each step runs only after the previous one succeeded.
    ''' </summary>
    Public Function Actualizar() As Xml.XmlDocument
        ' Actualizando un valor.
        Dim lError As Long
        Dim asError As String
        '
        ' Actualizar las Obligaciones  
        ' --------------------------
        Dim oDatos As New GSQL(gsConexion)
        Dim xDocRet As New Xml.XmlDocument
        '
        '
        ' Si se cambio el estado
        ' --------------------
        Me.CalcularCuota()
        '
        ' Creando un string para xquery
        Dim aSql As String
        '
        aSql = "UPDATE Prestamos set "
        aSql = aSql & " TDoc = '" & SqlTexto(asTDoc) & "', "
        aSql = aSql & " NDoc = '" & SqlTexto(asNDoc) & "', "
        ' asDescripcion must not be Nothing, because TrimEnd is called on it.
        aSql = aSql & " Descripcion = '" & SqlTexto(asDescripcion.TrimEnd) & "', "
        aSql = aSql & " FechaInicio = '" & Format(afFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "', "
        aSql = aSql & " CapitalInicial = '" & adCapital & "', "
        aSql = aSql & " CapitalActual = '" & adValorSaldoPrestamo & "', "
        aSql = aSql & " Interes = " & CStr(adInteres) & ", "
        aSql = aSql & " InteresMora = " & CStr(adInteresMora) & ", "
        aSql = aSql & " Cuotas = '" & aiCuotas & "', "
        aSql = aSql & " Plazo = '" & aiPlazo & "', "
        aSql = aSql & " NumeroCuota = '" & aiNumeroCuota & "', "
        aSql = aSql & " ValorCuota = '" & CStr(adValorCuota) & "', "
        aSql = aSql & " ValorInteresCuota = '" & CStr(adValorInteresCuota) & "', "
        aSql = aSql & " ValorCapitalCuota = '" & CStr(adValorCapitalCuota) & "', "
        aSql = aSql & " ClaIntereses = " & CStr(adClasificacionIntereses) & ", "
        aSql = aSql & " Solidarios = '" & SqlTexto(axSolidarios.OuterXml) & "', "
        aSql = aSql & " CExtras = '" & SqlTexto(axCExtras.OuterXml) & "', "
        aSql = aSql & " SEGFactor = '" & adSEGFactor & "', "
        aSql = aSql & " SEGTApl = '" & SqlTexto(SEGTApl) & "', "
        aSql = aSql & " Empresa = '" & SqlTexto(Empresa) & "', "
        aSql = aSql & " ValorAdmin = '" & adValorAdmin & "', "
        aSql = aSql & " FAdminIncluido = '" & aiFAdminIncluido & "', "
        aSql = aSql & " HVPTotal = '" & adHVPTotal & "', "
        aSql = aSql & " HVPParcial = '" & adHVPParcial & "', "
        aSql = aSql & " HVAdmin = '" & HVAdmin & "', "
        aSql = aSql & " HVPLazo = '" & CStr(CInt(HVPLazo)) & "' "


        '
        aSql = aSql & " where IdKatios ='" & SqlTexto(gsIdKatios) & "' and IdPrestamo =" & CStr(alIdPrestamo)
        If oDatos.SQL_EjecutaSentencia(aSql, lError, asError) = True Then
            '
            aSql = "UPDATE Cuentas set "
            aSql = aSql & " Nombre = '" & SqlTexto(Trim(asDescripcion)) & "',  "
            aSql = aSql & " NDoc = '" & SqlTexto(Trim(asNDoc)) & "' ,  "
            aSql = aSql & " TDoc = '" & SqlTexto(Trim(asTDoc)) & "'  "
            '
            aSql = aSql & " where IdKatios ='" & SqlTexto(gsIdKatios) & "' and IdCuenta =" & CStr(alIdPrestamo)
            ' Capture rows are rewritten only after both updates succeed; either update failing
            ' returns 10013.
            If oDatos.SQL_EjecutaSentencia(aSql, lError, asError) = True Then
                Me.registrarAdicionales(lError, asError)
                If Not lError = 0 Then
                    xDocRet.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                Else
                    xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                End If
            Else
                xDocRet.LoadXml("<RESPUESTA><ERROR>10013</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                Return xDocRet
            End If
        Else
            xDocRet.LoadXml("<RESPUESTA><ERROR>10013</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
            Return xDocRet
        End If
    End Function
    ''' <summary>
    ''' Same latest-payment-only rule as the overload without a command, persisted through Salvar on
    ''' the caller's command.
    ''' </summary>
    Function ReversarPago(ByVal NumeroPago As Integer, ByVal oCmdEjecutar As SqlClient.SqlCommand) As Xml.XmlDocument
        Dim lError As Long
        '
        ' Actualizar las Obligaciones  
        ' --------------------------
        Dim oDatos As New GSQL(gsConexion)
        Dim aReturn As String
        '
        '
        If NumeroPago = aiNumeroCuota - 1 Then
            aiNumeroCuota = aiNumeroCuota - 1
            asEstado = "ACTIVO"
            CalcularCuota()
            Return Salvar(oCmdEjecutar)
        Else
            Dim xError As Xml.XmlDocument
            xError = New Xml.XmlDocument
            xError.LoadXml("<RESPUESTA><ERROR>10018</ERROR><DESCRIPCION>Debe reversar primero las cuotas siguientes</DESCRIPCION></RESPUESTA>")
            Return xError
        End If
    End Function
    ''' <summary>
    '''  registra en la Oficina las Obligaciones vencidas
    ''' </summary>
    ''' <param name="oCmdEjecutar">Objeto de conexion a la Base de Datos</param>
    ''' <returns>XML con el error o la actualizacion</returns>
    ''' <remarks>Propiedad necesaria IDCuenta</remarks>
    Public Function SalvarVencida(ByVal oCmdEjecutar As SqlClient.SqlCommand) As Xml.XmlDocument
        ' Actualizando un valor.
        Dim lError As System.Int64
        '
        ' Actualizar las Obligaciones  
        ' --------------------------
        Dim oDatos As New GSQL(gsConexion)
        ' Writes only CuotasVencidas from aiCuotasVencidas, on the caller's command, to the row
        ' keyed by IdKatios and alIdPrestamo.
        Dim xDocRet As New Xml.XmlDocument
        '
        Dim asSQl, sDesError As String
        '
        ' Actualizo prestamos vencidos 
        ' -----------------------------
        asSQl = "UPDATE Prestamos set "
        asSQl = asSQl & " CuotasVencidas = " & aiCuotasVencidas & " "
        asSQl = asSQl & " where IdKatios ='" & SqlTexto(gsIdKatios) & "' and IdPrestamo =" & CStr(alIdPrestamo)
        If oDatos.SQL_EjecutaSentencia(asSQl, oCmdEjecutar, lError, sDesError) = True Then
            xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & CStr(lError) & sDesError & "</DESCRIPCION></RESPUESTA>")
            Return xDocRet
        Else
            xDocRet.LoadXml("<RESPUESTA><ERROR>10013</ERROR><DESCRIPCION>" & CStr(lError) & sDesError & "</DESCRIPCION></RESPUESTA>")
            Return xDocRet
        End If
    End Function
    '
    ' 4.9.2.1.5 Prestamos Actualizar : Este proceso actualiza el documento XML
    Public Function Salvar(ByVal oCmdEjecutar As SqlClient.SqlCommand) As Xml.XmlDocument
        ' Actualizando un valor.
        Dim lError As Long
        '
        ' Actualizar las Obligaciones  
        ' --------------------------
        Dim oDatos As New GSQL(gsConexion)
        ' Same as Salvar without a command but run on the caller's SqlCommand; the INSERT omits
        ' the associate, request, office and commercial columns and writes no capture rows, and
        ' the UPDATE also writes Fondeador.
        Dim xDocRet As New Xml.XmlDocument
        Dim aTipoPrestamo As String
        Dim asError As String
        Dim aSql As String
        '
        ' Si se cambio el estado
        ' --------------------
        Select Case asInsert
            Case True
                Me.CalcularCuota()
                ' CuotasVencidas again starts at 0 through the final literal of the values list.
                aSql = "INSERT INTO Prestamos (IdPrestamo, PrestarDinero,IdKatios, TDoc , NDoc, " & _
                                            " Descripcion, IdTipoPrestamo, FechaInicio, CapitalInicial, " & _
                                            " CapitalActual, Interes, InteresMora, Cuotas, Plazo, IdEstado, NumeroCuota, ValorCuota, ValorInteresCuota, ValorCapitalCuota, ClaIntereses, Solidarios, CExtras, Producto, Linea, ctivo, Facturacion, FechaCreacion, SEGFactor, SEGTApl, Empresa, ValorAdmin, FAdminIncluido, HVPTotal, HVPParcial , HVAdmin , HVPlazo , CuotasVencidas ) " & _
                                         "values ("
                aSql = aSql & "" & CStr(alIdPrestamo) & ","
                aSql = aSql & "'" & CStr(asPrestarDinero) & "',"
                aSql = aSql & "'" & SqlTexto(gsIdKatios) & "',"
                aSql = aSql & "'" & SqlTexto(asTDoc) & "',"
                aSql = aSql & "'" & SqlTexto(asNDoc) & "',"
                aSql = aSql & "'" & SqlTexto(asDescripcion) & "',"
                aSql = aSql & "'" & SqlTexto(asTipoPrestamo) & "',"
                aSql = aSql & "'" & Format(afFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
                aSql = aSql & "" & CStr(adCapital) & ","
                aSql = aSql & "" & CStr(adValorSaldoPrestamo) & ","
                aSql = aSql & "" & CStr(adInteres) & ","
                aSql = aSql & "" & CStr(adInteresMora) & ","
                aSql = aSql & "" & CStr(aiCuotas) & ","
                aSql = aSql & "" & CStr(aiPlazo) & ","
                aSql = aSql & "'" & SqlTexto(asEstado) & "',"
                aSql = aSql & "" & CStr(aiNumeroCuota) & ", "
                aSql = aSql & "" & CStr(adValorCuota) & ","
                aSql = aSql & "" & CStr(adValorInteresCuota) & ","
                aSql = aSql & "" & CStr(adValorCapitalCuota) & ","
                aSql = aSql & "" & CStr(adClasificacionIntereses) & ","
                aSql = aSql & "'" & SqlTexto(axSolidarios.OuterXml) & "',"
                aSql = aSql & "'" & SqlTexto(axCExtras.OuterXml) & "',"
                aSql = aSql & "'" & SqlTexto(asProducto) & "',"
                aSql = aSql & "'" & SqlTexto(asLinea) & "',"
                aSql = aSql & "" & CStr(adCtivo) & ", 1,"
                aSql = aSql & "'" & Format(afFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
                aSql = aSql & "" & CStr(adSEGFactor) & ", "
                aSql = aSql & "'" & SqlTexto(asSEGTApl) & "',"
                aSql = aSql & "'" & SqlTexto(asEmpresa) & "', "
                aSql = aSql & "" & CStr(adValorAdmin) & ", "
                aSql = aSql & "" & CStr(aiFAdminIncluido) & ", "
                aSql = aSql & "" & CStr(adHVPTotal) & ", "
                aSql = aSql & "" & CStr(adHVPParcial) & ", "
                aSql = aSql & "" & CStr(adHVAdmin) & ", "
                aSql = aSql & "" & CStr(CInt(HVPLazo)) & ",0 )"
                If oDatos.SQL_EjecutaSentencia(aSql, oCmdEjecutar, lError, asError) = True Then
                    '
                    If lError = 0 And alIdPrestamo > 0 Then
                        xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                        Return xDocRet
                    Else
                        xDocRet.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                        Return xDocRet
                    End If
                Else
                    xDocRet.LoadXml("<RESPUESTA><ERROR>10010</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                End If
            Case Else

                '
                ' Creando un string para xquery
                aTipoPrestamo = Me.asTipoPrestamo
                Select Case aTipoPrestamo
                    ' The CVTFIV and CVTFIA codes are also accepted here, with the same thresholds
                    ' of 2 and 3.
                    Case "PCVTFIV", "CCVTFIV", "CVTFIV"
                        If aiNumeroCuota = 2 Then
                            asEstado = "TERMINADO"
                        End If
                    Case "PCVTFIA", "CCVTFIA", "CVTFIA"
                        If aiNumeroCuota = 3 Then
                            asEstado = "TERMINADO"
                        End If

                    Case Else
                        ' PAVAL loans never have their state changed by this method.
                        If aTipoPrestamo = "PAVAL" Then
                        Else
                            If aiNumeroCuota > aiCuotas Then
                                asEstado = "TERMINADO"
                            End If
                            ' A balance of exactly 0 finishes the loan even before its last
                            ' installment; a negative balance does not.
                            If Me.adValorSaldoPrestamo = 0 Then
                                asEstado = "TERMINADO"
                            End If
                        End If
                End Select

                aSql = "UPDATE Prestamos set "
                aSql = aSql & " IdEstado = '" & SqlTexto(Me.asEstado) & "', "
                aSql = aSql & " FechaInicio = '" & Format(Me.afFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "', "
                aSql = aSql & " NumeroCuota = '" & Me.aiNumeroCuota & "', "
                aSql = aSql & " ValorInteresCuota = '" & Me.adValorInteresCuota & "', "
                aSql = aSql & " CapitalActual = '" & Me.adValorSaldoPrestamo & "', "
                aSql = aSql & " ValorCapitalCuota = '" & Me.adValorCapitalCuota & "', "
                aSql = aSql & " Fondeador = '" & SqlTexto(Me.Fondeador) & "' "
                '
                aSql = aSql & " where IdKatios ='" & SqlTexto(gsIdKatios) & "' and IdPrestamo =" & CStr(alIdPrestamo)
                If oDatos.SQL_EjecutaSentencia(aSql, oCmdEjecutar, lError, asError) = True Then
                    xDocRet.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                Else
                    xDocRet.LoadXml("<RESPUESTA><ERROR>10013</ERROR><DESCRIPCION>" & CStr(lError) & asError & "</DESCRIPCION></RESPUESTA>")
                    Return xDocRet
                End If
        End Select
    End Function
    ''' <summary>
    ''' Same rule as ReversarDesembolso without a command, with the UPDATE run on the caller's
    ''' command.
    ''' </summary>
    Function ReversarDesembolso(ByVal oCmdEjecutar As SqlClient.SqlCommand) As Xml.XmlDocument
        Dim oDatos As New GSQL(gsConexion)

        If aiNumeroCuota = 1 Then
            asEstado = "CREADO"
            CalcularCuota()
            Return Salvar(oCmdEjecutar)
        Else
            Dim xError As Xml.XmlDocument
            xError = New Xml.XmlDocument
            xError.LoadXml("<RESPUESTA><ERROR>10019</ERROR><DESCRIPCION>Debe reversar primero las cuotas siguientes</DESCRIPCION></RESPUESTA>")
            Return xError
        End If
    End Function

    ' Duplica las comillas simples de un texto que se incluye en una sentencia SQL
    Private Function SqlTexto(ByVal isValor As String) As String
        ' For example, the text it's becomes it''s, so the quote stays inside the SQL literal.
        Return Replace(isValor, "'", "''")
    End Function

#Region "Propiedades"
    Public Property PGCodigo() As String
        Get
            Return Me.gsPGCodigo
        End Get
        Set(ByVal Value As String)
            gsPGCodigo = Value
        End Set
    End Property
    Public Property OFCodigo() As String
        Get
            Return Me.gsOFCodigo
        End Get
        Set(ByVal Value As String)
            gsOFCodigo = Value
        End Set
    End Property
    Public Property KAsociada() As String
        Get
            Return Me.gsKAsociada
        End Get
        Set(ByVal Value As String)
            gsKAsociada = Value
        End Set
    End Property
    ''' <summary>
    ''' Codigo del Comercial
    ''' </summary>
    ''' <value>string</value>
    ''' <returns>string</returns>
    Public Property Comercial() As String
        Get
            ' Stored only by the INSERT of Salvar without a command.
            Return Me.gsComercial
        End Get
        Set(ByVal Value As String)
            gsComercial = Value
        End Set
    End Property
    ''' <summary>
    ''' XML con adicionales del prestamo
    ''' </summary>
    ''' <value>XML con los grupos y estructuras adicionales, siempre y cuando el prestamo lo requiera</value>
    ''' <returns>XML con los adicionales</returns>
    Public Property Adicionales() As String
        Get
            ' Read by registrarAdicionales, and an empty string skips the capture rows.
            Return Me.gsAdicionales
        End Get
        Set(ByVal Value As String)
            gsAdicionales = Value
        End Set
    End Property
    '
    Public Property Fondeador() As String
        Get
            Return Me.gsFondeador
        End Get
        Set(ByVal Value As String)
            ' Written by the UPDATE of Salvar with a command on every call.
            gsFondeador = Value
        End Set
    End Property
    Public Property AcreedorP() As String
        Get
            Return Me.gsAcreedorP
        End Get
        Set(ByVal Value As String)
            gsAcreedorP = Value
        End Set
    End Property
    Public Property Asociado1() As String
        Get
            Return Me.gsAsociado1
        End Get
        Set(ByVal Value As String)
            gsAsociado1 = Value
        End Set
    End Property
    Public Property Asociado2() As String
        Get
            Return Me.gsAsociado2
        End Get
        Set(ByVal Value As String)
            gsAsociado2 = Value
        End Set
    End Property
    Public Property Solicitud() As String
        Get
            Return Me.gsSolicitud
        End Get
        Set(ByVal Value As String)
            ' Used as NoProducto, the key under which registrarAdicionales deletes and adds
            ' capture rows.
            gsSolicitud = Value
        End Set
    End Property
    Public Property Asociado3() As String
        Get
            Return Me.gsAsociado3
        End Get
        Set(ByVal Value As String)
            Me.gsAsociado3 = Value
        End Set
    End Property
    ' 
    ' 
    Public Property FechaSaldo() As Date
        Get
            Return adFechaSaldo
        End Get
        Set(ByVal Value As Date)
            adFechaSaldo = Value
        End Set
    End Property
    Public Property Aproximacion() As Integer
        Get
            ' Read only by the fixed-installment branches of CalcularCuota, where 0 means two
            ' decimals and any other value means whole units with the 9/1 nudge.
            Return Me.aiAproximacion
        End Get
        Set(ByVal Value As Integer)
            aiAproximacion = Value
        End Set
    End Property
    Public Property CuotasVencidas() As Integer
        Get
            Return Me.aiCuotasVencidas
        End Get
        Set(ByVal Value As Integer)
            ' Persisted by SalvarVencida, while the INSERT statements always write 0.
            Me.aiCuotasVencidas = Value
        End Set
    End Property

    Public Property ClasificacionIntereses() As Long
        Get
            ' Stored as ClaIntereses and used by both listings as the join key to Cuentas.
            Return Me.adClasificacionIntereses
        End Get
        Set(ByVal Value As Long)
            Me.adClasificacionIntereses = Value
        End Set
    End Property
    Public Property ctivo() As Decimal
        Get
            Return Me.adCtivo
        End Get
        Set(ByVal Value As Decimal)
            Me.adCtivo = Value
        End Set
    End Property
    Public Property SEGFactor() As Decimal
        Get
            Return Me.adSEGFactor
        End Get
        Set(ByVal Value As Decimal)
            Me.adSEGFactor = Value
        End Set
    End Property
    '

    Public Property HVPTotal() As Decimal
        ' Valor del Heavy Seguro
        Get
            Return Me.adHVPTotal
        End Get
        Set(ByVal Value As Decimal)
            Me.adHVPTotal = Value
        End Set
    End Property
    '
    Public Property HVPParcial() As Decimal
        ' Aca puede estar el incremento de una prima ,debido a que por periodo el heavy seguro llega a un maximo 
        ' este valor hace parte del valor de la cuota, y debe distribuirse durante el plazo de cancelacion 
        Get
            Return Me.adHVPParcial
        End Get
        Set(ByVal Value As Decimal)
            Me.adHVPParcial = Value
        End Set
    End Property
    Public Property HVAdmin() As Decimal
        ' VALOR DE GASTOS ADMON
        Get
            Return Me.adHVAdmin
        End Get
        Set(ByVal Value As Decimal)
            Me.adHVAdmin = Value
        End Set
    End Property
    Public Property HVPLazo() As Decimal
        Get
            ' The field is an Integer, so a fractional value set through this Decimal property is
            ' rounded when stored.
            Return Me.adHVPlazo
        End Get
        Set(ByVal Value As Decimal)
            Me.adHVPlazo = Value
        End Set
    End Property


    Public Property FAdmonIncluido() As Integer
        Get
            Return Me.aiFAdminIncluido
        End Get
        Set(ByVal Value As Integer)
            Me.aiFAdminIncluido = Value
        End Set
    End Property
    Public Property ValorAdmin() As Decimal
        Get
            Return Me.adValorAdmin
        End Get
        Set(ByVal Value As Decimal)
            Me.adValorAdmin = Value
        End Set
    End Property
    Public Property ValorSaldoPrestamo() As Decimal
        Get
            Return Me.adValorSaldoPrestamo
        End Get
        Set(ByVal Value As Decimal)
            ' Setting it does not recompute the installment; the next CalcularCuota call uses the
            ' new balance.
            Me.adValorSaldoPrestamo = Value
        End Set
    End Property
    Public Property PrestarDinero() As Boolean
        Get
            Return Me.asPrestarDinero
        End Get
        Set(ByVal Value As Boolean)
            Me.asPrestarDinero = Value
        End Set
    End Property
    Public Property IdPrestamo() As Long
        Get
            ' Must be set before an insert, and it is the key for every UPDATE and for the account
            ' row in Actualizar.
            Return Me.alIdPrestamo
        End Get
        Set(ByVal Value As Long)
            Me.alIdPrestamo = Value
        End Set
    End Property
    Public ReadOnly Property ValorCuota() As Decimal
        Get
            ' Set only by CalcularCuota or a loading constructor; once positive, the
            ' fixed-installment branches keep it.
            Return Me.adValorCuota
        End Get
    End Property
    ''' <summary>
    ''' Set the type, rate, counts and balance before this property, because the setter recalculates
    ''' from whatever fields are present at that moment.
    ''' </summary>
    Public Property NumeroCuota() As Integer
        Get
            Return Me.aiNumeroCuota
        End Get
        Set(ByVal Value As Integer)
            Me.aiNumeroCuota = Value
            ' Recalcula el valor de la cuota 
            Me.CalcularCuota()
        End Set
    End Property
    Public ReadOnly Property ValorInteresCuota() As Integer
        Get
            ' The Decimal amount is converted to Integer on return, so 20.56 comes back as 21.
            ValorInteresCuota = Me.adValorInteresCuota
        End Get
    End Property
    Public ReadOnly Property ValorCapitalCuota() As Integer
        Get
            ' Converted to Integer on return in the same way as ValorInteresCuota.
            ValorCapitalCuota = Me.adValorCapitalCuota
        End Get
    End Property
    Public Property Aplicacion() As String
        Get
            ' Only Listado reads it, and WPE7 is the value it tests for.
            Return Me.gsAplicacion
        End Get
        Set(ByVal Value As String)
            Me.gsAplicacion = Value
        End Set
    End Property
    Public Property Producto() As String
        Get
            Return Me.asProducto
        End Get
        Set(ByVal Value As String)
            Me.asProducto = Value
        End Set
    End Property
    Public Property SEGTApl() As String
        Get
            Return Me.asSEGTApl
        End Get
        Set(ByVal Value As String)
            Me.asSEGTApl = Value
        End Set
    End Property

    Public Property Empresa() As String
        Get
            Return Me.asEmpresa
        End Get
        Set(ByVal Value As String)
            Me.asEmpresa = Value
        End Set
    End Property
    Public Property Linea() As String
        Get
            Return Me.asLinea
        End Get
        Set(ByVal Value As String)
            Me.asLinea = Value
        End Set
    End Property

    '
    Public Property TipoPrestamo() As String
        Get
            Return Me.asTipoPrestamo
        End Get
        Set(ByVal Value As String)
            ' CalcularCuota and Salvar compare this code exactly against their lists, so a code
            ' matching no list leaves the installment values unchanged.
            Me.asTipoPrestamo = Value
        End Set
    End Property
    Public Property Plazo() As Integer
        Get
            Return Me.aiPlazo
        End Get
        Set(ByVal Value As Integer)
            ' Divisor of the PFIJASEG insurance share and the final installment for the Variable
            ' and Int Mes types.
            Me.aiPlazo = Value
        End Set
    End Property
    Public Property Cuotas() As Integer
        Get
            Return Me.aiCuotas
        End Get
        Set(ByVal Value As Integer)
            ' Exponent of the annuity and divisor of the zero-rate and DTF formulas, so 0 makes
            ' those branches fail.
            Me.aiCuotas = Value
        End Set
    End Property
    Public Property Capital() As Double
        Get
            Capital = Me.adCapital
        End Get
        Set(ByVal Value As Double)
            Me.adCapital = Value
        End Set
    End Property
    Public Property Interes() As Decimal
        Get
            Return Me.adInteres
        End Get
        Set(ByVal Value As Decimal)
            ' Percentage per installment: 2 is applied as 0.02.
            Me.adInteres = Value
        End Set
    End Property

    Public Property InteresMora() As Decimal
        Get
            Return Me.adInteresMora
        End Get
        Set(ByVal Value As Decimal)
            Me.adInteresMora = Value
        End Set
    End Property
    '
    Public Property Estado() As String
        Get
            Return Me.asEstado
        End Get
        Set(ByVal Value As String)
            ' CREADO makes the loading constructors take the balance from the initial capital;
            ' Salvar may replace this value with TERMINADO.
            Me.asEstado = Value
        End Set
    End Property
    Public Property subEstado() As String
        Get
            Return Me.asSubEstado
        End Get
        Set(ByVal Value As String)
            Me.asSubEstado = Value
        End Set
    End Property
    '
    Public Property TDoc() As String
        Get
            Return Me.asTDoc
        End Get
        Set(ByVal Value As String)
            Me.asTDoc = Value
        End Set
    End Property
    '
    Public Property NDoc() As String
        Get
            Return Me.asNDoc
        End Get
        Set(ByVal Value As String)
            Me.asNDoc = Value
        End Set
    End Property
    '
    Public Property Descripcion() As String
        Get
            Return Me.asDescripcion
        End Get
        Set(ByVal Value As String)
            Me.asDescripcion = Value
        End Set
    End Property
    '
    Public Property FechaEfectiva() As Date
        Get
            Return Me.afFechaEfectiva
        End Get
        Set(ByVal Value As Date)
            Me.afFechaEfectiva = Value
        End Set
    End Property
    Public Property Soliadarios() As Xml.XmlDocument
        Get
            ' Saved as its OuterXml text in the Solidarios column by the INSERT and by Actualizar.
            Return Me.axSolidarios
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            Me.axSolidarios = Value
        End Set
    End Property
    Public Property CExtras() As Xml.XmlDocument
        Get
            ' Read by the zero-rate branches of CalcularCuota, which take the Valor of the root's
            ' first two children.
            Return Me.axCExtras
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            Me.axCExtras = Value
        End Set
    End Property
    Public Property Amortizacion() As Xml.XmlDocument
        Get
            ' Filled by the constructor without a command only for PAVAL loans.
            Return Me.axAmortizacion
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            Me.axAmortizacion = Value
        End Set
    End Property
#End Region 'Propiedades
End Class
