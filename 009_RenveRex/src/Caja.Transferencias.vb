' Posts balanced accounting movements: each overload builds a Movimiento from header data and the
' CATEGORIAS nodes of ixCategorias, adds one accounting line per node, requires debit and credit
' totals to match, and has Movimiento execute the posting. After a successful posting, each node
' carrying a non-zero IDDetalle has its detail row's Retoma set to the new journal IdDiario. The
' first Transferencia owns its SQL transaction: it opens it, creates the journal header, posts,
' then commits or rolls back. The second Transferencia and crearTransaccionDiario run on a
' caller's SqlCommand and never commit or roll back; the IdDiario, CodCtivo and Ctivo attributes
' returned by crearTransaccionDiario are the values the second Transferencia takes, the same
' sequence the first overload performs in one call. All three read shared globals such as
' gsConexion, goListaCuentas, gsIdKatios, gsIPOrigen and the current user.
Imports System.Math
Imports System.Xml
Imports RenveRex.Globales
Imports PrisaDex.Parametros
Imports System.Data.SqlClient


Partial Public Class Caja

    ''' <summary>
    ''' Self-contained posting. On success it returns RESPUESTA with ERROR 0 and a TRANSACCION text
    ''' holding the header IdDiario. On any failure inside the Try it rolls back and returns ERROR
    ''' 10004. If the transaction cannot be opened at all, it returns the ArmarRtaError 10002
    ''' document instead.
    ''' </summary>
    Public Function Transferencia(ByVal idfecha As Date, _
                                  ByVal isBeneficiario As String, _
                                  ByVal isDescripcion As String, _
                                  ByVal ixCategorias As XmlDocument, _
                                  ByVal idTotal As Double, _
                                  ByVal isCuentaOrigen As String, _
                                  ByVal idTasa As Decimal, _
                                  ByVal isTransaccion As String, _
                                  ByVal isDato1 As String, _
                                  ByVal isDato2 As String, _
                                  Optional ByVal isKAsociada As String = "") As XmlDocument
        'se ingresa el numero de cuenta asociado a la transaccion
        Dim idSumDB As Double = 0
        ' Running totals of the lines marked DB and of all other lines; the loop fills them and
        ' the balance check below compares them.
        Dim idSumCR As Double = 0
        Dim idValor As Double
        Dim loCuentaDB As Cuenta
        Dim loCuenta As Cuenta
        Dim loMovimiento As Movimiento
        Dim loPrestamo As Prestamo
        Dim loDiario As New XmlDocument
        ' The same GSQL object opens the transaction, runs the Retoma updates and closes the
        ' connection, and each exit path below closes it.
        Dim loCSQL As New GSQL(gsConexion)
        Dim lsCuentaID As String
        Dim lonodeList As Xml.XmlNodeList
        Dim lonode As Xml.XmlNode
        Dim lxTrsDocument As XmlDocument
        Dim loError As New XmlDocument

        ' goGlobales is refreshed from the singleton before any error document is built with it.
        goGlobales = Globales.GetInstance
        Dim lnCodError As Long
        Dim lsTxError As String
        Dim lnTransaccion As SqlCommand
        ' Every later database call receives this command, so the commit or rollback covers the
        ' header, the lines and the Retoma updates together. On failure it comes back as Nothing
        ' with lnCodError and lsTxError filled.
        lnTransaccion = loCSQL.crearTransaccion(lnCodError, lsTxError)
        If lnTransaccion Is Nothing Then
            loCSQL.closeConnection()
            ' The return happens before the Try, so the catch block never calls Rollback on a
            ' command that does not exist.
            Return goGlobales.ArmarRtaError("10002", lnCodError & lsTxError)
        End If


        Try
            ' The origin account is validated only when one is given; an empty origin is still
            ' passed to Movimiento. loCuenta from this lookup is overwritten inside the loop.
            If isCuentaOrigen <> String.Empty Then
                loCuenta = goListaCuentas.Item(isCuentaOrigen, "")
                If loCuenta Is Nothing Then
                    Throw New Exception("Error al obtener cuenta")
                End If
            End If
            ' Movimiento holds the header of the movement; the loop below adds its accounting
            ' lines through AdicionarContabilidad.
            loMovimiento = New Movimiento(gsConexion, _
                                          goListaCuentas, _
                                          gsIdKatios, _
                                          idfecha, _
                                          gsTDocUsuarioActual, _
                                          gsUsuarioActual, _
                                          isTransaccion, _
                                          isCuentaOrigen, _
                                          idTotal, _
                                          isDescripcion, _
                                          isBeneficiario, _
                                          ixCategorias, _
                                          idTasa, _
                                          isKAsociada) 'se ingresa el numero de cuenta asociado a la transaccion


            loMovimiento.IPOrigen = gsIPOrigen
            loMovimiento.Dato1 = isDato1
            loMovimiento.Dato2 = isDato2
            ' Absolute path from the document root, so only CATEGORIAS elements directly under a
            ' RESPUESTA root count as lines. With no match, the list is empty and both sums stay
            ' 0.
            lonodeList = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
            Dim loTDoc As String
            Dim loNDoc As String
            Dim lsIDPrest As String
            Dim lsMemo As String
            loTDoc = String.Empty
            loNDoc = String.Empty
            lsIDPrest = String.Empty
            lsMemo = String.Empty
            For Each lonode In lonodeList
                Try
                    ' Categoria, Valor, NDocT and TDocT are read without a presence check. A
                    ' missing one makes Attributes(...) return Nothing, and the InnerText access
                    ' throws into the outer handler, which rolls back. Valor goes through CDec, so
                    ' it is parsed with the current culture before becoming a Double.
                    lsCuentaID = Trim(lonode.Attributes("Categoria").InnerText)
                    idValor = Convert.ToDouble(CDec(Trim(lonode.Attributes("Valor").InnerText)))
                    loTDoc = Trim(lonode.Attributes("NDocT").InnerText)
                    loNDoc = Trim(lonode.Attributes("TDocT").InnerText)
                    ' IdPrestamo and Memo are optional and are reset to empty when absent, so a
                    ' value from the previous node never carries over to this line.
                    If Not lonode.Attributes("IdPrestamo") Is Nothing Then
                        lsIDPrest = Trim(lonode.Attributes("IdPrestamo").InnerText)
                    Else
                        lsIDPrest = String.Empty
                    End If
                    If Not lonode.Attributes("Memo") Is Nothing Then
                        lsMemo = Trim(lonode.Attributes("Memo").InnerText)
                    Else
                        lsMemo = String.Empty
                    End If
                    ' A node with an empty Categoria adds no line and no amount. It is still
                    ' visited by the IDDetalle pass after posting.
                    If lsCuentaID <> "" Then
                        ' The lookup passes the open transaction command, so the account is read
                        ' inside the same transaction as the posting.
                        loCuenta = goListaCuentas.Item(lsCuentaID, "", lnTransaccion)
                        If Not loCuenta Is Nothing Then
                            If Not lonode.Attributes.GetNamedItem("Operacion") Is Nothing Then
                                idValor = Convert.ToDouble(CDec(Trim(lonode.Attributes("Valor").InnerText)))
                                Dim lsTipoOperacionCuenta As String
                                lsTipoOperacionCuenta = lonode.Attributes.GetNamedItem("Operacion").Value
                                ' Only "DB", in any letter case, counts as a debit; any other
                                ' Operacion text goes to the credit sum, while the raw text is
                                ' passed on unchanged. Example: DB 100, CR 60 and CR 40 give 100
                                ' against 100 and balance.
                                If lsTipoOperacionCuenta.ToUpper.Equals("DB") Then
                                    idSumDB += idValor
                                Else
                                    idSumCR += idValor
                                End If
                                loMovimiento.AdicionarContabilidad(loCuenta, _
                                                                   lsTipoOperacionCuenta, _
                                                                   idValor, loTDoc, loNDoc, _
                                                                   lsIDPrest, _
                                                                   lsMemo)
                            Else
                                Throw New Exception("No existe atributo Operacion")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If
                    End If
                Catch ex As Exception
                    ' The exception is re-raised so that it reaches the outer handler, where the
                    ' whole transaction is rolled back.
                    Throw ex
                End Try
            Next

            ' Both sums are compared as Decimal, which keeps 15 significant digits, so tiny binary
            ' differences such as debits of 0.1 and 0.2 against a credit of 0.3 still balance.
            ' An empty CATEGORIAS list leaves both sums at 0 and
            ' passes.
            If CDec(idSumDB) = CDec(idSumCR) Then
                ' The journal header is created before the lines are posted, because
                ' ejecutarTransaccionContabilidad needs its IdDiario, CodCtivo and Ctivo. It is
                ' passed lnTransaccion so it is written in the same transaction.
                loDiario = loMovimiento.crearTransaccionDiario(lnTransaccion)
                ' The ERROR element is looked up at any depth; if it is missing, the InnerText
                ' access throws and the movement is rolled back the same way.
                If loDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                    Throw New Exception("Error creando transaccion en el diario")
                End If

                ' All three header attributes must be present, since each one is read and passed
                ' to the posting call below.
                If loDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion")
                End If

                If loDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion")
                End If

                If loDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion")
                End If

                Dim lsIdDiario As String = loDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                Dim lsCodCtivo As String = loDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                Dim lsCtivo As String = loDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

                ' The lines are posted against the header just created, on the same transaction
                ' command.
                lxTrsDocument = loMovimiento.ejecutarTransaccionContabilidad(lsIdDiario, lsCodCtivo, lsCtivo, lnTransaccion)

                Dim loXML As New AdminXml(lxTrsDocument)

                ' CLng on the ERROR text throws when the text is not numeric, which also ends in
                ' the rollback branch.
                If CLng(loXML.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                    Dim lsSql As String = String.Empty
                    ' Second pass over the same node list. Any node with an IDDetalle that is
                    ' neither empty nor "0" gets its row marked, whether or not it produced an
                    ' accounting line.
                    For Each lonode In lonodeList
                        If Not lonode.Attributes.GetNamedItem("IDDetalle") Is Nothing AndAlso _
                             lonode.Attributes.GetNamedItem("IDDetalle").Value <> String.Empty AndAlso _
                             lonode.Attributes.GetNamedItem("IDDetalle").Value <> "0" Then
                            ' Retoma takes the IdDiario from the posting response, not the header
                            ' variable. Single quotes in each value are doubled so the value stays
                            ' inside its quoted SQL literal. The IDKATIOS condition limits the
                            ' update to rows of the current gsIdKatios.
                            lsSql = "UPDATE ContaDetalle SET Retoma='" & _
                                    Replace(loXML.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario"), "'", "''") & _
                                    "' WHERE IDDETALLE='" & _
                                    Replace(lonode.Attributes.GetNamedItem("IDDetalle").Value, "'", "''") & _
                                    "' AND IDKATIOS='" & _
                                    Replace(gsIdKatios, "'", "''") & _
                                    "'"
                            ' The first failing update throws, and the rollback discards the
                            ' posting together with any earlier updates.
                            If Not loCSQL.SQL_EjecutaSentencia(lsSql, lnTransaccion, lnCodError, lsTxError) Then
                                Throw New Exception("Error al ejecutar el proceso")
                            End If
                        End If
                    Next
                    ' The commit happens only after every update has succeeded; the connection is
                    ' closed right after.
                    lnTransaccion.Transaction.Commit()
                    loCSQL.closeConnection()
                    ' The TRANSACCION text is the header IdDiario followed by one space.
                    loError.LoadXml("<RESPUESTA><ERROR>0</ERROR><TRANSACCION>" & lsIdDiario & " </TRANSACCION></RESPUESTA>")
                    Return loError
                Else
                    Throw New Exception("Error al ejecutar el proceso")
                End If
            Else
                Throw New Exception("Transaccion no balanceada")
            End If

        Catch ex As Exception
            ' Every exception from the Try ends here: the transaction is undone and the connection
            ' closed before the error document is built.
            lnTransaccion.Transaction.Rollback()
            loCSQL.closeConnection()
            loError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            ' Setting InnerText escapes the message. lnCodError is 0 unless GSQL filled it, so an
            ' unbalanced movement gives "0Transaccion no balanceada".
            loError.SelectSingleNode("//DESCRIPCION").InnerText = lnCodError & ex.Message
        End Try

        ' Reached only after the catch block; the success path returns inside the Try.
        Return loError

    End Function

    ''' <summary>
    ''' Posts the lines into the caller's transaction, using the journal header the caller already
    ''' created (isIdDiario, isCodCtivo, isCtivo). It never commits, rolls back or closes; the
    ''' caller owns oCmdEjecutar. On success it returns the posting response itself. It returns
    ''' 10000 when the totals differ, 10002 without a command, and 10008 for any exception.
    ''' </summary>
    Public Function Transferencia(ByVal idfecha As Date, _
                                  ByVal isBeneficiario As String, _
                                  ByVal isDescripcion As String, _
                                  ByVal ixCategorias As XmlDocument, _
                                  ByVal idTotal As Double, _
                                  ByVal isCuentaOrigen As String, _
                                  ByVal idTasa As Decimal, _
                                  ByVal isTransaccion As String, _
                                  ByVal isDato1 As String, _
                                  ByVal isDato2 As String, _
                                  ByVal oCmdEjecutar As SqlClient.SqlCommand, _
                                  ByVal isKAsociada As String, _
                                  ByVal THerencia As String, _
                                  ByVal sIdSeguimiento As String, _
                                  ByVal isIdDiario As String, _
                                  ByVal isCodCtivo As String, _
                                  ByVal isCtivo As String) As XmlDocument
        'se ingresa el numero de cuenta asociado a la transaccion
        Dim idSumDB As Double = 0
        Dim idSumCR As Double = 0
        Dim idValor As Double
        Dim loCuentaDB As Cuenta
        Dim loCuenta As Cuenta
        Dim loMovimiento As Movimiento
        Dim loPrestamo As Prestamo
        Dim loCSQL As New GSQL(gsConexion)
        Dim lsCuentaID As String
        Dim lonodeList As Xml.XmlNodeList
        Dim lonode As Xml.XmlNode
        Dim lxTrsDocument As XmlDocument
        Dim loError As New XmlDocument
        goGlobales = Globales.GetInstance
        Dim lnCodError As Long
        Dim lsTxError As String
        ' Without a command nothing is posted. lnCodError is still 0 and lsTxError is Nothing
        ' here, so the error text is "0".
        If oCmdEjecutar Is Nothing Then
            loCSQL.closeConnection()
            loError = goGlobales.ArmarRtaError("10002", lnCodError & lsTxError)
        Else
            Try
                ' Unlike the first overload, an origin account is always required here, and an
                ' empty isCuentaOrigen fails this lookup.
                loCuentaDB = goListaCuentas.Item(isCuentaOrigen, "")
                If loCuentaDB Is Nothing Then
                    Throw New Exception("Error al obtener cuenta 1")
                End If
                loMovimiento = New Movimiento(gsConexion, _
                                              goListaCuentas, _
                                              gsIdKatios, _
                                              idfecha, _
                                              gsTDocUsuarioActual, _
                                              gsUsuarioActual, _
                                              isTransaccion, _
                                              isCuentaOrigen, _
                                              idTotal, _
                                              isDescripcion, _
                                              isBeneficiario, _
                                              ixCategorias, _
                                              idTasa, _
                                              isKAsociada) 'se ingresa el numero de cuenta asociado a la transaccion
                loMovimiento.IPOrigen = gsIPOrigen
                loMovimiento.Dato1 = isDato1
                loMovimiento.Dato2 = isDato2
                ' A non-numeric or empty sIdSeguimiento leaves IdSeguimiento unset on the
                ' movement.
                loMovimiento.THerencia = THerencia
                If IsNumeric(sIdSeguimiento) Then
                    loMovimiento.IdSeguimiento = CDec(sIdSeguimiento)
                End If
                lonodeList = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
                Dim loTDoc As String
                Dim loNDoc As String
                Dim lsIDPrest As String
                Dim lsMemo As String
                loTDoc = String.Empty
                loNDoc = String.Empty
                lsIDPrest = String.Empty
                lsMemo = String.Empty
                For Each lonode In lonodeList
                    Try
                        ' Here a node without Categoria is skipped entirely, and a missing Valor
                        ' counts as 0. NDocT and TDocT are still required.
                        If Not lonode.Attributes("Categoria") Is Nothing Then
                            lsCuentaID = Trim(lonode.Attributes("Categoria").InnerText)
                            If Not lonode.Attributes("Valor") Is Nothing Then
                                idValor = Convert.ToDouble(CDec(Trim(lonode.Attributes("Valor").InnerText)))
                            Else
                                idValor = 0
                            End If
                            loTDoc = Trim(lonode.Attributes("NDocT").InnerText)
                            loNDoc = Trim(lonode.Attributes("TDocT").InnerText)
                            ' The product identifier comes from IDProducto, whereas the first
                            ' overload reads it from IdPrestamo.
                            If Not lonode.Attributes("IDProducto") Is Nothing Then
                                lsIDPrest = Trim(lonode.Attributes("IDProducto").InnerText)
                            Else
                                lsIDPrest = String.Empty
                            End If
                            If Not lonode.Attributes("Memo") Is Nothing Then
                                lsMemo = Trim(lonode.Attributes("Memo").InnerText)
                            Else
                                lsMemo = String.Empty
                            End If
                            If lsCuentaID <> "" Then
                                loCuenta = goListaCuentas.Item(lsCuentaID, "", oCmdEjecutar)
                                If Not loCuenta Is Nothing Then
                                    If Not lonode.Attributes.GetNamedItem("Operacion") Is Nothing Then
                                        ' Valor is read again with the same missing-as-zero rule,
                                        ' so idValor matches the value read above.
                                        If Not lonode.Attributes.GetNamedItem("Operacion") Is Nothing Then
                                            If Not lonode.Attributes("Valor") Is Nothing Then
                                                idValor = Convert.ToDouble(CDec(Trim(lonode.Attributes("Valor").InnerText)))
                                            Else
                                                idValor = 0
                                            End If
                                        End If
                                        Dim lsTipoOperacionCuenta As String
                                        lsTipoOperacionCuenta = lonode.Attributes.GetNamedItem("Operacion").Value
                                        ' Same rule as the first overload: anything other than
                                        ' "DB" adds to the credit sum.
                                        If lsTipoOperacionCuenta.ToUpper.Equals("DB") Then
                                            idSumDB += idValor
                                        Else
                                            idSumCR += idValor
                                        End If
                                        loMovimiento.AdicionarContabilidad(loCuenta, _
                                                                           lsTipoOperacionCuenta, _
                                                                           idValor, loTDoc, loNDoc, _
                                                                           lsIDPrest, _
                                                                           lsMemo)
                                    Else
                                        Throw New Exception("No existe atributo Operacion")
                                    End If
                                Else
                                    Throw New Exception("Error al obtener cuenta 2")
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Throw ex
                    End Try
                Next

                ' An unbalanced movement returns 10000 without throwing, so no lines are posted
                ' and the caller's transaction is left as it was.
                If CDec(idSumDB) = CDec(idSumCR) Then
                    ' The header values are taken as given; no journal header is created in this
                    ' overload.
                    lxTrsDocument = loMovimiento.ejecutarTransaccionContabilidad(isIdDiario, isCodCtivo, isCtivo, oCmdEjecutar)

                    Dim loXML As New AdminXml(lxTrsDocument)

                    If CLng(loXML.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                        Dim lbSql As Boolean = True
                        Dim lsSql As String = String.Empty
                        ' The marking pass updates the Detalle table, while the first overload
                        ' updates ContaDetalle.
                        For Each lonode In lonodeList
                            If Not lonode.Attributes.GetNamedItem("IDDetalle") Is Nothing AndAlso _
                                lonode.Attributes.GetNamedItem("IDDetalle").Value <> String.Empty AndAlso _
                                lonode.Attributes.GetNamedItem("IDDetalle").Value <> "0" Then
                                lsSql = "UPDATE Detalle SET Retoma='" & _
                                        Replace(loXML.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario"), "'", "''") & _
                                        "' WHERE IDDETALLE='" & _
                                        Replace(lonode.Attributes.GetNamedItem("IDDetalle").Value, "'", "''") & _
                                        "' AND IDKATIOS='" & _
                                        Replace(gsIdKatios, "'", "''") & _
                                        "'"
                                ' A failed update stops the pass and then becomes error 10008.
                                ' Updates already executed stay in the caller's transaction until
                                ' the caller commits or rolls back.
                                If Not loCSQL.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, lnCodError, lsTxError) Then
                                    lbSql = False
                                    Exit For
                                End If
                            End If
                        Next
                        If lbSql Then
                            ' The returned document is the one from
                            ' ejecutarTransaccionContabilidad, wrapped and returned by AdminXml.
                            loError = loXML.xGetDocuemt
                        Else
                            Throw New Exception("Error al ejecutar el proceso")
                        End If
                    Else
                        Throw New Exception("Error al ejecutar el proceso")
                    End If
                Else
                    loError = goGlobales.ArmarRtaError("10000", "")
                End If
            Catch ex As Exception
                ' Every exception is turned into a 10008 document carrying only the message;
                ' nothing is rethrown to the caller.
                loError = goGlobales.ArmarRtaError("10008", ex.Message)
            End Try
        End If
        Return loError
    End Function


    ''' <summary>
    ''' Creates only the journal header, on the caller's command. It then checks that the response
    ''' has ERROR 0 and the IdDiario, CodCtivo and Ctivo attributes, and returns it unchanged. No
    ''' lines are posted and nothing is committed.
    ''' </summary>
    Public Function crearTransaccionDiario(ByVal idfecha As Date, _
                                  ByVal isBeneficiario As String, _
                                  ByVal isDescripcion As String, _
                                  ByVal ixCategorias As XmlDocument, _
                                  ByVal idTotal As Double, _
                                  ByVal isCuentaOrigen As String, _
                                  ByVal idTasa As Decimal, _
                                  ByVal isTransaccion As String, _
                                  ByVal isDato1 As String, _
                                  ByVal isDato2 As String, _
                                  ByVal oCmdEjecutar As SqlClient.SqlCommand, _
                                  ByVal isKAsociada As String, _
                                  ByVal THerencia As String, _
                                  ByVal sIdSeguimiento As String, _
                                  ByVal sXMLGiro As String, _
                                  ByVal sTDocUsuario As String, _
                                  ByVal sNDocUsuario As String, _
                                  ByVal ref2 As String, _
                                  ByVal sObservacion As String, _
                                  ByVal isDato3 As String) As XmlDocument
        'se ingresa el numero de cuenta asociado a la transaccion
        Dim loCuenta As Cuenta
        Dim loMovimiento As Movimiento
        Dim loError As XmlDocument
        Try
            goGlobales = Globales.GetInstance
            ' When isCuentaOrigen is "6901" the account lookup is skipped; any other value must
            ' resolve to an account.
            If isCuentaOrigen <> "6901" Then
                loCuenta = goListaCuentas.Item(isCuentaOrigen, "")
                If loCuenta Is Nothing Then
                    Throw New Exception("Error al obtener cuenta")
                End If
            End If
            loMovimiento = New Movimiento(gsConexion, _
                                          goListaCuentas, _
                                          gsIdKatios, _
                                          idfecha, _
                                          gsTDocUsuarioActual, _
                                          gsUsuarioActual, _
                                          isTransaccion, _
                                          isCuentaOrigen, _
                                          idTotal, _
                                          isDescripcion, _
                                          isBeneficiario, _
                                          ixCategorias, _
                                          idTasa, _
                                          isKAsociada) 'se ingresa el numero de cuenta asociado a la transaccion
            loMovimiento.IPOrigen = gsIPOrigen
            loMovimiento.Dato1 = isDato1
            loMovimiento.Dato2 = isDato2
            loMovimiento.Dato3 = isDato3
            loMovimiento.Ref2 = ref2
            loMovimiento.THerencia = THerencia
            loMovimiento.XMLGiro = sXMLGiro
            loMovimiento.Observacion = sObservacion
            ' An empty TDoc or NDoc becomes 0. Any other value is converted with CType to Decimal,
            ' and a non-numeric value throws into the catch block.
            If sTDocUsuario = "" Then
                loMovimiento.TDoc = 0
            Else
                loMovimiento.TDoc = (CType(sTDocUsuario, Decimal))
            End If
            If sNDocUsuario = "" Then
                loMovimiento.NDoc = 0
            Else
                loMovimiento.NDoc = (CType(sNDocUsuario, Decimal))
            End If

            If IsNumeric(sIdSeguimiento) Then
                loMovimiento.IdSeguimiento = CDec(sIdSeguimiento)
            End If

            ' The header is written on the caller's command, so it commits or rolls back with the
            ' caller's transaction.
            loError = loMovimiento.crearTransaccionDiario(oCmdEjecutar)
            If loError.SelectSingleNode("//ERROR").InnerText <> "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If

            If loError.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If loError.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If loError.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            Return loError
        Catch ex As Exception
            Dim loResp As New XmlDocument
            ' The message is escaped with SecurityElement.Escape because it is joined directly
            ' into the XML string. This response has a DESCRIPCION and no TRANSACCION element, so
            ' the three header attributes are absent on this path.
            loResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            Return loResp
        End Try
    End Function

End Class
