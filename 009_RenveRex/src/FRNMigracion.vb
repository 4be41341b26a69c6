' Migrates movements for one katios id. A transactions XML and a parameters XML are read from
' storage, and each PAGO or GIRO TRX becomes a MOVIMIENTO record that is stored one transaction at
' a time. MigrarPago then reads movements back for a date range, processes each one as a payment
' or a refund, and can run a corte that applies saldo a favor and causation at toDate. Control
' runs migrarTRX → migrar → createMovimientos → addMovimientosToBD → MigrarPago, and migrar turns
' any exception into a RESPUESTA with ERROR 10004. Progress builds up in gdAvance across these
' steps and reaches the ProcesosEA object through updateAvance, so migrar resets it at the start
' and tops it up to 100 at the end.
Option Explicit On

Imports System.Configuration
Imports PrisaDex
Imports System.IO
Imports System.Security

Public Class FRNMigracion
    ''' <summary>
    ''' Only the id constructor sets this. It holds the getEmpresaBDat connection string when the
    ''' katios probe returns lError 0 and an empty string otherwise; the parameterless constructor
    ''' leaves it Nothing. get_Prestamos opens its GSQL with it.
    ''' </summary>
    Private gsConexion As String
    ''' <summary>
    ''' Katios id used by every query in the class. It must be set before getEmpresaBDat runs, and
    ''' migrar trims it or fills it from its argument.
    ''' </summary>
    Private gsIdKatios As String
    Private gsIdTrxCuota As String
    Private gsAnoTrabajo As String
    Private gsUsuarioActual As String

    Private gsTDocUsuarioActual As String
    Private gsIPOrigen As String
    Private gsURLBase As String
    Private gsAplicacion As String
    ''' <summary>
    ''' Running progress total, in percentage points, for the current migrar run. updateAvance adds
    ''' to it and publishes its rounded value, and migrar resets it to 0 when a run starts.
    ''' </summary>
    Private gdAvance As Double
    Private aoStorage As ElraZo.ABSStorage
    ''' <summary>
    ''' Returns gsIdKatios as it stands, so after migrar it is the trimmed id. migrar,
    ''' createMovimientos and addMovimientosToBD build their FRNKatios objects from it.
    ''' </summary>
    ReadOnly Property Idkatios() As String
        Get
            Return gsIdKatios
        End Get
    End Property
    ReadOnly Property Conexion() As String
        Get
            Return gsConexion
        End Get
    End Property
    Public Property TDocUsuarioActual As String
        Get
            Return gsTDocUsuarioActual
        End Get
        Set(value As String)
            gsTDocUsuarioActual = value
        End Set
    End Property
    Public Property Aplicacion As String
        Get
            Return gsAplicacion
        End Get
        Set(value As String)
            gsAplicacion = value
        End Set
    End Property
    Public Property URLBase As String
        Get
            Return gsURLBase
        End Get
        Set(value As String)
            gsURLBase = value
        End Set
    End Property
    Public Property UsuarioActual As String
        Get
            Return gsUsuarioActual
        End Get
        Set(value As String)
            gsUsuarioActual = value
        End Set
    End Property
    Public Property IPOrigen As String
        Get
            Return gsIPOrigen
        End Get
        Set(value As String)
            gsIPOrigen = value
        End Set
    End Property


    ''' <summary>
    ''' Función que toma el idKatios
    ''' </summary>
    ''' <param name="isIdKatios">String</param>
    Public Sub New(isIdKatios As String)

        Me.aoStorage = New Storage().getStorage()
        Dim lError As Long
        Dim loSql As GSQL
        Dim loRS As Object
        Dim xDoc As New Xml.XmlDocument

        ' Must come before getEmpresaBDat, which reads gsIdKatios instead of taking the id as an
        ' argument.
        gsIdKatios = isIdKatios

        Dim gsError As String
        Dim conn As String = getEmpresaBDat()
        loSql = New GSQL(conn)

        ' Probes the katios row through the per-katios connection. Apostrophes in the id are
        ' doubled so the value stays inside the SQL literal; for example, O'B is sent as O''B.
        loRS = " SELECT   * from katios "
        loRS &= " where IdKatios='" & Replace(isIdKatios, "'", "''") & "' for xml raw,type "


        xDoc = loSql.sql_SeleccionRegistrosXML(loRS, lError, gsError)

        ' gsConexion stays empty unless the probe reports lError 0, so a failed lookup leaves
        ' get_Prestamos with an empty connection string.
        gsConexion = ""
        If lError = 0 Then
            gsConexion = conn
        End If

    End Sub
    ''' <summary>
    ''' Builds the per-katios connection string in two steps. It first reads BaseDatos for
    ''' gsIdKatios over the SQLSTR connection, then puts the trimmed value in place of %BDAT% in the
    ''' SQLSTRK template. For example, a template containing Database=%BDAT% and a BaseDatos value
    ''' of ' KAT01 ' gives Database=KAT01.
    ''' </summary>
    Public Function getEmpresaBDat() As String
        Dim lsSQL As String
        Dim conn As String
        Dim ls2 As String
        Dim lError As Long

        conn = ConfigurationManager.AppSettings("SQLSTR").ToString()
        Dim loSql As New GSQL(conn)
        Dim gsError As String
        gsError = ""

        lsSQL = "SELECT BaseDatos from Katios where IdKatios='" & Replace(gsIdKatios, "'", "''") & "'"
        ' lsSQL is reused and from here holds the selected BaseDatos value instead of the query
        ' text.
        lsSQL = loSql.sql_SeleccionValor(lsSQL, lError, gsError)


        ls2 = ConfigurationManager.AppSettings("SQLSTRK").ToString()
        Return ls2.Replace("%BDAT%", lsSQL.Trim()) 'Asignar conexión por defecto a lsConexion

    End Function
    ''' <summary>
    ''' Leaves gsIdKatios and gsConexion Nothing, so migrar takes the id from its isIdKatios
    ''' argument.
    ''' </summary>
    Public Sub New()
        Me.aoStorage = New Storage().getStorage()
    End Sub

    ''' <summary>
    ''' Checks that path exists in storage, loads the data and parameters documents, parses the
    ''' PARAMETROS values and hands them to migrar. A missing path returns ERROR 10004 'Directorio
    ''' no existe' and touches no progress.
    ''' </summary>
    Public Function migrarTRX(ByVal path As String, ByVal proceso As ProcesosEA) As Xml.XmlDocument
        Dim xDoc As New Xml.XmlDocument
        Dim xParam As New Xml.XmlDocument
        Dim xmlResult As Xml.XmlDocument

        ' A fresh storage object is taken here, and its PathBase prefixes both file loads below.
        Dim strg As ElraZo.ABSStorage = New Storage().getStorage()
        Dim PathBase As String = strg.PathBase

        Dim sResultado As String = ""

        If strg.existe(path, sResultado) Then

            xDoc.Load(PathBase & "/" & path)

            ' The parameters file sits in the first folder of path and is named by the text
            ' after "&". For "lote/datos&param.xml" the data comes from
            ' PathBase/lote/datos&param.xml and the parameters from PathBase/lote/param.xml. A
            ' path without "&" throws IndexOutOfRangeException, which this method does not
            ' catch.
            xParam.Load(PathBase & "/" & path.Split("/")(0) & "/" & path.Split("&")(1))
            Dim fechaDesde, fechaHasta As Date
            Dim bandBorrar, proceso_automatico As Boolean

            ' DESDE and HASTA must be exactly eight digits in yyyyMMdd form and are parsed with
            ' the invariant culture. Any other text makes ParseExact throw a FormatException,
            ' which this method does not catch.
            fechaDesde = Date.ParseExact(xParam.SelectSingleNode("PARAMETROS/DESDE").InnerText, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            fechaHasta = Date.ParseExact(xParam.SelectSingleNode("PARAMETROS/HASTA").InnerText, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            ' CORTE and PROCESO go through CBool, so text such as 'True', 'False', '1' or '0' is
            ' accepted. CORTE selects the two-pass corte flow in migrar, and PROCESO becomes its
            ' paraTodos flag.
            bandBorrar = CBool(xParam.SelectSingleNode("PARAMETROS/CORTE").InnerText)
            proceso_automatico = CBool(xParam.SelectSingleNode("PARAMETROS/PROCESO").InnerText)

            ' proceso must not be Nothing here, because its IdKatios is read to pick the id.
            Return migrar(proceso.IdKatios, xDoc, fechaDesde, fechaHasta, bandBorrar, proceso, proceso_automatico)

        Else
            xmlResult = New Xml.XmlDocument
            xmlResult.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>Directorio no existe</DESCRIPCION></RESPUESTA>")
            Return xmlResult
        End If
    End Function
    ''' <summary>
    ''' Runs the whole migration for one batch and does not throw. It returns ERROR 0 on success and
    ''' ERROR 10004 with the escaped exception message on any failure. Movements committed before a
    ''' failure stay committed, because addMovimientosToBD and MigrarPago give each movement its own
    ''' transaction.
    ''' </summary>
    Public Function migrar(isIdKatios As String, xml As Xml.XmlDocument, fromDate As Date, toDate As Date, corte As Boolean, proceso As ProcesosEA, paraTodos As Boolean) As Xml.XmlDocument
        Dim xmlMov As New Xml.XmlDocument
        Dim xmlResult As New Xml.XmlDocument
        ' The run uses gsIdKatios from the constructor. After the parameterless constructor it
        ' is Nothing, and isIdKatios is used instead.
        gsIdKatios = If(gsIdKatios, isIdKatios).Trim
        ' Progress restarts from zero for each run. The shares passed to the steps below add up to
        ' 100 percentage points in both branches.
        gdAvance = 0.0
        Try


            xmlMov = createMovimientos(xml, proceso, 0.1)

            ' With corte the shares are 10 (createMovimientos) + 10 (store) + 40 + 40. A
            ' MigrarPago call with cbCorte True adds its share twice, once in the payment loop and
            ' once in the corte loop, so 0.2 gives 20 + 20; the second call has cbCorte False and
            ' adds 40 from its payment loop alone. Without corte the shares are 10 + 40 + 50.
            If corte Then
                addMovimientosToBD(xmlMov, proceso, 0.1)
                ' Payments are split at the 5th of toDate's month. The first pass runs from
                ' fromDate to that day and also runs the corte; the second runs from that day to
                ' toDate without it. The day-5 value is parsed from text that carries a -5:00
                ' offset.
                MigrarPago(gsIdKatios, fromDate, Date.Parse(toDate.Year & "-" & toDate.Month & "-" & "05T00:00:00-5:00"), True, True, True, proceso, paraTodos, 0.2)
                MigrarPago(gsIdKatios, Date.Parse(toDate.Year & "-" & toDate.Month & "-" & "05T00:00:00-5:00"), toDate, False, True, True, proceso, paraTodos, 0.4)
            Else
                addMovimientosToBD(xmlMov, proceso, 0.4)
                MigrarPago(gsIdKatios, fromDate, toDate, False, True, True, proceso, paraTodos, 0.5)
            End If
            ' Loops with no rows add no progress, so the total can fall short and this call tops
            ' it up. For example, gdAvance 40.4 publishes Avance 40; adding 60 makes 100.4, which
            ' CInt rounds to 100.
            If proceso.Avance < 100 Then
                'Actualizar el avance
                updateAvance(100 - proceso.Avance, proceso, New FRNKatios(Idkatios))
            End If
            xmlResult.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Catch ex As Exception
            ' Escape keeps characters such as < or & in the message from breaking the response
            ' XML.
            xmlResult.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
        End Try
        Return xmlResult
    End Function


    ''' <summary>
    ''' Returns every PRESTAMOS row for gsIdKatios as XML built by FOR XML AUTO. The read uses WITH
    ''' (NOLOCK), so it does not wait on locks held by other transactions and may see uncommitted
    ''' rows.
    ''' </summary>
    Public Function get_Prestamos() As Xml.XmlDocument
        Dim xmlMovimientos As New Xml.XmlDocument
        Dim xmlResult As Xml.XmlDocument

        Dim loSql As New GSQL(Me.gsConexion)
        Dim lsError As String = String.Empty
        Dim lError As Long = 0
        Dim oListaFechas As New List(Of PrestamosCargos)

        Dim lsSql As String = "SELECT * FROM PRESTAMOS with (NOLOCK) WHERE IDKATIOS='" + Replace(gsIdKatios, "'", "''") & "' FOR XML AUTO,TYPE"
        xmlResult = loSql.sql_SeleccionRegistrosXMLTrx(lsSql, lError, lsError)
        Return xmlResult
    End Function
    ''' <summary>
    ''' Flattens the input into a MOVIMIENTOS document with one MOVIMIENTO per TRX under a PRESTAMOS
    ''' root whose TIMPORTACION is ACTUALIZACION. Only that root and that attribute value match, so
    ''' any other document yields an empty MOVIMIENTOS. In total the method adds porcentaje*100 to
    ''' progress.
    ''' </summary>
    Private Function createMovimientos(xml As Xml.XmlDocument, ByVal proceso As ProcesosEA, ByVal porcentaje As Decimal) As Xml.XmlDocument
        Dim xmlOriginal As New Xml.XmlDocument
        Dim xmlResult As New Xml.XmlDocument
        Dim alcance As Integer = 0
        Dim prestamo As FRNKatios = New FRNKatios(Idkatios)
        Dim sMovimientos As New Text.StringBuilder
        sMovimientos.Append("<MOVIMIENTOS>")
        Try

            xmlOriginal.LoadXml(xml.OuterXml)

            ' alcance is the divisor for per-row progress; the same XPath is evaluated again to
            ' drive the loop.
            alcance = xmlOriginal.SelectNodes("PRESTAMOS[@TIMPORTACION='ACTUALIZACION']/PRESTAMO/TRXS/TRX").Count

            For Each movimiento As Xml.XmlNode In xmlOriginal.SelectNodes("PRESTAMOS[@TIMPORTACION='ACTUALIZACION']/PRESTAMO/TRXS/TRX")

                Dim tipoMovimiento As String
                ' TIPO is required, and a TRX without it throws NullReferenceException here.
                tipoMovimiento = movimiento.Attributes("TIPO").Value

                If tipoMovimiento = "PAGO" Then
                    ' CTIVO comes from the enclosing PRESTAMO's ENCABEZADO, two levels up from the
                    ' TRX (TRX → TRXS → PRESTAMO), and REFERENCIA and FECHA are required. Each
                    ' value passes through SecurityElement.Escape, so an apostrophe becomes &apos;
                    ' and cannot end the single-quoted attribute.
                    sMovimientos.Append(String.Format("<MOVIMIENTO CTIVO='{0}' TIPO='{1}' REFERENCIA='{2}' FECHA='{3}' ",
                                                SecurityElement.Escape(movimiento.ParentNode.ParentNode.SelectSingleNode("ENCABEZADO/CTIVO").InnerText),
                                                SecurityElement.Escape(movimiento.Attributes("TIPO").Value),
                                                SecurityElement.Escape(movimiento.Attributes("REFERENCIA").Value),
                                                SecurityElement.Escape(movimiento.Attributes("FECHA").Value)))

                    ' VALOR is copied from either the upper-case or the mixed-case spelling, and
                    ' both are checked because XML attribute names are case-sensitive. When
                    ' neither is present, no VALOR attribute is written.
                    If movimiento.Attributes("VALOR") IsNot Nothing Then
                        sMovimientos.Append(String.Format("VALOR='{0}' ", SecurityElement.Escape(movimiento.Attributes("VALOR").Value)))
                    End If
                    If movimiento.Attributes("Valor") IsNot Nothing Then
                        sMovimientos.Append(String.Format("VALOR='{0}' ", SecurityElement.Escape(movimiento.Attributes("Valor").Value)))
                    End If
                    ' Missing optional attributes get fixed defaults: SUBTIPO and CUENTA empty;
                    ' CANTICIPADA, COMPROBANTE and HONORARIOS '0'; FECHAAPL today's date as
                    ' yyyy/MM/dd.
                    If movimiento.Attributes("SUBTIPO") IsNot Nothing Then
                        sMovimientos.Append(String.Format("SUBTIPO='{0}' ", SecurityElement.Escape(movimiento.Attributes("SUBTIPO").Value)))
                    Else
                        sMovimientos.Append("SUBTIPO='' ")
                    End If
                    If movimiento.Attributes("CANTICIPADA") IsNot Nothing Then
                        sMovimientos.Append(String.Format("CANTICIPADA='{0}' ", SecurityElement.Escape(movimiento.Attributes("CANTICIPADA").Value)))
                    Else
                        sMovimientos.Append("CANTICIPADA='0' ")
                    End If
                    If movimiento.Attributes("COMPROBANTE") IsNot Nothing Then
                        sMovimientos.Append(String.Format("COMPROBANTE='{0}' ", SecurityElement.Escape(movimiento.Attributes("COMPROBANTE").Value)))
                    Else
                        sMovimientos.Append("COMPROBANTE='0' ")
                    End If
                    If movimiento.Attributes("HONORARIOS") IsNot Nothing Then
                        sMovimientos.Append(String.Format("HONORARIOS='{0}' ", SecurityElement.Escape(movimiento.Attributes("HONORARIOS").Value)))
                    Else
                        sMovimientos.Append("HONORARIOS='0' ")
                    End If
                    If movimiento.Attributes("FECHAAPL") IsNot Nothing Then
                        sMovimientos.Append(String.Format("FECHAAPL='{0}' ", SecurityElement.Escape(movimiento.Attributes("FECHAAPL").Value)))
                    Else
                        sMovimientos.Append(String.Format("FECHAAPL='{0}' ", Now.ToString("yyyy/MM/dd")))
                    End If
                    If movimiento.Attributes("CUENTA") IsNot Nothing Then
                        sMovimientos.Append(String.Format("CUENTA='{0}' ", SecurityElement.Escape(movimiento.Attributes("CUENTA").Value)))
                    Else
                        sMovimientos.Append("CUENTA='' ")
                    End If

                ElseIf tipoMovimiento = "GIRO" Then
                    ' GIRO rows use the same layout and defaults as PAGO, except that COMPROBANTE
                    ' is filled from the source CONSECUTIVO attribute.
                    sMovimientos.Append(String.Format("<MOVIMIENTO CTIVO='{0}' TIPO='{1}' REFERENCIA='{2}' FECHA='{3}' ",
                                                SecurityElement.Escape(movimiento.ParentNode.ParentNode.SelectSingleNode("ENCABEZADO/CTIVO").InnerText),
                                                SecurityElement.Escape(movimiento.Attributes("TIPO").Value),
                                                SecurityElement.Escape(movimiento.Attributes("REFERENCIA").Value),
                                                SecurityElement.Escape(movimiento.Attributes("FECHA").Value)))

                    If movimiento.Attributes("VALOR") IsNot Nothing Then
                        sMovimientos.Append(String.Format("VALOR='{0}' ", SecurityElement.Escape(movimiento.Attributes("VALOR").Value)))
                    End If
                    If movimiento.Attributes("Valor") IsNot Nothing Then
                        sMovimientos.Append(String.Format("VALOR='{0}' ", SecurityElement.Escape(movimiento.Attributes("Valor").Value)))
                    End If
                    If movimiento.Attributes("SUBTIPO") IsNot Nothing Then
                        sMovimientos.Append(String.Format("SUBTIPO='{0}' ", SecurityElement.Escape(movimiento.Attributes("SUBTIPO").Value)))
                    Else
                        sMovimientos.Append("SUBTIPO='' ")
                    End If
                    If movimiento.Attributes("CANTICIPADA") IsNot Nothing Then
                        sMovimientos.Append(String.Format("CANTICIPADA='{0}' ", SecurityElement.Escape(movimiento.Attributes("CANTICIPADA").Value)))
                    Else
                        sMovimientos.Append("CANTICIPADA='0' ")
                    End If
                    If movimiento.Attributes("CONSECUTIVO") IsNot Nothing Then
                        sMovimientos.Append(String.Format("COMPROBANTE='{0}' ", SecurityElement.Escape(movimiento.Attributes("CONSECUTIVO").Value)))
                    Else
                        sMovimientos.Append("COMPROBANTE='0' ")
                    End If
                    If movimiento.Attributes("HONORARIOS") IsNot Nothing Then
                        sMovimientos.Append(String.Format("HONORARIOS='{0}' ", SecurityElement.Escape(movimiento.Attributes("HONORARIOS").Value)))
                    Else
                        sMovimientos.Append("HONORARIOS='0' ")
                    End If
                    If movimiento.Attributes("FECHAAPL") IsNot Nothing Then
                        sMovimientos.Append(String.Format("FECHAAPL='{0}' ", SecurityElement.Escape(movimiento.Attributes("FECHAAPL").Value)))
                    Else
                        sMovimientos.Append(String.Format("FECHAAPL='{0}' ", Now.ToString("yyyy/MM/dd")))
                    End If
                    If movimiento.Attributes("CUENTA") IsNot Nothing Then
                        sMovimientos.Append(String.Format("CUENTA='{0}' ", SecurityElement.Escape(movimiento.Attributes("CUENTA").Value)))
                    Else
                        sMovimientos.Append("CUENTA='' ")
                    End If
                End If
                ' The element is closed for every TRX, but only PAGO and GIRO open one. Every TRX
                ' must therefore have one of those two types, or LoadXml below throws on the
                ' malformed text.
                sMovimientos.Append("/>")
                ' Each row adds 100 / alcance * porcentaje; with porcentaje 0.1 and 4 rows, that
                ' is 2.5 per row and 10 in total.
                updateAvance(100 / alcance * porcentaje, proceso, prestamo)
            Next

            sMovimientos.Append("</MOVIMIENTOS>")

            xmlResult.LoadXml(sMovimientos.ToString)
            ' The loop did not run, so no division by zero took place; the whole share is added at
            ' once to keep the step's total at porcentaje*100.
            If alcance = 0 Then
                updateAvance(porcentaje * 100, proceso, prestamo)
            End If
        Catch ex As Exception
            ' Passed up to migrar, which turns it into the ERROR 10004 response.
            Throw ex
        End Try
        Return xmlResult
    End Function


    ''' <summary>
    ''' Stores each MOVIMIENTO through FRNKatios.prestamosMovimientos_add, tagged with
    ''' proceso.IdProceso. Each movement is wrapped alone in a MOVIMIENTOS element and gets its own
    ''' connection and transaction. A failure rolls back only that movement, and the remaining
    ''' movements are still attempted and committed.
    ''' </summary>
    Private Function addMovimientosToBD(ByVal xMovimientos As Xml.XmlDocument, proceso As ProcesosEA, ByVal porcentaje As Decimal)
        Dim lError As Long
        Dim prestamo As FRNKatios = New FRNKatios(Idkatios)
        ' With no movements the loop does not run and adds no progress; migrar's final top-up
        ' makes up the missing share.
        Dim alcance As Integer = xMovimientos.SelectNodes("MOVIMIENTOS/MOVIMIENTO").Count

        Dim loSql As GSQL = Nothing
        Dim gsError As String = ""
        Dim trx As SqlClient.SqlCommand = Nothing

        For Each movimiento As Xml.XmlNode In xMovimientos.SelectNodes("MOVIMIENTOS/MOVIMIENTO")
            Dim tsMovimiento As String

            tsMovimiento = String.Format("<MOVIMIENTOS>{0}</MOVIMIENTOS>", movimiento.OuterXml)

            ' A new GSQL is opened on the FRNKatios connection for every movement and closed at
            ' the end of that iteration.
            loSql = New GSQL(prestamo.Conexion)


            'Actualizar el prestamo asociado al prestaato
            trx = loSql.crearTransaccion(lError, gsError)

            If trx Is Nothing Then
                loSql.closeConnection()
            End If

            prestamo.prestamosMovimientos_add(tsMovimiento, trx, lError, proceso.IdProceso)

            ' A failure does not stop the loop. The movement's XML is appended to gsError, and
            ' after the loop everything collected is raised as one exception. lError is reset
            ' after the rollback, so the next movement starts clean.
            If lError <> 0 Then
                gsError = gsError & movimiento.OuterXml
            End If

            If lError = 0 Then
                trx.Transaction.Commit()
            Else
                trx.Transaction.Rollback()
            End If
            lError = 0


            ' Closed after the commit or rollback and before progress is reported; for example,
            ' 0.4 over 8 movements adds 5 per movement.
            loSql.closeConnection()
            updateAvance(100 / alcance * porcentaje, proceso, prestamo)
        Next
        ' The exception reaches migrar, so a single failed movement makes the run report ERROR
        ' 10004 and MigrarPago is never reached, even though the other movements were committed.
        If gsError.Trim <> "" Then
            Throw New Exception(gsError)
        End If

    End Function


    ''' <summary>
    ''' Rolls back the transaction still open on trx, if any, and closes loSQL's connection.
    ''' </summary>
    Private Shared Sub deshacerTransaccion(ByVal trx As SqlClient.SqlCommand, ByVal loSQL As GSQL)
        ' A committed or rolled-back SqlTransaction reports Connection as Nothing, so this check
        ' skips a second Rollback on a transaction the caller has already finished.
        If Not trx Is Nothing AndAlso Not trx.Transaction Is Nothing AndAlso Not trx.Transaction.Connection Is Nothing Then
            trx.Transaction.Rollback()
        End If
        If Not loSQL Is Nothing Then
            loSQL.closeConnection()
        End If
    End Sub

    ''' <summary>
    ''' Processes stored movements from fromDate to toDate and, when cbCorte is set, runs the corte.
    ''' A PAGO row goes to procesarPagoTrx and a GIRO row to procesarReintegroTRX, each in its own
    ''' transaction that commits when lError is 0 and rolls back otherwise. An exception rolls back
    ''' the open transaction and ends the whole method, while earlier rows stay committed.
    ''' </summary>
    Private Function MigrarPago(ByVal isIdKatios As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal cbCorte As Boolean, ByVal cbPago As Boolean, ByVal cbForzado As Boolean, ByVal proceso As ProcesosEA, ByVal paraTodos As Boolean, ByVal porcentaje As Decimal)
        Dim lError As Long
        Dim pagRecInteres As Boolean = False
        Dim transaccion_local As String = ""
        Dim bBand As Boolean

        Dim prestamo As FRNKatios
        Dim lsServer As String
        Dim reader As StreamWriter
        Dim strreader As StreamReader
        Dim trx As SqlClient.SqlCommand
        Dim prestamo_temporal As PRSTSM
        Dim sTransaccion As String
        Dim lsParam, lsError As String

        Try
            prestamo = New FRNKatios(isIdKatios)

            Dim lista_prestamos As New Xml.XmlDocument
            Dim cantCorte As Decimal = 0
            bBand = False
            Dim xmlResult As New Xml.XmlDocument
            Dim cantResultados As Integer = 0
            Dim resultados As New Xml.XmlDocument
            Dim listaFechas As New List(Of Date)
            Dim lista_cortes As New Xml.XmlDocument
            Dim loSQL As GSQL = New GSQL(prestamo.Conexion)
            lsError = ""
            Dim lsError2 As String = ""
            lsServer = ""


            ' getPrstmsMovimientos takes toDate before fromDate. cantResultados is the divisor for
            ' per-row progress.
            lista_prestamos = prestamo.getPrstmsMovimientos(toDate, fromDate, proceso.IdProceso)
            cantResultados = lista_prestamos.SelectNodes("RESPUESTA/PRSTMSMovimientos").Count
            If cbPago Then


                For Each movimiento As Xml.XmlNode In lista_prestamos.SelectNodes("RESPUESTA/PRSTMSMovimientos")

                    bBand = False


                    ' The loaded object is also set as prestamo.OCPrestamo, so the FRNKatios calls
                    ' below work on this row's prestamo. When the lookup returns Nothing the row
                    ' is skipped but still counts toward progress.
                    prestamo_temporal = prestamo.get_OPrestamo(movimiento.Attributes("Ctivo").Value, lError, "2")
                    prestamo.OCPrestamo = prestamo_temporal


                    If Not (prestamo_temporal Is Nothing) AndAlso Not bBand Then
                        Try
                            Select Case movimiento.Attributes("Tipo").Value
                                Case "PAGO"
                                    ' FPG is Fecha rewritten as yyyy/MM/dd, and VLR is Valor
                                    ' rounded to a whole number with Math.Round's
                                    ' round-half-to-even, so 1500.5 gives 1500 and 1501.5 gives
                                    ' 1502. Fecha and Valor are required.
                                    Dim sParametros() As String = {"<PARAMETROS><ATRIBUTO ID='FPG'>", CDate(movimiento.Attributes("Fecha").Value).ToString("yyyy/MM/dd"), "</ATRIBUTO><ATRIBUTO ID='VLR'>", Math.Round(CDec(movimiento.Attributes("Valor").Value)), "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>", movimiento.Attributes("Referencia").Value, "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"}
                                    lsParam = String.Concat(sParametros)

                                    If Not movimiento.Attributes("Comprobante") Is Nothing Then
                                        lsParam &= "<ATRIBUTO ID='COMPROBANTE'>" & SecurityElement.Escape(movimiento.Attributes("Comprobante").Value) & "</ATRIBUTO>"
                                    End If

                                    If Not movimiento.Attributes("HONORARIOS") Is Nothing Then
                                        lsParam &= "<ATRIBUTO ID='HONORARIOS'>" & SecurityElement.Escape(movimiento.Attributes("HONORARIOS").Value) & "</ATRIBUTO>"
                                    End If

                                    If Not movimiento.Attributes("FECHAAPL") Is Nothing Then
                                        lsParam &= "<ATRIBUTO ID='FECHAAPL'>" & SecurityElement.Escape(movimiento.Attributes("FECHAAPL").Value) & "</ATRIBUTO>"
                                    End If


                                    lsParam &= "</PARAMETROS>"


                                    ' The upper-cased Referencia selects the processing. The
                                    ' listed references call procesarPagoTrx with its fourteenth
                                    ' argument False, DESTINO CARTERA calls it with True, and any
                                    ' other reference is built but not processed. Accented and
                                    ' unaccented spellings are listed separately because ToUpper
                                    ' keeps accents.
                                    Select Case movimiento.Attributes("Referencia").Value.ToUpper
                                        Case "ANTICIPADO", "ANTICIPADO GCG", "RETANQUEO", "DEBITO", "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO"

                                            loSQL = New GSQL(prestamo.Conexion)
                                            trx = loSQL.crearTransaccion(lError, lsError)

                                            If trx Is Nothing Then
                                                loSQL.closeConnection()
                                            End If

                                            ' pagRecInteres and transaccion_local are cleared
                                            ' before each call. When the call leaves pagRecInteres
                                            ' True, prestamo_updMaracarPagoAnt runs after the
                                            ' commit or rollback, outside the transaction, with
                                            ' transaccion_local converted to Long.
                                            pagRecInteres = False
                                            transaccion_local = ""
                                            Debug.WriteLine(Date.Now)
                                            prestamo.procesarPagoTrx("", "", "", "", lsParam, trx, lError, False, "", "", "", "", pagRecInteres, False, False, False, False, transaccion_local, "")
                                            Debug.WriteLine(Date.Now)
                                            If lError = 0 Then
                                                trx.Transaction.Commit()
                                            Else
                                                trx.Transaction.Rollback()
                                            End If
                                            If pagRecInteres Then
                                                prestamo.prestamo_updMaracarPagoAnt(pagRecInteres, CLng(transaccion_local), lError, lsError) 'Para marcar el poder que necesita corte debido a que se hizo el pago antes del ultimo desembolso. con lError=-300
                                            End If

                                            ' After every processed row the connection is closed
                                            ' and a full garbage collection that waits for
                                            ' finalizers is forced, so each row pays that cost.
                                            loSQL.closeConnection()
                                            loSQL = Nothing
                                            GC.Collect()
                                            GC.WaitForPendingFinalizers()
                                        Case "DESTINO CARTERA"
                                            loSQL = New GSQL(prestamo.Conexion)
                                            trx = loSQL.crearTransaccion(lError, lsError)

                                            If trx Is Nothing Then
                                                loSQL.closeConnection()
                                            End If
                                            pagRecInteres = False
                                            transaccion_local = ""
                                            prestamo.procesarPagoTrx("", "", "", "", lsParam, trx, lError, False, "", "", "", "", pagRecInteres, True, False, False, False, transaccion_local, "")
                                            If lError = 0 Then
                                                trx.Transaction.Commit()
                                            Else
                                                trx.Transaction.Rollback()
                                            End If
                                            If pagRecInteres Then
                                                prestamo.prestamo_updMaracarPagoAnt(pagRecInteres, CLng(transaccion_local), lError, lsError) 'Para marcar el poder que necesita corte debido a que se hizo el pago antes del ultimo desembolso. con lError=-300
                                            End If

                                            loSQL.closeConnection()
                                            loSQL = Nothing
                                            GC.Collect()
                                            GC.WaitForPendingFinalizers()
                                    End Select

                                Case "GIRO"
                                    ' GIRO rows always send REF GIRO and require SubTipo.
                                    ' Comprobante is sent as CONSECUTIVO, and CUENTA is sent only
                                    ' when present. The loaded prestamo_temporal is passed
                                    ' directly to procesarReintegroTRX.
                                    Dim sParametros() As String = {"<PARAMETROS><ATRIBUTO ID='FPG'>", CDate(movimiento.Attributes("Fecha").Value).ToString("yyyy/MM/dd"), "</ATRIBUTO><ATRIBUTO ID='VLR'>", Math.Round(CDec(movimiento.Attributes("Valor").Value), 0), "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>GIRO</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>", SecurityElement.Escape(movimiento.Attributes("SubTipo").Value), "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"}
                                    lsParam = String.Concat(sParametros)

                                    If Not movimiento.Attributes("Comprobante") Is Nothing Then
                                        lsParam &= "<ATRIBUTO ID='CONSECUTIVO'>" & SecurityElement.Escape(movimiento.Attributes("Comprobante").Value) & "</ATRIBUTO>"
                                    End If

                                    If Not movimiento.Attributes("CUENTA") Is Nothing Then
                                        lsParam &= "<ATRIBUTO ID='CUENTA'>" & SecurityElement.Escape(movimiento.Attributes("CUENTA").Value) & "</ATRIBUTO>"
                                    End If


                                    lsParam &= "</PARAMETROS>"

                                    loSQL = New GSQL(prestamo.Conexion)
                                    trx = loSQL.crearTransaccion(lError, lsError)

                                    If trx Is Nothing Then
                                        loSQL.closeConnection()
                                    End If
                                    prestamo.procesarReintegroTRX(prestamo_temporal, "", "", "", lsParam, trx, lError, "", "", "", 0, False)


                                    If lError = 0 Then
                                        trx.Transaction.Commit()
                                    Else
                                        trx.Transaction.Rollback()
                                    End If

                                    loSQL.closeConnection()
                                    loSQL = Nothing
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()

                            End Select
                        Catch ex As Exception
                            ' lError is cleared, the open transaction is rolled back and the
                            ' connection closed, and then the exception leaves both the loop and
                            ' MigrarPago.
                            lError = 0
                            deshacerTransaccion(trx, loSQL)
                            Throw ex
                        End Try
                    End If

                    ' lError is cleared after every row, so a rolled-back payment neither stops
                    ' the loop nor reaches the final lError check. The corte loop below has no
                    ' such reset.
                    If lError <> 0 Then
                        lError = 0
                    End If

                    lError = 0
                    updateAvance(100 / cantResultados * porcentaje, proceso, prestamo)
                Next

            End If

            '-----------------, CORRER LOS CORTES. SOLO PARA LOS QUE PASARON POR EL PAGO.
            If cbCorte Then
                Select Case isIdKatios
                    Case "CERT", "ORG"
                        '---DESCRIPCION DEL 1000 => PARA MIGRACION SE QUIERE MANTENER EL PROCESO GENERAL Y QUE SE MIGRE EN ESTA PRIMERA ETAPA. 
                        '--- 1.000 ES UN VALOR EMPIRICO QUE SIRVE PARA EXPANDIR LA CANTIDAD DE SALDOS A MIGRAR EN LA PRIMERA FECHA DE CORTE.
                        cantCorte = 1000
                    Case Else
                        cantCorte = 0
                End Select

                '//// CORTE
                lista_cortes = prestamo.getPrstmsCorteProceso(cantCorte, proceso.IdProceso, paraTodos)
                ' The corte rows come from getPrstmsCorteProceso with cantCorte, the process id
                ' and paraTodos, not from the movement rows. cantResultados is reset to their
                ' count to size the progress share.
                cantResultados = lista_cortes.SelectNodes("RESPUESTA/p").Count

                For Each movimiento As Xml.XmlNode In lista_cortes.SelectNodes("RESPUESTA/p")

                    prestamo_temporal = prestamo.get_OPrestamo(movimiento.Attributes("Ctivo").Value, lError, "2")
                    prestamo.OCPrestamo = prestamo_temporal

                    Try
                        ' Rows whose prestamo is not found or whose IdEstado is TERMINADO are
                        ' skipped but still add progress.
                        If Not prestamo_temporal Is Nothing AndAlso prestamo_temporal.IdEstado <> "TERMINADO" Then
                            loSQL = New GSQL(prestamo.Conexion)
                            trx = loSQL.crearTransaccion(lError, lsError)

                            If trx Is Nothing Then
                                loSQL.closeConnection()
                            End If

                            '----------------- PRIMERO APLICAR SALDOS
                            Dim sParam() As String = {"<PARAMETROS><ATRIBUTO ID='FPG'>", toDate, "</ATRIBUTO><ATRIBUTO ID='VLR'>", prestamo_temporal.PRSTMSSALDOS.SaldoAFavor, "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>APLSALDOS</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO></PARAMETROS>"}
                            ' The saldo-a-favor payment and procesarCausarTrx at toDate share one
                            ' transaction, so both commit or both roll back on the final lError.
                            ' FPG gets toDate through implicit text conversion rather than the
                            ' yyyy/MM/dd format used in the payment loop, and VLR is
                            ' PRSTMSSALDOS.SaldoAFavor without rounding. The eighth
                            ' procesarPagoTrx argument is True only in this call.
                            lsParam = String.Concat(sParam)
                            pagRecInteres = False
                            transaccion_local = ""
                            prestamo.procesarPagoTrx("", "", "", "", lsParam, trx, lError, True, "", "", "", "", pagRecInteres, False, False, False, False, transaccion_local, "")

                            prestamo.procesarCausarTrx(toDate, "", "", "", "", trx, lError, "", "", "", "")

                            If lError = 0 Then
                                trx.Transaction.Commit()
                            Else
                                trx.Transaction.Rollback()
                            End If
                            If pagRecInteres Then
                                prestamo.prestamo_updMaracarPagoAnt(pagRecInteres, CLng(transaccion_local), lError, lsError) 'Para marcar el poder que necesita corte debido a que se hizo el pago antes del ultimo desembolso. con lError=-300
                            End If

                            loSQL.closeConnection()
                            loSQL = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End If
                    Catch ex As Exception
                        deshacerTransaccion(trx, loSQL)
                        Throw ex
                    End Try
                    ' When cbCorte and cbPago are both set, this loop adds porcentaje*100 again on
                    ' top of the payment loop's share.
                    updateAvance(100 / cantResultados * porcentaje, proceso, prestamo)
                Next
            End If

            ' The payment loop leaves lError at 0, so only a value left by the corte loop raises
            ' this exception, with lsError as its message.
            If lError <> 0 Then
                Throw New Exception(lsError)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any date in lFechas is later than dComparacion. It returns False for
    ''' an empty list or when every date is on or before dComparacion.
    ''' </summary>
    Private Function fechaMayor(lFechas As List(Of Date), dComparacion As Date) As Boolean
        For Each dFecha As Date In lFechas
            If dComparacion < dFecha Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True if any date in lFechas equals dComparacion exactly, time of day included, and
    ''' False for an empty list.
    ''' </summary>
    Private Function fechaIgual(lFechas As List(Of Date), dComparacion As Date) As Boolean
        For Each dFecha As Date In lFechas
            If dComparacion = dFecha Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Adds avance to gdAvance and publishes CInt of the total, which rounds half to even: a total
    ''' of 2.5 publishes 2 and 7.5 publishes 8. Each call is saved through frn.updateProceso, so
    ''' every row costs one update. When proceso is Nothing, nothing is added or saved.
    ''' </summary>
    Private Sub updateAvance(avance As Decimal, proceso As ProcesosEA, frn As FRNKatios)
        If Not proceso Is Nothing Then
            gdAvance = gdAvance + avance
            proceso.Avance = CInt(gdAvance)
            frn.updateProceso(proceso)
        End If
    End Sub
End Class
