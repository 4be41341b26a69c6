' Both functions post a cash movement inside one SQL transaction opened by GSQL.crearTransaccion.
' Each builds a Movimiento, adds one accounting line per CATEGORIAS node of the ixCategorias XML,
' and executes it. CRIngresoPagoCuota requires the debit and credit category totals to match. For
' most account types it then updates the loan (Prestamo) and its sales header. TransferenciaM1
' converts amounts with idTasa and posts the destination account plus an exchange-difference line.
' It then either recalculates foreign-currency accounts or adjusts a loan's overdue-installment
' counter. Exit paths commit or roll back, close the connection and return an XML response, with
' failures built by ArmarRtaError instead of thrown to the caller.
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class Caja

#Region "Middle 1"
    ''' <summary>
    ''' Records an installment payment. Category lines are posted and must balance. The Movimiento
    ''' is executed, and unless the loan account's Tipo is CSIN, PSIN, CTE or AHO, the Prestamo is
    ''' advanced one installment and saved in the same transaction. It returns the last successful
    ''' response document, or an ArmarRtaError document with code 10002, 10000 or 10008.
    ''' </summary>
    Public Function CRIngresoPagoCuota(
                                  ByVal idfecha As Date,
                                  ByVal isBeneficiario As String,
                                  ByVal isDescripcion As String,
                                  ByVal ixCategorias As System.Xml.XmlDocument,
                                  ByVal idTotal As Double,
                                  ByVal isCuentaPrestamo As String,
                                  ByVal isDato1 As String,
                                  ByVal isDato2 As String,
                                  ByVal isIdTrxPCuota As String
                                  ) As Xml.XmlDocument

        Dim gcDatosTxGS As New System.Xml.XmlDocument
        Dim lnIdDiario As Long
        Dim lsMsjError As String
        Dim lcGSQL As New GSQL(gsConexion)
        Dim lODatosIntegridad As New System.Xml.XmlDocument
        Dim lcCredito As Cuenta
        Dim lsCodigoCuenta As String
        Dim lcMovimiento As Movimiento
        ' Running totals of the category amounts split by their Operacion attribute; execution
        ' only proceeds when they end up equal.
        Dim lnValorDebito As Decimal
        Dim lnValorCredito As Decimal
        Dim lcAdminXml As AdminXml
        Dim lnValor As Decimal
        Dim lcPrestamo As Prestamo
        Dim lsCuentaPrestamo As String = ""
        Dim lsTipoCuenta As String = ""
        Dim oDocIntegridad As New System.Xml.XmlDocument

        goGlobales = Globales.GetInstance

        lnValorDebito = 0
        lnValorCredito = 0

        '~~~~~~~~~~~~~~~~~~~~~
        ' Crear Transaccion
        '~~~~~~~~~~~~~~~~~~~~~
        Dim lcComando As System.Data.SqlClient.SqlCommand
        ' Returns a command tied to an open transaction, or Nothing; in that case lnIdDiario and
        ' lsMsjError are concatenated into the 10002 error text.
        lcComando = lcGSQL.crearTransaccion(lnIdDiario, lsMsjError)

        ' With no command there is no transaction to roll back, so only the connection is closed.
        If lcComando Is Nothing Then
            lcGSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10002", CStr(lnIdDiario) & lsMsjError)
        End If

        Try
            ' isIdTrxPCuota is passed as the transaction code and the loan account with idTotal as
            ' the main account and amount of the movement.
            lcMovimiento = New Movimiento(Me.gsConexion, Me.goListaCuentas, Me.gsIdKatios, idfecha, Me.gsTDocUsuarioActual, Me.gsUsuarioActual,
                                          isIdTrxPCuota, isCuentaPrestamo, idTotal, isDescripcion, isBeneficiario, ixCategorias)

            lcMovimiento.IPOrigen = Me.gsIPOrigen

            Dim lnPos As Integer
            ' InStr is 1-based, and Mid starts six characters after the match, skipping "Cuota"
            ' and the character after it. For "Pago Cuota 3/12", lnPos is 6 and Ref2 becomes
            ' "3/12". Descriptions without "Cuota" leave Ref2 unset.
            lnPos = InStr(isDescripcion, "Cuota")
            If lnPos > 0 Then
                lcMovimiento.Ref2 = Mid(isDescripcion, (lnPos + 6))
            End If

            lnValor = 0D

            '-------------------------------------------------------------
            'crear asiento para cuenta global o cuenta producto
            '-------------------------------------------------------------
            Dim nodosTx As System.Xml.XmlNodeList
            Dim NumeroDocumento As String
            Dim TipoDocumento As String
            Dim IDProducto As String
            Dim Memo As String
            Dim lcXmlNodo As System.Xml.XmlNode
            ' The absolute XPath picks every CATEGORIAS child of the RESPUESTA root. A node
            ' missing NDocT, TDocT, IDProducto, Memo, Categoria or Valor makes Attributes(...)
            ' return Nothing, so .InnerText throws and the outer Catch returns 10008.
            nodosTx = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
            NumeroDocumento = String.Empty
            TipoDocumento = String.Empty
            IDProducto = String.Empty
            Memo = String.Empty

            Dim lnValorIngCaus As Decimal

            For Each lcXmlNodo In nodosTx
                Try


                    NumeroDocumento = Trim(lcXmlNodo.Attributes("NDocT").InnerText)
                    TipoDocumento = Trim(lcXmlNodo.Attributes("TDocT").InnerText)
                    IDProducto = Trim(lcXmlNodo.Attributes("IDProducto").InnerText)
                    Memo = Trim(lcXmlNodo.Attributes("Memo").InnerText)
                    lsCodigoCuenta = Trim(lcXmlNodo.Attributes("Categoria").InnerText)
                    ' CDec parses with the current culture and throws on non-numeric text, which
                    ' also ends in the outer Catch.
                    lnValorIngCaus = CDec(Trim(lcXmlNodo.Attributes("Valor").InnerText))
                    ' A blank Categoria skips the node silently, so its value counts toward
                    ' neither total.
                    If lsCodigoCuenta <> "" Then
                        lcCredito = Me.goListaCuentas(lsCodigoCuenta, "", lcComando)
                        If Not lcCredito Is Nothing Then
                            ' Para Ingresos (PIC-16) Cuentas de banco...
                            If Not lcXmlNodo.Attributes.GetNamedItem("Operacion") Is Nothing Then
                                lnValorIngCaus = CDec(Trim(lcXmlNodo.Attributes("Valor").InnerText))
                                Dim lsOperacion As String = lcXmlNodo.Attributes.GetNamedItem("Operacion").Value
                                ' Comparison is case-insensitive and only "DB" counts as a debit.
                                ' Any other Operacion value, such as "CR" or an empty string, is
                                ' added to the credit total and passed unchanged to
                                ' AdicionarContabilidad.
                                If (lsOperacion.ToUpper.Equals("DB")) Then
                                    lnValorDebito += lnValorIngCaus
                                Else
                                    lnValorCredito += lnValorIngCaus
                                End If
                                lcMovimiento.AdicionarContabilidad(lcCredito, lsOperacion, lnValorIngCaus, NumeroDocumento, TipoDocumento, IDProducto, Memo)
                            Else
                                Throw New Exception("No existe atributo Operacion")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If
                    End If
                Catch ex As Exception
                    ' Rethrowing sends control to the outer Catch, which rolls back and returns
                    ' the message with code 10008.
                    Throw ex
                End Try
            Next

            'Buscar la posición del valor total de la categoría con la cuenta
            ' ** RTC-15 Para poder obtener los clientes inactivos se tiene que usar categorias de clientes CSIN y PSIN, las cuales se validan en cliente

            lcCredito = Me.goListaCuentas(isCuentaPrestamo, "", lcComando)

            If lcCredito Is Nothing Then
                Throw New Exception("Error al obtener cuenta")
            End If

            lsTipoCuenta = lcCredito.Tipo
            lsCuentaPrestamo = isCuentaPrestamo

            ' Only category lines are compared, not idTotal. For example, DB 100 against CR 60 +
            ' CR 40 executes, while DB 100 against CR 90 rolls back with 10000.
            If (lnValorDebito = lnValorCredito) Then
                oDocIntegridad = lcMovimiento.Ejecutar(lcComando)
                lcAdminXml = New AdminXml(oDocIntegridad)
                ' XmlTraerValor returns text; a non-numeric ERROR makes CLng throw into the outer
                ' Catch.
                If CLng(lcAdminXml.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then

                    ' For these four account types the posting alone is committed and no Prestamo
                    ' is loaded.
                    If lsTipoCuenta = "CSIN" Or lsTipoCuenta = "PSIN" Or lsTipoCuenta = "CTE" Or lsTipoCuenta = "AHO" Then
                        lcComando.Transaction.Commit()
                        lcGSQL.closeConnection()
                    Else


                        ' The loan is loaded through the open command; an IdPrestamo of 0 is
                        ' treated as not found.
                        lcPrestamo = New Prestamo(Me.gsConexion, Me.gsIdKatios, lsCuentaPrestamo, lcComando)
                        If lcPrestamo.IdPrestamo = 0 Then
                            lcComando.Transaction.Rollback()
                            lcGSQL.closeConnection()
                            Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                        End If

                        ' Actualizar Encabezados prestamo - Numero Cuotas
                        lcPrestamo.Estado = "ACTIVO"
                        ' The count rises before actualizarEncabezados and CalcularCuota so both
                        ' see the new installment number. The sales-header update later passes
                        ' NumeroCuota - 1, the count before this payment: 4 becomes 5, and the
                        ' header receives 4.
                        lcPrestamo.NumeroCuota += 1
                        lcPrestamo.actualizarEncabezados()
                        ' Calcular Cuota
                        lcPrestamo.CalcularCuota()

                        ' Success here is the exact string "00000" in the ERROR child of the root,
                        ' unlike the numeric ERROR checks used elsewhere.
                        lODatosIntegridad = lcPrestamo.Salvar(lcComando)
                        If lODatosIntegridad.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then

                            ' Actualizar Encabezado Prestamo - Ventas

                            ' ** PCC-22 Se realiza la correspondiente validación para clientes.
                            If ixCategorias.DocumentElement.Attributes.GetNamedItem("ModeloVenta").Value.ToUpper.Equals("P") Then
                                ' ** PCC-50 Algunos clientes requieren movimientos contables
                                ' ** PCC-50 Se re-escribe codigo para ver si se ha generado contabilidad, en caso que no, se actualiza encabezados
                                '           sin incluir ventas.
                                If ixCategorias.DocumentElement.Attributes.GetNamedItem("Tipo").Value.ToUpper.Equals("FONDO") Then

                                    ' Reached only when the root of ixCategorias has ModeloVenta
                                    ' "P" and Tipo "FONDO", matched case-insensitively.
                                    ' CuentaFondo is read from the same root, and a missing
                                    ' attribute throws into the outer Catch.
                                    lODatosIntegridad = lcPrestamo.actualizarEncabezadoVenta(lcComando, ixCategorias.DocumentElement.Attributes.GetNamedItem("CuentaFondo").Value, lcPrestamo.NumeroCuota - 1)

                                    ' lcAdminXml is replaced so that the response returned at the
                                    ' end is this header update's result rather than the
                                    ' Movimiento's.
                                    lcAdminXml = New AdminXml(lODatosIntegridad)
                                    If CLng(lcAdminXml.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                                        lcComando.Transaction.Commit()
                                        lcGSQL.closeConnection()
                                    Else
                                        lcComando.Transaction.Rollback()
                                        lcGSQL.closeConnection()
                                        Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                                    End If
                                Else

                                    ' For ModeloVenta "P" with any Tipo other than "FONDO", the
                                    ' payment commits without touching the sales header.
                                    lcComando.Transaction.Commit()
                                    lcGSQL.closeConnection()

                                End If
                            Else

                                ' Any ModeloVenta other than "P" always updates the sales header
                                ' with CuentaFondo and the previous installment number.
                                lODatosIntegridad = lcPrestamo.actualizarEncabezadoVenta(lcComando, ixCategorias.DocumentElement.Attributes.GetNamedItem("CuentaFondo").Value, lcPrestamo.NumeroCuota - 1)
                                lcAdminXml = New AdminXml(lODatosIntegridad)
                                If CLng(lcAdminXml.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                                    lcComando.Transaction.Commit()
                                    lcGSQL.closeConnection()
                                Else
                                    lcComando.Transaction.Rollback()
                                    lcGSQL.closeConnection()
                                    Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                                End If
                            End If
                        Else
                            ' Thrown inside the Try, so the outer Catch rolls back and returns
                            ' 10008 with this text.
                            Throw New Exception("Error Registrando Proceso")
                        End If
                    End If
                    ' For CSIN/PSIN/CTE/AHO, or model "P" without "FONDO", this is the Movimiento
                    ' response; otherwise it is the actualizarEncabezadoVenta response.
                    Return lcAdminXml.xGetDocuemt
                Else
                    ' A nonzero ERROR from Ejecutar reaches the outer Catch, which rolls back.
                    Throw New Exception("Error al ejecutar el proceso")
                End If
            Else
                ' Unbalanced categories roll back with code 10000 and no message.
                lcComando.Transaction.Rollback()
                lcGSQL.closeConnection()
                Return goGlobales.ArmarRtaError("10000", "")
            End If

        Catch ex As Exception
            ' lcComando is not Nothing here because that case returned before the Try.
            lcComando.Transaction.Rollback()
            lcGSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Transfers between isCuentaDestino and the category accounts, converting with idTasa when it
    ''' is positive. Exchange differences are posted to the account named "Diferencia en Cambio".
    ''' Codes "0032" and "0033" also change the overdue-installment count of the loan named by
    ''' isDato2.
    ''' </summary>
    Public Function TransferenciaM1(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String,
                                    ByVal ixCategorias As System.Xml.XmlDocument, ByVal idTotal As Double, ByVal isCuentaDestino As String,
                                    ByVal idTasa As Decimal, ByVal isTransaccion As String, ByVal isDato1 As String, ByVal isDato2 As String) As XmlDocument
        Dim gcDatosTxGS As New System.Xml.XmlDocument
        Dim lcGSQL As New GSQL(Me.gsConexion)

        Dim lcAdminXml As AdminXml
        Dim lnCodTransaccion As String

        Dim lcPrestamo As Prestamo

        Dim lcComando As System.Data.SqlClient.SqlCommand
        Dim oDocIntegridad As New System.Xml.XmlDocument

        goGlobales = Globales.GetInstance
        Dim lnIdDiario As Long
        Dim lsMsjError As String
        Dim lcCuenta As Cuenta

        ''''CLV-CP Variable que determina si todos los movimientos bancarios son con una misma moneda
        Dim lbSimpleTrans As Boolean
        Dim lcMovimiento As Movimiento

        Dim loDatosIntegridad As System.Xml.XmlDocument
        Dim loRtaTR As System.Xml.XmlDocument

        Dim lsMonedaBase As String
        Dim lsFactorCambiarioBase As String
        Dim lcRtaTx1 As XmlDocument

        Dim lcXmlNodo As System.Xml.XmlNode


        '~~~~~~~~~~~~~~~~~~~~~
        ' Crear Transaccion
        '~~~~~~~~~~~~~~~~~~~~~
        lcComando = lcGSQL.crearTransaccion(lnIdDiario, lsMsjError)
        ' As in CRIngresoPagoCuota, a missing command means only the connection needs closing.
        If lcComando Is Nothing Then
            lcGSQL.closeConnection()
            loRtaTR = goGlobales.ArmarRtaError("10002", CStr(lnIdDiario) & lsMsjError)
            Return loRtaTR
        End If

        Try
            Dim lsCategoria As String

            Dim loDocBase As XmlDocument
            Dim lcCuentaAbona As Cuenta

            Dim lnValorTotalTasaClienteDolares As Double
            Dim lnTotalCateg As Double

            Dim lnValorCalculado As Double
            Dim lnValorTotalTasa As Double


            '~~~~~~~~~~~~~~~~~~~~~~~~
            ' traer documento base
            '~~~~~~~~~~~~~~~~~~~~~~~~
            loDocBase = Me.goGlobales.Operaciones

            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            ' Crear objeto de movimientos
            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            lcCuenta = Me.goListaCuentas(isCuentaDestino, "")
            ' Without the destination account no amount or currency can be chosen, so the transfer
            ' aborts through the outer Catch.
            If (lcCuenta Is Nothing) Then
                Throw New Exception("Error al obtener cuenta")
            End If

            ' Two amounts are kept: lnValorTotalTasa goes to the Movimiento and to a COPESO
            ' destination, and lnValorTotalTasaClienteDolares to other destinations. With idTotal
            ' 100 and idTasa 4, code "0011" or a COPESO destination gives 400 and 100, and any
            ' other destination gives 100 and 25. When idTasa is 0 or less, both stay 100.
            lnValorTotalTasa = idTotal
            lnValorTotalTasaClienteDolares = idTotal
            ' Set True once any category account's Moneda differs from the destination's, which
            ' selects the recalculation branch after the loop.
            lbSimpleTrans = False
            If (isTransaccion = "0011") And (idTasa > 0) Then
                lnValorTotalTasa = Math.Round(idTotal * idTasa, 2)
                lnValorTotalTasaClienteDolares = idTotal
            ElseIf (idTasa > 0) Then
                If lcCuenta.Moneda = "COPESO" Then
                    lnValorTotalTasaClienteDolares = idTotal
                    lnValorTotalTasa = Math.Round(idTotal * idTasa, 2)
                Else
                    lnValorTotalTasaClienteDolares = Math.Round(idTotal / idTasa, 2)
                    lnValorTotalTasa = idTotal
                End If
            End If

            lcMovimiento = New Movimiento(Me.gsConexion, Me.goListaCuentas, Me.gsIdKatios, idfecha, Me.gsTDocUsuarioActual, Me.gsUsuarioActual, isTransaccion,
                                                                                           isCuentaDestino, lnValorTotalTasa, isDescripcion, isBeneficiario,
                                                                                           ixCategorias, idTasa, "")
            lcMovimiento.IPOrigen = Me.gsIPOrigen

            lnTotalCateg = 0.0

            Dim nodosTx As System.Xml.XmlNodeList
            nodosTx = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
            Dim lnDiferenciaCambio As Decimal
            lnDiferenciaCambio = 0.0
            Dim lbTasa As Boolean = False
            For Each lcXmlNodo In nodosTx
                Try
                    lsCategoria = Trim(lcXmlNodo.Attributes("Categoria").InnerText)
                    ' Implicit conversion from the trimmed text to Double; non-numeric text throws
                    ' into the outer Catch.
                    lnValorCalculado = Trim(lcXmlNodo.Attributes("Valor").InnerText)
                    If lsCategoria <> "" Then
                        lcCuentaAbona = Me.goListaCuentas(lsCategoria, "")
                        If lcCuentaAbona Is Nothing Then
                            Throw New Exception("Error al obtener cuenta")
                        End If

                        '~~~~~~~~~~~~~~~~~~~~~~~~~~
                        ' Calcula las tasas
                        '~~~~~~~~~~~~~~~~~~~~~~~~~~
                        lsMonedaBase = lcCuentaAbona.Moneda
                        'Buscar la conversion de la moneda en el diccionario global de tasas
                        Dim lcWk As System.Xml.XmlElement = loDocBase.DocumentElement
                        ' Looks up in goGlobales.Operaciones the Operacion whose O and D
                        ' attributes are the first characters of the category and destination
                        ' Categoria codes. Op1 and Op2 supply the factor letters used below; with
                        ' no match both stay empty. lsFactorCambiarioBase is reset for each node,
                        ' so after the loop it reflects the last category.
                        Dim lcWk2 As System.Xml.XmlNode = lcWk.SelectSingleNode("/Operaciones/Operacion[@O='" & lcCuentaAbona.Categoria.Substring(0, 1) & "' and @D='" & lcCuenta.Categoria.Substring(0, 1) & "']")

                        lsFactorCambiarioBase = ""
                        Dim lsFactorCambiarioTasa As String = ""
                        'Buscar la conversion de la moneda en el diccionario global de tasas
                        If Not lcWk2 Is Nothing Then
                            lsFactorCambiarioBase = Trim(lcWk2.Attributes.GetNamedItem("Op1").InnerText)
                            lsFactorCambiarioTasa = Trim(lcWk2.Attributes.GetNamedItem("Op2").InnerText)
                        Else

                        End If

                        ' Buscar diferencia en tasas para las cuentas del pasivo
                        If Not (lcCuenta.Moneda = lcCuentaAbona.Moneda) Then
                            lbSimpleTrans = True
                            ' Only a non-COPESO destination gets UltTasa set and, when Op1 is "R",
                            ' contributes to the difference.
                            If Not (lcCuenta.Moneda = "COPESO") Then
                                ' La cuenta objetivo del movimiento requiere un ajuste de tasa
                                lcCuenta.UltTasa = idTasa

                                ' Calcular Diferencia
                                If lsFactorCambiarioBase = "R" Then
                                    If ((lcCuenta.Categoria.Substring(0, 1) = "1") Or (lcCuenta.Categoria.Substring(0, 1) = "4")) Then
                                        ' Difference is the category value minus its converted
                                        ' amount valued at the destination's UltCosto. With value
                                        ' 400, idTasa 4 and UltCosto 3.9, that is 400 - 100 * 3.9
                                        ' = 10. It adds 10 for destinations whose Categoria starts
                                        ' with "1" or "4", and -10 otherwise.
                                        lnDiferenciaCambio += Math.Round(lnValorCalculado - Math.Round(lnValorCalculado / idTasa, 2) * lcCuenta.UltCosto, 2)
                                    Else
                                        lnDiferenciaCambio += Math.Round(lnValorCalculado - Math.Round(lnValorCalculado / idTasa, 2) * lcCuenta.UltCosto, 2) * (-1)
                                    End If
                                    lbTasa = True
                                End If
                            End If

                            ' Same check for the category account, using Op2 instead of Op1.
                            If Not (lcCuentaAbona.Moneda = "COPESO") Then
                                ' La cuenta origen del movimiento requiere un ajuste de tasa
                                lcCuentaAbona.UltTasa = idTasa

                                ' Calcular Diferencia
                                If lsFactorCambiarioTasa = "R" Then
                                    If ((lcCuentaAbona.Categoria.Substring(0, 1) = "1") Or (lcCuentaAbona.Categoria.Substring(0, 1) = "4")) Then
                                        ' Here the value is converted upward: with value 100,
                                        ' idTasa 4 and UltCosto 3.9, 400 - 100 * 3.9 = 10. The
                                        ' sign is again reversed unless Categoria starts with "1"
                                        ' or "4".
                                        lnDiferenciaCambio += Math.Round((lnValorCalculado * idTasa) - Math.Round(lnValorCalculado, 2) * lcCuentaAbona.UltCosto, 2)
                                    Else
                                        lnDiferenciaCambio += Math.Round((lnValorCalculado * idTasa) - Math.Round(lnValorCalculado, 2) * lcCuentaAbona.UltCosto, 2) * (-1)
                                    End If
                                    lbTasa = True
                                End If
                            End If
                        End If

                        'Adicionar el movimiento a la transacción como proceso
                        If lcCuentaAbona.Categoria.Substring(0, 1) = "1" Then
                            ' Category accounts starting with "1" are always debited. Others are
                            ' credited when Op2 is "S" and debited when it is "R". For any other
                            ' Op2 they get no line and are left out of lnTotalCateg.
                            lcMovimiento.AdicionarContabilidad(lcCuentaAbona, "DB", lnValorCalculado)
                            ' lnTotalCateg sums the raw category values regardless of debit or
                            ' credit, for the tolerance check after the loop.
                            lnTotalCateg = lnTotalCateg + lnValorCalculado
                        Else
                            If lsFactorCambiarioTasa = "S" Then
                                lcMovimiento.AdicionarContabilidad(lcCuentaAbona, "CR", lnValorCalculado)
                                lnTotalCateg = lnTotalCateg + lnValorCalculado
                            End If
                            If lsFactorCambiarioTasa = "R" Then
                                lcMovimiento.AdicionarContabilidad(lcCuentaAbona, "DB", lnValorCalculado)
                                lnTotalCateg = lnTotalCateg + lnValorCalculado
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Sends the error to the outer Catch, which rolls back and returns 10008.
                    Throw ex
                End Try
            Next

            ' The destination line's amount depends on its own currency. Its direction comes from
            ' the last category's Op1, with "0011" forcing a credit; when Op1 is "R" on a "0011"
            ' transfer, both a CR and a DB line are added.
            If lcCuenta.Moneda = "COPESO" Then
                If lsFactorCambiarioBase = "S" Or isTransaccion = "0011" Then
                    lcMovimiento.AdicionarContabilidad(lcCuenta, "CR", lnValorTotalTasa)
                End If
                If lsFactorCambiarioBase = "R" Then
                    lcMovimiento.AdicionarContabilidad(lcCuenta, "DB", lnValorTotalTasa)
                End If

            Else
                If lsFactorCambiarioBase = "S" Or isTransaccion = "0011" Then
                    lcMovimiento.AdicionarContabilidad(lcCuenta, "CR", lnValorTotalTasaClienteDolares)
                End If
                If lsFactorCambiarioBase = "R" Then
                    lcMovimiento.AdicionarContabilidad(lcCuenta, "DB", lnValorTotalTasaClienteDolares)
                End If

            End If

            'Registrar Diferencia en Cambio, si la hubo
            If lbTasa = True Then
                Dim loCtaDLinea As Cuenta
                ' The exchange-difference account is found by name; if absent, the transfer rolls
                ' back with 10020.
                loCtaDLinea = goListaCuentas.ObtenerCuentaxNombre("Diferencia en Cambio", "")
                If (loCtaDLinea Is Nothing) Then
                    lcComando.Transaction.Rollback()
                    lcGSQL.closeConnection()
                    loRtaTR = goGlobales.ArmarRtaError("10020", "")
                    Return loRtaTR
                End If

                ' The net difference is always posted as a credit with its sign, so a negative
                ' total becomes a negative credit.
                lcMovimiento.AdicionarContabilidad(loCtaDLinea, "CR", lnDiferenciaCambio)
            End If

            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            ' Actualizar saldos de cuentas
            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            If (isTransaccion = "0011") Or (Math.Abs(lnTotalCateg - idTotal) < 5) Then
                ' Reached only for "0011" or when the category total is within 5 of idTotal:
                ' categories summing to 96 against 100 pass, 94 do not. When currencies differed,
                ' the posting's journal id is compared with each foreign account's last
                ' transaction before committing.
                If lbSimpleTrans = True Then
                    Dim nIdDiario As Long
                    Dim nIdDiarioDl As Long
                    lcRtaTx1 = New XmlDocument
                    lcRtaTx1 = lcMovimiento.Ejecutar()
                    ' A nonzero ERROR or a missing TRANSACCION node returns Ejecutar's own
                    ' response after rollback.
                    If CLng(lcRtaTx1.DocumentElement.SelectSingleNode("ERROR").InnerText) = 0 Then
                        ' ** PCC-20 Se comenta codigo que permite recalcula de tasas, dado que la tasa
                        '           se calcula de acuerdo a la Fecha Valor.
                        Dim loXmlNodo As System.Xml.XmlNode
                        loXmlNodo = lcRtaTx1.DocumentElement.SelectSingleNode("/RESPUESTA/TRANSACCION")
                        If Not loXmlNodo Is Nothing Then
                            nIdDiario = Trim(loXmlNodo.Attributes("IdDiario").InnerText)
                        Else
                            lcComando.Transaction.Rollback()
                            lcGSQL.closeConnection()
                            Return lcRtaTx1
                        End If
                    Else
                        lcComando.Transaction.Rollback()
                        lcGSQL.closeConnection()
                        Return lcRtaTx1
                    End If


                            ' If the destination's last transaction is not the one just posted,
                            ' Recalcula runs with CuentaDifCambio. A Nothing result counts as
                            ' success and commits with a minimal ERROR 0 response; anything else
                            ' rolls back with 10000. Either way the method returns, so the
                            ' category account is not checked.
                            If Not lcCuenta.Moneda = "COPESO" Then
                                nIdDiarioDl = lcCuenta.IdDiarioUltimaTransaccion()

                                If nIdDiarioDl <> nIdDiario Then
                                    oDocIntegridad = lcCuenta.Recalcula(goListaCuentas.CuentaDifCambio, lcComando)
                                    If oDocIntegridad Is Nothing Then
                                        lcRtaTx1.LoadXml("<RESPUESTA><ERROR>0</ERROR><TRANSACCION/></RESPUESTA>")
                                        lcComando.Transaction.Commit()
                                        lcGSQL.closeConnection()
                                        Return lcRtaTx1
                                    Else
                                        lcComando.Transaction.Rollback()
                                        lcGSQL.closeConnection()
                                        loRtaTR = goGlobales.ArmarRtaError("10000", "")
                                        Return loRtaTR
                                    End If
                                End If
                            End If

                            ' lcCuentaAbona holds the account resolved for the last non-empty
                            ' category, so only that account is considered here.
                            If Not lcCuentaAbona.Moneda = "COPESO" Then
                                nIdDiarioDl = lcCuentaAbona.IdDiarioUltimaTransaccion()

                                If nIdDiarioDl <> nIdDiario Then
                                    oDocIntegridad = lcCuentaAbona.Recalcula(goListaCuentas.CuentaDifCambio, lcComando)
                                    If oDocIntegridad Is Nothing Then
                                        lcRtaTx1.LoadXml("<RESPUESTA><ERROR>0</ERROR><TRANSACCION/></RESPUESTA>")
                                        lcComando.Transaction.Commit()
                                        lcGSQL.closeConnection()
                                        Return lcRtaTx1
                                    Else
                                        lcComando.Transaction.Rollback()
                                        lcGSQL.closeConnection()
                                        loRtaTR = goGlobales.ArmarRtaError("10000", "")
                                        Return loRtaTR
                                    End If
                                End If
                            End If


                    ' Reached when neither account needed recalculation; the caller gets
                    ' Ejecutar's response with the IdDiario.
                    lcComando.Transaction.Commit()
                    lcGSQL.closeConnection()
                    Return lcRtaTx1
                Else
                    ' Same-currency transfers execute through the open command and then branch on
                    ' the transaction code.
                    loDatosIntegridad = lcMovimiento.Ejecutar(lcComando)
                    lcAdminXml = New AdminXml(loDatosIntegridad)
                    If CLng(lcAdminXml.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                        lnCodTransaccion = isTransaccion
                        ' "0032" adds one to CuotasVencidas and "0033" subtracts one on the loan
                        ' identified by isDato2; any other code just commits the posting.
                        Select Case lnCodTransaccion
                            Case "0032" ' Recoger Cuota Vencida
                                lcPrestamo = New Prestamo(Me.gsConexion, Me.gsIdKatios, isDato2, lcComando)
                                If lcPrestamo.IdPrestamo = 0 Then
                                    lcComando.Transaction.Rollback()
                                    lcGSQL.closeConnection()
                                    Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                                End If
                                lcPrestamo.CuotasVencidas += 1

                                gcDatosTxGS = lcPrestamo.SalvarVencida(lcComando)
                                ' As in CRIngresoPagoCuota, success is the exact string "00000";
                                ' otherwise the exception rolls everything back, including the
                                ' posting.
                                If gcDatosTxGS.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    lcComando.Transaction.Commit()
                                    lcGSQL.closeConnection()
                                    Return lcAdminXml.xGetDocuemt
                                Else
                                    Throw New Exception("Error Salvando Prestamo (32)")
                                End If

                            Case "0033" ' Devolver Cuota
                                lcPrestamo = New Prestamo(Me.gsConexion, Me.gsIdKatios, isDato2, lcComando)
                                If lcPrestamo.IdPrestamo = 0 Then
                                    lcComando.Transaction.Rollback()
                                    lcGSQL.closeConnection()
                                    Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                                End If
                                lcPrestamo.CuotasVencidas -= 1

                                gcDatosTxGS = lcPrestamo.SalvarVencida(lcComando)
                                If gcDatosTxGS.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    lcComando.Transaction.Commit()
                                    lcGSQL.closeConnection()
                                    Return lcAdminXml.xGetDocuemt
                                Else
                                    Throw New Exception("Error Salvando Prestamo (33)")
                                End If

                            ' Codes other than "0032" and "0033" need no loan change.
                            Case Else
                                lcComando.Transaction.Commit()
                                lcGSQL.closeConnection()
                                Return lcAdminXml.xGetDocuemt
                        End Select

                    Else
                        Throw New Exception("Error al ejecutar el proceso")
                    End If
                End If
            Else
                ' A category total off by 5 or more from idTotal, outside code "0011", rolls back
                ' with 10000.
                lcComando.Transaction.Rollback()
                lcGSQL.closeConnection()
                Return goGlobales.ArmarRtaError("10000", "")
            End If

        Catch ex As Exception
            ' Any exception from the lookups, conversions or posting ends here with rollback and
            ' code 10008.
            lcComando.Transaction.Rollback()
            lcGSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try
    End Function
#End Region
End Class
