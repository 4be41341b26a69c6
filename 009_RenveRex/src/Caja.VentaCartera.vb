' Records the sale of a loan portfolio as one database transaction. CRIngresoVenta opens the
' transaction and can create a destination account from a placeholder category. It then builds a
' balanced accounting movement from the category XML, executes it, and reactivates the loan with
' the new funder. Last, add_Venta writes the sale header and detail rows through the same
' SqlCommand. Commit happens only after every step reports success; any failure rolls back, closes
' the connection and returns an error XML built by goGlobales.ArmarRtaError instead of throwing.
Imports System.Data.SqlClient
Imports System.Linq
Partial Public Class Caja

    ''' <summary>
    ''' Returns the movement's result document on success, or an error document with code 10002 (no
    ''' transaction), 10000 (unbalanced entries) or 10008 (any exception, with its message).
    ''' ixCategorias must have an IdPrestamo attribute on its root and CATEGORIAS children.
    ''' </summary>
    Public Function CRIngresoVenta(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As Xml.XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isIdTrxPCuota As String,
                                                                                                                                            ByVal oNCuenta As PrisaDex.Cuenta, ByVal oPrestamo As PrisaDex.Prestamos) As Xml.XmlDocument
        Dim xmlResultado As New Xml.XmlDocument
        Dim lError As Long
        Dim dError As String
        Dim oGsql As New GSQL(gsConexion)
        Dim oMovimiento As Movimiento
        Dim oCuenta As Cuenta
        Dim tNodesList As Xml.XmlNodeList
        Dim xTopNode As Xml.XmlNode
        Dim dvalor, dvaloresCta, dvaloresDB, dvaloresCR As Decimal
        Dim xcodigo, sIdPrestamo, xCodigoRef As String
        Dim xcmdTransaccionSQL As SqlCommand
        Dim xrtadatos, rtaCuenta, xrtaSaldos As Xml.XmlDocument
        Dim oAdminxml, xadmnxml As AdminXml
        Dim iAuxInstr As Integer
        Dim xDocAuxiliar As New Xml.XmlDocument
        Dim oPrestamos As Prestamo
        Dim xRta As New Xml.XmlDocument
        Dim xDto As New Xml.XmlDocument
        Dim sIdTrxP As String
        Dim sCodVendedor As String
        Dim sCodDFC As String
        Dim sCodAgencia As String
        Dim sCodOficina As String
        Dim dIPC As Double
        Dim dIPCInicial As Double
        Dim dIPCFinal As Double

        xDocAuxiliar = New Xml.XmlDocument
        sCodVendedor = ""
        sCodDFC = ""
        dvaloresDB = 0
        dvaloresCR = 0
        rtaCuenta = New Xml.XmlDocument

        goGlobales = Globales.GetInstance

        ' The incoming isIdTrxPCuota is discarded here; the movement built below receives isDato2
        ' as its transaction id.
        isIdTrxPCuota = isDato2
        ' Every later database call gets this command, so all inserts and updates share one
        ' transaction and one commit or rollback.
        xcmdTransaccionSQL = oGsql.crearTransaccion(lError, dError)

        ' Without a transaction nothing has been written yet, so the connection is only closed and
        ' the error code and text are concatenated into the reply.
        If xcmdTransaccionSQL Is Nothing Then
            oGsql.closeConnection()
            'Enviar Error
            Return goGlobales.ArmarRtaError("10002", lError & dError)
        End If

        Try
            ' A missing IdPrestamo attribute throws here and ends in the catch at the bottom,
            ' which rolls back and returns 10008.
            sIdPrestamo = ixCategorias.DocumentElement.Attributes.GetNamedItem("IdPrestamo").Value

            ' A CATEGORIAS node with Categoria='0' is a placeholder meaning "create a new account
            ' first"; its account data comes from oNCuenta.
            If Not ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']") Is Nothing Then
                ' IdUsuario must hold two parts joined by "-" (for example "CC-123"); with no
                ' dash, GetValue(1) throws and the whole operation rolls back.
                oCuenta = New Cuenta(gsConexion,
                                     gsIdKatios,
                                     oNCuenta.IdCuenta,
                                     oNCuenta.Nombre,
                                     oNCuenta.Categoria,
                                     0,
                                     oNCuenta.FechaInicial,
                                     oNCuenta.Saldoinicial,
                                     oNCuenta.Ref2,
                                     oNCuenta.Ref1,
                                     oNCuenta.Numero,
                                     oNCuenta.Moneda,
                                     oNCuenta.Conversion,
                                     oNCuenta.Tipo,
                                     oNCuenta.Tasa,
                                     oNCuenta.Ref3,
                                     oNCuenta.Ref4,
                                     oNCuenta.Ref5, oNCuenta.IdUsuario.Split("-").GetValue(0), oNCuenta.IdUsuario.Split("-").GetValue(1), False, "", "", "-1")


                ' Inserted inside the open transaction, so the new account disappears again if any
                ' later step fails.
                rtaCuenta = oCuenta.Insertar(xcmdTransaccionSQL)
                ' Replaces the placeholder '0' with the new account id returned in DESCRIPCION, so
                ' the category loop below resolves the real account.
                ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']").Attributes.GetNamedItem("Categoria").Value = rtaCuenta.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText
            End If

            ' rtaCuenta starts as an empty document, so this check only applies when an account
            ' was actually inserted; any ERROR other than "00000" aborts.
            If rtaCuenta.DocumentElement IsNot Nothing AndAlso Not rtaCuenta.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                Throw New Exception("Error al insertar la cuenta")
            End If

            ' The movement gets the category XML after the '0' substitution, together with the
            ' origin account and total.
            oMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isIdTrxPCuota, isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias)
            oMovimiento.IPOrigen = gsIPOrigen

            ' Takes the text after "Cuota " as Ref2. For "Pago Cuota 3", InStr gives 6 and Mid
            ' starts at 12, giving "3".
            iAuxInstr = InStr(isDescripcion, "Cuota")
            If iAuxInstr > 0 Then
                oMovimiento.Ref2 = Mid(isDescripcion, iAuxInstr + 6)
            End If

            dvalor = 0
            dvaloresCta = 0
            ' Each CATEGORIAS node must carry Categoria, Valor, NDocT, TDocT, IDProducto and Memo
            ' attributes; a missing one throws and causes a rollback.
            tNodesList = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
            Dim sNDocT As String = String.Empty
            Dim sTDocT As String = String.Empty

            Dim sIDProducto As String = String.Empty
            Dim sMemo As String = String.Empty
            For Each xTopNode In tNodesList
                Try
                    xcodigo = Trim(xTopNode.Attributes("Categoria").InnerText)
                    ' Valor is converted implicitly to Decimal, so non-numeric text throws here.
                    dvalor = Trim(xTopNode.Attributes("Valor").InnerText)
                    sNDocT = Trim(xTopNode.Attributes("NDocT").InnerText)
                    sTDocT = Trim(xTopNode.Attributes("TDocT").InnerText)
                    sIDProducto = Trim(xTopNode.Attributes("IDProducto").InnerText)
                    sMemo = Trim(xTopNode.Attributes("Memo").InnerText)
                    ' Nodes with an empty Categoria are skipped for accounting, but their
                    ' attributes must still exist because they were read above.
                    If xcodigo <> "" Then
                        ' Account lookup goes through the shared goListaCuentas and uses the open
                        ' transaction, so it can see the account inserted above.
                        oCuenta = goListaCuentas(xcodigo, "", xcmdTransaccionSQL)
                        If oCuenta Is Nothing = False Then
                            If Not xTopNode.Attributes.GetNamedItem("Operacion") Is Nothing Then
                                dvalor = Trim(xTopNode.Attributes("Valor").InnerText)
                                Dim ssEvaluaOperacion As String = xTopNode.Attributes.GetNamedItem("Operacion").Value
                                ' Any Operacion other than "DB" (case-insensitive) counts as
                                ' credit. Debits add to dvaloresCta, credits to dvaloresCR.
                                If ssEvaluaOperacion.ToUpper.Equals("DB") Then
                                    dvaloresCta = dvaloresCta + dvalor
                                Else
                                    dvaloresCR = dvaloresCR + dvalor
                                End If
                                'Agrega la cuenta para el movimiento contable
                                oMovimiento.AdicionarContabilidad(oCuenta, ssEvaluaOperacion, dvalor, sNDocT, sTDocT, sIDProducto, sMemo)
                            Else
                                Throw New Exception("No existe atributo Operacion")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If
                    End If
                Catch ex As Exception
                    ' Rethrowing sends the error to the outer handler, which rolls back instead of
                    ' skipping the bad node.
                    Throw ex
                End Try
            Next

            ' Debits must equal credits exactly. For example, DB 100 against CR 60 plus CR 40
            ' proceeds, while DB 100 against CR 90 rolls back with code 10000.
            If dvaloresCR = dvaloresCta Then
                'Grabar el movimiento
                xrtadatos = oMovimiento.Ejecutar(xcmdTransaccionSQL)
                oAdminxml = New AdminXml(xrtadatos)
                ' The movement's ERROR text is converted with CLng, so "00000" counts as success.
                If CLng(oAdminxml.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then

                    ' Both branches reactivate the loan the same way; Case Else additionally
                    ' returns 10008 when the loan loaded by sIdPrestamo has IdPrestamo 0.
                    Select Case xCodigoRef
                        Case "CSIN", "PSIN", "CTE", "AHO"
                            ' Loads the stored loan through the open transaction, then overwrites
                            ' its state and funder from the oPrestamo argument.
                            oPrestamos = New Prestamo(gsConexion, gsIdKatios, sIdPrestamo, xcmdTransaccionSQL)
                            oPrestamos.Estado = "ACTIVO"
                            ' The funder is stored as "TDoc-NDoc", e.g. "NIT-900".
                            oPrestamos.Fondeador = oPrestamo.TDocFondeador & "-" & oPrestamo.NDocFondeador
                            oPrestamos.TipoPrestamo = oPrestamo.TipoPrestamo
                            oPrestamos.IdPrestamo = oPrestamo.IdPrestamo
                            oPrestamos.FechaEfectiva = Date.Now
                            ' The journal id of the movement just executed is copied into
                            ' oPrestamo, so add_Venta must run after Ejecutar to send the right
                            ' @IdDiario.
                            oPrestamo.IdDiario = CLng(oAdminxml.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario"))
                            xDocAuxiliar = oPrestamos.Salvar(xcmdTransaccionSQL)
                            If xDocAuxiliar.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                ' add_Venta reports failure through lError instead of throwing, so
                                ' lError is checked after each call.
                                add_Venta(rtaCuenta, oPrestamo, xcmdTransaccionSQL, lError, dError)
                                If lError = 0 Then
                                    updEstadoTRX(xcmdTransaccionSQL, gsIdKatios, oPrestamo.IdPrestamo, lError, dError)
                                    If lError = 0 Then
                                        ' The commit is the only point where the account,
                                        ' movement, loan update and sale rows become permanent
                                        ' together.
                                        xcmdTransaccionSQL.Transaction.Commit()
                                        oGsql.closeConnection()
                                    Else
                                        Throw New Exception("Error Registrando Proceso")
                                    End If
                                Else
                                    Throw New Exception("Error Registrando Proceso")
                                End If
                            Else
                                Throw New Exception("Error Registrando Proceso")
                            End If
                        Case Else
                            oPrestamos = New Prestamo(gsConexion, gsIdKatios, sIdPrestamo, xcmdTransaccionSQL)
                            ' An IdPrestamo of 0 after loading means the loan was not found; the
                            ' transaction is rolled back before returning.
                            If oPrestamos.IdPrestamo = 0 Then
                                xcmdTransaccionSQL.Transaction.Rollback()
                                oGsql.closeConnection()
                                Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                            End If
                            oPrestamos.Estado = "ACTIVO"
                            oPrestamos.Fondeador = oPrestamo.TDocFondeador & "-" & oPrestamo.NDocFondeador
                            oPrestamos.TipoPrestamo = oPrestamo.TipoPrestamo
                            oPrestamos.IdPrestamo = oPrestamo.IdPrestamo
                            oPrestamos.FechaEfectiva = Date.Now
                            oPrestamo.IdDiario = CLng(oAdminxml.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario"))
                            xDocAuxiliar = oPrestamos.Salvar(xcmdTransaccionSQL)
                            If xDocAuxiliar.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                add_Venta(rtaCuenta, oPrestamo, xcmdTransaccionSQL, lError, dError)
                                If lError = 0 Then
                                    updEstadoTRX(xcmdTransaccionSQL, gsIdKatios, oPrestamo.IdPrestamo, lError, dError)
                                    If lError = 0 Then
                                        xcmdTransaccionSQL.Transaction.Commit()
                                        oGsql.closeConnection()
                                    Else
                                        Throw New Exception("Error Registrando Proceso")
                                    End If
                                Else
                                    Throw New Exception("Error Registrando Proceso")
                                End If
                            Else
                                Throw New Exception("Error Registrando Proceso")
                            End If
                    End Select

                    ' This return is reached only after a commit, because every failed check in
                    ' the branches throws first.
                    Return oAdminxml.xGetDocuemt
                Else
                    Throw New Exception("Error Registrando Proceso")
                End If
            Else
                'Error, no se puede realizar el movimiento.
                xcmdTransaccionSQL.Transaction.Rollback()
                oGsql.closeConnection()
                Return goGlobales.ArmarRtaError("10000", "")
            End If
        Catch ex As Exception
            ' Rollback here also undoes the account insert and the movement if they already ran.
            xcmdTransaccionSQL.Transaction.Rollback()
            oGsql.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Writes one ADD_VentaEncabezado header row and one ADD_VentaDetalle row per selected
    ''' installment, reusing oCmdEjecutar so everything stays in the caller's transaction. It never
    ''' throws; any exception becomes lError 4000 with the message in dError.
    ''' </summary>
    Private Sub add_Venta(ByVal xDocCuenta As Xml.XmlDocument, ByVal oPrestamo As PrisaDex.Prestamos, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "")
        Dim oGSQL As New GSQL(gsConexion)
        Dim oParam As New SqlParameter
        Dim oFRNKatios As New FRNKatios(gsIdKatios)
        Dim sIdCuenta As String
        Dim sTipoFondeador As String
        Dim bCuotaTotal As Boolean
        Dim oFondeador As PrisaDex.Fondeador

        Try
            ' Funder lookup is optional: failures leave the methodology empty rather than stopping
            ' the sale.
            If oPrestamo.NDocFondeador.Trim <> "" Then
                oFondeador = oFRNKatios.get_FondeadoreXDocumento(oPrestamo.NDocFondeador)
                If oFondeador Is Nothing = False Then
                    sTipoFondeador = oFondeador.Metodologia
                End If
            End If
        Catch ex As Exception
            sTipoFondeador = ""
        End Try

        Try
            ' If no funder was found, bCuotaTotal keeps its default False.
            If Not oFondeador Is Nothing Then
                If oFondeador.CuotaTotal = True Then
                    bCuotaTotal = "TRUE"
                Else
                    bCuotaTotal = "FALSE"
                End If
            End If
        Catch ex As Exception
            bCuotaTotal = "TRUE"
        End Try

        Try
            ' The account id comes from the caller's account-insert reply. When no account was
            ' inserted, DocumentElement is Nothing, so this throws and the sale is reported as
            ' error 4000.
            sIdCuenta = xDocCuenta.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText

            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            ' Clearing is required because the same command carried the previous statement's
            ' parameters.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = "ADD_VentaEncabezado"

            oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios
            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            oParam.Value = oPrestamo.IdPrestamo
            oParam = oCmdEjecutar.Parameters.Add("@IdCuenta", SqlDbType.BigInt)
            ' CInt limits the account id to Int32 range even though the parameter is BigInt.
            oParam.Value = CInt(sIdCuenta)
            oParam = oCmdEjecutar.Parameters.Add("@FCompra", SqlDbType.DateTime)
            oParam.Value = oPrestamo.FCompra
            oParam = oCmdEjecutar.Parameters.Add("@FPPago", SqlDbType.DateTime)
            oParam.Value = oPrestamo.FPPago
            oParam = oCmdEjecutar.Parameters.Add("@Tasa", SqlDbType.Float)
            ' The rate is sent as a percentage: a Tasa of 0.02 becomes 2. The reserve percentage
            ' below is scaled the same way.
            oParam.Value = oPrestamo.Tasa * 100
            oParam = oCmdEjecutar.Parameters.Add("@XMil", SqlDbType.Bit)
            oParam.Value = oPrestamo.AXMil
            oParam = oCmdEjecutar.Parameters.Add("@FondoR", SqlDbType.Float)
            oParam.Value = oPrestamo.PFReserva * 100
            oParam = oCmdEjecutar.Parameters.Add("@TDocF", SqlDbType.VarChar)
            oParam.Value = oPrestamo.TDocFondeador
            oParam = oCmdEjecutar.Parameters.Add("@NDocF", SqlDbType.VarChar)
            oParam.Value = oPrestamo.NDocFondeador
            oParam = oCmdEjecutar.Parameters.Add("@ValorNegociacion", SqlDbType.Float)
            oParam.Value = oPrestamo.VNegociadoV
            oParam = oCmdEjecutar.Parameters.Add("@ValorFondoR", SqlDbType.Float)
            oParam.Value = oPrestamo.FReserva
            oParam = oCmdEjecutar.Parameters.Add("@ValorCostos", SqlDbType.Float)
            oParam.Value = oPrestamo.Costos
            oParam = oCmdEjecutar.Parameters.Add("@ValorIngreso", SqlDbType.Float)
            oParam.Value = oPrestamo.Ingresos
            oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.BigInt)
            oParam.Value = oPrestamo.IdDiario
            oParam = oCmdEjecutar.Parameters.Add("@PuntosDTF", SqlDbType.Decimal)
            oParam.Value = oPrestamo.PuntosDTF
            oParam = oCmdEjecutar.Parameters.Add("@DTF", SqlDbType.Decimal)
            oParam.Value = oPrestamo.DTF
            oParam = oCmdEjecutar.Parameters.Add("@FlujosVendidos", SqlDbType.Decimal)
            ' This counts the entries in DPrestamo that get a detail row below.
            oParam.Value = oPrestamo.DPrestamo.Cast(Of PrisaDex.DPrestamo)().Count(Function(d) d.Vendido = True Or oPrestamo.ModeloVenta.ToUpper.Equals("C"))
            oParam = oCmdEjecutar.Parameters.Add("@AplicaAjuste", SqlDbType.VarChar)
            If oPrestamo.tasaFija Then
                oParam.Value = "True"
            Else
                oParam.Value = "False"
            End If
            ' sTipoFondeador stays unset when no funder was found or the lookup failed.
            oParam = oCmdEjecutar.Parameters.Add("@Metodologia", SqlDbType.VarChar)
            oParam.Value = sTipoFondeador
            oParam = oCmdEjecutar.Parameters.Add("@MetodologiaCont", SqlDbType.VarChar)
            oParam.Value = "0"
            oParam = oCmdEjecutar.Parameters.Add("@MetodologiaPago", SqlDbType.VarChar)
            oParam.Value = "0"
            oParam = oCmdEjecutar.Parameters.Add("@CuentaIndemn", SqlDbType.VarChar)
            oParam.Value = "0"
            oParam = oCmdEjecutar.Parameters.Add("@CuotaTotal", SqlDbType.VarChar)
            oParam.Value = bCuotaTotal

            ' The detail rows are written only if the header insert reports lError 0.
            oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)

            If lError = 0 Then
                For Each iDPrestamo As PrisaDex.DPrestamo In oPrestamo.DPrestamo
                    ' The error is reset per installment, so entries that are skipped never trip
                    ' the exit check below.
                    lError = 0
                    ' With ModeloVenta "C" (any case), every installment is written; otherwise
                    ' only those marked Vendido. This matches the count sent as @FlujosVendidos.
                    If iDPrestamo.Vendido = True Or oPrestamo.ModeloVenta.ToUpper.Equals("C") Then
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure
                        oCmdEjecutar.Parameters.Clear()
                        oCmdEjecutar.CommandText = "ADD_VentaDetalle"

                        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                        oParam.Value = gsIdKatios
                        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
                        oParam.Value = oPrestamo.IdPrestamo
                        oParam = oCmdEjecutar.Parameters.Add("@IdCuenta", SqlDbType.BigInt)
                        oParam.Value = CInt(sIdCuenta)
                        oParam = oCmdEjecutar.Parameters.Add("@TipoDocumento", SqlDbType.VarChar)
                        oParam.Value = iDPrestamo.TDocumento
                        oParam = oCmdEjecutar.Parameters.Add("@FechaVencimiento", SqlDbType.DateTime)
                        oParam.Value = iDPrestamo.FVencimiento
                        oParam = oCmdEjecutar.Parameters.Add("@NoDocumento", SqlDbType.VarChar)
                        oParam.Value = iDPrestamo.NoCheque
                        oParam = oCmdEjecutar.Parameters.Add("@Banco", SqlDbType.VarChar)
                        oParam.Value = iDPrestamo.Banco
                        oParam = oCmdEjecutar.Parameters.Add("@CuentaBancaria", SqlDbType.VarChar)
                        oParam.Value = iDPrestamo.CuentaB
                        oParam = oCmdEjecutar.Parameters.Add("@Dias", SqlDbType.Int)
                        oParam.Value = iDPrestamo.Dias
                        oParam = oCmdEjecutar.Parameters.Add("@ValorNegociacion", SqlDbType.Float)
                        oParam.Value = iDPrestamo.VDesembolso
                        oParam = oCmdEjecutar.Parameters.Add("@ValorFondoR", SqlDbType.Float)
                        oParam.Value = iDPrestamo.FReserva
                        oParam = oCmdEjecutar.Parameters.Add("@Cuota", SqlDbType.Int)
                        oParam.Value = iDPrestamo.Cuota
                        oParam = oCmdEjecutar.Parameters.Add("@TipoF", SqlDbType.VarChar)
                        oParam.Value = iDPrestamo.TipoF
                        oParam = oCmdEjecutar.Parameters.Add("@CapitalAlVencimiento", SqlDbType.Float)
                        oParam.Value = iDPrestamo.CapitalVencimiento
                        oParam = oCmdEjecutar.Parameters.Add("@Tasa", SqlDbType.Decimal)
                        oParam.Value = iDPrestamo.Tasa
                        oParam = oCmdEjecutar.Parameters.Add("@ValorTitulo", SqlDbType.Decimal)
                        ' ValorTitulo, ValorFondoR2 and CodBanco are always sent as zero or empty
                        ' from this path.
                        oParam.Value = 0
                        oParam = oCmdEjecutar.Parameters.Add("@ValorFondoR2", SqlDbType.Decimal)
                        oParam.Value = 0
                        oParam = oCmdEjecutar.Parameters.Add("@CodBanco", SqlDbType.VarChar)
                        oParam.Value = ""

                        oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)
                    End If
                    ' Stops at the first failed detail insert and leaves its lError and dError for
                    ' the caller, which then throws and rolls back.
                    If lError <> 0 Then Exit Sub
                Next
            End If
        Catch ex As Exception
            ' 4000 marks an exception inside this routine, as opposed to an error code reported by
            ' sql_EjecutaSPQuery.
            lError = 4000
            dError = ex.Message
        End Try
    End Sub
End Class
