' Records one movement in the Diario journal inside a single SQL transaction, links it to a
' ContaENC header row, posts each prepared credit and debit through Cuenta objects, and answers
' with an XML summary. It can also reverse a posted entry and register payment or ProyCausar
' projections through stored procedures. Ejecutar opens its own transaction, fetches consecutive
' numbers through SPObtenerCtivo, and builds literal SQL whose quotes are doubled by SQLTexto.
' Reversar works on a command passed in by the caller and reads glIdDiario, set by Ejecutar,
' together with the same gStContabilidad entries counted by giTotalCuentas. addProYPagosF and
' addProyCausar each open a transaction, bind typed parameters to one stored procedure, and commit
' or roll back according to the returned error number.
Imports System.Data
Imports System.Data.SqlClient

Imports PrisaDex

Partial Public Class Movimiento

    'FechaDia Se usa para crear el Diario
    'Manejo transacciones Katios IdTrx ult trx, IdTrxEst estado ult trx

    Private Shared Function SQLTexto(ByVal sValor As String) As String
        ' Nothing becomes an empty string, so the concatenated literal is '' rather than failing
        ' on Replace; for example O'Brien becomes O''Brien, which SQL Server reads back as one
        ' quote inside a quoted literal.
        If sValor Is Nothing Then Return ""
        Return sValor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Every statement runs on oCmdEjecutar, so the Diario row, the ContaENC row and the
    ''' per-account postings commit together or not at all. Any failure either returns an error
    ''' document after a rollback or jumps to the Catch, which also rolls back. On success the
    ''' RESPUESTA holds ERROR 0 and a TRANSACCION element with one MOVIMIENTO child for each CR or
    ''' DB line posted.
    ''' </summary>
    Public Function Ejecutar() As Xml.XmlDocument
        Dim lErrNo As Long
        Dim sErrDesc As String = ""
        Dim sSQL As String
        Dim sSQLNovedad As String
        Dim xRta As Xml.XmlDocument
        ' The GSQL connection built from gsConexion is closed on every return path of this method,
        ' including the Catch.
        Dim oGSQL As New GSQL(gsConexion)
        Dim oXmlResp As New Xml.XmlDocument
        Dim oXmlDocCtivo As New Xml.XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oNodoRow As Xml.XmlNode

        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim iCodCtivo As Integer
        Dim lIdCtivo As Long
        Dim lIdEncFon As Long
        ''Contabilidad
        Dim oCuentas As Cuenta
        Dim sXMLNovedad As String
        Dim xRtaInterna As Xml.XmlDocument

        ' crearTransaccion returns Nothing when no transaction could be opened; lErrNo and
        ' sErrDesc then carry the cause into error 10002.
        oCmdEjecutar = oGSQL.crearTransaccion(lErrNo, sErrDesc)
        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10002", lErrNo & sErrDesc)
        End If

        Try
            ' Memo is cut to its first 256 characters before it is written to Diario, ContaENC and
            ' the summary, so all three get the same text; a 300-character memo keeps characters 1
            ' to 256.
            If gsMemo.Length > 256 Then
                gsMemo = Microsoft.VisualBasic.Left(gsMemo, 256)
            End If

            'Consulta el ctivo IdDiario
            sSQL = "SPObtenerCtivo '" & SQLTexto(gsIdKatios) & "' ,'" & "0803" & "'"
            ' The consecutive for code "0803" supplies the IdDiario used in the insert; it is read
            ' from attribute Col1 of the first /RESPUESTA/row.
            oXmlDocCtivo = oGSQL.sql_SP(sSQL, oCmdEjecutar, lErrNo, sErrDesc)
            lIdCtivo = 0
            oNodoRow = oXmlDocCtivo.SelectSingleNode("/RESPUESTA/row")
            If Not (oXmlDocCtivo Is Nothing) Then
                IdDiario = CInt(oNodoRow.Attributes("Col1").InnerText)
            Else
                Throw New Exception("Error Consultando Diario")
            End If

            ' With an empty IdTrx, the lookup for the gsIdTrx code supplies Ctivo (Col1) and
            ' CodCtivo (Col0), and the "0810" lookup supplies lIdEncFon for the ContaENC row.
            ' Otherwise IdTrx itself becomes Ctivo, CodCtivo is 0 and lIdEncFon stays at its
            ' default 0.
            If IdTrx = "" Then
                sSQL = "SPObtenerCtivo '" & SQLTexto(gsIdKatios) & "' ,'" & SQLTexto(gsIdTrx) & "'"
                oXmlDocCtivo = oGSQL.sql_SP(sSQL, oCmdEjecutar, lErrNo, sErrDesc)
                iCodCtivo = 0
                lIdCtivo = 0
                oNodoRow = oXmlDocCtivo.SelectSingleNode("/RESPUESTA/row")
                If Not (oXmlDocCtivo Is Nothing) Then
                    iCodCtivo = CInt(oNodoRow.Attributes("Col0").InnerText)
                    lIdCtivo = CInt(oNodoRow.Attributes("Col1").InnerText)
                End If

                sSQL = "SPObtenerCtivo '" & SQLTexto(gsIdKatios) & "' ,'" & "0810" & "'"
                oXmlDocCtivo = oGSQL.sql_SP(sSQL, oCmdEjecutar, lErrNo, sErrDesc)
                Dim iCodFondeo As Integer = 0
                lIdEncFon = 0
                oNodoRow = oXmlDocCtivo.SelectSingleNode("/RESPUESTA/row")
                If Not (oXmlDocCtivo Is Nothing) Then
                    iCodFondeo = CInt(oNodoRow.Attributes("Col0").InnerText)
                    lIdEncFon = CInt(oNodoRow.Attributes("Col1").InnerText)
                End If

            Else
                iCodCtivo = 0
                lIdCtivo = CLng(IdTrx)
                ' lErrNo is cleared on this branch, so a value left by the "0803" lookup does not
                ' trigger the rollback below.
                lErrNo = 0
            End If

            ' A nonzero lErrNo from the lookups aborts the method before anything is written.
            If lErrNo <> 0 Then
                oCmdEjecutar.Transaction.Rollback()
                oGSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10001", lErrNo & sErrDesc)
            End If

            '*.INSERTO EN DIARIO
            sSQL = "set language us_english INSERT INTO DIARIO " _
                    & "(IdKatios,idDiario, Tasa, FechaEfectiva, FechaDia, TDoc , NDoc, IdTrx, IdTrxEstado, Valor, " _
                    & " Cuenta, Nombre, Memo, Categoria, ref2, Dato1, Dato2, Ctivo, CodCtivo, IPOrigen,Observacion) values ("

            sSQL = sSQL & "'" & SQLTexto(gsIdKatios) & "',"
            sSQL = sSQL & "'" & IdDiario & "',"
            ' Tasa and Valor are formatted with InvariantCulture, so the decimal separator is
            ' always a dot, as in 3500.25 rather than 3500,25, which would add a comma to the
            ' VALUES list.
            sSQL = sSQL & "" & gdTasa.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            ' Dates are written as yyyy/MM/dd HH:mm:ss literals, and the set language us_english
            ' prefix fixes the session settings SQL Server uses to read them.
            sSQL = sSQL & "'" & Format(gdFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
            sSQL = sSQL & "'" & Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") & "',"
            sSQL = sSQL & "'" & SQLTexto(gsTDoc) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsNDoc) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsIdTrx) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsIdTrxEstado) & "',"

            ' The account is checked for existence only when gsCuenta is positive, CodCtivo is
            ' neither 4 nor 6, and the account is not "6901". An unknown account rolls back and
            ' returns 10001 before the insert runs.
            If gsCuenta > 0 And iCodCtivo <> 4 And iCodCtivo <> 6 And Trim(gsCuenta) <> "6901" Then
                oCuentas = goListaCuentas(gsCuenta, "", oCmdEjecutar)
                If oCuentas Is Nothing Then
                    oCmdEjecutar.Transaction.Rollback()
                    oGSQL.closeConnection()
                    Return oGlobales.ArmarRtaError("10001", "La cuenta no existe")
                End If
            End If

            sSQL = sSQL & "" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            sSQL = sSQL & "'" & SQLTexto(gsCuenta) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsNombre) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsMemo) & "',"
            sSQL = sSQL & "'" & SQLTexto(gxCategorias.InnerXml) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsRef2) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsDato1) & "',"
            sSQL = sSQL & "'" & SQLTexto(gsDato2) & "', "
            sSQL = sSQL & "" & lIdCtivo & ", "
            sSQL = sSQL & "" & iCodCtivo & " , "
            sSQL = sSQL & "'" & SQLTexto(gsIPOrigen) & "', "
            sSQL = sSQL & "'" & SQLTexto(gsObservacion) & "' ) "

            ' The < and > in XMLNovedad become &#60; and &#62; so the text can sit inside a
            ' double-quoted XML attribute of the summary. For example, <a> is stored as
            ' &#60;a&#62;, and LoadXml turns it back into <a> as the attribute value. A NULL
            ' column gives an empty string.
            sSQLNovedad = "SELECT REPLACE(REPLACE(ISNULL(XMLNovedad,''),'<','&#60;'),'>','&#62;') AS XMLNovedad from TRX where IdKatios='" & SQLTexto(gsIdKatios) & "' and IdTrx='" & SQLTexto(gsIdTrx) & "'"
            ' The escaped text is read inside the same transaction, before the Diario insert, and
            ' is later embedded as the XMLNovedad attribute.
            sXMLNovedad = oGSQL.sql_SeleccionValor(sSQLNovedad, oCmdEjecutar, lErrNo, sErrDesc)

            Dim sEtiqueta As String
            ' The summary is built as plain text. Only Nombre and Memo pass through
            ' SecurityElement.Escape, which turns characters such as & and < into entities; the
            ' other attribute values are inserted as they are.
            sEtiqueta = "<TRANSACCION "
            sEtiqueta = sEtiqueta & "FEfectiva=""" & Format(gdFechaEfectiva, "yyyy-MM-ddTHH:mm:ss") & """ "
            sEtiqueta = sEtiqueta & "UsuTDoc=""" & gsTDoc & """ "
            sEtiqueta = sEtiqueta & "UsuNDoc=""" & gsNDoc & """ "
            sEtiqueta = sEtiqueta & "IdTrx=""" & gsIdTrx & """ "
            sEtiqueta = sEtiqueta & "Estado=""" & gsIdTrxEstado & """ "
            sEtiqueta = sEtiqueta & "Valor=""" & gdValor & """ "
            sEtiqueta = sEtiqueta & "Cuenta=""" & gsCuenta & """ "
            sEtiqueta = sEtiqueta & "Nombre=""" & System.Security.SecurityElement.Escape(gsNombre) & """ "
            ' Double quotes in the novelty text become &#34;, so they cannot end the attribute
            ' early. Together with the < and > replacements made in SQL, the whole value stays
            ' inside one attribute.
            sEtiqueta = sEtiqueta & "XMLNovedad=""" & If(sXMLNovedad Is Nothing, sXMLNovedad, sXMLNovedad.Replace("""", "&#34;")) & """ "

            ' If the Diario insert fails, the outer Else rolls back and returns 10001.
            If oGSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lErrNo, sErrDesc) Then
                ' ORDER BY idDiario DESC puts the highest id for this IdKatios and FechaDia first,
                ' and that value is taken as the id of the new row.
                sSQL = "SELECT IdDiario FROM Diario WHERE IdKatios='" & SQLTexto(gsIdKatios) & "' AND FechaDia ='" & Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") & "'" _
                        & " ORDER BY idDiario DESC"
                Dim lIdDiario As Long

                lIdDiario = CLng(oGSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, lErrNo, sErrDesc))

                If lErrNo = 0 Then
                    ' glIdDiario keeps this id on the instance, so Reversar can later mark and
                    ' mirror the same entry.
                    glIdDiario = lIdDiario

                    ' The ContaENC row starts with Saldo equal to Valor and links the header id
                    ' from the "0810" lookup, or 0, to the new journal row.
                    sSQL = "INSERT INTO ContaENC (IdKatios, IdEncabezado, IdDiario, IdTrx, Valor, Saldo, Referencia) VALUES ('" & SQLTexto(gsIdKatios) & "','" & lIdEncFon & "','" & lIdDiario & "','" & SQLTexto(gsIdTrx) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & SQLTexto(gsMemo) & "')"
                    If oGSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lErrNo, sErrDesc) Then
                    Else
                        oCmdEjecutar.Transaction.Rollback()
                        oGSQL.closeConnection()
                        Return oGlobales.ArmarRtaError("10001", lErrNo & sErrDesc)
                    End If

                    ' These attributes end with " >", which closes the TRANSACCION start tag so
                    ' that MOVIMIENTO children can follow.
                    sEtiqueta = sEtiqueta & "IdDiario=""" & lIdDiario & """ "
                    sEtiqueta = sEtiqueta & "Memo=""" & System.Security.SecurityElement.Escape(gsMemo) & """ "
                    sEtiqueta = sEtiqueta & "Ctivo=""" & lIdCtivo & """ "
                    sEtiqueta = sEtiqueta & "Dato2=""" & gsRef2 & """ >"

                    Dim j As Int32
                    ' The first giTotalCuentas entries of gStContabilidad are posted in order; an
                    ' entry whose sOperacion is neither "CR" nor "DB" adds nothing.
                    For j = 0 To giTotalCuentas - 1
                        If gStContabilidad(j).sOperacion = "CR" Then
                            xRtaInterna = New Xml.XmlDocument
                            ' Credito receives the journal id twice, once as a number and once as
                            ' text, together with the ContaENC header id. Its reply counts as
                            ' success only when its ERROR element reads "00000".
                            xRtaInterna = gStContabilidad(j).oCuentas.Credito(gStContabilidad(j).dValor,
                                                                   lIdDiario, oCmdEjecutar,
                                                                   gStContabilidad(j).sNDocT,
                                                                   gStContabilidad(j).sTDocT,
                                                                   gStContabilidad(j).sIDProducto,
                                                                   gStContabilidad(j).sMemo,
                                                                   gStContabilidad(j).oCuentas.CtaContable,
                                                                   gStContabilidad(j).oCuentas.Nombre,
                                                                   lIdEncFon, CStr(lIdDiario))

                            ' A reply other than "00000" throws, so the Catch rolls back the
                            ' Diario and ContaENC inserts along with every earlier posting.
                            If xRtaInterna.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                sEtiqueta = sEtiqueta & "<MOVIMIENTO Cuenta=""" & gStContabilidad(j).oCuentas.IdCuenta & """ "
                                sEtiqueta = sEtiqueta & " Nombre=""" & gStContabilidad(j).oCuentas.Nombre & """ "
                                sEtiqueta = sEtiqueta & " Categoria=""" & gStContabilidad(j).oCuentas.Categoria & """ "
                                sEtiqueta = sEtiqueta & " Tipo=""CR"" "

                                ' When the rate exceeds 1 and the account's Moneda is not
                                ' "COPESO", the summary shows the amount converted and rounded to
                                ' two places. For example, dValor 10 with gdTasa 3850.456 shows
                                ' 38504.56; with a rate of 1 or less the raw dValor is shown.
                                If gdTasa > 1 And gStContabilidad(j).oCuentas.Moneda <> "COPESO" Then
                                    sEtiqueta = sEtiqueta & " Valor=""" & Math.Round(gStContabilidad(j).dValor * gdTasa, 2) & """ />"
                                Else
                                    sEtiqueta = sEtiqueta & " Valor=""" & gStContabilidad(j).dValor & """ />"
                                End If

                            Else
                                Throw New Exception("Error Registrando Créditos")
                            End If
                        End If

                        ' Debit lines follow the same pattern as credits, except that dValor is
                        ' wrapped in a Decimal before it is passed to Debito.
                        If gStContabilidad(j).sOperacion = "DB" Then
                            xRtaInterna = New Xml.XmlDocument
                            xRtaInterna = gStContabilidad(j).oCuentas.Debito(New Decimal(gStContabilidad(j).dValor),
                                                                   lIdDiario, oCmdEjecutar,
                                                                   gStContabilidad(j).sNDocT,
                                                                   gStContabilidad(j).sTDocT,
                                                                   gStContabilidad(j).sIDProducto,
                                                                   gStContabilidad(j).sMemo,
                                                                   gStContabilidad(j).oCuentas.CtaContable,
                                                                   gStContabilidad(j).oCuentas.Nombre,
                                                                   lIdEncFon, CStr(lIdDiario))

                            If xRtaInterna.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                sEtiqueta = sEtiqueta & "<MOVIMIENTO Cuenta=""" & gStContabilidad(j).oCuentas.IdCuenta & """ "
                                sEtiqueta = sEtiqueta & " Nombre=""" & gStContabilidad(j).oCuentas.Nombre & """ "
                                sEtiqueta = sEtiqueta & " Categoria=""" & gStContabilidad(j).oCuentas.Categoria & """ "
                                sEtiqueta = sEtiqueta & " Tipo=""DB"" "

                                If gdTasa > 1 And gStContabilidad(j).oCuentas.Moneda <> "COPESO" Then
                                    sEtiqueta = sEtiqueta & " Valor=""" & Math.Round(gStContabilidad(j).dValor * gdTasa, 2) & """ />"
                                Else
                                    sEtiqueta = sEtiqueta & " Valor=""" & gStContabilidad(j).dValor & """ />"
                                End If

                            Else
                                Throw New Exception("Error Registrando Déditos")
                            End If
                        End If

                    Next
                    sEtiqueta = sEtiqueta & "</TRANSACCION> "

                    ' LoadXml parses the assembled text. If any attribute value breaks the markup,
                    ' it throws and the Catch rolls back instead of committing.
                    oXmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & sEtiqueta & "</RESPUESTA>")
                    ' The commit comes only after the summary has parsed, so a failed response
                    ' never leaves committed rows behind.
                    oCmdEjecutar.Transaction.Commit()
                    oGSQL.closeConnection()
                    Return oXmlResp
                Else
                    ' This branch runs when reading back the new IdDiario reported an error; it
                    ' returns 10002.
                    oCmdEjecutar.Transaction.Rollback()
                    oGSQL.closeConnection()
                    xRta = oGlobales.ArmarRtaError("10002", lErrNo & sErrDesc)
                    Return xRta
                End If
            Else
                oCmdEjecutar.Transaction.Rollback()
                oGSQL.closeConnection()

                Return oGlobales.ArmarRtaError("10001", lErrNo & sErrDesc)
            End If

        Catch ex As Exception
            ' The error text comes from lErrNo and sErrDesc as the last SQL call left them; the
            ' exception's own message is not included.
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10001", lErrNo & sErrDesc)
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's command and transaction and, on success, neither commits nor closes,
    ''' leaving that to the caller. It reads glIdDiario and gStContabilidad as describing the entry
    ''' that Ejecutar posted.
    ''' </summary>
    Public Function Reversar(Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As Xml.XmlDocument
        Dim lErrNo As Long
        Dim sErrDesc As String
        Dim oRta As Xml.XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oXmlResp As New Xml.XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim i As Integer
        Dim GLMovimientos As String
        Dim oCuentas As Cuenta
        Dim xRtaInterna2 As Xml.XmlDocument
        Dim xRtaInterna3 As Xml.XmlDocument

        Try

            ' The journal row for glIdDiario is marked with state RV.
            GLMovimientos = "UPDATE Diario set "
            GLMovimientos = GLMovimientos & "IdTrxEstado = 'RV' "
            GLMovimientos = GLMovimientos & " where idkatios = '" & SQLTexto(gsIdKatios) & "' and IdDiario = '" & glIdDiario & "'"

            If oGSQL.SQL_EjecutaSentencia(GLMovimientos, oCmdEjecutar, lErrNo, sErrDesc) Then

            Else
                ' A failed update rolls back the caller's transaction, closes this GSQL's
                ' connection and returns 10003.
                oCmdEjecutar.Transaction.Rollback()
                oGSQL.closeConnection()
                oRta = oGlobales.ArmarRtaError("10003", lErrNo & sErrDesc)
                Return oRta
            End If


            ' Each line is undone by posting its opposite, using -glIdDiario as the journal id,
            ' header 0, and the positive id as text; journal 57, for example, is posted as -57
            ' with reference "57".
            For i = 0 To giTotalCuentas - 1

                ' A credit line, written either as "CR" or as code "1", is undone with a debit of
                ' the same dValor.
                If gStContabilidad(i).sOperacion = "CR" Or Trim(gStContabilidad(i).sOperacion) = "1" Then

                    xRtaInterna2 = New Xml.XmlDocument

                    xRtaInterna2 = gStContabilidad(i).oCuentas.Debito(gStContabilidad(i).dValor, glIdDiario * -1, oCmdEjecutar,
                                                                     gStContabilidad(i).sNDocT, gStContabilidad(i).sTDocT,
                                                                     gStContabilidad(i).sIDProducto, gStContabilidad(i).sMemo,
                                                                     gStContabilidad(i).oCuentas.CtaContable, gStContabilidad(i).oCuentas.Nombre,
                                                                     0, CStr(glIdDiario))

                    If xRtaInterna2.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then

                    Else
                        Throw New Exception("Error Registrando Déditos")
                    End If
                End If

                ' A debit line, written either as "DB" or as code "2", is undone with a credit of
                ' the negated dValor, so 120 is sent as -120.
                If gStContabilidad(i).sOperacion = "DB" Or Trim(gStContabilidad(i).sOperacion) = "2" Then

                    xRtaInterna3 = New Xml.XmlDocument
                    xRtaInterna3 = gStContabilidad(i).oCuentas.Credito(gStContabilidad(i).dValor * -1, glIdDiario * -1, oCmdEjecutar,
                                                                       gStContabilidad(i).sNDocT, gStContabilidad(i).sTDocT,
                                                                       gStContabilidad(i).sIDProducto, gStContabilidad(i).sMemo,
                                                                     gStContabilidad(i).oCuentas.CtaContable, gStContabilidad(i).oCuentas.Nombre,
                                                                     0, CStr(glIdDiario))

                    If xRtaInterna3.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then

                    Else
                        Throw New Exception("Error Registrando Déditos")
                    End If
                End If
            Next
            ' Success is reported as ERROR "00000" through ArmarRtaError.
            oRta = oGlobales.ArmarRtaError("00000", lErrNo & sErrDesc)
            Return oRta

        Catch ex As Exception
            ' A failed mirror posting throws and lands here. This Catch does not roll back, so the
            ' caller's transaction is left for the caller to handle.
            oRta = oGlobales.ArmarRtaError("10001", lErrNo & sErrDesc)
            Return oRta
        End Try
    End Function
    ''' <summary>
    ''' Sends one payment-projection record to SP_ADDProYPagosF in its own transaction. It returns
    ''' Nothing if no transaction could be opened; otherwise it returns ERROR 0 after a commit, or
    ''' ERROR 10004 with lErrNo and the escaped description after a rollback.
    ''' </summary>
    Public Function addProYPagosF(iProYPagoF As PrisaDex.ProyPagosF) As Xml.XmlDocument
        Dim oRta As Xml.XmlDocument = New Xml.XmlDocument
        Dim xmlTemp As Xml.XmlDocument = New Xml.XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlClient.SqlParameter
        Dim lErrNo As Long
        Dim sErrDesc As String
        Dim sResp As String
        oCmdEjecutar = oGSQL.crearTransaccion(lErrNo, sErrDesc)
        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        ' The command that crearTransaccion returned is switched to a stored-procedure call, so it
        ' stays enlisted in the open transaction.
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDProYPagosF"

        ' The values travel as typed parameters, so no quote doubling is needed here, unlike the
        ' literal SQL in Ejecutar.
        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = Me.gsIdKatios
        oParam = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.Decimal)
        oParam.Value = iProYPagoF.Ctivo
        oParam = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = iProYPagoF.CodCtivo
        oParam = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oParam.Value = iProYPagoF.Nombre
        oParam = oCmdEjecutar.Parameters.Add("@NDocFondeador", SqlDbType.VarChar)
        oParam.Value = iProYPagoF.NDocFondeador
        oParam = oCmdEjecutar.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
        oParam.Value = iProYPagoF.TDocFondeador
        oParam = oCmdEjecutar.Parameters.Add("@valorTotalIncluidas", SqlDbType.Decimal)
        oParam.Value = iProYPagoF.valorTotalIncluidas
        oParam = oCmdEjecutar.Parameters.Add("@noIncluidas", SqlDbType.Int)
        oParam.Value = iProYPagoF.noIncluidas

        oParam = oCmdEjecutar.Parameters.Add("@valorTotalExcluidas", SqlDbType.Decimal)
        oParam.Value = iProYPagoF.valorTotalExcluidas
        oParam = oCmdEjecutar.Parameters.Add("@noExcluidas", SqlDbType.Int)
        oParam.Value = iProYPagoF.noExcluidas
        oParam = oCmdEjecutar.Parameters.Add("@excluidas", SqlDbType.VarChar)
        oParam.Value = iProYPagoF.excluidas

        ' fechaPago and FechaF are sent as SqlDbType.Date, which has no time part.
        oParam = oCmdEjecutar.Parameters.Add("@fechaPago", SqlDbType.Date)
        oParam.Value = iProYPagoF.fechaPago
        oParam = oCmdEjecutar.Parameters.Add("@ffinal", SqlDbType.Date)
        oParam.Value = iProYPagoF.FechaF

        oParam = oCmdEjecutar.Parameters.Add("@CuentaO", SqlDbType.VarChar)
        oParam.Value = iProYPagoF.CuentaO
        oParam = oCmdEjecutar.Parameters.Add("@CuentaD", SqlDbType.VarChar)
        oParam.Value = iProYPagoF.CuentaD

        ' Commit or rollback depends only on lErrNo; sResp is not inspected.
        sResp = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lErrNo, sErrDesc)
        If lErrNo = 0 Then
            oCmdEjecutar.Transaction.Commit()
            oGSQL.closeConnection()
            oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            ' sErrDesc is escaped so that characters such as < or & in a database message cannot
            ' break the response XML. The number and the text are joined directly, so 547 and
            ' "conflict" give 547conflict.
            oRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lErrNo & System.Security.SecurityElement.Escape(sErrDesc) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRta
    End Function
    ''' <summary>
    ''' Follows the same flow as addProYPagosF, but against SP_AUProYCausar with the ProyCausar
    ''' figures; it likewise returns Nothing if no transaction could be opened.
    ''' </summary>
    Public Function addProyCausar(ioProyecto As PrisaDex.ProyCausar) As Xml.XmlDocument
        Dim oRta As Xml.XmlDocument = New Xml.XmlDocument
        Dim xmlTemp As Xml.XmlDocument = New Xml.XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlClient.SqlParameter
        Dim lErrNo As Long
        Dim sErrDesc As String
        Dim sResp As String
        oCmdEjecutar = oGSQL.crearTransaccion(lErrNo, sErrDesc)
        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_AUProYCausar"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = Me.gsIdKatios
        oParam = oCmdEjecutar.Parameters.Add("@FCausar", SqlDbType.Date)
        oParam.Value = ioProyecto.FCausar
        oParam = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Nombre
        oParam = oCmdEjecutar.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        oParam.Value = ioProyecto.NoOperaciones
        ' The object's ValorCuota, ValorCapital and ValorInteres map to @TotalCuota, @TotalCapital
        ' and @TotalInteres.
        oParam = oCmdEjecutar.Parameters.Add("@TotalCuota", SqlDbType.Decimal)
        oParam.Value = ioProyecto.ValorCuota
        oParam = oCmdEjecutar.Parameters.Add("@TotalCapital", SqlDbType.Decimal)
        oParam.Value = ioProyecto.ValorCapital
        oParam = oCmdEjecutar.Parameters.Add("@TotalInteres", SqlDbType.Decimal)
        oParam.Value = ioProyecto.ValorInteres
        oParam = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = ioProyecto.CodCtivo
        ' Here Ctivo is sent as VarChar, whereas addProYPagosF sends it as Decimal.
        oParam = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Ctivo
        oParam = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Proyecto

        sResp = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lErrNo, sErrDesc)
        ' As in addProYPagosF, a zero lErrNo commits and returns ERROR 0; any other value rolls
        ' back and returns ERROR 10004 with the escaped description.
        If lErrNo = 0 Then
            oCmdEjecutar.Transaction.Commit()
            oGSQL.closeConnection()
            oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            oRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lErrNo & System.Security.SecurityElement.Escape(sErrDesc) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRta
    End Function
End Class
