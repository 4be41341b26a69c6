' Imports people in bulk from a comma-separated file into the PERSONAS table for the current
' gsIdKatios, reporting progress through a ProcesosEA record. It also holds helpers for re-taking
' transactions. retomarOtrasTRX sends AJUSTE entries to retomarAjuste, which rebuilds the debit
' and credit lines of a journal entry (diario) into a TRXS document for procesarAjusteCreditoTRX.
' Smaller helpers compare dates against a list, dump a table or its column names as XML, and build
' a cuota fragment from transaction attributes. Every public entry point returns a RESPUESTA
' document whose ERROR element is 0 or carries an error code or text.
Imports PrisaDex
Imports ElraZo
Imports Trace
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Text
Imports System.Xml
Imports System.Data.SqlClient
Imports PrisaDex.ProcesosEA

Partial Public Class FRNKatios


#Region "Carga Migracion Simple"

#End Region

#Region "Migraciones Masivas Personas"
    ''' <summary>
    ''' Reads the file twice: once to count lines for the progress percentage, and once to import.
    ''' Each line must have the numeric document number in field 0 and name parts in fields 1 to 4.
    ''' Problems are collected in sErrores instead of stopping the run. sErrores starts as Nothing,
    ''' which VB treats as equal to "" at the final check, so an untouched run returns ERROR 0.
    ''' </summary>
    Public Function personas_AddMGR(ByVal sPath As String, ByRef oProceso As ProcesosEA) As System.Xml.XmlDocument
        Dim xResResponse As New XmlDocument
        we7Trace.GetInstance.escribir(1, "Migracion Personas", "Entro")

        Dim sErrores As String
        Dim sError As String
        Dim sCampos() As String
        If System.IO.File.Exists(sPath) Then
            Try
                ' Both passes open the file with UTF-7, so line counts and parsed text come from
                ' the same decoding.
                Dim objArchivoRead As New System.IO.StreamReader(sPath, System.Text.Encoding.UTF7)
                Dim sReadLine As String
                Dim AVanceDecimal As Decimal
                Dim xResPersonasNulas As XmlDocument
                Dim xResPersonas As XmlDocument
                Dim xResAdd As XmlDocument = New XmlDocument
                Dim sSQL As String
                Dim obSQL As GSQL
                Dim limiteLineas As Integer
                Dim sRes As String
                Dim nFilasAfectadas As Long
                AVanceDecimal = 0
                limiteLineas = 0
                ' This first pass only counts lines. limiteLineas includes short or malformed
                ' lines too, so the percentage may stay below 100 when some lines are skipped.
                While objArchivoRead.Peek() >= 0
                    limiteLineas = limiteLineas + 1
                    sReadLine = objArchivoRead.ReadLine()
                End While
                objArchivoRead.Close()
                objArchivoRead = Nothing
                obSQL = New GSQL(gsConexion)
                Dim nAfectados As Long
                Dim sAfectados As String
                xResPersonasNulas = New XmlDocument
                ' The two lookups are loaded once, before the loop. Each one returns the NDOC
                ' values under RESPUESTA/PERSONAS, which the per-line XPath checks below rely on.
                ' People added during this run are not in these snapshots.
                sSQL = "SELECT NDOC FROM PERSONAS WITH(NOLOCK) WHERE NOMBRES = 'NOMBRE NN' AND IdKatios = '" & gsIdKatios.Replace("'", "''") & "' FOR XML AUTO"
                xResPersonasNulas = obSQL.sql_SeleccionRegistros(sSQL, nAfectados, sAfectados)
                sSQL = "SELECT NDOC FROM PERSONAS WITH(NOLOCK) WHERE IdKatios = '" & gsIdKatios.Replace("'", "''") & "' FOR XML AUTO"
                xResPersonas = obSQL.sql_SeleccionRegistros(sSQL, nAfectados, sAfectados)
                objArchivoRead = New System.IO.StreamReader(sPath, System.Text.Encoding.UTF7)
                While objArchivoRead.Peek() >= 0
                    sReadLine = objArchivoRead.ReadLine()
                    ' The split is a plain comma split with no quote handling, so a comma inside a
                    ' name shifts the remaining fields.
                    sCampos = sReadLine.Split(",")
                    If sCampos.Length >= 5 Then
                        If IsNumeric(sCampos(0)) Then
                            Try
                                ' A person is created only when the document number is in neither
                                ' snapshot. The name is the four cleaned, upper-cased parts joined
                                ' with single spaces, for example "ANA", "MARIA", "PEREZ", "GOMEZ"
                                ' gives "ANA MARIA PEREZ GOMEZ".
                                If xResPersonasNulas.SelectSingleNode("RESPUESTA/PERSONAS[@NDOC='" & sCampos(0) & "']") Is Nothing AndAlso xResPersonas.SelectSingleNode("RESPUESTA/PERSONAS[@NDOC='" & sCampos(0) & "']") Is Nothing Then
                                    xResAdd = empresa_AddPersona(gsIdKatios, "1", sCampos(0), limpiarCadenaNombreFichero(sCampos(1).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(2).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(3).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(4).ToUpper(), "").Trim, "", "", "", "", "", "", "", "")
                                Else
                                    ' An existing document gets a synthetic ERROR 12. This sends
                                    ' it into the non-zero error branch below, where the stored
                                    ' NOMBRES is overwritten with the name from the file.
                                    xResAdd = New XmlDocument
                                    xResAdd.LoadXml("<RESPUESTA><ERROR>12</ERROR></RESPUESTA>")
                                End If
                                If Not xResAdd Is Nothing Then
                                    ' The InnerText string is compared with 0 through VB numeric
                                    ' conversion. Any non-zero code from empresa_AddPersona, or
                                    ' the synthetic 12, leads to the rename update.
                                    If xResAdd.SelectSingleNode("RESPUESTA/ERROR").InnerText <> 0 Then
                                        sError = limpiarCadenaNombreFichero(sCampos(1).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(2).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(3).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(4).ToUpper(), "").Trim
                                        If (Not xResPersonasNulas Is Nothing) AndAlso (Not xResPersonas Is Nothing) Then
                                            If Not (xResPersonasNulas.SelectSingleNode("RESPUESTA/PERSONAS[@NDOC='" & sCampos(0) & "']") Is Nothing) Or (Not xResPersonas.SelectNodes("RESPUESTA/PERSONAS[@NDOC='" & sCampos(0) & "']") Is Nothing) Then
                                                sSQL = "update Personas set NOMBRES='" & sError.Replace("'", "''") & "' where NDoc ='" & sCampos(0).Replace("'", "''") & "' AND idKatios='" & gsIdKatios.Replace("'", "''") & "'"
                                                ' A failed update adds one message. An update that
                                                ' changed at least one row adds a different message
                                                ' naming the document. An update that ran but
                                                ' matched no rows adds nothing.
                                                If Not obSQL.SQL_EjecutaSentencia(sSQL, nFilasAfectadas, sRes) Then
                                                    sErrores += "No se pudo modificar la persona  " & sCampos(0) & " NOMBRE NN"
                                                ElseIf nFilasAfectadas <> 0 Then
                                                    sErrores += "No se pudo agregar la persona " & sCampos(0)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' An exception while adding falls back to the same rename update,
                                ' and the exception message is appended to the text recorded for
                                ' that document.
                                sError = limpiarCadenaNombreFichero(sCampos(1).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(2).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(3).ToUpper(), "").Trim + " " + limpiarCadenaNombreFichero(sCampos(4).ToUpper(), "").Trim
                                If (Not xResPersonasNulas Is Nothing) AndAlso (Not xResPersonas Is Nothing) Then
                                    If Not (xResPersonasNulas.SelectSingleNode("RESPUESTA/PERSONAS[@NDOC='" & sCampos(0) & "']") Is Nothing) Or (Not xResPersonas.SelectNodes("RESPUESTA/PERSONAS[@NDOC='" & sCampos(0) & "']") Is Nothing) Then
                                        sSQL = "update Personas set NOMBRES='" & sError.Replace("'", "''") & "' where NDoc ='" & sCampos(0).Replace("'", "''") & "' AND idKatios='" & gsIdKatios.Replace("'", "''") & "'"
                                        If Not obSQL.SQL_EjecutaSentencia(sSQL, nFilasAfectadas, sRes) Then
                                            sErrores += "No se pudo modificar la persona  " & sCampos(0) & " NOMBRE NN"
                                        ElseIf nFilasAfectadas <> 0 Then
                                            sErrores += "No se pudo agregar la persona " & sCampos(0) & ": " & ex.Message
                                        End If
                                    End If
                                End If
                            End Try
                        Else
                            sErrores += "El número de cedula " & sCampos(0) & " no es numérico"
                        End If
                        ' Progress counts each line with at least five fields, including
                        ' non-numeric ones. It is written only when it grows. For example, 50 such
                        ' lines out of 200 counted gives 25, and updateProceso runs only if the
                        ' stored Avance was below 25.
                        If Not oProceso Is Nothing Then
                            AVanceDecimal = AVanceDecimal + 1
                            Dim avance As Decimal = (AVanceDecimal * 100) / limiteLineas
                            If avance > oProceso.Avance Then
                                oProceso.Avance = avance

                                updateProceso(oProceso)
                            End If

                        End If


                    Else
                        ' Lines with fewer than five fields do not advance progress and are
                        ' reported by their first field only.
                        sErrores += "la cédula " & sCampos(0) & " no contiene el número de datos suficientes"

                    End If

                End While
                objArchivoRead.Close()
                objArchivoRead = Nothing
            Catch ex As Exception
                ' Any error reading the file lands here, including one from updateProceso. It
                ' stops the remaining lines, and the errors gathered so far are kept.
                sErrores += "Error " & ex.Message
            End Try
        Else
            sErrores += "El archivo " & sPath & " no existe"
        End If
        If sErrores = "" Then
            xResResponse.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            we7Trace.GetInstance.escribir(1, "Migracion Personas Realizada correctamente", "Migracion Personas")
        Else
            we7Trace.GetInstance.escribir(1, "Migracion Personas generada con errores : " & sErrores, "Migracion Personas")

            ' The collected text is escaped before it is placed inside ERROR, so characters such
            ' as < or & in names or exception messages cannot break the returned XML.
            xResResponse.LoadXml("<RESPUESTA><ERROR>" & System.Security.SecurityElement.Escape(sErrores) & "</ERROR></RESPUESTA>")
        End If
        we7Trace.GetInstance.escribir(1, "Migracion Personas", "")
        Return xResResponse
    End Function





