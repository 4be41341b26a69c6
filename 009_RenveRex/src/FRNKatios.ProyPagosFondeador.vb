' Creates, updates and reads payment projections for a funder and their per-loan detail rows. Each
' method runs a stored procedure through GSQL and wraps the outcome in a RESPUESTA XML envelope
' whose ERROR element is 0 on success and 10004 (or 10 in obtenerAccionStored) on failure.
' crearProYPagosF is the main path. It inserts the header, walks the installment rows that insert
' returns, and splits each payment into capital and interest using ValorAlDia and, when late
' interest applies, the rate from obtenerValorUsura. It writes one detail row per installment in
' the same transaction. After committing, it opens a second transaction for the cash entry and
' then either reads the saved projections back or closes the tracked process. proyPagos_add
' differs from the rest by working on a command supplied by the caller.
Imports System.Xml
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports ElraZo
Imports PrisaDex
Imports System.Security.Cryptography
Imports System.Math
Partial Public Class FRNKatios

#Region "ProyPagosF"
    ''' <summary>
    ''' Returns Nothing when no transaction can be opened; otherwise it always returns a RESPUESTA
    ''' document. When oproceso is given, its Avance is updated after each installment and its
    ''' Estado set to TERMINADO at the end. In that case the response carries the header insert's
    ''' rows instead of a fresh SP_GETProYPagosF read.
    ''' </summary>
    Public Function crearProYPagosF(ByVal iProYPagoF As ProyPagosF, Optional oproceso As ProcesosEA = Nothing) As XmlDocument
        Dim oComando As System.Data.SqlClient.SqlCommand
        Dim oXmlDoc As New XmlDocument
        Dim oXmlParam As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParametro As New Data.SqlClient.SqlParameter
        Dim sNombreTrace As String
        Dim lError As Long
        Dim sMensaje As String
        Dim dtxResultado As XmlDocument
        Dim sDato As String

        sNombreTrace = "Trace-Facturas"
        Trace.we7Trace.GetInstance.setsNTrace(sNombreTrace)
        ' crearTransaccion hands back a command bound to an open transaction, and every statement
        ' up to the commit after the loop shares it. A failure on any detail row therefore also
        ' undoes the header insert.
        oComando = oGsql.crearTransaccion(lError, sMensaje)
        If oComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        Try
            oComando.CommandType = CommandType.StoredProcedure
            oComando.CommandText = "SP_ADDProYPagosF"
            ' SP_ADDProYPagosF both stores the header and returns one RESPUESTA/V row per
            ' installment, and those rows drive the loop below.
            oParametro = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParametro.Value = gsIdKatios
            oParametro = oComando.Parameters.Add("@Ctivo", SqlDbType.Decimal)
            oParametro.Value = iProYPagoF.Ctivo
            oParametro = oComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
            oParametro.Value = iProYPagoF.CodCtivo
            oParametro = oComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
            oParametro.Value = iProYPagoF.Nombre
            oParametro = oComando.Parameters.Add("@NDocFondeador", SqlDbType.VarChar)
            oParametro.Value = iProYPagoF.NDocFondeador
            oParametro = oComando.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
            oParametro.Value = iProYPagoF.TDocFondeador
            oParametro = oComando.Parameters.Add("@valorTotalIncluidas", SqlDbType.Decimal)
            oParametro.Value = iProYPagoF.valorTotalIncluidas
            oParametro = oComando.Parameters.Add("@noIncluidas", SqlDbType.Int)
            oParametro.Value = iProYPagoF.noIncluidas
            oParametro = oComando.Parameters.Add("@valorTotalExcluidas", SqlDbType.Decimal)
            oParametro.Value = iProYPagoF.valorTotalExcluidas
            oParametro = oComando.Parameters.Add("@noExcluidas", SqlDbType.Int)
            oParametro.Value = iProYPagoF.noExcluidas
            oParametro = oComando.Parameters.Add("@excluidas", SqlDbType.VarChar)
            oParametro.Value = iProYPagoF.excluidas
            oParametro = oComando.Parameters.Add("@fechaPago", SqlDbType.Date)
            oParametro.Value = iProYPagoF.fechaPago
            oParametro = oComando.Parameters.Add("@ffinal", SqlDbType.Date)
            oParametro.Value = iProYPagoF.FechaF
            oParametro = oComando.Parameters.Add("@FechaPagoAlFondeador", SqlDbType.Date)
            oParametro.Value = iProYPagoF.FechaPagoAlFondeador
            oParametro = oComando.Parameters.Add("@AplicaMora", SqlDbType.Bit)
            oParametro.Value = iProYPagoF.AplicaMora
            oParametro = oComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
            oParametro.Value = iProYPagoF.Proyecto

            dtxResultado = New XmlDocument
            oComando.CommandType = CommandType.StoredProcedure
            dtxResultado = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sMensaje, False)
            ' lError = 0 means the header was accepted and dtxResultado holds the V rows; any
            ' other value falls through to the rollback branch at the end.
            If lError = 0 Then
                Dim xmlCarga As New XmlDocument
                Dim xmlDatosXML As XmlNode
                Dim oDays360 = New PrisaDex.Days360
                Dim iCuota As Integer
                Dim dValorPago As Decimal
                Dim dIdPrestamo As Decimal
                Dim dblDays360 As Double
                Dim dFVencimiento As Date
                Dim dFVencimientoAnt As Date
                Dim dblCapital As Decimal
                Dim iContador As Decimal = 0
                Dim dblTotales As Decimal
                Dim dblInteresCalculado As Decimal
                Dim dblExponente As Double
                Dim dblValorUsura As Double
                Dim dtAux As String
                Dim sParam As String
                Dim sXmlTrx As String
                Dim iProyecto As String
                Dim cCodCtivos As String
                Dim dblValAlDia1 As Decimal
                Dim dblValAlDia1Date2 As Decimal

                ' Row count used as the progress denominator; when it is 0 the loop body never
                ' runs, so the division at the progress step is never reached.
                dblTotales = dtxResultado.SelectNodes("RESPUESTA/V").Count

                For Each xmlDatosXML In dtxResultado.SelectNodes("RESPUESTA/V")
                    ' Attribute strings are converted implicitly to Integer, Decimal and Date, and
                    ' dates parse with the current culture. A missing attribute yields
                    ' Nothing.Value and throws, and the Catch turns that into a rollback and error
                    ' 10004.
                    iCuota = xmlDatosXML.Attributes("Cuota").Value
                    dValorPago = xmlDatosXML.Attributes("ValorCuotaCorriente").Value
                    dIdPrestamo = xmlDatosXML.Attributes("IdPrestamo").Value
                    sXmlTrx = xmlDatosXML.Attributes("Producto").Value
                    iProyecto = xmlDatosXML.Attributes("Proyecto").Value
                    dFVencimiento = xmlDatosXML.Attributes("FechaVencimiento").Value
                    ' The day count on a 360-day basis runs from the installment's due date to the
                    ' date the funder is paid, and it becomes the number of compounding periods
                    ' for late interest.
                    dblDays360 = oDays360.Days360(dFVencimiento, iProYPagoF.FechaPagoAlFondeador)

                    ' AddMonths clamps to the last valid day, so a due date of 31 March gives the
                    ' end of February.
                    dFVencimientoAnt = dFVencimiento.AddMonths(-1)

                    ' Capital is the drop in the loan's value over the month ending at the due
                    ' date: ValorAlDia one month earlier minus ValorAlDia on the due date. For
                    ' example, 10,000 before and 9,200 on the due date give capital 800.
                    dblValAlDia1 = ValorAlDia(Idkatios, dIdPrestamo, dFVencimientoAnt, iProyecto)
                    dblValAlDia1Date2 = ValorAlDia(Idkatios, dIdPrestamo, dFVencimiento, iProyecto)

                    dblCapital = dblValAlDia1 - dblValAlDia1Date2

                    'Calculo Mora 
                    If iProYPagoF.AplicaMora Then
                        ' obtenerValorUsura returns 0 when no rate covers the date. That makes
                        ' both converted rates 0, so FV leaves the payment unchanged.
                        dblValorUsura = obtenerValorUsura(iProYPagoF.FechaPagoAlFondeador)
                        ' The stored value is treated as a monthly percentage and compounded over
                        ' 12 months into an effective annual rate. The next line takes the 365th
                        ' root of that to get a daily rate. For example, 2 gives 1.02^12 - 1 ≈
                        ' 0.26824 annual and about 0.000651 daily.
                        dblExponente = (dblValorUsura / 100 + 1) ^ 12 - 1
                        dblValorUsura = (dblExponente + 1) ^ (1 / 365) - 1
                        ' With no periodic payment and a present value of -dValorPago, FV returns
                        ' dValorPago × (1 + daily rate)^days. Using the 2 example, 30 days on
                        ' 1,000 gives about 1,019.72.
                        dValorPago = FV(dblValorUsura, dblDays360, 0, -dValorPago)
                    End If

                    ' Interest is the amount by which the possibly surcharged payment exceeds
                    ' capital, e.g. 1,019.72 - 800 = 219.72. It turns negative if capital is
                    ' larger than the payment.
                    dblInteresCalculado = dValorPago - dblCapital

                    sXmlTrx = String.Empty
                    'parametros generales
                    sXmlTrx = "<PARAMETROS>"
                    sXmlTrx += "<ATRIBUTO ID='NCUOT'>" & iCuota & "</ATRIBUTO>"
                    sXmlTrx += "<ATRIBUTO ID='IDPRES'>" & dIdPrestamo & "</ATRIBUTO>"
                    sXmlTrx += "<ATRIBUTO ID='FPG'>" & dFVencimiento & "</ATRIBUTO>"
                    sXmlTrx += "<ATRIBUTO ID='IDPROYECTO'>" & iProyecto & "</ATRIBUTO>"
                    sXmlTrx += "<ATRIBUTO ID='INTERES'>" & dblInteresCalculado & "</ATRIBUTO>"
                    sXmlTrx += "<ATRIBUTO ID='CAPITAL'>" & dblCapital & "</ATRIBUTO>"
                    sXmlTrx += "</PARAMETROS>"

                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "ADD_ProyPagosFDetalle"
                    ' The same command and transaction are reused for every installment. Clearing
                    ' removes the previous call's parameters, which would otherwise be sent again
                    ' with the new procedure.
                    oComando.Parameters.Clear()

                    oParametro = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParametro.Value = gsIdKatios
                    oParametro = oComando.Parameters.Add("@IdPrestamo", SqlDbType.Int)
                    oParametro.Value = dIdPrestamo
                    oParametro = oComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
                    oParametro.Value = iProyecto
                    oParametro = oComando.Parameters.Add("@Ctivo", SqlDbType.Int)
                    oParametro.Value = iProYPagoF.Ctivo
                    oParametro = oComando.Parameters.Add("@CuotaPagar", SqlDbType.Int)
                    oParametro.Value = iCuota
                    oParametro = oComando.Parameters.Add("@ValorPagar", SqlDbType.Decimal)
                    oParametro.Value = dValorPago
                    oParametro = oComando.Parameters.Add("@Interes", SqlDbType.Decimal)
                    oParametro.Value = dblInteresCalculado
                    oParametro = oComando.Parameters.Add("@Capital", SqlDbType.Decimal)
                    oParametro.Value = dblCapital
                    oParametro = oComando.Parameters.Add("@Estado", SqlDbType.VarChar)
                    oParametro.Value = "ACTIVO"
                    oParametro = oComando.Parameters.Add("@XmlTrx", SqlDbType.Text)
                    oParametro.Value = sXmlTrx
                    oParametro = oComando.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
                    oParametro.Value = iProYPagoF.CodCtivo
                    oParametro = oComando.Parameters.Add("@ProyectoPF", SqlDbType.VarChar)
                    oParametro.Value = iProYPagoF.Proyecto

                    ' Runs inside the open transaction. A failure on any installment rolls back
                    ' the header and all earlier detail rows and returns 10004 with the escaped
                    ' message, and the tracked process never reaches TERMINADO.
                    Call oGsql.sql_EjecutarProcedimientoXTransaccion(oComando, lError, sMensaje)
                    If lError <> 0 Then
                        oComando.Transaction.Rollback()
                        oGsql.closeConnection()
                        oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & "-" & System.Security.SecurityElement.Escape(sMensaje) & "</DESCRIPCION></RESPUESTA>")
                        Return oXmlDoc
                    End If

                    If Not oproceso Is Nothing Then
                        iContador += 1
                        ' CInt rounds to nearest with ties to even, so 1 of 3 rows gives 33 and 2
                        ' of 3 gives 67.
                        oproceso.Avance = CInt((iContador / dblTotales) * 100)
                        updateProceso(oproceso)
                    End If
                Next

                ' The header and all detail rows become permanent here, before the cash entry, so
                ' a later failure can no longer undo them.
                oComando.Transaction.Commit()
                oGsql.closeConnection()

                ' A fresh transaction for the steps after the detail commit; it is committed in
                ' either branch below.
                oComando = oGsql.crearTransaccion(lError, sMensaje)
                If oComando Is Nothing Then
                    oGsql.closeConnection()
                    Return Nothing
                End If

                '/* Meter La Partida No de Paz y Salvo qie Lleva el Pago Al Fondeador */'

                Dim xP = New XmlDocument()
                ' Posts the funder payment of valorTotalIncluidas through
                ' caja_AdministrativoProyectos with the movement type PAGOF and the header object.
                Call caja_AdministrativoProyectos(Now, TDocUsuarioActual, gsUsuarioActual, iProYPagoF.Nombre, xP, iProYPagoF.valorTotalIncluidas, "", "", "", 0, "6909", "", iProYPagoF, "PAGOF", "", "", "", "")


                ' Without a tracked process, the saved projections for the project are read back
                ' with SP_GETProYPagosF. With one, progress is reported through the process record
                ' and the response reuses the header insert's rows.
                If oproceso Is Nothing Then
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_GETProYPagosF"
                    oComando.Parameters.Clear()
                    oParametro = oComando.Parameters.Add("@IDKatios", SqlDbType.VarChar)
                    oParametro.Value = gsIdKatios
                    oParametro = oComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
                    oParametro.Value = iProYPagoF.Proyecto
                    dtxResultado = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sMensaje, False)
                    oComando.Transaction.Commit()
                    oGsql.closeConnection()
                    ' The whole query result, including its own root element, is nested after
                    ' ERROR inside a new RESPUESTA.
                    oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & dtxResultado.OuterXml & "</RESPUESTA>")
                Else
                    oComando.Transaction.Commit()
                    oGsql.closeConnection()
                    oproceso.Estado = "TERMINADO"
                    updateProceso(oproceso)

                    oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & dtxResultado.OuterXml & "</RESPUESTA>")
                End If

            Else
                ' The header insert failed and no detail rows were written, so rolling back leaves
                ' the database unchanged. lError and the escaped message are joined into
                ' DESCRIPCION.
                oComando.Transaction.Rollback()
                oGsql.closeConnection()
                Trace.we7Trace.GetInstance.escribir(1, "CrearProyPagosF salio al crear proypagof: ", sMensaje)
                oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sMensaje) & "</DESCRIPCION></RESPUESTA>")
            End If


        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "CrearProyPagosF salio error excepcion: ", ex.Message)
            ' Any exception, including a malformed V row or a failing ValorAlDia, rolls back
            ' whichever transaction oComando holds at that moment.
            oComando.Transaction.Rollback()
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
        End Try
        Trace.we7Trace.GetInstance.endTrace()
        Return oXmlDoc
    End Function

    ''' <summary>
    ''' Returns VALOR from the Usura row whose FechaI–FechaF range contains oFecha for the current
    ''' gsIdKatios. It uses a separate GSQL instance and a command without a transaction, so the
    ''' read happens outside the caller's transaction. It returns 0 when the command can't be
    ''' created, when no range matches, or when VALOR is NULL; if ranges overlap, ExecuteScalar
    ''' takes the first row returned.
    ''' </summary>
    Private Function obtenerValorUsura(ByVal oFecha As Object) As Double
        Dim oGsqlUsura As New GSQL(gsConexion)
        Dim lErrorUsura As Long
        Dim sMensajeUsura As String
        Dim oCmdUsura As System.Data.SqlClient.SqlCommand
        Dim oParUsura As Data.SqlClient.SqlParameter
        Dim oValor As Object

        oCmdUsura = oGsqlUsura.crearComando(lErrorUsura, sMensajeUsura)
        If oCmdUsura Is Nothing Then
            oGsqlUsura.closeConnection()
            Return 0
        End If

        Try
            oCmdUsura.CommandType = CommandType.Text
            ' BETWEEN is inclusive at both ends, so a date equal to FechaI or FechaF matches.
            ' NOLOCK lets the read proceed without waiting on locks held by other transactions.
            oCmdUsura.CommandText = "SELECT VALOR FROM Usura WITH(NOLOCK) WHERE IdKatios = @IdKatios AND @Fecha BETWEEN FechaI AND FechaF "
            oCmdUsura.Parameters.Clear()
            oParUsura = oCmdUsura.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParUsura.Value = gsIdKatios
            oParUsura = oCmdUsura.Parameters.Add("@Fecha", SqlDbType.Date)
            oParUsura.Value = oFecha
            ' Opens the connection only if crearComando left it closed.
            If oCmdUsura.Connection.State <> ConnectionState.Open Then oCmdUsura.Connection.Open()
            oValor = oCmdUsura.ExecuteScalar()
            If oValor Is Nothing OrElse IsDBNull(oValor) Then Return 0
            Return CDbl(oValor)
        Finally
            oGsqlUsura.closeConnection()
        End Try
    End Function

    Public Function actualizarProYPagosF(ByVal isCtivo As String,
                                         ByVal isCodCtivo As String,
                                         ByVal dValorTotalExcluidas As Double,
                                         ByVal sTipo As String,
                                         ByVal isIdPrestamo As String,
                                         ByVal proyecto As String) As XmlDocument
        Dim oComando As System.Data.SqlClient.SqlCommand
        Dim oXmlDoc As New XmlDocument
        Dim oXmlParam As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParametro As New Data.SqlClient.SqlParameter
        Dim sMensaje As String
        Dim lError As Long
        Dim XmlDtx As XmlDocument

        oComando = oGsql.crearTransaccion(lError, sMensaje)
        If oComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        oComando.CommandType = CommandType.StoredProcedure
        oComando.CommandText = "SP_ACTProYPagosF"
        oParametro = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oComando.Parameters.Add("@valorTotalExcluidas", SqlDbType.Decimal)
        oParametro.Value = dValorTotalExcluidas
        oParametro = oComando.Parameters.Add("@excluidas", SqlDbType.VarChar)
        oParametro.Value = isIdPrestamo
        oParametro = oComando.Parameters.Add("@tipo", SqlDbType.VarChar)
        oParametro.Value = sTipo
        oParametro = oComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParametro.Value = proyecto


        XmlDtx = New XmlDocument
        XmlDtx = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sMensaje, True)
        If lError = 0 Then
            oComando.Transaction.Commit()
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & XmlDtx.SelectSingleNode("//RESPUESTA").InnerXml & "</RESPUESTA>")
        Else
            ' On failure the transaction is rolled back, so nothing the procedure did persists;
            ' DESCRIPCION is lError followed directly by the message.
            oComando.Transaction.Rollback()
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sMensaje & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlDoc
    End Function

    ''' <summary>
    ''' Reads projections filtered by loan sequence, funder document and project. isCtivoPrestamo is
    ''' text bound to a Decimal parameter, so ADO.NET converts it when the command runs, and
    ''' non-numeric text raises an exception instead of returning an error envelope.
    ''' </summary>
    Public Function obtenerProYPagosF(ByVal isCtivoPrestamo As String, ByVal isNDocFondeador As String, ByVal isTDocFondeador As String, ByVal sProyecto As String) As XmlDocument
        Dim oComando As System.Data.SqlClient.SqlCommand
        Dim oXmlDoc As New XmlDocument
        Dim oXmlParam As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParametro As New Data.SqlClient.SqlParameter
        Dim sMensaje As String
        Dim lError As Long
        Dim XmlDtx As XmlDocument

        oComando = oGsql.crearTransaccion(lError, sMensaje)
        If oComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        oComando.CommandType = CommandType.StoredProcedure
        oComando.CommandText = "SP_OBTProYPagosF"
        oParametro = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oComando.Parameters.Add("@CtivoPrestamo", SqlDbType.Decimal)
        oParametro.Value = isCtivoPrestamo
        oParametro = oComando.Parameters.Add("@NDocFondeador", SqlDbType.VarChar)
        oParametro.Value = isNDocFondeador
        oParametro = oComando.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
        oParametro.Value = isTDocFondeador
        oParametro = oComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParametro.Value = sProyecto


        XmlDtx = New XmlDocument
        XmlDtx = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sMensaje, True)
        If lError = 0 Then
            ' The transaction only wraps a read, so committing or rolling back here just releases
            ' it before the connection closes.
            oComando.Transaction.Commit()
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & XmlDtx.SelectSingleNode("//RESPUESTA").InnerXml & "</RESPUESTA>")
        Else
            oComando.Transaction.Rollback()
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sMensaje & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlDoc
    End Function

    Public Function obtenerAccionStored(ByVal isStored As String, ByVal isValor As String) As XmlDocument

        Dim oXmlDoc As New XmlDocument
        Dim oComando As System.Data.SqlClient.SqlCommand
        Dim oGsql As New GSQL(gsConexion)
        Dim oPar As New Data.SqlClient.SqlParameter
        Dim lError As Long
        Dim sMensaje As String

        oComando = oGsql.crearComando(lError, sMensaje)
        If oComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        oComando.CommandType = CommandType.StoredProcedure
        oComando.CommandText = isStored
        oPar = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oPar.Value = Me.Idkatios

        oPar = oComando.Parameters.Add("@Valor", SqlDbType.VarChar)
        oPar.Value = isValor

        oXmlDoc = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sMensaje, False)
        oGsql.closeConnection()

        If lError <> 0 Then
            ' On failure the helper's document is reloaded with a fixed ERROR 10 message, so the
            ' database's own error text is not passed on.
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            Return oXmlDoc
        End If

        Return oXmlDoc

    End Function

    ''' <summary>
    ''' Returns the RESPUESTA/PAGOS element from SP_OBTProYPagosF1 for one projection, or Nothing if
    ''' no transaction can be opened. A result without PAGOS makes OuterXml throw.
    ''' </summary>
    Public Function obtenerProYPagosF1(ByVal isCtivoProYPagoF As String) As XmlDocument
        Dim oComando As System.Data.SqlClient.SqlCommand
        Dim oXmlDoc As New XmlDocument
        Dim oXmlParam As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParametro As New Data.SqlClient.SqlParameter
        Dim sMensaje As String
        Dim lError As Long
        Dim XmlDtx As XmlDocument

        oComando = oGsql.crearTransaccion(lError, sMensaje)
        If oComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        Dim CodCtivo As Double = 0
        Dim sLast As String

        ' Accepts either a plain value or "value*code". "15*3" sends Ctivo 15 and CodCtivo 3,
        ' while "15" and "15*x" send CodCtivo 0. "1*2*3" has three parts and is sent whole, so its
        ' conversion to the Decimal @Ctivo raises an exception when the command runs.
        If isCtivoProYPagoF.Trim().Split("*").Count() = 2 Then
            If IsNumeric(isCtivoProYPagoF.Trim().Split("*")(1)) Then CodCtivo = CDbl(isCtivoProYPagoF.Trim().Split("*")(1))
            isCtivoProYPagoF = isCtivoProYPagoF.Trim().Split("*")(0)
        End If

        oComando.CommandType = CommandType.StoredProcedure
        oComando.Parameters.Clear()
        oComando.CommandText = "SP_OBTProYPagosF1"
        oParametro = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oComando.Parameters.Add("@Ctivo", SqlDbType.Decimal)
        oParametro.Value = isCtivoProYPagoF
        oParametro = oComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParametro.Value = CodCtivo

        XmlDtx = New XmlDocument
        XmlDtx = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sMensaje, True)
        If lError = 0 Then
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & XmlDtx.SelectSingleNode("//RESPUESTA/PAGOS").OuterXml & "</RESPUESTA>")
        Else
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sMensaje & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlDoc
    End Function

    Public Function obtenerProYPagosFNoIncluidas(ByVal isCtivo As String, ByVal isCodCtivo As String) As XmlDocument
        Dim oComando As System.Data.SqlClient.SqlCommand
        Dim oXmlDoc As New XmlDocument
        Dim oXmlParam As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParametro As New Data.SqlClient.SqlParameter
        Dim sMensaje As String
        Dim lError As Long
        Dim XmlDtx As XmlDocument

        oComando = oGsql.crearTransaccion(lError, sMensaje)
        If oComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        oComando.CommandType = CommandType.StoredProcedure
        oComando.Parameters.Clear()
        oComando.CommandText = "SP_OBTProYPagosF2"
        oParametro = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParametro.Value = isCtivo

        XmlDtx = New XmlDocument
        XmlDtx = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sMensaje, True)
        If lError = 0 Then
            oGsql.closeConnection()
            ' An empty result is not an error: it returns ERROR 0 with DESCRIPCION NO HAY DATOS.
            ' Callers therefore have to check for PAGOS rather than rely on ERROR alone.
            If Not XmlDtx.SelectSingleNode("//RESPUESTA/PAGOS") Is Nothing Then
                oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & XmlDtx.SelectSingleNode("//RESPUESTA/PAGOS").OuterXml & "</RESPUESTA>")
            Else
                oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>NO HAY DATOS</DESCRIPCION></RESPUESTA>")
            End If
        Else
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sMensaje & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlDoc
    End Function

    ''' <summary>
    ''' Inserts a ProyPagos record with SP_ADDProYPagos on the caller's command, so it joins
    ''' whatever transaction that command carries, and it neither commits nor rolls back. lError is
    ''' ByRef so the caller sees the failure code and can roll back its own transaction; the
    ''' returned document repeats that code with the message.
    ''' </summary>
    Public Function proyPagos_add(ByVal proyPagos As PrisaDex.ProyPagos, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Dim sMensaje As String
        Dim oXmlDoc As New XmlDocument
        Dim oXmlParam As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParametro As New Data.SqlClient.SqlParameter

        ' The caller's command may still hold parameters from its previous procedure, and those
        ' would otherwise be sent with this one.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDProYPagos"
        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios

        oParametro = oCmdEjecutar.Parameters.Add("@TDocPag", SqlDbType.VarChar)
        oParametro.Value = proyPagos.TDocPagaduria
        oParametro = oCmdEjecutar.Parameters.Add("@NDocPag", SqlDbType.VarChar)
        oParametro.Value = proyPagos.NDocPagaduria
        oParametro = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParametro.Value = proyPagos.Ctivo
        oParametro = oCmdEjecutar.Parameters.Add("@FProceso", SqlDbType.Date)
        oParametro.Value = proyPagos.FProceso
        oParametro = oCmdEjecutar.Parameters.Add("@FCreacion", SqlDbType.Date)
        oParametro.Value = proyPagos.FCreacion
        oParametro = oCmdEjecutar.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        oParametro.Value = proyPagos.NoOperaciones
        oParametro = oCmdEjecutar.Parameters.Add("@ValorPago", SqlDbType.Decimal)
        oParametro.Value = proyPagos.ValorPago
        oParametro = oCmdEjecutar.Parameters.Add("@ValorPagaduria", SqlDbType.Decimal)
        oParametro.Value = proyPagos.ValorPagaduria
        oParametro = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar)
        oParametro.Value = proyPagos.Estado
        oParametro = oCmdEjecutar.Parameters.Add("@EstadoP", SqlDbType.VarChar)
        oParametro.Value = proyPagos.EstadoP
        oParametro = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oParametro.Value = proyPagos.Nombre
        oParametro = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParametro.Value = proyPagos.CodCtivo
        oParametro = oCmdEjecutar.Parameters.Add("@RCaja", SqlDbType.Decimal)
        oParametro.Value = proyPagos.RCaja

        Dim Sdato As String

        Sdato = oGsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMensaje)
        ' Success is judged by lError alone; the value returned by the helper plays no part in the
        ' outcome.
        If lError = 0 Then
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oGsql.closeConnection()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sMensaje & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlDoc
    End Function

#End Region
End Class
