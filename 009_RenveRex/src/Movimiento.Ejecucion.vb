' Records one movement in the accounting tables. It reads sequence values through the
' SPObtenerCtivo procedure, inserts one DIARIO row and one ContaENC header, then posts each
' gStContabilidad entry as a credit or debit on its account. It returns an XML RESPUESTA with
' ERROR 0 and the new IdDiario. Both Ejecutar overloads read the same class state (gsIdKatios,
' gsIdTrx, gsCuenta, gdValor, gdTasa, the dates, giTotalCuentas and gStContabilidad) and write
' IdDiario and glIdDiario back to it. The first runs on a command supplied by the caller, while
' the second opens its own GSQL transaction, commits it on success and rolls it back on each
' failure inside the Try. Failures come back as ArmarRtaError documents with code 10001 or 10002.
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Math
Imports System.Security.Cryptography
Imports System.Security
Imports WE7EncCLV
Imports Fachada

Partial Public Class Movimiento

    ''' <summary>
    ''' Runs the whole posting on oCmdEjecutar, so every statement shares the caller's connection
    ''' and any transaction on it. This method never commits or rolls back, so whatever ran before
    ''' an error is left for the owner of the command to keep or undo.
    ''' </summary>
    Public Function Ejecutar(Optional oCmdEjecutar As SqlCommand = Nothing) As Xml.XmlDocument
        Dim giRtn, giRtn2, LoopTrx As Integer
        ' glIdEncabezadoTotal is handed to every GSQL call together with gsMsjError. Each check
        ' below treats a nonzero value in it as a failed call, and its text also starts every
        ' error message returned.
        Dim glIdEncabezado, glIdEncabezadoTotal, glIdDiario, glCtivoDiario As Long
        Dim oCta As Cuenta
        Dim gsSQL As String
        Dim gsMsjError As String = String.Empty
        'Consultar  el siguiente id DIario 
        Dim oGSQLAux As GSQL
        Dim oXDAux As Xml.XmlDocument
        Dim oXNodoAux As Xml.XmlNode
        Dim giRtnSP As Xml.XmlDocument
        Dim LibroMayor As String
        Dim cuentas As String
        oGSQLAux = New GSQL(gsConexion)
        giRtnSP = New Xml.XmlDocument
        oXDAux = New Xml.XmlDocument
        cuentas = String.Empty
        Dim oGlobales As Globales = Globales.GetInstance()
        Try

            ' The memo is cut to its first 256 characters before it is written to DIARIO, ContaENC
            ' and the posting calls. A Nothing memo makes Length throw here, which the Catch turns
            ' into error 10001.
            If gsMemo.Length > 256 Then
                gsMemo = Microsoft.VisualBasic.Left(gsMemo, 256)
            End If
            'Consultando al id del diario 
            gsSQL = "SPObtenerCtivo '" + TextoSQL(gsIdKatios) + "' ,'0803'"
            ' Col1 of the first row of the '0803' result becomes IdDiario, later written as the
            ' IdDiario column of DIARIO.
            oXDAux = oGSQLAux.sql_SP(gsSQL, oCmdEjecutar, glIdEncabezadoTotal, gsMsjError)
            glIdEncabezado = 0
            ' SelectSingleNode yields Nothing when the result holds no row, and reading Attributes
            ' from it then throws into the Catch.
            oXNodoAux = oXDAux.SelectSingleNode("/RESPUESTA/row")
            If Not oXDAux Is Nothing Then
                IdDiario = CInt(oXNodoAux.Attributes("Col1").InnerText)
            Else
                Throw New Exception("Error Consultando Diario")
            End If

            'Consultando los saldos
            gsSQL = "SPObtenerCtivo '" + TextoSQL(gsIdKatios) + "' ,'" + TextoSQL(gsIdTrx) + "'"
            ' The lookup keyed by gsIdTrx yields Col0, kept in giRtn and written as CodCtivo, and
            ' Col1, kept in glIdEncabezado and written as Ctivo of DIARIO.
            oXDAux = oGSQLAux.sql_SP(gsSQL, oCmdEjecutar, glIdEncabezadoTotal, gsMsjError)
            giRtn = 0
            glIdEncabezado = 0
            oXNodoAux = oXDAux.SelectSingleNode("/RESPUESTA/row")
            If Not oXDAux Is Nothing Then
                giRtn = oXNodoAux.Attributes("Col0").InnerText
                glIdEncabezado = CInt(oXNodoAux.Attributes("Col1").InnerText)
            End If
            'Consultando los saldos
            gsSQL = "SPObtenerCtivo '" + TextoSQL(gsIdKatios) + "' ,'0810'"
            ' The '0810' lookup yields giRtn2 and glCtivoDiario. glCtivoDiario becomes both
            ' IdEncabezado and Ctivo of ContaENC and is passed to every Credito and Debito call,
            ' while giRtn2 is written as CodCtivo of ContaENC.
            oXDAux = oGSQLAux.sql_SP(gsSQL, oCmdEjecutar, glIdEncabezadoTotal, gsMsjError)
            giRtn2 = 0
            glCtivoDiario = 0
            oXNodoAux = oXDAux.SelectSingleNode("/RESPUESTA/row")
            If Not oXDAux Is Nothing Then
                giRtn2 = oXNodoAux.Attributes("Col0").InnerText
                glCtivoDiario = CInt(oXNodoAux.Attributes("Col1").InnerText)
            End If


            ' DIARIO is inserted only when none of the lookups left a nonzero status. Values are
            ' appended in the order of the column list, so a column added to the list needs its
            ' value appended at the same position.
            If glIdEncabezadoTotal = 0 Then
                gsSQL = "INSERT INTO DIARIO (IdKatios, IdDiario , Tasa, FechaEfectiva, FechaDia, TDoc , NDoc, IdTrx, IdTrxEstado, Valor, " + _
                         " Cuenta, Nombre, Memo, Categoria, ref2, Dato1, Dato2, Ctivo, CodCtivo, IPOrigen, KAsociada, IdSeguimiento, THerencia) values ("
                gsSQL += "'" + TextoSQL(gsIdKatios) + "',"
                gsSQL += "'" & IdDiario & "',"
                ' Decimal values are written with the invariant culture, so the decimal separator
                ' is always a period whatever the thread culture.
                gsSQL += "" & gdTasa.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                ' Dates go in as 'yyyy/MM/dd HH:mm:ss' text literals, so SQL Server parses them
                ' under the session's date settings.
                gsSQL += "'" + Format(gdFechaEfectiva, "yyyy/MM/dd HH:mm:ss") + "',"
                gsSQL += "'" + Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") + "',"

                gsSQl += "'" & TextoSQL(gsTDoc) & "',"
                gsSQl += "'" & TextoSQL(gsNDoc) & "',"
                gsSQl += "'" & TextoSQL(gsIdTrx) & "',"
                gsSQL += "'" & TextoSQL(gsIdTrxEstado) & "',"

                ' The account is looked up only when gsCuenta is non-empty, above zero and not
                ' "6901". A non-numeric gsCuenta makes CType throw into the Catch, and a missing
                ' account returns before DIARIO is written.
                If gsCuenta <> String.Empty Then
                    If CType(gsCuenta, Double) > 0 AndAlso Trim(gsCuenta) <> "6901" Then
                        oCta = goListaCuentas.Item(gsCuenta, "", oCmdEjecutar)
                        If oCta Is Nothing Then
                            'ERROR
                            Return oGlobales.ArmarRtaError("10001", "La cuenta no existe")
                        End If
                    End If
                End If
                gsSQL += "" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                gsSQL += "'" & TextoSQL(gsCuenta) & "',"
                gsSQL += "'" & TextoSQL(gsNombre) & "',"
                gsSQL += "'" & TextoSQL(gsMemo) & "',"
                gsSQL += "'" & TextoSQL(gxCategorias.InnerXml) & "',"
                gsSQL += "'" & TextoSQL(gsRef2) & "',"
                gsSQL += "'" & TextoSQL(gsDato1) & "',"
                gsSQL += "'" & TextoSQL(gsDato2) & "', "
                ' Ctivo and CodCtivo take glIdEncabezado and giRtn from the gsIdTrx lookup,
                ' written unquoted as numbers.
                gsSQL += "" + glIdEncabezado.ToString + ", "
                gsSQL += "" + giRtn.ToString + " , "
                gsSQL += "'" + TextoSQL(gsIPOrigen) + "', "
                ' An empty KAsociada is filled with gsIdKatios. The assignment changes the class
                ' field, so the value stays after this call.
                If gsKAsociada = String.Empty Then
                    gsKAsociada = gsIdKatios
                End If
                gsSQL += "'" + TextoSQL(gsKAsociada) + "', "
                gsSQL += "'" & TextoSQL(gsIdSeguimiento) & "', "
                gsSQL += "'" + TextoSQL(gsTHerencia) + "' ) "
                ' Only a successful insert leads on; a failure returns 10001 with the status and
                ' message gathered by GSQL.
                If oGSQLAux.SQL_EjecutaSentencia(gsSQL, oCmdEjecutar, glIdEncabezadoTotal, gsMsjError) Then
                    'Consulta IDDIARIO
                    gsSQL = "SELECT IdDiario FROM Diario WHERE IdKatios='" + TextoSQL(gsIdKatios) + "' AND FechaDia ='" + Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") + "' ORDER BY idDiario DESC"
                    ' The new row's id is read back as the highest IdDiario for this IdKatios with
                    ' the same FechaDia, which the ORDER BY puts first. It is stored in
                    ' Me.glIdDiario and passed to ContaENC and to each posting call.
                    glIdDiario = oGSQLAux.sql_SeleccionValor(gsSQL, oCmdEjecutar, glIdEncabezadoTotal, gsMsjError)
                    If glIdEncabezadoTotal = 0 Then

                        Me.glIdDiario = glIdDiario
                        'INSERTA CONTABILIDAD


                        gsSQL = "INSERT INTO ContaENC (IdKatios, IdEncabezado, IdDiario, IdTrx, Valor, Saldo, Referencia, IdProducto, CodCtivo, Ctivo) VALUES ('" & TextoSQL(gsIdKatios) & "','" & _
                            glCtivoDiario & "','" & glIdDiario & "','" & TextoSQL(gsIdTrx) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & TextoSQL(gsMemo) & "','" & _
                            TextoSQL(gsCuenta) & "', '" & giRtn2 & "', '" & glCtivoDiario & "')"
                        ' ContaENC records both Valor and Saldo as gdValor, gsMemo as Referencia
                        ' and gsCuenta as IdProducto.
                        If oGSQLAux.SQL_EjecutaSentencia(gsSQL, oCmdEjecutar, glIdEncabezadoTotal, gsMsjError) Then
                            'Todo Bien
                        Else
                            'ERROR
                            Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
                        End If
                        'LIBRO MAYOR
                        'Registrar Creditos
                        For LoopTrx = 0 To giTotalCuentas - 1
                            ' Walks entries 0 to giTotalCuentas - 1 of gStContabilidad. With
                            ' giTotalCuentas at 0 the loop does not run and only DIARIO and
                            ' ContaENC are written, and an entry whose sOperacion is neither "CR"
                            ' nor "DB" is passed over.
                            LibroMayor = String.Empty

                            ' Naturaleza is set to "C" on the account object before Credito is
                            ' called. The call gets the entry's amount, documents, product and
                            ' memo, plus glIdDiario, glCtivoDiario and the sequence value
                            ' IdDiario.
                            If gStContabilidad(LoopTrx).sOperacion = "CR" Then
                                gStContabilidad(LoopTrx).oCuentas.Naturaleza = "C"
                                Dim objRta As New Xml.XmlDocument
                                objRta = gStContabilidad(LoopTrx).oCuentas.Credito(gStContabilidad(LoopTrx).dValor, glIdDiario, oCmdEjecutar, gStContabilidad(LoopTrx).sNDocT, gStContabilidad(LoopTrx).sTDocT, gStContabilidad(LoopTrx).sIDProducto,
                                        gStContabilidad(LoopTrx).sMemo, gStContabilidad(LoopTrx).oCuentas.CtaContable, gStContabilidad(LoopTrx).oCuentas.Nombre, glCtivoDiario, IdDiario)

                                ' Credito answers with an XML document whose ERROR node must read
                                ' "00000". Any other code throws, and the Catch returns 10001
                                ' while earlier postings stay on the caller's command.
                                If Not objRta.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    Throw New Exception("Error Registrando Créditos")
                                End If

                            End If
                            'Registrar Debitos
                            If gStContabilidad(LoopTrx).sOperacion = "DB" Then
                                ' Debits mirror credits, with Naturaleza "D" and the Debito call.
                                gStContabilidad(LoopTrx).oCuentas.Naturaleza = "D"
                                Dim objRta As New Xml.XmlDocument
                                objRta = gStContabilidad(LoopTrx).oCuentas.Debito(gStContabilidad(LoopTrx).dValor, glIdDiario, oCmdEjecutar, gStContabilidad(LoopTrx).sNDocT, gStContabilidad(LoopTrx).sTDocT, gStContabilidad(LoopTrx).sIDProducto,
                                            gStContabilidad(LoopTrx).sMemo, gStContabilidad(LoopTrx).oCuentas.CtaContable, gStContabilidad(LoopTrx).oCuentas.Nombre, glCtivoDiario, IdDiario)

                                If Not objRta.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    Throw New Exception("Error Registrando Déditos")
                                End If

                            End If
                            cuentas = cuentas & cuentas & "'" & gStContabilidad(LoopTrx).oCuentas.IdCuenta & "',"
                        Next
                        cuentas = cuentas.TrimEnd(",")
                        LibroMayor = "SELECT Saldo,IDCuenta FROM Cuentas WHERE IdKatios='" + gsIdKatios + "' AND IDCuenta in (" + cuentas + ") FOR XML AUTO,TYPE"
                        ' The success answer carries only ERROR 0 and the IdDiario read back after
                        ' the insert, as an attribute of an empty TRANSACCION element.
                        giRtnSP.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + _
                            "<TRANSACCION IdDiario=""" & glIdDiario & """>" + _
                       "</TRANSACCION></RESPUESTA>")
                        Return giRtnSP
                    Else
                        'ERROR
                        Return oGlobales.ArmarRtaError("10002", glIdEncabezadoTotal.ToString + gsMsjError)
                    End If
                Else
                    'ERROR
                    Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
                End If
            Else
                'ERROR
                Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
            End If
        Catch ex As Exception
            ' Any exception ends here. The answer carries the GSQL status and message rather than
            ' the exception's own text, so a throw that GSQL did not report may come back with
            ' status 0.
            Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
        End Try
    End Function

    ''' <summary>
    ''' Opens its own transaction through GSQL and runs every statement on it, committing only after
    ''' the whole posting and the response document succeed. Passing idTRX and codIdTRX replaces the
    ''' gsIdTrx and '0810' lookups.
    ''' </summary>
    Public Function Ejecutar(Optional idTRX As String = "", Optional codIdTRX As String = "") As Xml.XmlDocument
        Dim giRtn, giRtn2, LoopTrx As Integer
        Dim glIdEncabezado, glIdEncabezadoTotal, glIdDiario, glCtivoDiario As Long
        Dim oCta As Cuenta
        Dim gsSQL As String
        Dim gsMsjError As String = String.Empty
        'Consultar  el siguiente id DIario 
        Dim oGSQL As GSQL
        Dim oXDAux As Xml.XmlDocument
        Dim giRtnSP As Xml.XmlDocument
        Dim oXNodoAux As Xml.XmlNode
        Dim oT As SqlClient.SqlCommand
        oGSQL = New GSQL(gsConexion)
        giRtnSP = New Xml.XmlDocument
        oXDAux = New Xml.XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()
        ' crearTransaccion returns the command that carries the transaction. Nothing means it
        ' could not start, so the connection is closed and 10002 returned without a rollback,
        ' since nothing has run yet.
        oT = oGSQL.crearTransaccion(glIdEncabezadoTotal, gsMsjError)
        If oT Is Nothing Then
            oGSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10002", glIdEncabezadoTotal.ToString + gsMsjError)
        Else
            Try
                ' A Nothing memo becomes empty so the length check and the later inserts do not
                ' fail on it.
                If gsMemo Is Nothing Then gsMemo = ""
                If gsMemo.Length > 256 Then
                    gsMemo = Microsoft.VisualBasic.Left(gsMemo, 256)
                End If
                'Consultando al id del diario 
                gsSQL = "SPObtenerCtivo '" + TextoSQL(gsIdKatios) + "' ,'0803'"
                ' As in the other overload, Col1 of the first '0803' row becomes IdDiario, and a
                ' missing row throws into the Catch.
                oXDAux = oGSQL.sql_SP(gsSQL, oT, glIdEncabezadoTotal, gsMsjError)
                glIdEncabezado = 0
                oXNodoAux = oXDAux.SelectSingleNode("/RESPUESTA/row")
                If Not oXDAux Is Nothing Then
                    IdDiario = CInt(oXNodoAux.Attributes("Col1").InnerText)
                Else
                    Throw New Exception("Error Consultando Diario")
                End If

                ' If only one of the two arguments is given, the Else branch still runs and
                ' converting the empty one to a number throws, which ends in the Catch with a
                ' rollback.
                If idTRX = "" AndAlso codIdTRX = "" Then 'la null es para la afectacion manual de saldo capital 
                    'Consultando los saldos
                    gsSQL = "SPObtenerCtivo '" + TextoSQL(gsIdKatios) + "' ,'" + TextoSQL(gsIdTrx) + "'"
                    oXDAux = oGSQL.sql_SP(gsSQL, oT, glIdEncabezadoTotal, gsMsjError)
                    giRtn = 0
                    glIdEncabezado = 0
                    oXNodoAux = oXDAux.SelectSingleNode("/RESPUESTA/row")
                    If Not oXDAux Is Nothing Then
                        giRtn = oXNodoAux.Attributes("Col0").InnerText
                        glIdEncabezado = CInt(oXNodoAux.Attributes("Col1").InnerText)
                    End If
                    'Consultando los saldos
                    gsSQL = "SPObtenerCtivo '" + TextoSQL(gsIdKatios) + "' ,'0810'"
                    oXDAux = oGSQL.sql_SP(gsSQL, oT, glIdEncabezadoTotal, gsMsjError)
                    giRtn2 = 0
                    glCtivoDiario = 0
                    oXNodoAux = oXDAux.SelectSingleNode("/RESPUESTA/row")
                    If Not oXDAux Is Nothing Then
                        giRtn2 = oXNodoAux.Attributes("Col0").InnerText
                        glCtivoDiario = CInt(oXNodoAux.Attributes("Col1").InnerText)
                    End If
                Else
                    ' Both arguments are converted to numbers implicitly. The '0810' lookup is
                    ' skipped, so glCtivoDiario and giRtn2 stay 0; idTRX "125" with codIdTRX "3",
                    ' for example, writes Ctivo 125 and CodCtivo 3 to DIARIO and IdEncabezado 0 to
                    ' ContaENC.
                    giRtn = codIdTRX
                    glIdEncabezado = idTRX
                    ' Resetting the status clears any nonzero value the '0803' lookup left, so the
                    ' DIARIO insert below is attempted anyway.
                    glIdEncabezadoTotal = 0
                End If



                If glIdEncabezadoTotal = 0 Then
                    ' set language us_english runs in the same batch as the insert and fixes the
                    ' session's date format, so the 'yyyy/MM/dd' literals are read as year, month,
                    ' day.
                    gsSQL = "set language us_english INSERT INTO DIARIO (IdKatios, IdDiario , Tasa, FechaEfectiva, FechaDia, TDoc , NDoc, IdTrx, IdTrxEstado, Valor, " + _
                             " Cuenta, Nombre, Memo, Categoria, ref2, Dato1, Dato2 , Ctivo, CodCtivo, IPOrigen,Observacion, tdocComercial, ndocComercial, tdocUsuarioActivo, ndocUsuarioActivo, ofCodigo) values ("
                    gsSQL += "'" + TextoSQL(gsIdKatios) + "',"
                    gsSQL += "'" & IdDiario & "',"
                    gsSQL += "" & gdTasa.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                    gsSQL += "'" + Format(gdFechaEfectiva, "yyyy/MM/dd HH:mm:ss") + "',"
                    gsSQL += "'" + Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") + "',"
                    gsSQL += "'" & TextoSQL(gsTDoc) & "',"
                    gsSQL += "'" & TextoSQL(gsNDoc) & "',"
                    gsSQL += "'" & TextoSQL(gsIdTrx) & "',"
                    gsSQL += "'" & TextoSQL(gsIdTrxEstado) & "',"

                    ' The account is checked only when gsCuenta is above zero, giRtn is neither 4
                    ' nor 6, and the account is not "6901". And does not short-circuit, so CType
                    ' runs on every call and an empty or non-numeric gsCuenta throws into the
                    ' Catch.
                    If CType(gsCuenta, Double) > 0 And Not giRtn = 4 And Not giRtn = 6 And Trim(gsCuenta) <> "6901" Then
                        ' The lookup runs on oT. A missing account rolls back and closes before
                        ' any insert has been made.
                        oCta = goListaCuentas.Item(gsCuenta, "", oT)
                        If oCta Is Nothing Then
                            'ERROR
                            oT.Transaction.Rollback()
                            oGSQL.closeConnection()
                            Return oGlobales.ArmarRtaError("10001", "La cuenta no existe")
                        End If
                    End If
                    gsSQL += "" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                    gsSQL += "'" & TextoSQL(gsCuenta) & "',"
                    gsSQL += "'" & TextoSQL(gsNombre) & "',"
                    gsSQL += "'" & TextoSQL(gsMemo) & "',"
                    gsSQL += "'" & TextoSQL(gxCategorias.InnerXml) & "',"
                    gsSQL += "'" & TextoSQL(gsRef2) & "',"
                    gsSQL += "'" & TextoSQL(gsDato1) & "',"
                    gsSQL += "'" & TextoSQL(gsDato2) & "', "
                    gsSQL += "" + glIdEncabezado.ToString + ", "
                    gsSQL += "" + giRtn.ToString + " , "
                    gsSQL += "'" + TextoSQL(gsIPOrigen) + "', "
                    gsSQL += "'" + TextoSQL(gsObservacion) + "', "
                    gsSQL += "'" + TextoSQL(TdocComercial) + "', "
                    gsSQL += "'" + TextoSQL(NdocComercial) + "', "
                    gsSQL += "'" + TextoSQL(TdocUsuarioActivo) + "', "
                    gsSQL += "'" + TextoSQL(NdocUsuarioActivo) + "', "
                    gsSQL += "'" & giOfCodigo & "' )"
                    Dim sSQLNovedad As String
                    Dim sXMLNovedad As String
                    Dim sXMLTransaccion As String

                    ' Every < and > in XMLNovedad is turned into a numeric entity so the text can
                    ' sit inside an XML attribute; "<a>" arrives as "&#60;a&#62;". LoadXml decodes
                    ' the entities back into the attribute value.
                    sSQLNovedad = "SELECT REPLACE(REPLACE(ISNULL(XMLNovedad,''),'<','&#60;'),'>','&#62;') AS XMLNovedad from TRX where IdKatios='" + TextoSQL(gsIdKatios) + "' and IdTrx='" + TextoSQL(gsIdTrx) + "'"
                    ' The escaped XMLNovedad of the TRX row for this IdKatios and IdTrx is read on
                    ' oT before DIARIO is written.
                    sXMLNovedad = oGSQL.sql_SeleccionValor(sSQLNovedad, oT, glIdEncabezadoTotal, gsMsjError)
                    ' The TRANSACCION start tag is built in two steps. The attributes known before
                    ' the insert are added here, and IdDiario, Memo, Ctivo, CodCtivo and Dato2
                    ' follow once ContaENC succeeds, where the tag is closed.
                    sXMLTransaccion = "<TRANSACCION "
                    sXMLTransaccion += "FEfectiva=""" & Format(gdFechaEfectiva, "yyyy-MM-ddTHH:mm:ss") & """ "
                    sXMLTransaccion += "UsuTDoc=""" & gsTDoc & """ "
                    sXMLTransaccion += "UsuNDoc=""" & gsNDoc & """ "
                    sXMLTransaccion += "IdTrx=""" & gsIdTrx & """ "
                    sXMLTransaccion += "Estado=""" & gsIdTrxEstado & """ "
                    sXMLTransaccion += "Valor=""" & gdValor & """ "
                    sXMLTransaccion += "Cuenta=""" & gsCuenta & """ "
                    ' Nombre and, later, Memo go through SecurityElement.Escape, which turns &, <,
                    ' >, quotes and apostrophes into entities so the attribute stays well formed.
                    sXMLTransaccion += "Nombre=""" & SecurityElement.Escape(gsNombre) & """ "
                    ' Double quotes in the novelty text become &#34; because the value sits inside
                    ' a double-quoted attribute. A Nothing value concatenates as empty, giving
                    ' XMLNovedad="".
                    sXMLTransaccion += "XMLNovedad=""" & If(sXMLNovedad Is Nothing, sXMLNovedad, sXMLNovedad.Replace("""", "&#34;")) & """ "
                    If oGSQL.SQL_EjecutaSentencia(gsSQL, oT, glIdEncabezadoTotal, gsMsjError) Then
                        'Consulta IDDIARIO
                        gsSQL = "SELECT IdDiario FROM Diario WHERE IdKatios='" + TextoSQL(gsIdKatios) + "' AND FechaDia ='" + Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") + "' ORDER BY idDiario DESC"
                        ' As in the other overload, the highest IdDiario for this IdKatios and
                        ' FechaDia is taken as the new row's id. A nonzero status here rolls back
                        ' and returns 10002.
                        glIdDiario = oGSQL.sql_SeleccionValor(gsSQL, oT, glIdEncabezadoTotal, gsMsjError)
                        If glIdEncabezadoTotal = 0 Then

                            Me.glIdDiario = glIdDiario
                            'INSERTA CONTABILIDAD
                            gsSQL = "INSERT INTO ContaENC (IdKatios, IdEncabezado, IdDiario, IdTrx, Valor, Saldo, Referencia, IdProducto) VALUES ('" & TextoSQL(gsIdKatios) & "','" & _
                                glCtivoDiario & "','" & glIdDiario & "','" & TextoSQL(gsIdTrx) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "','" & TextoSQL(gsMemo) & "','" & _
                                TextoSQL(gsCuenta) & "')"
                            ' This ContaENC insert fills only the header columns up to IdProducto.
                            ' A failure rolls back the DIARIO insert along with it.
                            If oGSQL.SQL_EjecutaSentencia(gsSQL, oT, glIdEncabezadoTotal, gsMsjError) Then
                                'Todo Bien
                            Else
                                'ERROR
                                oT.Transaction.Rollback()
                                oGSQL.closeConnection()
                                Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
                            End If
                            sXMLTransaccion += "IdDiario=""" & glIdDiario & """ "
                            sXMLTransaccion += "Memo=""" & SecurityElement.Escape(gsMemo) & """ "
                            sXMLTransaccion += "Ctivo=""" & glIdEncabezado & """ "
                            sXMLTransaccion += "CodCtivo=""" & giRtn & """ "
                            ' Dato2 in the response takes gsRef2, and the closing ">" ends the
                            ' start tag so MOVIMIENTO elements can follow as children.
                            sXMLTransaccion += "Dato2=""" & gsRef2 & """ >"
                            'LIBRO MAYOR
                            'Registrar Creditos
                            For LoopTrx = 0 To giTotalCuentas - 1

                                If gStContabilidad(LoopTrx).sOperacion = "CR" Then
                                    Dim objRta As New Xml.XmlDocument
                                    ' Here Credito runs on oT and receives glIdDiario both as the
                                    ' diary id and as the last argument.
                                    objRta = gStContabilidad(LoopTrx).oCuentas.Credito(gStContabilidad(LoopTrx).dValor, glIdDiario, oT, gStContabilidad(LoopTrx).sNDocT, gStContabilidad(LoopTrx).sTDocT, gStContabilidad(LoopTrx).sIDProducto,
                                            gStContabilidad(LoopTrx).sMemo, gStContabilidad(LoopTrx).oCuentas.CtaContable, gStContabilidad(LoopTrx).oCuentas.Nombre, glCtivoDiario, glIdDiario)

                                    ' Each successful credit adds a self-closed MOVIMIENTO element
                                    ' with the account id, name, category and type CR.
                                    If objRta.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                        sXMLTransaccion += "<MOVIMIENTO Cuenta=""" & gStContabilidad(LoopTrx).oCuentas.IdCuenta & """ "
                                        sXMLTransaccion += " Nombre=""" & gStContabilidad(LoopTrx).oCuentas.Nombre & """ "
                                        sXMLTransaccion += " Categoria=""" & gStContabilidad(LoopTrx).oCuentas.Categoria & """ "
                                        sXMLTransaccion += " Tipo=""CR"" "

                                        ' When gdTasa is above 1 and the account's Moneda is not
                                        ' "COPESO", the shown value is the amount times the rate
                                        ' rounded to 2 decimals; 100 at 3.456 gives 345.6.
                                        ' Otherwise the amount is shown as is, and only the
                                        ' response changes because Credito already received the
                                        ' raw dValor.
                                        If gdTasa > 1 And gStContabilidad(LoopTrx).oCuentas.Moneda <> "COPESO" Then
                                            sXMLTransaccion += " Valor=""" & Math.Round(gStContabilidad(LoopTrx).dValor * gdTasa, 2) & """ />"
                                        Else
                                            sXMLTransaccion += " Valor=""" & gStContabilidad(LoopTrx).dValor & """ />"
                                        End If
                                    Else
                                        ' A non-"00000" answer throws, and the Catch rolls back
                                        ' every insert and posting made on oT.
                                        Throw New Exception("Error Registrando Créditos")
                                    End If

                                End If
                                'Registrar Debitos
                                If gStContabilidad(LoopTrx).sOperacion = "DB" Then
                                    Dim objRta2 As New Xml.XmlDocument
                                    ' Debits follow the same steps, with Debito and type DB.
                                    objRta2 = gStContabilidad(LoopTrx).oCuentas.Debito(gStContabilidad(LoopTrx).dValor, glIdDiario, oT, gStContabilidad(LoopTrx).sNDocT, gStContabilidad(LoopTrx).sTDocT, gStContabilidad(LoopTrx).sIDProducto,
                                                gStContabilidad(LoopTrx).sMemo, gStContabilidad(LoopTrx).oCuentas.CtaContable, gStContabilidad(LoopTrx).oCuentas.Nombre, glCtivoDiario, glIdDiario)

                                    If objRta2.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                        sXMLTransaccion += "<MOVIMIENTO Cuenta=""" & gStContabilidad(LoopTrx).oCuentas.IdCuenta & """ "
                                        sXMLTransaccion += " Nombre=""" & gStContabilidad(LoopTrx).oCuentas.Nombre & """ "
                                        sXMLTransaccion += " Categoria=""" & gStContabilidad(LoopTrx).oCuentas.Categoria & """ "
                                        sXMLTransaccion += " Tipo=""DB"" "
                                        If gdTasa > 1 And gStContabilidad(LoopTrx).oCuentas.Moneda <> "COPESO" Then
                                            sXMLTransaccion += " Valor=""" & Math.Round(gStContabilidad(LoopTrx).dValor * gdTasa, 2) & """ />"
                                        Else
                                            sXMLTransaccion += " Valor=""" & gStContabilidad(LoopTrx).dValor & """ />"
                                        End If
                                    Else
                                        ' As with credits, a failed debit throws and undoes the
                                        ' whole transaction.
                                        Throw New Exception("Error Registrando Déditos")
                                    End If

                                End If

                            Next
                            ' Closing the element and parsing the full text with LoadXml happen
                            ' before the commit, so a response that does not parse throws into the
                            ' Catch and the posting is rolled back.
                            sXMLTransaccion += "</TRANSACCION> "
                            giRtnSP.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + _
                          sXMLTransaccion + _
                       "</RESPUESTA>")
                            ' Commit happens only on this path; every other exit inside the Try
                            ' rolls back first.
                            oT.Transaction.Commit()
                            oGSQL.closeConnection()
                            Return giRtnSP
                        Else
                            'ERROR
                            oT.Transaction.Rollback()
                            oGSQL.closeConnection()
                            Return oGlobales.ArmarRtaError("10002", glIdEncabezadoTotal.ToString + gsMsjError)
                        End If
                    Else
                        'ERROR
                        oT.Transaction.Rollback()
                        oGSQL.closeConnection()
                        ' Reached when the DIARIO insert fails.
                        Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
                    End If
                Else
                    'ERROR
                    oT.Transaction.Rollback()
                    oGSQL.closeConnection()
                    ' Reached only when a lookup left a nonzero status, which can happen only on
                    ' the lookup path because passing idTRX and codIdTRX resets it.
                    Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
                End If
            Catch ex As Exception
                ' Any exception after the transaction opened, including failed postings and
                ' conversion errors, rolls back and closes. The answer carries the GSQL status and
                ' message, not the exception text.
                oT.Transaction.Rollback()
                oGSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10001", glIdEncabezadoTotal.ToString + gsMsjError)
            End Try
        End If
    End Function

End Class