#End Region

#Region "Retoma de suspensos"


#End Region

#Region " Bizagi "

#End Region

    ''' <summary>
    ''' Returns True as soon as one date in the list is later than dComparacion. Returns False for
    ''' an empty list.
    ''' </summary>
    Private Function fechaMayor(ByVal lFechas As List(Of Date), ByVal dComparacion As Date) As Boolean

        For Each dFecha As Date In lFechas
            If dComparacion < dFecha Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Uses exact Date equality, so the time part must match too. An empty list returns False.
    ''' </summary>
    Private Function fechaIgual(ByVal lFechas As List(Of Date), ByVal dComparacion As Date) As Boolean

        For Each dFecha As Date In lFechas
            If dComparacion = dFecha Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Dumps every row of the named table as typed XML. A closing bracket in the name is doubled so
    ''' the name stays inside the bracket-quoted identifier.
    ''' </summary>
    Private Function traerDatosTabla(ByVal sTable As String) As System.Xml.XmlDocument
        Dim xResXMl As New XmlDocument
        Dim obSQL As New GSQL(Me.gsConexion)
        Dim sSQL As String
        sSQL = "SELECT * FROM [" & sTable.Trim.Replace("]", "]]") + "] for xml auto,type "
        Dim nFilasAfectadas As Long
        Dim sRes As String
        Dim xResTablas As XmlDocument
        Dim xResData As XmlDocument
        xResTablas = obSQL.sql_SeleccionRegistrosXML(sSQL, nFilasAfectadas, sRes)

        ' The query result is returned only when nFilasAfectadas is 0. Any other count replaces
        ' the document with error 10003, whose description is the count followed by sRes.
        If nFilasAfectadas = 0 Then
            Return xResTablas
        Else
            xResTablas.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & nFilasAfectadas & sRes & "</DESCRIPCION></RESPUESTA>")
            Return xResTablas
        End If
    End Function

    ''' <summary>
    ''' Lists the column names of the table in the dbo schema. Quotes are doubled because the name
    ''' sits inside a string literal passed to OBJECT_ID. An unknown table gives a NULL object id
    ''' and so no rows.
    ''' </summary>
    Private Function traerColumnasPorTabla(ByVal sTable As String) As System.Xml.XmlDocument
        Dim xResXMl As New XmlDocument
        Dim obSQL As New GSQL(Me.gsConexion)
        Dim sSQL As String
        sSQL = "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('dbo." + sTable.Trim.Replace("'", "''") + "') for xml auto,type "
        Dim nFilasAfectadas As Long
        Dim sRes As String
        Dim xResColumnas As XmlDocument
        Dim xResData As XmlDocument
        xResColumnas = obSQL.sql_SeleccionRegistrosXML(sSQL, nFilasAfectadas, sRes)

        If nFilasAfectadas = 0 Then
            Return xResColumnas
        Else
            xResColumnas.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & nFilasAfectadas & sRes & "</DESCRIPCION></RESPUESTA>")
            Return xResColumnas
        End If
    End Function

    ''' <summary>
    ''' Builds a text fragment, not a full document: ATRIBUTO entries followed by a single Cuota
    ''' numbered 0 with MGR='1'. For example, VALORMORA='500' with no other attributes gives
    ''' APLContabilidad 0, then a Cuota with ValorMoraC='500' ValorMoraI='0'.
    ''' </summary>
    Private Function getCuotaConceptos(ByVal xNodeTrx As XmlNode) As String
        Try
            Dim sconceptosTRX As String = ""

            ' APLContabilidad always appears in the fragment and defaults to 0 when the
            ' transaction node lacks it.
            If Not xNodeTrx.Attributes("APLContabilidad") Is Nothing Then
                sconceptosTRX = sconceptosTRX & "<ATRIBUTO ID='APLContabilidad'>" & xNodeTrx.Attributes("APLContabilidad").Value & "</ATRIBUTO>"
            Else
                sconceptosTRX += "<ATRIBUTO ID='APLContabilidad'>0</ATRIBUTO>"
            End If
            ' The presence of GAC adds a Gac flag of 1 here. Its actual value is copied onto the
            ' Cuota further down.
            If Not xNodeTrx.Attributes("GAC") Is Nothing Then
                sconceptosTRX += "<ATRIBUTO ID='Gac'>1</ATRIBUTO>"
            End If

            sconceptosTRX += "<Cuotas>"
            sconceptosTRX = sconceptosTRX & "<Cuota No='" & 0 & "' MGR='1'  "


            ' A VALORMORA of -1 is treated as absent, so no mora attributes are written.
            If Not xNodeTrx.Attributes("VALORMORA") Is Nothing AndAlso Not xNodeTrx.Attributes("VALORMORA").Value = "-1" Then
                sconceptosTRX = sconceptosTRX & " ValorMoraC='" & xNodeTrx.Attributes("VALORMORA").Value & "' ValorMoraI='0' "

            End If

            If Not xNodeTrx.Attributes("Sanciones") Is Nothing Then
                sconceptosTRX = sconceptosTRX & " Sanciones= '" & xNodeTrx.Attributes("Sanciones").Value & "' "
            End If

            If Not xNodeTrx.Attributes("GAC") Is Nothing Then
                sconceptosTRX = sconceptosTRX & " Gac= '" & xNodeTrx.Attributes("GAC").Value & "' "
            End If
            sconceptosTRX += " /> "

            sconceptosTRX += "</Cuotas>"
            Return sconceptosTRX

        Catch ex As Exception
            ' Any exception, such as xNodeTrx being Nothing, yields an empty string rather than a
            ' partial fragment.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Loads the journal entry through diario_Detalle. It then turns each detail line into TRX
    ''' elements under a TRXS root carrying dValor, and runs procesarAjusteCreditoTRX on the result
    ''' with the label "Simulacion " and the loan plan from OCPrestamo.
    ''' </summary>
    Public Function retomarAjuste(ByVal sIDDiario As String, ByVal sIDPrestamo As String, ByVal dFecha As Date, ByVal dValor As Double) As System.Xml.XmlDocument
        Dim xResXMl As New XmlDocument
        Dim xResRetomarTRX As System.Xml.XmlDocument
        Try
            we7Trace.GetInstance.escribir(1, "retomarAjuste", "Entro")
            Dim xDocTransacciones As New System.Xml.XmlDocument
            Dim xResDiario As System.Xml.XmlDocument
            Dim nodeTrx As System.Xml.XmlNode
            Dim xResInsertPrstmsDetalle As New System.Xml.XmlDocument
            Dim xaAddAtribute As System.Xml.XmlAttribute
            Dim xnPRSTMSDetalle As System.Xml.XmlNode
            Dim xeNodePrestamoDetalle As System.Xml.XmlElement
            Dim nFilasAfectadas As Long
            Dim sRes As String
            Dim bTRX As Boolean = False
            xResDiario = diario_Detalle(sIDDiario)
            ' An ERROR node in the journal detail blanks the id. That way a failed lookup and a
            ' non-numeric id both end in the same 999 response.
            If Not xResDiario.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                sIDDiario = ""
            End If

            If sIDDiario = "" OrElse Not IsNumeric(sIDDiario) Then
                we7Trace.GetInstance.escribir(1, "retomarAjuste", "El Iddiario no se encuentran en las TRX")
                xResXMl = New XmlDocument
                xResXMl.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>El Iddiario no se encuentran en las TRX</DESCRIPCION></RESPUESTA>")
                Return xResXMl
            Else
                xDocTransacciones.LoadXml("<RESPUESTA/>")
                xeNodePrestamoDetalle = xDocTransacciones.CreateElement("TRXS")
                xaAddAtribute = xDocTransacciones.CreateAttribute("VALORTRX")
                ' dValor is turned into text by VB implicit conversion under the current culture.
                xaAddAtribute.Value = dValor
                xeNodePrestamoDetalle.Attributes.Append(xaAddAtribute)
                xDocTransacciones.DocumentElement.AppendChild(xDocTransacciones.ImportNode(xeNodePrestamoDetalle, True))
                For Each xRestmsDT As XmlNode In xResDiario.SelectNodes("/RESPUESTA/PRSTMSDETALLE ")
                    bTRX = False
                    'seteando información de la TRX
                    If Not xRestmsDT.Attributes("NombreCuenta") Is Nothing Then
                        xeNodePrestamoDetalle = xDocTransacciones.CreateElement("TRX")
                        xaAddAtribute = xDocTransacciones.CreateAttribute("NombreCuenta")
                        xaAddAtribute.Value = xRestmsDT.Attributes("NombreCuenta").Value
                        xeNodePrestamoDetalle.Attributes.Append(xaAddAtribute)
                        ' Debits and credits are stored as absolute values, so -150 becomes
                        ' DB='150' with CR='0'. Zero or non-numeric amounts are skipped.
                        If Not xRestmsDT.Attributes("Debito") Is Nothing AndAlso IsNumeric(xRestmsDT.Attributes("Debito").Value) AndAlso xRestmsDT.Attributes("Debito").Value <> 0 Then
                            xaAddAtribute = xDocTransacciones.CreateAttribute("DB")
                            If xRestmsDT.Attributes("Debito").Value < 0 Then
                                xaAddAtribute.Value = xRestmsDT.Attributes("Debito").Value * -1
                            Else
                                xaAddAtribute.Value = xRestmsDT.Attributes("Debito").Value
                            End If

                            xeNodePrestamoDetalle.Attributes.Append(xaAddAtribute)
                            bTRX = True
                            xaAddAtribute = xDocTransacciones.CreateAttribute("CR")
                            xaAddAtribute.Value = 0
                            xeNodePrestamoDetalle.Attributes.Append(xaAddAtribute)
                            ' ImportNode appends a copy, so the same element is reused afterwards.
                            ' If a line has both a debit and a credit, a second TRX is added.
                            ' Because Append replaces same-named attributes, that second TRX
                            ' carries the credit with DB='0'.
                            xDocTransacciones.DocumentElement.SelectSingleNode("TRXS").AppendChild(xDocTransacciones.ImportNode(xeNodePrestamoDetalle, True))
                        End If


                        If Not xRestmsDT.Attributes("Credito") Is Nothing AndAlso IsNumeric(xRestmsDT.Attributes("Credito").Value) AndAlso xRestmsDT.Attributes("Credito").Value <> 0 Then
                            xaAddAtribute = xDocTransacciones.CreateAttribute("CR")
                            If xRestmsDT.Attributes("Credito").Value < 0 Then
                                xaAddAtribute.Value = xRestmsDT.Attributes("Credito").Value * -1
                            Else
                                xaAddAtribute.Value = xRestmsDT.Attributes("Credito").Value

                            End If

                            xeNodePrestamoDetalle.Attributes.Append(xaAddAtribute)
                            bTRX = True
                            xaAddAtribute = xDocTransacciones.CreateAttribute("DB")
                            xaAddAtribute.Value = 0
                            xeNodePrestamoDetalle.Attributes.Append(xaAddAtribute)
                            xDocTransacciones.DocumentElement.SelectSingleNode("TRXS").AppendChild(xDocTransacciones.ImportNode(xeNodePrestamoDetalle, True))
                        End If
                    End If
                Next
                ' Reloads the document from the inner XML of RESPUESTA, so TRXS becomes the root
                ' that procesarAjusteCreditoTRX receives.
                xDocTransacciones.LoadXml(xDocTransacciones.DocumentElement.InnerXml)

                xResXMl = procesarAjusteCreditoTRX(dFecha, "Simulacion ", "", xDocTransacciones, Me.OCPrestamo.TraerPlanXML(False))
                Return xResXMl
            End If
        Catch ex As Exception
            we7Trace.GetInstance.escribir(1, "retomarAjuste", "Salio con error: " & ex.Message)
            xResXMl = New XmlDocument
            xResXMl.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado</DESCRIPCION></RESPUESTA>")
            Return xResXMl
        End Try
    End Function

    ''' <summary>
    ''' Sends a transaction to a re-take routine based on its TIPO attribute. The caller's
    ''' dictionary records journal ids already handled, so each DIARIO is retaken at most once
    ''' across calls that share it.
    ''' </summary>
    Public Function retomarOtrasTRX(ByVal xNodeTrx As XmlDocument, ByRef dDictionaryTRX As Dictionary(Of String, Boolean)) As XmlDocument
        Try
            Dim xResXMl As New XmlDocument

            we7Trace.GetInstance.escribir(1, "retomarOtrasTRX", "Entro")
            Dim sTipo As String = xNodeTrx.DocumentElement.Attributes("TIPO").Value.Trim
            Select Case sTipo
                Case "AJUSTE"
                    ' Only AJUSTE entries that have DIARIO and FECHA and are not yet in the
                    ' dictionary are retaken.
                    If Not xNodeTrx.DocumentElement.Attributes("DIARIO") Is Nothing AndAlso Not xNodeTrx.DocumentElement.Attributes("FECHA") Is Nothing AndAlso Not dDictionaryTRX.ContainsKey(xNodeTrx.DocumentElement.Attributes("DIARIO").Value.Trim) Then
                        Dim xResRetomarTRX As XmlDocument
                        ' The id is added before retomarAjuste runs, so it stays marked even if
                        ' the retake returns an error.
                        dDictionaryTRX.Add(xNodeTrx.DocumentElement.Attributes("DIARIO").Value.Trim, True)
                        ' FECHA goes through CDate under the current culture. A missing Valor
                        ' attribute raises an exception, which ends in the 999 response below.
                        xResRetomarTRX = retomarAjuste(xNodeTrx.DocumentElement.Attributes("DIARIO").Value.Trim, "-999", CDate(xNodeTrx.DocumentElement.Attributes("FECHA").Value), xNodeTrx.DocumentElement.Attributes("Valor").Value)
                        Return xResRetomarTRX
                    End If
                ' Unknown types fall through to the OK trace. AJUSTE entries that are skipped do
                ' the same. Neither path reaches a Return, so the caller receives Nothing.
                Case Else
                    we7Trace.GetInstance.escribir(1, "retomarOtrasTRX", "No encontró Tipo: " & xNodeTrx.DocumentElement.Attributes("TIPO").Value.Trim)
            End Select
            we7Trace.GetInstance.escribir(1, "retomarOtrasTRX", "Salio OK")

        Catch ex As Exception
            ' A missing TIPO attribute or any other exception is reported as error 999 with a
            ' generic description.
            we7Trace.GetInstance.escribir(1, "retomarOtrasTRX", "Salio con error: " & ex.Message)
            Dim xResXMl As New XmlDocument
            xResXMl.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado</DESCRIPCION></RESPUESTA>")
            Return xResXMl
        End Try
    End Function



End Class
