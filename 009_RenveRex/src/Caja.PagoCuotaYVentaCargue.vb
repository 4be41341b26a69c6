' Two cash posts run inside one SQL transaction, and each returns an XmlDocument with the result.
' CREgresoPagoCuota posts the category lines and a debit to the origin account through a
' Movimiento, checks that the category sum equals the total, runs the movement, and then moves the
' matching loan to its next installment. CRIngresoVentaCargue inserts a copy of a given account,
' then loads a loan, points it at the new account's id, saves it and records grouped sale totals
' through add_Venta. In both, the transaction is opened first, every failure path rolls back and
' closes the connection, and errors come back from goGlobales.ArmarRtaError.
Imports PrisaDex
Imports WE7EncCLV
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Web.Mail
Partial Public Class Caja

    ''' <summary>
    ''' Pays a loan installment. ixCategorias must hold /RESPUESTA/CATEGORIAS elements with
    ''' Categoria and Valor attributes. The first category that resolves to an account is taken as
    ''' the loan account. The movement is committed only if the category values add up exactly to
    ''' idTotal, the movement executes without error and the loan save returns "00000".
    ''' </summary>
    Public Function CREgresoPagoCuota( _
             ByVal idfecha As Date, _
             ByVal isBeneficiario As String, _
             ByVal isDescripcion As String, _
             ByVal ixCategorias As XmlDocument, _
             ByVal idTotal As Double, _
             ByVal isCuentaOrigen As String, _
             ByVal isDato1 As String, _
             ByVal isDato2 As String) As XmlDocument

        Dim loRta As New XmlDocument
        Dim loSQL As New GSQL(gsConexion)

        Dim lnValor As Decimal
        Dim lxRta As XmlDocument
        Dim lnError As Long
        Dim lsCuentaPrestamo As String
        Dim lsCategoria As String
        Dim lsMensaje As String
        Dim loCuenta As Cuenta
        Dim loMovimiento As Movimiento
        Dim loPrestamo As Prestamo
        Dim loTrans As SqlClient.SqlCommand
        Dim lxGSQLresponse As New XmlDocument
        Dim loAdmin As AdminXml
        Dim lnPos As Integer
        Dim lxRutasResponseNodes As XmlNodeList
        Dim loCategoria As XmlNode
        Dim lxDatas As XmlDocument
        Dim loInterno As AdminXml
        Dim lnValoraPagar As Decimal
        ' The singleton is fetched before the transaction so that the error path below can use it.
        goGlobales = Globales.GetInstance

        ' On failure the command is Nothing and lnError and lsMensaje describe the cause. They are
        ' joined with no separator, so 5 and "timeout" give "5timeout".
        loTrans = loSQL.crearTransaccion(lnError, lsMensaje)

        If loTrans Is Nothing Then
            '--> ERROR EN LA TRANSACCION
            loSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10002", lnError & lsMensaje)
        End If

        Try
            loMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0010", _
                                          isCuentaOrigen, _
                                          idTotal, isDescripcion, _
                                          isBeneficiario, ixCategorias)
            loMovimiento.IPOrigen = gsIPOrigen

            '//Enlazar la solicutid al detalle del movimiento 
            lnPos = InStr(isDescripcion, "Cuota")
            If lnPos > 0 Then
                loMovimiento.Ref2 = Mid(isDescripcion, (lnPos + 6))
            End If


            lnValoraPagar = 0


            '----------------------------------------------------------
            '>>>>>>>>>>>> Postings Categorias / Fondos
            '----------------------------------------------------------
            lxRutasResponseNodes = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")

            ' The XPath is absolute, so the search runs from the document root even though it is
            ' called on DocumentElement. Each matching element becomes one accounting line.
            For Each loCategoria In lxRutasResponseNodes
                Try
                    lsCategoria = Trim(loCategoria.Attributes.Item("Categoria").InnerText)
                    ' The trimmed attribute text is converted implicitly to Decimal. Non-numeric
                    ' text throws, and the outer handler then rolls back.
                    lnValor = Trim(loCategoria.Attributes.Item("Valor").InnerText)
                    loCuenta = goListaCuentas.Item(lsCategoria, "", loTrans)
                    If Not loCuenta Is Nothing Then
                        ' lsCuentaPrestamo starts as Nothing, which VB compares equal to "". The
                        ' first resolved category is therefore debited and remembered as the loan
                        ' account, and every later one is credited. With A=100 and B=20, A is
                        ' debited 100, B is credited 20 and lnValoraPagar ends at 120.
                        If lsCuentaPrestamo = "" Then
                            lsCuentaPrestamo = lsCategoria
                            loMovimiento.AdicionarContabilidad(loCuenta, "DB", lnValor)
                        Else
                            loMovimiento.AdicionarContabilidad(loCuenta, "CR", lnValor)
                        End If
                        lnValoraPagar = lnValoraPagar + lnValor
                    Else
                        Throw New Exception("Error al obtener cuenta")
                    End If
                Catch ex As Exception
                    ' The exception is passed on to the outer handler, which rolls the transaction
                    ' back.
                    Throw ex
                End Try

            Next

            '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
            '&&&   Postings Cliente &&&&&&&&&&&&&&&
            '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&


            'Debito al Credito
            loCuenta = goListaCuentas.Item(isCuentaOrigen, "", loTrans)
            If loCuenta Is Nothing Then Throw New Exception("Error al obtener cuenta")
            ' The origin account is always debited the full total, separately from the category
            ' lines.
            loMovimiento.AdicionarContabilidad(loCuenta, "DB", idTotal)

            ' The Decimal sum must exactly equal the Double total. A sum of 120 against 120
            ' continues, while 119.99 against 120 returns an error before anything is executed.
            If lnValoraPagar <> idTotal Then
                loTrans.Transaction.Rollback()
                loSQL.closeConnection()
                Return goGlobales.ArmarRtaError("10000", "")
            End If

            '-------. Manejar no Confomidades y procesa la transaccion -------
            lxDatas = loMovimiento.Ejecutar(loTrans)
            loAdmin = New AdminXml(lxDatas)

            ' The movement's /RESPUESTA/ERROR is read as a Long, and 0 means success. The loan
            ' save further down is instead checked against the literal text "00000".
            If CType(loAdmin.XmlTraerValor("/RESPUESTA/ERROR"), Long) = 0 Then

                '------. Preparar Capital   --------------------
                loPrestamo = New Prestamo(gsConexion, gsIdLorrinix, lsCuentaPrestamo)
                ' Loads the loan whose id is the first category, marks it ACTIVO and advances its
                ' installment counter by one, so 4 becomes 5.
                loPrestamo.Estado = "ACTIVO"
                loPrestamo.NumeroCuota = loPrestamo.NumeroCuota + 1
                lxRta = loPrestamo.Salvar(loTrans)


                '------. Guardar Capital   --------------------

                loInterno = New AdminXml(lxRta)
                ' Commit happens only when the save's ERROR text is exactly "00000". Anything else
                ' throws, and the outer handler rolls back.
                If (loInterno.xGetDocuemt.DocumentElement.SelectSingleNode("ERROR").InnerText).Equals("00000") = True Then
                    loTrans.Transaction.Commit()
                    loSQL.closeConnection()
                Else
                    Throw New Exception("Error Registrando Déditos")
                End If

                ' The caller receives the movement's response, not the loan save's response.
                Return loAdmin.xGetDocuemt
            Else

                ' The movement reported an error, so its own response is returned unchanged after
                ' the rollback.
                loTrans.Transaction.Rollback()
                loSQL.closeConnection()
                Return loAdmin.xGetDocuemt
            End If
        Catch ex As Exception
            ' Any exception in the block ends here: the transaction is undone and the message goes
            ' back under code "10008".
            loTrans.Transaction.Rollback()
            loSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Records a sale by load. It inserts a new account built from oNCuenta, relinks the loan
    ''' isIdprestamo to that account's new id, saves the loan and then calls add_Venta. The
    ''' transaction is committed only when each of these steps reports success.
    ''' </summary>
    Public Function CRIngresoVentaCargue(ByVal idfecha As Date, _
                                         ByVal isBeneficiario As String, _
                                         ByVal isDescripcion As String, _
                                         ByVal ixCategorias As XmlDocument, _
                                         ByVal idTotal As Double, _
                                         ByVal isCuentaOrigen As String, _
                                         ByVal isDato1 As String, _
                                         ByVal isDato2 As String, _
                                         ByVal isIdTrxPCuota As String, _
                                         ByVal oNCuenta As PrisaDex.Cuenta, _
                                         ByVal oPrestamo As PrisaDex.Prestamos, _
                                         ByVal isIdprestamo As String) As XmlDocument
        Dim loRta As New XmlDocument
        Dim loSQL As New GSQL(gsConexion)


        Dim lnValor As Decimal
        Dim lnSaldo As Decimal
        Dim lxRta As XmlDocument
        Dim lnError As Long
        Dim lsCuentaPrestamo As String
        Dim lsCategoria As String
        Dim lsMensaje As String
        Dim loCuenta As Cuenta
        Dim LoCuentaN As Cuenta
        Dim loMovimiento As Movimiento
        Dim loPrestamo As Prestamo
        Dim loTrans As SqlClient.SqlCommand
        Dim lxGSQLresponse As New XmlDocument
        Dim loAdmin As AdminXml
        Dim lnPos As Integer
        Dim lxRutasResponseNodes As XmlNodeList
        Dim loCategoria As XmlNode
        Dim loInterno As AdminXml

        Dim lxDatasAdic As XmlDocument
        Dim lxDetalleTR As New XmlDocument
        Dim lsIdPrestamo As String
        Dim lsTDocFondeador As String
        Dim lnvalor1 As Decimal
        Dim lnValor2 As Decimal

        lsIdPrestamo = isIdprestamo
        lsTDocFondeador = ""
        lnvalor1 = 0
        lnValor2 = 0

        lxDatasAdic = New XmlDocument

        goGlobales = Globales.GetInstance

        ' Only "0009", "0029" and "0030" are kept as the transaction type. Any other value, such
        ' as "0045", is replaced by "0009".
        If isIdTrxPCuota = "0009" Or isIdTrxPCuota = "0029" Or isIdTrxPCuota = "0030" Then
            ' Poner en la transaccion
            ' No va a hacer nada
        Else
            isIdTrxPCuota = "0009"

        End If


        loTrans = loSQL.crearTransaccion(lnError, lsMensaje)

        If loTrans Is Nothing Then
            '--> ERROR EN LA TRANSACCION
            loSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10002", lnError & lsMensaje)
        End If


        ' A VTACRA load overrides the type chosen above, so it always ends up as "0006".
        If isDato2 = "VTACRA" Then
            'Todo registro por cargue es una operacion de venta
            isIdTrxPCuota = "0006"
        End If

        Try

            ' IdUsuario is split on "-" and the first two pieces are passed separately. A value
            ' without a hyphen makes GetValue(1) throw, which leads to a rollback. Saldoinicial is
            ' passed twice, once converted to Decimal and once as it is.
            LoCuentaN = New Cuenta(gsConexion, gsIdLorrinix, oNCuenta.IdCuenta, _
                                                                          oNCuenta.Nombre, _
                                                                          oNCuenta.Categoria, _
                                                                          CType(oNCuenta.Saldoinicial, Decimal), _
                                                                          oNCuenta.FechaInicial, _
                                                                          oNCuenta.Saldoinicial, _
                                                                          oNCuenta.Ref2, _
                                                                          oNCuenta.Ref1, _
                                                                          oNCuenta.Numero, _
                                                                          oNCuenta.Moneda, _
                                                                          oNCuenta.Conversion, _
                                                                          oNCuenta.Tipo, _
                                                                          oNCuenta.Tasa, _
                                                                          oNCuenta.Ref3, _
                                                                          oNCuenta.Ref4, _
                                                                          oNCuenta.Ref5, _
                                                                          oNCuenta.IdUsuario.Split("-").GetValue(0), _
                                                                          oNCuenta.IdUsuario.Split("-").GetValue(1), _
                                                                          False, "", "", "-1")
            lxDatasAdic = LoCuentaN.Insertar(loTrans)
            ' The insert must report ERROR "00000". Its DESCRIPCION node is read later as the new
            ' account id.
            If Not lxDatasAdic.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") = True Then
                Throw New Exception("Error al insertar la cuenta")
            End If


            '//** Inicio 
            loMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isIdTrxPCuota, _
                                          isCuentaOrigen, _
                                          idTotal, isDescripcion, _
                                          isBeneficiario, ixCategorias)
            loMovimiento.IPOrigen = gsIPOrigen

            '//Enlazar la solicutid al detalle del movimiento 
            lnPos = InStr(isDescripcion, "Cuota")
            If lnPos > 0 Then
                loMovimiento.Ref2 = Mid(isDescripcion, (lnPos + 6))
            End If


            lnSaldo = 0

            ' The origin account must exist in goListaCuentas; otherwise the exception below
            ' causes a rollback.
            loCuenta = goListaCuentas.Item(isCuentaOrigen, "", loTrans)

            If loCuenta Is Nothing Then
                Throw New Exception("Error al obtener cuenta")
            End If


            If lsTDocFondeador = "CSIN" Or lsTDocFondeador = "PSIN" Or lsTDocFondeador = "CTE" Or lsTDocFondeador = "AHO" Then
                loPrestamo = New Prestamo(gsConexion, gsIdLorrinix, lsIdPrestamo, loTrans)
                loPrestamo.Estado = "ACTIVO"
                loPrestamo.Fondeador = oPrestamo.TDocFondeador + "-" + oPrestamo.NDocFondeador
                loPrestamo.TipoPrestamo = oPrestamo.TipoPrestamo
                loPrestamo.IdPrestamo = CType(lxDatasAdic.SelectSingleNode("RESPUESTA/DESCRIPCION").Value, Long)
                loPrestamo.FechaEfectiva = System.DateTime.Now
                lxDetalleTR = loPrestamo.Salvar(loTrans)
                'Pase a definitivo

                If lxDetalleTR.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                    'Registrar Totales Agrupados
                    add_Venta(lxDatasAdic, oPrestamo, loTrans, lnError, lsMensaje)
                    If lnError = 0 Then
                        loTrans.Transaction.Commit()
                        loSQL.closeConnection()
                    Else
                        Throw New Exception("Error Registrando Proceso")
                    End If
                Else
                    Throw New Exception("Error Registrando Proceso")
                End If
            Else
                ' Loads the loan by the given id within the open transaction, so the read sees the
                ' uncommitted account insert.
                loPrestamo = New Prestamo(gsConexion, gsIdLorrinix, lsIdPrestamo, loTrans)
                '---------------------------------------------------
                '       Valida que la cuenta prestamo exista
                '------------------------------------------------ 

                If loPrestamo.IdPrestamo = 0 Then
                    ' An IdPrestamo of 0 means the loan was not found. The method rolls back and
                    ' returns an error without saving anything.
                    loTrans.Transaction.Rollback()
                    loSQL.closeConnection()
                    Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                End If


                loPrestamo.Estado = "ACTIVO"
                loPrestamo.Fondeador = oPrestamo.TDocFondeador + "-" + oPrestamo.NDocFondeador
                loPrestamo.TipoPrestamo = oPrestamo.TipoPrestamo
                ' The loan's id is replaced with the inserted account's DESCRIPCION, converted to
                ' Long. The same text is also set on oPrestamo, which add_Venta receives next.
                loPrestamo.IdPrestamo = CType(lxDatasAdic.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText, Long)
                oPrestamo.IdPrestamo = lxDatasAdic.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText
                loPrestamo.FechaEfectiva = System.DateTime.Now
                lxDetalleTR = loPrestamo.Salvar(loTrans)
                'Pase a definitivo

                If lxDetalleTR.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                    'Registrar Totales Agrupados
                    add_Venta(lxDatasAdic, oPrestamo, loTrans, lnError, lsMensaje)
                    ' Commit depends on lnError being 0 after add_Venta. Any other value throws,
                    ' and the outer handler rolls back.
                    If lnError = 0 Then
                        loTrans.Transaction.Commit()
                        loSQL.closeConnection()
                    Else
                        Throw New Exception("Error Registrando Proceso")
                    End If
                Else
                    Throw New Exception("Error Registrando Proceso")
                End If
            End If

            lxRta = New XmlDocument
            ' Success is reported as ERROR "0", unlike the "00000" text returned by the insert and
            ' save calls.
            lxRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

            Return lxRta

        Catch ex As Exception

            ' Any failure after the transaction opened lands here: it rolls back, closes the
            ' connection and returns the message under "10008".
            loTrans.Transaction.Rollback()
            loSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)

        End Try


    End Function
End Class
