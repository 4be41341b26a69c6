' Posts cash-desk accounting movements: sales tied to a loan, deposits, card charges, withdrawals,
' payments and card payments. Each method reads CATEGORIAS lines from an XML document, adds one
' accounting entry per line to a Movimiento and adds an entry for the counterpart account. The
' movement is executed only when the line values add up to the expected total. CRIngresoVentaV2
' runs everything inside one SQL transaction from GSQL: it may insert a new account, executes the
' movement, saves the loan as ACTIVO and registers the sale, committing only when every step
' reports success. The other methods build the movement without an explicit command and differ in
' transaction type code, debit/credit rules, currency conversion and how strictly the totals must
' match. All share the session globals (connection, goListaCuentas, current user, origin IP) and
' return an XML response, with errors built by ArmarRtaError.
Imports PrisaDex
Imports PrisaDex.Cuenta
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports PrisaDex.Prestamos
Imports System.IO.File
Imports System.IO.Directory

Partial Public Class Caja

    ''' <summary>
    ''' Records a sale-related income inside one transaction and, on success, activates the loan and
    ''' registers the sale. It returns the executed movement's response, or an error document: 10002
    ''' if no transaction could be opened, 10000 if debits and credits differ, 10008 for any
    ''' exception, or the movement's own response when its ERROR is nonzero.
    ''' </summary>
    Function CRIngresoVentaV2(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isIdTrxPCuota As String, ByVal oNCuenta As PrisaDex.Cuenta, ByVal oPrestamo As Prestamos) As XmlDocument
        Dim lxReturn As New XmlDocument
        Dim ldIdDiario As Long
        Dim lsMsgError As String
        Dim loSql As GSQL = New GSQL(gsConexion)
        Dim loKatios As FRNKatios = New FRNKatios(gsIdKatios)
        Dim laxDatos As New XmlDocument
        Dim Cmd As SqlCommand

        Dim lsIdPrestamo As String = ""
        Dim lsNumero As String = ""
        Dim lsCuenta As String
        Dim ldTotalDebito As Decimal = 0
        Dim ldTotalCredito As Decimal = 0
        Dim laxRespuestasCuotas As New XmlDocument
        Dim oCuenta As Cuenta
        Dim ldValor As Decimal
        Dim lsOperacion As String
        goGlobales = Globales.GetInstance
        ' The transaction type handed to Movimiento comes from isDato2; whatever was passed as
        ' isIdTrxPCuota is replaced here.
        isIdTrxPCuota = isDato2
        ' crearTransaccion returns the command bound to the open transaction. Every later database
        ' call gets this Cmd, so a single Commit or Rollback covers all of them; ldIdDiario and
        ' lsMsgError carry its error information.
        Cmd = loSql.crearTransaccion(ldIdDiario, lsMsgError)
        If (Cmd Is Nothing) Then
            loSql.closeConnection()
            Return goGlobales.ArmarRtaError("10002", ldIdDiario & lsMsgError)

        Else

            Try

                ' The root must carry an IdPrestamo attribute; if it is missing, the exception
                ' reaches the outer Catch, which rolls back and returns 10008.
                lsIdPrestamo = ixCategorias.DocumentElement.Attributes.GetNamedItem("IdPrestamo").Value

                ' A line whose Categoria is "0" asks for a new account to be created from oNCuenta
                ' before anything is posted.
                If Not ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']") Is Nothing Then

                    ' IdUsuario must contain a dash: its first and second parts become two
                    ' separate constructor arguments, and a value without a dash throws when part
                    ' 1 is read.
                    Dim objCuenta As New Cuenta(gsConexion, gsIdKatios, oNCuenta.IdCuenta, oNCuenta.Nombre, oNCuenta.Categoria, 0, oNCuenta.FechaInicial, Convert.ToDouble(oNCuenta.Saldoinicial), oNCuenta.Ref2, oNCuenta.Ref1, oNCuenta.Numero, oNCuenta.Moneda, oNCuenta.Conversion, oNCuenta.Tipo, oNCuenta.Tasa, oNCuenta.Ref3, oNCuenta.Ref4, oNCuenta.Ref5, CStr(oNCuenta.IdUsuario.Split("-").GetValue(0)), CStr(oNCuenta.IdUsuario.Split("-").GetValue(1)), False, "", "", "-1")

                    laxRespuestasCuotas = objCuenta.Insertar(Cmd)

                    ' The placeholder "0" is replaced with the DESCRIPCION returned by the insert,
                    ' so the line loop below looks up the newly created account instead.
                    ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']").Attributes.GetNamedItem("Categoria").Value = laxRespuestasCuotas.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText

                End If

                ' When no account was inserted, the response document is still empty,
                ' DocumentElement is Nothing and this check is skipped.
                If Not laxRespuestasCuotas.DocumentElement Is Nothing AndAlso Not laxRespuestasCuotas.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then

                    Throw New Exception("Error al insertar la cuenta")

                End If
                Dim lxMovimiento As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isIdTrxPCuota, isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias)
                lxMovimiento.IPOrigen = gsIPOrigen
                ' Ref2 takes the text starting six characters after the start of "Cuota", skipping
                ' the word and one separator; e.g. "Pago Cuota 3" gives liPos 6, and Mid from
                ' position 12 returns "3".
                Dim liPos As Integer = InStr(isDescripcion, "Cuota")
                If liPos > 0 Then
                    lxMovimiento.Ref2 = Mid(isDescripcion, liPos + 6)
                End If

                Dim ldValorItem As Decimal = 0
                Dim laxCategorias As XmlNodeList
                laxCategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
                Dim lsTipoDocT As String = String.Empty
                Dim lsNumDocT As String = String.Empty
                Dim lsIdProdT As String = String.Empty
                Dim lsMemoT As String = String.Empty
                ' Each line needs the Categoria, Valor, NDocT, TDocT, IDProducto and Memo
                ' attributes; a missing one throws and aborts the whole sale. Lines with an empty
                ' Categoria are ignored.
                For Each laxNodo As XmlNode In laxCategorias
                    Try

                        lsCuenta = Trim(laxNodo.Attributes("Categoria").InnerText)
                        ldValorItem = Trim(laxNodo.Attributes("Valor").InnerText)
                        lsNumDocT = Trim(laxNodo.Attributes("NDocT").InnerText)
                        lsTipoDocT = Trim(laxNodo.Attributes("TDocT").InnerText)
                        lsIdProdT = Trim(laxNodo.Attributes("IDProducto").InnerText)
                        lsMemoT = Trim(laxNodo.Attributes("Memo").InnerText)

                        If lsCuenta <> "" And lsCuenta <> Nothing Then
                            ' The lookup receives Cmd, so it runs inside the open transaction and
                            ' can find an account inserted above.
                            oCuenta = goListaCuentas.Item(lsCuenta, "", Cmd)

                            If Not oCuenta Is Nothing Then
                                If Not laxNodo.Attributes.GetNamedItem("Operacion") Is Nothing Then
                                    ldValor = Trim(laxNodo.Attributes("Valor").InnerText)

                                    lsOperacion = laxNodo.Attributes.GetNamedItem("Operacion").Value
                                    ' Only "DB", in any case, counts as a debit; every other
                                    ' Operacion value goes to the credit total. For example, DB
                                    ' 500 with CR 500 balances, while DB 500 with "XX" 400 leaves
                                    ' debit 500 and credit 400.
                                    If (lsOperacion.ToUpper.Equals("DB")) Then
                                        ldTotalDebito += ldValor
                                    Else
                                        ldTotalCredito += ldValor
                                    End If

                                    lxMovimiento.AdicionarContabilidad(oCuenta, lsOperacion, ldValor, lsNumDocT, lsTipoDocT, lsIdProdT, lsMemoT)

                                Else
                                    Throw New Exception("No existe atributo Operacion")
                                End If
                            Else
                                Throw New Exception("Error al obtener cuenta")
                            End If
                        End If

                    Catch exer As Exception
                        ' Rethrowing sends a line error to the outer Catch, so the transaction is
                        ' rolled back.
                        Throw exer
                    End Try
                Next
                ' The totals are compared exactly as Decimals. An unbalanced movement is never
                ' executed; the transaction is rolled back and 10000 is returned.
                If ldTotalCredito = ldTotalDebito Then
                    ' Executes the movement on the same command; on success, its response is what
                    ' the caller finally receives.
                    lxReturn = lxMovimiento.Ejecutar(Cmd)

                    Dim xAdmin As New adminXml(lxReturn)
                    ' ERROR is converted to a number, so "00000" counts as success.
                    If CLng(xAdmin.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                        If lsNumero = "CSIN" Or lsNumero = "PSIN" Or lsNumero = "CTE" Or lsNumero = "AHO" Then
                            Dim ldpres As PRSTSM

                            ' From here on, ldIdDiario works as an error indicator for each call
                            ' that receives it: a nonzero value after the call means that call
                            ' failed.
                            ldpres = loKatios.get_OPrestamo(oPrestamo.IdPrestamo, Cmd, ldIdDiario, "1")
                            ldpres.IdEstado = "ACTIVO"


                            ldpres.TDocFondeador = oPrestamo.TDocFondeador
                            ldpres.NDocFondeador = oPrestamo.NDocFondeador

                            ldpres.IdTipoPrestamo = oPrestamo.TipoPrestamo

                            ldpres.IdPrestamo = oPrestamo.IdPrestamo
                            ldpres.FechaInicial = DateTime.Now


                            ldpres.IdProyectoVenta = oPrestamo.IdProyectoVenta
                            ' The loan stores the IdDiario of the just-executed movement, read
                            ' from the TRANSACCION element of its response.
                            oPrestamo.IdDiario = CLng(xAdmin.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario"))
                            laxDatos = ldpres.SalvarV2(Cmd)
                            If laxDatos.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then


                                ' add_Venta and then updEstadoTRX report failure through
                                ' ldIdDiario. Commit happens only after the loan save, the sale
                                ' and the status update have all succeeded; any failure throws,
                                ' and the outer Catch rolls back.
                                add_Venta(lxReturn, oPrestamo, Cmd, ldIdDiario, lsMsgError)
                                If ldIdDiario = 0 Then
                                    updEstadoTRX(Cmd, gsIdKatios, oPrestamo.IdPrestamo, ldIdDiario, lsMsgError)
                                    If ldIdDiario = 0 Then
                                        Cmd.Transaction.Commit()
                                        loSql.closeConnection()


                                    Else
                                        Throw New Exception("Error Registrando Proceso")
                                    End If

                                Else
                                    Throw New Exception("Error Registrando Proceso")
                                End If
                            Else
                                Throw New Exception("Error Registrando Proceso")
                            End If
                        Else
                            ' ldIdDiario is cleared first, so a nonzero value after get_OPrestamo
                            ' can only come from the loan load. In that case the transaction is
                            ' rolled back and 10008 is returned.
                            ldIdDiario = 0
                            Dim ldpres As PRSTSM = loKatios.get_OPrestamo(oPrestamo.IdPrestamo, Cmd, ldIdDiario, "1")
                            If ldIdDiario <> 0 Then
                                Cmd.Transaction.Rollback()
                                loSql.closeConnection()
                                Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                            Else
                                ' Same loan activation as the other branch: ACTIVO status,
                                ' fondeador, loan type, current date and sales project are copied
                                ' from oPrestamo before saving.
                                ldpres.IdEstado = "ACTIVO"
                                ldpres.TDocFondeador = oPrestamo.TDocFondeador
                                ldpres.NDocFondeador = oPrestamo.NDocFondeador
                                ldpres.IdTipoPrestamo = oPrestamo.TipoPrestamo
                                ldpres.IdPrestamo = oPrestamo.IdPrestamo
                                ldpres.FechaInicial = DateTime.Now
                                ldpres.IdProyectoVenta = oPrestamo.IdProyectoVenta
                                oPrestamo.IdDiario = CLng(xAdmin.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario"))
                                laxDatos = ldpres.SalvarV2(Cmd)
                                If laxDatos.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then


                                    ' As above, sale registration and status update must both
                                    ' leave ldIdDiario at 0 before the commit.
                                    add_Venta(lxReturn, oPrestamo, Cmd, ldIdDiario, lsMsgError)
                                    If ldIdDiario = 0 Then
                                        updEstadoTRX(Cmd, gsIdKatios, oPrestamo.IdPrestamo, ldIdDiario, lsMsgError)
                                        If ldIdDiario = 0 Then
                                            Cmd.Transaction.Commit()
                                            loSql.closeConnection()


                                        Else
                                            Throw New Exception("Error Registrando Proceso")
                                        End If

                                    Else
                                        Throw New Exception("Error Registrando Proceso")
                                    End If
                                Else
                                    Throw New Exception("Error Registrando Proceso")
                                End If
                            End If

                        End If

                        ' The caller gets the movement response wrapped by adminXml, not the loan
                        ' or sale responses.
                        Return xAdmin.xGetDocuemt

                    Else
                        ' A movement that reports an error is undone, and its own response is
                        ' returned unchanged.
                        Cmd.Transaction.Rollback()
                        loSql.closeConnection()
                        Return lxReturn
                    End If
                Else
                    Cmd.Transaction.Rollback()
                    loSql.closeConnection()
                    Return goGlobales.ArmarRtaError("10000", "")
                End If


            Catch exT As Exception
                ' Any exception, from the account insert, a missing attribute or a failed later
                ' step, undoes all work done on this transaction.
                Cmd.Transaction.Rollback()
                loSql.closeConnection()
                Return goGlobales.ArmarRtaError("10008", exT.Message)
            End Try
        End If


    End Function

    ''' <summary>
    ''' Posts a deposit into isCuentaDestino, crediting it with the total converted to its currency.
    ''' isTipo selects the transaction type: Varios 0004, Aportes 0015, Seguros 0016; any other
    ''' value leaves lsTTRN unset.
    ''' </summary>
    Function Deposito(ByVal idfecha As Date, ByVal isPagador As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaDestino As String, ByVal isTipo As String, ByVal idtasa As Decimal) As XmlDocument
        Dim lsTTRN As String
        Select Case isTipo
            Case "Varios"
                lsTTRN = "0004"
            Case "Aportes"
                lsTTRN = "0015"
            Case "Seguros"
                lsTTRN = "0016"
        End Select
        goGlobales = Globales.GetInstance
        Dim ixMovimiento As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, lsTTRN, isCuentaDestino, idTotal, isDescripcion, isPagador, ixCategorias, idtasa, "") 'movimiento
        ixMovimiento.IPOrigen = gsIPOrigen
        'si se hace contra una cuenta en moneda extranjera buscar en que moneda
        Dim ldValor As Double = 0
        Dim ldValorItem As Double
        Dim lsCuenta As String
        Dim lsMon As String

        Dim laxCategorias As XmlNodeList
        laxCategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
        ' A line that fails (unknown account, unreadable Valor, missing attribute) ends the
        ' deposit with an error response before anything is executed.
        For Each laxNodo As XmlNode In laxCategorias
            Try
                lsCuenta = Trim(laxNodo.Attributes("Categoria").InnerText)
                ldValorItem = Trim(laxNodo.Attributes("Valor").InnerText)
                ' No command is passed, so the lookup runs outside any transaction opened by this
                ' method.
                Dim oCuenta As Cuenta = goListaCuentas.Item(lsCuenta, "")
                lsMon = oCuenta.Moneda
                ' Every account not in COPESO gets the deposit rate as its UltTasa, set on the
                ' object returned by the account list.
                If (lsMon <> "COPESO") Then
                    oCuenta.UltTasa = idtasa
                End If
                ' Accounts whose Categoria starts with "2" are debited; all others are credited.
                If oCuenta.Categoria.Substring(0, 1) = "2" Then
                    ixMovimiento.AdicionarContabilidad(oCuenta, "DB", ldValorItem)
                Else
                    ixMovimiento.AdicionarContabilidad(oCuenta, "CR", ldValorItem)
                End If

                ' ldValor is the raw sum of the lines in their own currencies, without conversion.
                ldValor = ldValor + ldValorItem
            Catch exL As Exception
                Return goGlobales.ArmarRtaError("10008", exL.Message)
            End Try
        Next


        Dim oCuentaDestino As Cuenta = goListaCuentas.Item(isCuentaDestino, "")

        Dim lsMonCuentaDestino As String = oCuentaDestino.Moneda

        If (lsMonCuentaDestino <> "COPESO") Then
            oCuentaDestino.UltTasa = idtasa
        End If

        Dim ldValorConverted As Decimal
        ' lsMon holds the currency of the last line read. With no lines it is Nothing, which VB
        ' compares equal to "", so it also falls back to COPESO.
        If lsMon = "" Then
            lsMon = "COPESO"
        End If

        ' Which side is in COPESO decides the direction of the conversion. For example, with
        ' foreign lines, a COPESO destination and rate 4000, a total of 100 credits 400000. With
        ' COPESO lines and a foreign destination, 400000 credits 100. If neither side is COPESO
        ' and the currencies differ, ldValorConverted stays 0.
        If lsMonCuentaDestino = lsMon Then
            ldValorConverted = idTotal
        Else
            If lsMonCuentaDestino = "COPESO" Then
                ldValorConverted = Math.Round((idTotal * idtasa), 2)
            End If

            If lsMon = "COPESO" Then
                ldValorConverted = Math.Round((idTotal / idtasa), 2)
            End If
        End If

        ' The destination is credited in both branches, whatever its category.
        If oCuentaDestino.Categoria.Substring(0, 1) = "2" Then
            ixMovimiento.AdicionarContabilidad(oCuentaDestino, "CR", ldValorConverted)
        Else
            ixMovimiento.AdicionarContabilidad(oCuentaDestino, "CR", ldValorConverted)
        End If


        ' The lines may differ from idTotal by less than 5 units. For example, lines summing 998
        ' against a total of 1000 (difference 2) are executed, while 994 is rejected with 10000.
        If Math.Abs(ldValor - idTotal) < 5 Then
            Return ixMovimiento.Ejecutar()
        Else
            Return goGlobales.ArmarRtaError("10000", "")

        End If

    End Function


    ''' <summary>
    ''' Records charges to a card account, type "0013". Lines that fail are skipped
    ''' silently.
    ''' </summary>
    Function EgrCargosTC(ByVal idfecha As Date, ByVal isEstablecimiento As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String) As XmlDocument
        goGlobales = Globales.GetInstance
        Dim lxMovimiento As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0013", isCuentaOrigen, idTotal, isDescripcion, isEstablecimiento, ixCategorias)
        lxMovimiento.IPOrigen = gsIPOrigen
        Dim ldValor As Double = 0
        Dim ldValorItem As Double
        Dim lsCuenta As String

        Dim laxCategorias As XmlNodeList
        laxCategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
        ' Every line is credited, whatever its category.
        For Each laxNodo As XmlNode In laxCategorias
            Try
                lsCuenta = Trim(laxNodo.Attributes("Categoria").InnerText)
                ldValorItem = Trim(laxNodo.Attributes("Valor").InnerText)
                Dim oCuenta As Cuenta = goListaCuentas.Item(lsCuenta, "")
                lxMovimiento.AdicionarContabilidad(oCuenta, "CR", ldValorItem)
                ' A line that throws before this addition adds nothing to ldValor, so the exact
                ' check below rejects the charge with 10000 unless that line's value was zero.
                ldValor = ldValor + ldValorItem
            Catch
            End Try
        Next

        Dim oCuentaOrigen As Cuenta = goListaCuentas.Item(isCuentaOrigen, "")
        ' The origin account is also credited with the full total.
        lxMovimiento.AdicionarContabilidad(oCuentaOrigen, "CR", idTotal)

        ' Exact Double comparison, with no tolerance.
        If ldValor = idTotal Then
            Return lxMovimiento.Ejecutar()
        Else
            Return goGlobales.ArmarRtaError("10000", "")

        End If
    End Function


    ''' <summary>
    ''' Posts a withdrawal (type 0014) from isCuentaOrigen without currency conversion. Lines that
    ''' throw are skipped without an error response.
    ''' </summary>
    Function Retiro(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String) As XmlDocument
        goGlobales = Globales.GetInstance
        Dim lxMovimiento As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0014", isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias)
        lxMovimiento.IPOrigen = gsIPOrigen
        Dim ldValor As Double = 0
        Dim ldValorItem As Double
        Dim lsCuenta As String

        Dim laxCategorias As XmlNodeList
        laxCategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
        For Each laxNodo As XmlNode In laxCategorias
            Try
                lsCuenta = Trim(laxNodo.Attributes("Categoria").InnerText)
                ldValorItem = Trim(laxNodo.Attributes("Valor").InnerText)
                Dim oCuenta As Cuenta = goListaCuentas.Item(lsCuenta, "")
                ' Same rule as in Deposito: category "2" accounts are debited, all others are
                ' credited.
                If oCuenta.Categoria.Substring(0, 1) = "2" Then
                    lxMovimiento.AdicionarContabilidad(oCuenta, "DB", ldValorItem)
                Else
                    lxMovimiento.AdicionarContabilidad(oCuenta, "CR", ldValorItem)
                End If

                ldValor = ldValor + ldValorItem
            Catch
            End Try
        Next


        Dim oCuentaOrigen As Cuenta = goListaCuentas.Item(isCuentaOrigen, "")
        ' The origin is debited with idTotal as given.
        lxMovimiento.AdicionarContabilidad(oCuentaOrigen, "DB", idTotal)

        ' An exact match is required, so a skipped line makes the sum fall short, and the response
        ' is 10000.
        If ldValor = idTotal Then
            Return lxMovimiento.Ejecutar()
        Else
            Return goGlobales.ArmarRtaError("10000", "")

        End If
    End Function

    ''' <summary>
    ''' Posts a payment (type 0005) from isCuentaOrigen with the same currency handling as Deposito.
    ''' In addition, a foreign origin paying COPESO lines also books an exchange difference. A line
    ''' error returns 10008 before anything is executed.
    ''' </summary>
    Function Pago(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal) As XmlDocument
        goGlobales = Globales.GetInstance
        Dim lxMovimiento As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0005", isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias, idTasa, "")
        lxMovimiento.IPOrigen = gsIPOrigen
        Dim ldValor As Double = 0
        Dim ldValorItem As Double
        Dim lsCuenta As String
        Dim lsMon As String


        Dim laxCategorias As XmlNodeList
        laxCategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
        For Each laxNodo As XmlNode In laxCategorias
            Try
                lsCuenta = Trim(laxNodo.Attributes("Categoria").InnerText)
                ldValorItem = Trim(laxNodo.Attributes("Valor").InnerText)
                Dim oCuenta As Cuenta = goListaCuentas.Item(lsCuenta, "")

                ' After the loop, lsMon holds the currency of the last line.
                lsMon = oCuenta.Moneda
                If oCuenta.Categoria.Substring(0, 1) = "2" Then
                    lxMovimiento.AdicionarContabilidad(oCuenta, "DB", ldValorItem)
                Else
                    lxMovimiento.AdicionarContabilidad(oCuenta, "CR", ldValorItem)
                End If

                ldValor = ldValor + ldValorItem
            Catch exL As Exception
                Return goGlobales.ArmarRtaError("10008", exL.Message)
            End Try
        Next


        Dim oCuentaOrigen As Cuenta = goListaCuentas.Item(isCuentaOrigen, "")
        Dim lsMonCuentaOrigen As String = oCuentaOrigen.Moneda
        If (lsMonCuentaOrigen <> "COPESO") Then
            oCuentaOrigen.UltTasa = idTasa
        End If

        Dim ldValorConverted As Decimal
        If lsMon = "" Then
            lsMon = "COPESO"
        End If

        ' Same-currency totals are rounded to two decimals. A COPESO origin with foreign lines
        ' takes idTotal * idTasa.
        If lsMonCuentaOrigen = lsMon Then
            ldValorConverted = Math.Round(idTotal, 2)
        Else
            If lsMonCuentaOrigen = "COPESO" Then
                ldValorConverted = Math.Round((idTotal * idTasa), 2)
            End If

            If lsMon = "COPESO" Then
                ldValorConverted = Math.Round((idTotal / idTasa), 2)

                ' The exchange-difference account is found by its name; if it is absent, 10020 is
                ' returned and nothing is executed.
                Dim oCuentaDifCambio = goListaCuentas.ObtenerCuentaxNombre("Diferencia en Cambio", "")
                ' The difference is the total minus the foreign amount valued at the origin's
                ' UltCosto. For example, idTotal 400000, rate 4000 and UltCosto 3900 give 100
                ' units worth 390000, so 10000 is credited.
                Dim ldDiferencia As Decimal = Math.Round(idTotal - (Math.Round(idTotal / idTasa, 2) * oCuentaOrigen.UltCosto), 2)
                If oCuentaDifCambio Is Nothing Then
                    Return goGlobales.ArmarRtaError("10020", "")
                Else
                    lxMovimiento.AdicionarContabilidad(oCuentaDifCambio, "CR", ldDiferencia)
                End If
            End If
        End If

        ' Category "2" origins are credited and all others debited, the reverse of the rule used
        ' for the lines.
        If oCuentaOrigen.Categoria.Substring(0, 1) = "2" Then
            lxMovimiento.AdicionarContabilidad(oCuentaOrigen, "CR", ldValorConverted)
        Else
            lxMovimiento.AdicionarContabilidad(oCuentaOrigen, "DB", ldValorConverted)
        End If

        ' Same tolerance as in Deposito: a difference under 5 units is accepted.
        If Math.Abs(ldValor - idTotal) < 5 Then
            Return lxMovimiento.Ejecutar()
        Else
            Return goGlobales.ArmarRtaError("10000", "")

        End If
    End Function

    ''' <summary>
    ''' Posts a card payment (type 0012) in which every line and the origin are debited. A positive
    ''' idTasa converts the total before the movement is built, so both the movement and the origin
    ''' entry use the converted total.
    ''' </summary>
    Function PagoTarjetaCredito(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal) As XmlDocument
        goGlobales = Globales.GetInstance
        If idTasa > 0 Then
            idTotal = Math.Round(idTotal * idTasa, 2)
        End If

        Dim lxMovimiento As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0012", isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias, idTasa, "")
        lxMovimiento.IPOrigen = gsIPOrigen
        Dim ldValor As Double = 0
        Dim ldValorItem As Double
        Dim lsCuenta As String


        Dim laxCategorias As XmlNodeList
        laxCategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
        For Each laxNodo As XmlNode In laxCategorias
            Try
                lsCuenta = Trim(laxNodo.Attributes("Categoria").InnerText)
                ldValorItem = Trim(laxNodo.Attributes("Valor").InnerText)
                Dim oCuenta As Cuenta = goListaCuentas.Item(lsCuenta, "")
                ' The entry uses the line's unconverted value, while ldValor accumulates the
                ' converted one.
                lxMovimiento.AdicionarContabilidad(oCuenta, "DB", ldValorItem)
                If idTasa > 0 Then
                    ldValor = ldValor + Math.Round(ldValorItem * idTasa, 2)
                Else
                    ldValor = ldValor + ldValorItem
                End If

            Catch
            End Try
        Next


        ' Lines that threw above were skipped silently, as in EgrCargosTC, so they are missing
        ' from ldValor.
        Dim oCuentaOrigen As Cuenta = goListaCuentas.Item(isCuentaOrigen, "")

        lxMovimiento.AdicionarContabilidad(oCuentaOrigen, "DB", idTotal)


        ' Exact comparison, with no tolerance for rounding differences between the per-line and
        ' total conversions.
        If ldValor = idTotal Then
            Return lxMovimiento.Ejecutar()
        Else
            Return goGlobales.ArmarRtaError("10000", "")

        End If
    End Function


End Class
