' Posts the accounting entries of a Movimiento. Each public method reads counters through the
' SPObtenerCtivo stored procedure, writes a ContaENC header row, then walks the first
' giTotalCuentas entries of gStContabilidad and calls Credito or Debito on each entry's account
' according to its "CR" or "DB" operation. ejecutarTransaccionContabilidad attaches the entries to
' a journal id the caller already has, while EjecutarReverso can first insert a DIARIO row and
' then attach a reversal header and entries to it. Every statement runs through the caller's
' SqlCommand handed to GSQL. Both return a RESPUESTA document: ERROR 0 with the journal id on
' success, or an ArmarRtaError document coded 10001 or 10002.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Partial Public Class Movimiento


    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, and turns
    ''' Nothing into an empty string; for example a'b becomes a''b.
    ''' </summary>
    Private Shared Function TextoSQL(ByVal sValor As String) As String
        Return If(sValor, String.Empty).Replace("'", "''")
    End Function


    ''' <summary>
    ''' Writes the ContaENC header and the entries for the current movement under the journal
    ''' isIdDiario. When both counter arguments are blank it fills them from the counter kept for
    ''' gsIdTrx; otherwise they are stored as given.
    ''' </summary>
    Public Function ejecutarTransaccionContabilidad(ByVal isIdDiario As String, ByVal isCodCtivo As String, ByVal isCtivo As String, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim lError As Long
        Dim lConsecutivo As Long
        Dim lCtivoConta As Integer
        Dim lCtivo As Integer
        Dim lConsecutivoConta As Long
        Dim lConsecutivoTrx As Long
        Dim sSQL As String
        Dim oRespuesta As XmlDocument
        Dim oXML As XmlDocument
        Dim oXMLCtO_Conta As XmlDocument
        Dim node As XmlNode
        Dim de As XmlDocument
        Dim oGlobales As Globales
        Dim oGSQL As GSQL
        Dim sError As String = String.Empty

        oGSQL = New GSQL(Me.gsConexion)
        de = New XmlDocument
        oXML = New XmlDocument
        oXMLCtO_Conta = New XmlDocument
        Dim sAccion As String
        Dim sContabilizar As String = String.Empty

        oGlobales = Globales.GetInstance
        Try

            ' The '0810' counter row supplies Col1, which becomes IdEncabezado in ContaENC and is
            ' also handed to each Credito or Debito call as the header reference.
            sSQL = "SPObtenerCtivo '" & TextoSQL(gsIdKatios) & "' ,'0810'"
            ' lError and sError are passed in here and read later to choose between the success
            ' path and the 10002 response.
            oXML = oGSQL.sql_SP(sSQL, oCmdEjecutar, lError, sError)

            lCtivoConta = 0
            lConsecutivoConta = 0

            node = oXML.SelectSingleNode("/RESPUESTA/row")

            If oXML IsNot Nothing Then
                lCtivoConta = CInt(node.Attributes("Col0").InnerText)
                lConsecutivoConta = CInt(node.Attributes("Col1").InnerText)
            End If

            ' Both values must be blank after trimming; if the caller supplies either one, both
            ' are kept unchanged.
            If isCodCtivo.Trim.Equals(String.Empty) AndAlso isCtivo.Trim.Equals(String.Empty) Then
                sSQL = "SPObtenerCtivo '" & TextoSQL(gsIdKatios) & "' ,'" & TextoSQL(gsIdTrx.Trim) & "'"
                oXMLCtO_Conta = oGSQL.sql_SP(sSQL, oCmdEjecutar, lError, sError)

                lCtivo = 0
                lConsecutivoTrx = 0

                node = oXMLCtO_Conta.SelectSingleNode("/RESPUESTA/row")
                If oXMLCtO_Conta IsNot Nothing Then
                    lCtivo = CInt(node.Attributes("Col0").InnerText)
                    lConsecutivoTrx = CInt(node.Attributes("Col1").InnerText)
                End If

                ' The numeric counters are converted to text so they can fill the CodCtivo and
                ' Ctivo columns of the header.
                isCodCtivo = CStr(lCtivo)
                isCtivo = CStr(lConsecutivoTrx)
            End If


            ' Only the lError left by the most recent sql_SP call is tested here; a non-zero value
            ' skips all inserts and returns code 10002.
            If lError = 0 Then

                ' Valor and Saldo both receive gdValor. Invariant culture keeps a dot as the
                ' decimal separator, so 1234.5 is written as 1234.5 and never as 1234,5.
                sSQL = "INSERT INTO ContaENC (IdKatios, IdEncabezado, IdDiario, IdTrx, Valor, Saldo, Referencia, CodCtivo, Ctivo, IdProducto) VALUES ('" & TextoSQL(gsIdKatios) & "','" & lConsecutivoConta & "','" & TextoSQL(isIdDiario) & "','" & TextoSQL(gsIdTrx) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & gsMemo.Replace("'", "''") & "','" & TextoSQL(isCodCtivo) & "','" & TextoSQL(isCtivo) & "','" & TextoSQL(gsCuenta) & "')"


                ' The Then branch is empty on purpose, so only a failed insert acts: it returns
                ' code 10001 with lError and sError joined into one text.
                If oGSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sError) Then
                Else
                    oRespuesta = oGlobales.ArmarRtaError("10001", lError & sError)
                    Return oRespuesta
                End If

                ' Entries whose operation is neither "CR" nor "DB" are skipped. Naturaleza is set
                ' on the account before each call, so the account records which side it is posted
                ' to.
                For inc As Integer = 0 To giTotalCuentas - 1
                    sAccion = String.Empty

                    If gStContabilidad(inc).sOperacion = "CR" Then
                        gStContabilidad(inc).oCuentas.Naturaleza = "C"
                        Dim oCredito As New XmlDocument

                        oCredito = gStContabilidad(inc).oCuentas.Credito(gStContabilidad(inc).dValor, lConsecutivo, oCmdEjecutar, gStContabilidad(inc).sNDocT, gStContabilidad(inc).sTDocT, gStContabilidad(inc).sIDProducto, gStContabilidad(inc).sMemo, gStContabilidad(inc).oCuentas.CtaContable, gStContabilidad(inc).oCuentas.Nombre, lConsecutivoConta, isIdDiario)
                        ' The call succeeds only when the returned ERROR text is exactly "00000".
                        ' Any other code throws, and the Catch below turns that into a 10001
                        ' response.
                        If Not oCredito.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                            Throw New Exception("Error Registrando Créditos")
                        End If
                    End If
                    ' This is a separate If rather than ElseIf; an entry can match only one of the
                    ' two tests anyway.
                    If gStContabilidad(inc).sOperacion = "DB" Then
                        gStContabilidad(inc).oCuentas.Naturaleza = "D"
                        Dim oDebito As New XmlDocument

                        ' The debit amount goes through CDec, while the credit call above receives
                        ' dValor unchanged.
                        oDebito = gStContabilidad(inc).oCuentas.Debito(CDec(gStContabilidad(inc).dValor), lConsecutivo, oCmdEjecutar, gStContabilidad(inc).sNDocT, gStContabilidad(inc).sTDocT, gStContabilidad(inc).sIDProducto, gStContabilidad(inc).sMemo, gStContabilidad(inc).oCuentas.CtaContable, gStContabilidad(inc).oCuentas.Nombre, lConsecutivoConta, isIdDiario)
                        If Not oDebito.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                            Throw New Exception("Error Registrando Déditos")
                        End If

                    End If
                Next

                ' The journal id is written as a double-quoted attribute built with Chr(34). For
                ' example, isIdDiario "57" yields <TRANSACCION IdDiario="57">.
                de.LoadXml("<RESPUESTA><ERROR>0</ERROR><TRANSACCION IdDiario=" & Chr(34) & isIdDiario & Chr(34) & "></TRANSACCION></RESPUESTA>")
                Return de
            Else
                oRespuesta = oGlobales.ArmarRtaError("10002", lError & sError)
                Return oRespuesta
            End If
        Catch ex As Exception

            ' Any exception, including a rejected entry, ends here. The response carries code
            ' 10001 with whatever lError and sError held at that point; the exception text is not
            ' included.
            oRespuesta = oGlobales.ArmarRtaError("10001", lError & sError)

        End Try
        Return oRespuesta
    End Function

    ''' <summary>
    ''' Builds a reversal. ilIdDiario zero means a new DIARIO row is inserted first; otherwise the
    ''' given id is reused. The two Boolean flags choose between reading counters and using the
    ''' passed values. iCodCtivo, iCtivo and ilIdDiario are handed back to the caller by reference.
    ''' </summary>
    Public Function EjecutarReverso(ByVal sIdTrx As String, ByVal sIdEncabezado As String, ByRef iCodCtivo As Integer, ByRef iCtivo As Long, iCodCtivoConta As Integer, iCtivoConta As Long, ByRef ilIdDiario As Long, isReferencia As String, idValor As Decimal, idSaldo As Decimal, oCmdEjecutar As SqlCommand, bConsultarConsecutivoPapa As Boolean, bConsultaConsecutivoConta As Boolean) As XmlDocument
        Dim lError As Long
        Dim lCtivoConta As Integer
        Dim lConsecutivoConta As Long
        Dim sSQL As String
        Dim lIdCuenta As Long
        Dim bEjecutarInsertDiario As Boolean

        Dim bEjecutarSelectDiario As Boolean

        Dim oCuenta As Cuenta
        Dim oRespuesta As XmlDocument
        Dim node As XmlNode
        Dim de As XmlDocument
        Dim oGlobales As Globales
        Dim oGSQL As GSQL
        Dim sError As String = String.Empty
        Dim oXML As XmlDocument

        oGSQL = New GSQL(Me.gsConexion)
        de = New XmlDocument
        oXML = New XmlDocument
        Dim sAccion As String

        oGlobales = Globales.GetInstance

        Try

            ' The memo is cut to its first 256 characters before it is written to DIARIO; a
            ' 300-character memo keeps only the first 256.
            If Me.gsMemo.Length > 256 Then
                Me.gsMemo = Left(Me.gsMemo, 256)
            End If

            ' When ilIdDiario is zero, Col1 of the '0803' counter becomes IdDiario, is returned
            ' through ilIdDiario, and enables the DIARIO insert. A non-zero id skips that insert
            ' and goes straight to the header, with lIdCuenta set to that id.
            If ilIdDiario = 0 Then
                sSQL = "SPObtenerCtivo '" & TextoSQL(Me.gsIdKatios) & "' ,'0803'"
                oXML = oGSQL.sql_SP(sSQL, oCmdEjecutar, lError, sError)


                lIdCuenta = 0
                node = oXML.SelectSingleNode("/RESPUESTA/row")


                If oXML IsNot Nothing Then
                    Me.IdDiario = CLng(node.Attributes("Col1").InnerText)
                    ilIdDiario = Me.IdDiario
                Else
                    Throw New Exception("Error Consultando Diario")
                End If
                bEjecutarInsertDiario = True
            Else
                Me.IdDiario = ilIdDiario
                lIdCuenta = Me.IdDiario
                bEjecutarInsertDiario = False
                bEjecutarSelectDiario = True
            End If




            ' When the flag is set, the counter for sIdTrx fills iCodCtivo from Col0 and iCtivo
            ' from Col1, and both are returned to the caller. Otherwise iCodCtivo takes
            ' iCodCtivoConta and the caller's iCtivo is kept. lConsecutivoConta set in this block
            ' is overwritten by the next block in both branches.
            If bConsultarConsecutivoPapa Then
                sSQL = "SPObtenerCtivo '" & TextoSQL(Me.gsIdKatios) & "' ,'" & TextoSQL(sIdTrx) & "'"
                oXML = oGSQL.sql_SP(sSQL, oCmdEjecutar, lError, sError)


                iCodCtivo = 0
                lConsecutivoConta = 0
                node = oXML.SelectSingleNode("/RESPUESTA/row")
                If oXML IsNot Nothing Then
                    iCodCtivo = CInt(node.Attributes("Col0").InnerText)

                    lConsecutivoConta = CLng(node.Attributes("Col1").InnerText)
                    iCtivo = CLng(node.Attributes("Col1").InnerText)
                End If
            Else
                iCodCtivo = iCodCtivoConta
                lConsecutivoConta = iCtivo
            End If

            ' When the flag is set, the counter is read for the instance's gsIdTrx, not the sIdTrx
            ' argument. Otherwise the passed values are used, and CInt throws on an iCtivoConta
            ' beyond the Integer range, which ends in the 10001 response.
            If bConsultaConsecutivoConta Then
                sSQL = "SPObtenerCtivo '" & TextoSQL(Me.gsIdKatios) & "' ,'" & TextoSQL(gsIdTrx) & "'"
                oXML = oGSQL.sql_SP(sSQL, oCmdEjecutar, lError, sError)


                lCtivoConta = 0
                lConsecutivoConta = 0
                node = oXML.SelectSingleNode("/RESPUESTA/row")
                If oXML IsNot Nothing Then
                    lCtivoConta = CInt(node.Attributes("Col0").InnerText)
                    lConsecutivoConta = CLng(node.Attributes("Col1").InnerText)

                End If
            Else
                lCtivoConta = iCodCtivoConta
                lConsecutivoConta = CInt(iCtivoConta)
            End If

            ' The '0810' counter's Col1 replaces whatever sIdEncabezado the caller passed. That
            ' value becomes the header id and, through CLng, the header reference given to each
            ' entry.
            sSQL = "SPObtenerCtivo '" & TextoSQL(Me.gsIdKatios) & "' ,'0810'"
            oXML = oGSQL.sql_SP(sSQL, oCmdEjecutar, lError, sError)


            node = oXML.SelectSingleNode("/RESPUESTA/row")
            If oXML IsNot Nothing Then
                sIdEncabezado = CStr(CInt(node.Attributes("Col1").InnerText))
            End If


            ' As in the other method, only the lError from the most recent counter call decides
            ' whether any row is written.
            If lError = 0 Then

                If bEjecutarInsertDiario Then
                    'INSERTA LOS DATOS EN LA TABLA DE ENCABEZADO
                    sSQL = "INSERT INTO DIARIO (" &
                                    "IdKatios, " &
                                    "IdDiario , " &
                                    "Tasa, " &
                                    "FechaEfectiva, " &
                                    "FechaDia, " &
                                    "TDoc , " &
                                    "NDoc, " &
                                    "IdTrx, " &
                                    "IdTrxEstado, " &
                                    "Valor, " &
                                    " Cuenta, " &
                                    "Nombre, " &
                                    "Memo, " &
                                    "Categoria, " &
                                    "ref2, " &
                                    "Dato1, " &
                                    "Dato2, " &
                                    "Ctivo, " &
                                    "CodCtivo, " &
                                    "IPOrigen, " &
                                    "KAsociada, " &
                                    "IdSeguimiento, " &
                                    "THerencia," &
                                    "Observacion" &
                                    ") values ("
                    ' Values must follow the column order above. Tasa and Valor go in unquoted
                    ' with invariant formatting, and dates use the yyyy/MM/dd HH:mm:ss text
                    ' format.
                    sSQL = sSQL & "'" & TextoSQL(Me.gsIdKatios) & "',"
                    sSQL = sSQL & "'" & Me.IdDiario & "',"
                    sSQL = sSQL & "" & Me.gdTasa.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                    sSQL = sSQL & "'" & Format(Me.gdFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
                    sSQL = sSQL & "'" & Format(Me.gdFechaDia, "yyyy/MM/dd HH:mm:ss") & "',"
                    sSQL = sSQL & "'" & TextoSQL(Me.gsTDoc) & "',"
                    sSQL = sSQL & "'" & TextoSQL(Me.gsNDoc) & "',"
                    sSQL = sSQL & "'" & TextoSQL(Me.gsIdTrx) & "',"
                    sSQL = sSQL & "'" & TextoSQL(Me.gsIdTrxEstado) & "',"

                    ' The account is checked only when gsCuenta is non-empty, numerically greater
                    ' than zero and not "6901". If goListaCuentas returns Nothing, the method
                    ' returns 10001 "La cuenta no existe" before anything is executed. A
                    ' non-numeric gsCuenta makes CDbl throw, which ends in 10001.
                    If Me.gsCuenta <> String.Empty Then
                        If CDbl(Me.gsCuenta) > 0 AndAlso Trim(Me.gsCuenta) <> "6901" Then
                            oCuenta = Me.goListaCuentas(Me.gsCuenta, "", oCmdEjecutar)
                            If oCuenta Is Nothing Then
                                oRespuesta = oGlobales.ArmarRtaError("10001", "La cuenta no existe")
                                Return oRespuesta
                            End If
                        End If
                    End If

                    sSQL = sSQL & "" & Me.gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                    sSQL = sSQL & "'" & TextoSQL(Me.gsCuenta) & "',"
                    sSQL = sSQL & "'" & Me.gsNombre.Replace("'", "''") & "',"
                    sSQL = sSQL & "'" & Me.gsMemo.Replace("'", "''") & "',"
                    sSQL = sSQL & "'" & Me.gxCategorias.InnerXml.Replace("'", "''") & "',"
                    sSQL = sSQL & "'" & Me.gsRef2.Replace("'", "''") & "',"
                    sSQL = sSQL & "'" & Me.gsDato1.Replace("'", "''") & "',"
                    sSQL = sSQL & "'" & Me.gsDato2.Replace("'", "''") & "', "
                    ' Ctivo receives lConsecutivoConta, which now holds the value from the second
                    ' counter block, and CodCtivo receives iCodCtivo from the first block.
                    sSQL = sSQL & "" & lConsecutivoConta & ", "
                    sSQL = sSQL & "" & iCodCtivo & " , "
                    sSQL = sSQL & "'" & TextoSQL(Me.gsIPOrigen) & "', "

                    ' An empty gsKAsociada defaults to gsIdKatios. The field itself is updated, so
                    ' the default stays on the instance after this call.
                    If Me.gsKAsociada = String.Empty Then
                        Me.gsKAsociada = Me.gsIdKatios
                    End If
                    sSQL = sSQL & "'" & TextoSQL(Me.gsKAsociada) & "', "
                    sSQL = sSQL & "'" & TextoSQL(Me.gsIdSeguimiento) & "', "
                    sSQL = sSQL & "'" & TextoSQL(Me.gsTHerencia) & "' , "
                    sSQL = sSQL & "'" & Me.gsObservacion.Replace("'", "''") & "' ) "

                    ' After a successful insert, the journal id is read back by IdKatios and
                    ' FechaDia, ordered by IdDiario descending, and becomes lIdCuenta. If the
                    ' insert fails, bEjecutarSelectDiario stays False and the method returns 10001
                    ' further down.
                    If oGSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sError) Then
                        sSQL = "SELECT IdDiario FROM Diario WHERE IdKatios='" & TextoSQL(Me.gsIdKatios) & "' AND FechaDia ='" & Format(Me.gdFechaDia, "yyyy/MM/dd HH:mm:ss") & "' ORDER BY idDiario DESC"
                        lIdCuenta = CLng(oGSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, lError, sError))
                        bEjecutarSelectDiario = True
                    End If
                End If


                ' This is reached with True either by reusing the caller's ilIdDiario or after the
                ' DIARIO insert succeeded.
                If bEjecutarSelectDiario Then

                    If lError = 0 Then

                        ' The entries below receive lIdCuenta as the journal id and
                        ' CStr(Me.IdDiario) as the diary text. On the insert path these are the
                        ' read-back id and the counter value respectively.
                        Me.glIdDiario = lIdCuenta

                        ' Valor and Saldo come from the caller, and Referencia is prefixed "RV ",
                        ' so a reference ABC is stored as "RV ABC". The column order differs from
                        ' the other method's insert, and the values follow this order.
                        sSQL = "INSERT INTO ContaENC (IdKatios, IdEncabezado, IdDiario, IdTrx, Valor, Saldo, Referencia, IdProducto, CodCtivo, Ctivo) VALUES ('" & TextoSQL(Me.gsIdKatios) & "','" & TextoSQL(sIdEncabezado) & "','" & lIdCuenta & "','" & TextoSQL(sIdTrx) & "','" & idValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & idSaldo.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','RV " & isReferencia.Replace("'", "''") & "','" & TextoSQL(gsCuenta) & "', '" & lCtivoConta & "', '" & lConsecutivoConta & "')"

                        If oGSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sError) Then
                        Else
                            oRespuesta = oGlobales.ArmarRtaError("10001", lError & sError)
                            Return oRespuesta
                        End If

                        ' This is the same credit and debit loop as in
                        ' ejecutarTransaccionContabilidad, but it passes the new header id and the
                        ' journal id chosen above.
                        For inc As Integer = 0 To giTotalCuentas - 1
                            Dim sError1 As String = String.Empty

                            If gStContabilidad(inc).sOperacion = "CR" Then
                                gStContabilidad(inc).oCuentas.Naturaleza = "C"
                                Dim oCredito As New XmlDocument

                                oCredito = gStContabilidad(inc).oCuentas.Credito(gStContabilidad(inc).dValor, lIdCuenta, oCmdEjecutar, gStContabilidad(inc).sNDocT, gStContabilidad(inc).sTDocT, gStContabilidad(inc).sIDProducto, gStContabilidad(inc).sMemo, gStContabilidad(inc).oCuentas.CtaContable, gStContabilidad(inc).oCuentas.Nombre, CLng(sIdEncabezado), CStr(Me.IdDiario))
                                If Not oCredito.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    Throw New Exception("Error Registrando Créditos")
                                End If
                            End If
                            If gStContabilidad(inc).sOperacion = "DB" Then
                                gStContabilidad(inc).oCuentas.Naturaleza = "D"
                                Dim oDebito As New XmlDocument

                                oDebito = gStContabilidad(inc).oCuentas.Debito(CDec(gStContabilidad(inc).dValor), lIdCuenta, oCmdEjecutar, gStContabilidad(inc).sNDocT, gStContabilidad(inc).sTDocT, gStContabilidad(inc).sIDProducto, gStContabilidad(inc).sMemo, gStContabilidad(inc).oCuentas.CtaContable, gStContabilidad(inc).oCuentas.Nombre, CLng(sIdEncabezado), CStr(Me.IdDiario))
                                If Not oDebito.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    Throw New Exception("Error Registrando Déditos")
                                End If

                            End If
                        Next

                        ' On success the response carries lIdCuenta, the id actually used for the
                        ' header and the entries.
                        de.LoadXml("<RESPUESTA><ERROR>0</ERROR><TRANSACCION IdDiario=" & Chr(34) & lIdCuenta & Chr(34) & "></TRANSACCION></RESPUESTA>")
                        Return de
                    Else
                        ' A non-zero lError at this point comes from the DIARIO insert or the
                        ' read-back query and yields code 10002.
                        oRespuesta = oGlobales.ArmarRtaError("10002", lError & sError)
                        Return oRespuesta
                    End If
                Else
                    ' The DIARIO insert did not succeed, so no header or entries are written.
                    oRespuesta = oGlobales.ArmarRtaError("10001", lError & sError)
                    Return oRespuesta
                End If


            Else
                ' The most recent counter call left a non-zero lError.
                oRespuesta = oGlobales.ArmarRtaError("10001", lError & sError)
                Return oRespuesta
            End If


        Catch ex As Exception

            ' Thrown entry failures, conversion errors and failed XML lookups all end here with
            ' code 10001.
            oRespuesta = oGlobales.ArmarRtaError("10001", lError & sError)

        End Try
        Return oRespuesta
    End Function
End Class
