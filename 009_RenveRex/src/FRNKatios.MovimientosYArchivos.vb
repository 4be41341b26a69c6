' Reverses and updates journal movements, lists stored files per user, queries files for
' synchronisation, reads and stores balance certificates, and builds sequential file names for
' uploaded images. A reversal runs inside one SQL transaction taken from GSQL.crearTransaccion;
' for loan-related transaction codes the loan payment or disbursement is undone first on that same
' command, then Movimiento.Reversar runs, and the whole unit commits only if the movement reports
' "00000". Most other methods build a SQL string with single quotes doubled, run it on a new GSQL
' instance and return the XML or scalar it yields. The methods share only the class fields
' gsConexion, gsIdKatios and gsIPOrigen. Results go back as XmlDocument with a RESPUESTA/ERROR
' shape, and Globales.ArmarRtaError builds the error responses.
Imports PrisaDex

Imports System.Data.SqlClient
Imports System.Management
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography
Imports ElraZo

Partial Public Class FRNKatios

#Region "VARIABLES"

#End Region

#Region "M-Movimiento"
#Region "Reversar Movimiento"
    ''' <summary>
    ''' Loads the movement for the journal id, opens a transaction, then picks a path by IdTrx.
    ''' Codes 0009, 0010 and 0029 first reverse a loan payment. Codes 0002 and 0008 first reverse a
    ''' loan disbursement. Any other code reverses only the movement. Every path either commits and
    ''' returns the movement's detail XML, or rolls back and returns an error document. Nothing
    ''' stays half applied, because the loan step and the movement step share lrCmd and its
    ''' transaction.
    ''' </summary>
    Public Function Movimiento_Reversar(ByVal ilIdDiario As Long) As XmlDocument
        Dim lrXML As New XmlDocument
        Dim lrCmd As SqlCommand
        Dim lrGSQL As New GSQL(Me.gsConexion)
        Dim lrGlobales As Globales = Globales.GetInstance

        Dim lrMovimiento As Movimiento
        Dim lrListaCuentas As ListaCuentas
        Dim liRet As Long
        Dim lsRet As String

        ' Movimiento takes the account list in its constructor, so the list is built first. The
        ' movement inherits the caller's origin IP before any write.
        lrListaCuentas = New ListaCuentas(Me.gsConexion, Me.gsIdKatios)
        lrMovimiento = New Movimiento(Me.gsConexion, lrListaCuentas, Me.gsIdKatios, ilIdDiario)
        lrMovimiento.IPOrigen = Me.gsIPOrigen
        ' On failure crearTransaccion returns Nothing and fills liRet and lsRet. The error text
        ' joins them with no separator, so code 5 and message "x" give "5x".
        lrCmd = lrGSQL.crearTransaccion(liRet, lsRet)
        If lrCmd Is Nothing Then
            lrGSQL.closeConnection()
            Return lrGlobales.ArmarRtaError("10002", CStr(liRet) & lsRet)
        End If

        Try
            Select Case lrMovimiento.IdTrx
                Case "0009", "0010", "0029"
                    Dim lrPrestamo As Prestamo
                    Dim liError As Long = 0
                    ' The payment branch builds its loan from lrMovimiento(0), whereas the
                    ' disbursement branch below uses lrMovimiento(1).
                    lrPrestamo = New Prestamo(Me.gsConexion, Me.gsIdKatios, lrMovimiento(0))
                    ' The movement's first accounting value is negated and added to the loan
                    ' balance. With a balance of 1000 and a value of 200 the balance becomes 800;
                    ' with a value of -200 it becomes 1200. This assignment happens before the
                    ' IdPrestamo check.
                    lrPrestamo.ValorSaldoPrestamo = lrPrestamo.ValorSaldoPrestamo + (lrMovimiento.ContabilidadValor(0) * -1)
                    ' When the loan id is 0 no payment reversal runs. liError stays 0, so the
                    ' movement alone is still reversed.
                    If lrPrestamo.IdPrestamo <> 0 Then
                        ' Ref2 goes through CInt, so a non-numeric Ref2 throws and the Catch rolls
                        ' back. Passing lrCmd keeps the loan changes inside the same transaction
                        ' as the movement reversal.
                        Dim off_lrTraer_PagosCuota As XmlDocument = lrPrestamo.ReversarPago((CInt(lrMovimiento.Ref2)), lrCmd)
                        Dim ixml As New AdminXml(off_lrTraer_PagosCuota)
                        ' The ERROR text is converted implicitly to Long, so "00000" counts as 0.
                        ' A non-numeric value throws into the Catch.
                        liError = ixml.XmlTraerValor("/RESPUESTA/ERROR")
                    End If

                    If liError = 0 Then
                        Dim lrXMLDetalle As New XmlDocument
                        lrXMLDetalle = lrMovimiento.Reversar(lrCmd)

                        ' Success here is an exact string match on "00000", unlike the numeric
                        ' check on the loan response. If the ERROR node is missing,
                        ' SelectSingleNode yields Nothing and the resulting exception also rolls
                        ' back through the Catch.
                        If lrXMLDetalle.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                            lrCmd.Transaction.Commit()
                            lrGSQL.closeConnection()
                        Else
                            ' Throwing here sends control to the Catch, which rolls back and
                            ' returns error 10002. That error carries the exception message,
                            ' so the detail in lrXMLDetalle is not passed on.
                            Throw New Exception("Error Registrando Déditos")
                        End If

                        Return lrXMLDetalle
                    Else
                        ' Rolling back also discards any loan balance changes written through
                        ' lrCmd. The caller gets a fixed message instead of the loan's own error
                        ' detail.
                        lrCmd.Transaction.Rollback()
                        lrGSQL.closeConnection()
                        Return lrGlobales.ArmarRtaError("10002", "Error al reversar pago")
                    End If
                Case "0002", "0008"
                    Dim lrPrestamo As Prestamo
                    lrPrestamo = New Prestamo(Me.gsConexion, Me.gsIdKatios, lrMovimiento(1))
                    Dim og_ReversarDesembolso As XmlDocument = lrPrestamo.ReversarDesembolso(lrCmd)
                    Dim ixml As New AdminXml(og_ReversarDesembolso)
                    ' CLng makes "0" and "00000" both count as success. Any other number skips the
                    ' movement reversal.
                    If CLng(ixml.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                        Dim lrXMLDetalle As New XmlDocument
                        lrXMLDetalle = lrMovimiento.Reversar(lrCmd)

                        If lrXMLDetalle.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                            lrCmd.Transaction.Commit()
                            lrGSQL.closeConnection()
                        Else
                            Throw New Exception("Error Registrando Déditos")
                        End If

                        Return lrXMLDetalle
                    Else
                        lrCmd.Transaction.Rollback()
                        lrGSQL.closeConnection()
                        ' Unlike the payment branch, the loan's own response document goes back
                        ' unchanged, so the caller sees its error code and text.
                        Return ixml.xGetDocuemt
                    End If

                ' Transaction codes with no loan side effect only reverse the movement itself,
                ' still under the same commit rule.
                Case Else

                    Dim lrXMLDetalle As New XmlDocument
                    lrXMLDetalle = lrMovimiento.Reversar(lrCmd)

                    If lrXMLDetalle.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                        lrCmd.Transaction.Commit()
                        lrGSQL.closeConnection()
                    Else
                        Throw New Exception("Error Registrando Déditos")
                    End If

                    Return lrXMLDetalle
            End Select
        Catch ex As Exception
            ' Every exception raised after the transaction opens lands here, including the ones
            ' thrown deliberately above. It rolls back and reports error 10002 with the exception
            ' message.
            lrCmd.Transaction.Rollback()
            lrGSQL.closeConnection()
            Return lrGlobales.ArmarRtaError("10002", ex.Message)
        End Try
    End Function
#End Region

#Region "Actualizar Movimiento"
    ''' <summary>
    ''' Updates a movement's date, memo, name and two extra data fields. Unlike the reversal, this
    ''' method opens no transaction of its own and returns whatever Movimiento.Actualizar produces.
    ''' </summary>
    Public Function Movimiento_Actualizar(ByVal ilIdDiario As Long, ByVal Fecha As Date, ByVal Memo As String, ByVal Nombre As String, ByVal Dato1 As String, ByVal Dato2 As String) As XmlDocument
        Dim lrXML As New XmlDocument
        Dim lrGSQL As New GSQL(Me.gsConexion)
        Dim lrGlobales As Globales

        Dim lrMovimiento As Movimiento
        Dim lrListaCuentas As New ListaCuentas(Me.gsConexion, Me.gsIdKatios)

        lrGlobales = Globales.GetInstance

        lrMovimiento = New Movimiento(Me.gsConexion, lrListaCuentas, Me.gsIdKatios, ilIdDiario)
        lrMovimiento.IPOrigen = Me.gsIPOrigen

        ' The literal "Seleccione" in Dato1 is treated as no value and is stored as an empty
        ' string.
        If Dato1 = "Seleccione" Then
            Dato1 = ""
        End If

        Return lrMovimiento.Actualizar(Fecha, Memo, Nombre, Dato1, Dato2)
    End Function
#End Region
#End Region

#Region "folderWS"
    ''' <summary>
    ''' Builds &lt;Archivos&gt;&lt;Usuario idUsuario=…&gt;&lt;Archivo
    ''' …/&gt;…&lt;/Usuario&gt;&lt;/Archivos&gt; for one user. If the user is absent from USUARIOS,
    ''' the result is just an empty &lt;Archivos/&gt;, even when FileSystem has rows for that id.
    ''' </summary>
    Public Function getXMLArchivos(ByVal usuario As String) As XmlDocument
        Dim LidRta As Long
        Dim lrGSQL As New GSQL(Me.gsConexion)
        Dim lXmlRta As New XmlDocument
        Dim lXmlRespuesta As New XmlDocument
        Dim lXmlElement As XmlElement
        Dim nodes As XmlNodeList
        Dim sql As String = String.Empty
        Dim nodeDoc As New XmlDocument
        Dim LosCod As XmlElement
        Dim Consecutivo As String = ""
        Dim Existe As Boolean

        nodeDoc = New XmlDocument

        Existe = usuario_Existente(usuario)

        LosCod = lXmlRta.CreateElement("Archivos")
        If Existe = True Then

            ' The attribute is appended empty first; SetAttribute then fills in the value on that
            ' same attribute.
            Dim att As XmlAttribute = lXmlRta.CreateAttribute("idUsuario")
            Dim nodeConfig As XmlElement = lXmlRta.CreateElement("Usuario")
            nodeConfig.Attributes.Append(att)
            nodeConfig.SetAttribute("idUsuario", usuario)

            ' Nombre is Tipo and Memo joined by a hyphen, so Tipo "CC" and Memo "Contrato" give
            ' "CC-Contrato". If either column is NULL, SQL Server's default concatenation yields
            ' NULL, and FOR XML AUTO then omits the Nombre attribute.
            sql = "SELECT Tipo+'-'+Memo as Nombre,Extension,FechaMod,NInterno FROM FileSystem WHERE IDUSUARIO='" & Replace(usuario, "'", "''") & "' FOR xml auto, type"
            lXmlRespuesta = lrGSQL.sql_SeleccionRegistrosXML(sql, LidRta, Consecutivo)

            nodes = lXmlRespuesta.SelectNodes("RESPUESTA/FileSystem")
            ' Each result row belongs to another XmlDocument, and XmlDocument refuses nodes owned
            ' by a different document. Each column attribute is therefore recreated in lXmlRta
            ' instead of appending the row node itself.
            For Each rp As XmlNode In nodes
                lXmlElement = lXmlRta.CreateElement("Archivo")
                For Each col As XmlAttribute In rp.Attributes
                    Dim att2 As XmlAttribute = lXmlRta.CreateAttribute(col.Name)
                    lXmlElement.Attributes.Append(att2)
                    lXmlElement.SetAttribute(col.Name, col.InnerText)
                Next
                nodeConfig.AppendChild(lXmlElement)
            Next

            LosCod.AppendChild(nodeConfig)

        End If

        lXmlRta.AppendChild(LosCod)
        Return lXmlRta
    End Function

    ''' <summary>
    ''' Returns one Folder element per distinct IDUSUARIO in FileSystem, with that user's files
    ''' inside. It runs one extra query per user, and users are not checked against USUARIOS as the
    ''' single-user overload does.
    ''' </summary>
    Public Function getXMLArchivos() As XmlDocument
        Dim LidRta As Long
        Dim lrGSQL As New GSQL(Me.gsConexion)
        Dim lXmlRta As New XmlDocument
        Dim lXmlRespuesta As New XmlDocument
        Dim lXmlElement As XmlElement
        Dim nodes As XmlNodeList
        Dim sql As String = String.Empty
        Dim nodeDoc As New XmlDocument
        Dim My_sql As String
        Dim LosCod As XmlElement
        Dim Consecutivo As String = ""
        Dim My_nodes As XmlNodeList

        nodeDoc = New XmlDocument

        My_sql = "SELECT DISTINCT(IDUSUARIO) FROM FileSystem FOR xml auto, type"
        LosCod = lXmlRta.CreateElement("Archivos")
        nodeDoc = lrGSQL.sql_SeleccionRegistrosXML(My_sql, LidRta, Consecutivo)
        ' The XPath selects the attribute nodes themselves, so InnerText on each is the user id
        ' value.
        My_nodes = nodeDoc.SelectNodes("RESPUESTA/FileSystem/@IDUSUARIO")
        For Each ro As XmlNode In My_nodes
            Dim att As XmlAttribute = lXmlRta.CreateAttribute("idUsuario")
            Dim nodeConfig As XmlElement = lXmlRta.CreateElement("Folder")
            nodeConfig.Attributes.Append(att)
            nodeConfig.SetAttribute("idUsuario", ro.InnerText)

            sql = "SELECT Tipo+'-'+Memo as Nombre,Extension,FechaMod,NInterno FROM FileSystem WHERE IDUSUARIO='" & Replace(ro.InnerText, "'", "''") & "' FOR xml auto, type"
            lXmlRespuesta = lrGSQL.sql_SeleccionRegistrosXML(sql, LidRta, Consecutivo)

            nodes = lXmlRespuesta.SelectNodes("RESPUESTA/FileSystem")
            For Each rp As XmlNode In nodes
                lXmlElement = lXmlRta.CreateElement("Archivo")
                For Each col As XmlAttribute In rp.Attributes
                    Dim att2 As XmlAttribute = lXmlRta.CreateAttribute(col.Name)
                    lXmlElement.Attributes.Append(att2)
                    lXmlElement.SetAttribute(col.Name, col.InnerText)
                Next
                nodeConfig.AppendChild(lXmlElement)
            Next
            LosCod.AppendChild(nodeConfig)

        Next
        lXmlRta.AppendChild(LosCod)
        Return lXmlRta
    End Function

    ''' <summary>
    ''' Returns True when at least one USUARIOS row has this id. Integer.Parse throws on any
    ''' non-integer string from sql_SeleccionValor, and this method does not catch it.
    ''' </summary>
    Public Function usuario_Existente(ByVal isIdUsuario As String) As Boolean
        Dim li As Long
        Dim loGSQL As New GSQL(Me.gsConexion)
        Dim lsSql As String
        Dim Consecutivo As String = ""

        lsSql = "SELECT COUNT(*) FROM USUARIOS WHERE IDUSUARIO='" & Replace(isIdUsuario, "'", "''") & "'"
        Return (Integer.Parse(loGSQL.sql_SeleccionValor(lsSql, li, Consecutivo))) > 0


    End Function
    ''' <summary>
    ''' Returns the row count of CARGUEARCHIVOS plus one: 41 rows give 42, and an empty table gives
    ''' 1. It is based on the count, not on any existing id value.
    ''' </summary>
    Public Function usuario_IDArchivo() As Integer
        Dim li As Long
        Dim loGSQL As New GSQL(Me.gsConexion)
        Dim lsSql As String
        Dim Consecutivo As String = ""

        lsSql = "SELECT COUNT(*)+1 FROM CARGUEARCHIVOS"
        Return (Integer.Parse(loGSQL.sql_SeleccionValor(lsSql, li, Consecutivo)))


    End Function
    ''' <summary>
    ''' Returns the next NUMERO for a user: the current maximum plus one, or 1 when the user has no
    ''' rows because ISNULL turns the empty MAX into 0. NOLOCK lets uncommitted rows count toward
    ''' the maximum.
    ''' </summary>
    Public Function usuario_ConsecutivoArchivo(ByVal isIdUsuario As String) As Integer
        Dim li As Long
        Dim loGSQL As New GSQL(Me.gsConexion)
        Dim lsSql As String
        Dim Consecutivo As String = ""

        lsSql = "SELECT ISNULL(MAX(NUMERO),0)+1 FROM FILESYSTEM WITH(NOLOCK) WHERE IDUSUARIO='" & Replace(isIdUsuario, "'", "''") & "'"
        Return (Integer.Parse(loGSQL.sql_SeleccionValor(lsSql, li, Consecutivo)))


    End Function

#End Region

#Region "Sincronización Archivos"
    ''' <summary>
    ''' Lists this tenant's files uploaded after isFecha that came from a different origin and match
    ''' the execution type, oldest first. FOR XML RAW returns them as generic row elements.
    ''' </summary>
    Public Function getFilesSync(ByVal isFecha As String, ByVal isOrigen As String, ByVal isTipoEjecucion As String) As XmlDocument
        Dim lXmlRta As New System.Xml.XmlDocument
        Dim loGSQL As GSQL
        Dim lsSql As String
        Dim li As Long
        Dim lsRet As String
        Dim Consecutivo As String = ""

        loGSQL = New GSQL(Me.gsConexion)
        ' The date test is strictly greater than, so a file whose FECHASUBIDA equals isFecha is
        ' not returned. isFecha is passed as text, and SQL Server converts it for the comparison.
        lsSql = "SELECT * FROM FILESYSTEM WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND FECHASUBIDA >'" & Replace(isFecha, "'", "''") & "' AND ORIGEN <> '" & Replace(isOrigen, "'", "''") & "' AND TipoEjecucion='" & Replace(isTipoEjecucion, "'", "''") & "' ORDER BY FECHASUBIDA ASC  FOR XML RAW,TYPE"

        ' The return code in li and the text in lsRet are not checked. The XML goes back as
        ' produced.
        lXmlRta = loGSQL.sql_SeleccionRegistrosXML(lsSql, li, lsRet)

        Return lXmlRta
    End Function

    ''' <summary>
    ''' Finds the FileSystem rows for one exact path and name under this tenant and execution type.
    ''' The inputs are trimmed first; SQL Server's = comparison already ignores trailing spaces on
    ''' the column side.
    ''' </summary>
    Public Function getFSEspecifico(ByVal sPath As String, ByVal sNombre As String, ByVal sTipoEjecucion As String) As XmlDocument
        Dim lXmlRta As New System.Xml.XmlDocument
        Dim loGSQL As GSQL
        Dim lsSql As String
        Dim li As Long
        Dim lsRet As String
        Dim Consecutivo As String = ""

        loGSQL = New GSQL(Me.gsConexion)
        lsSql = "SELECT * FROM FILESYSTEM WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios.Trim & "'  AND TipoEjecucion='" & Replace(sTipoEjecucion.Trim, "'", "''") & "' AND PATH='" & Replace(sPath.Trim, "'", "''") & "' AND NOMBRE='" & Replace(sNombre.Trim, "'", "''") & "' FOR XML AUTO,TYPE"

        lXmlRta = loGSQL.sql_SeleccionRegistrosXML(lsSql, li, lsRet)

        Return lXmlRta
    End Function
#End Region

#Region "Saldos Certificación"
    ''' <summary>
    ''' Gets a balance certificate for a credit on a date. It first tries the stored procedure
    ''' through getCert_FromLiq and returns that result whenever it is not Nothing. Only otherwise
    ''' does it fall back to the PRSTMSSaldosCertificacion table.
    ''' </summary>
    Public Function getSaldoCertificacion(ByVal sCredito As String, ByVal sFecha As Date) As XmlDocument
        Dim lXmlRta As New System.Xml.XmlDocument
        Dim loGSQL As GSQL
        Dim lsSql As String
        Dim li As Long
        Dim lsRet As String
        Dim Consecutivo As String = ""

        loGSQL = New GSQL(Me.gsConexion)

        ' Formatting and reparsing drops any time part, so the procedure receives midnight of the
        ' same day. The "/" in the format string is the culture's date separator, not a literal
        ' slash.
        lXmlRta = Me.getCert_FromLiq(sCredito, CDate(sFecha.ToString("yyyy/MM/dd")))

        If Not lXmlRta Is Nothing Then
            Return lXmlRta
        End If

        ' A stored row matches when it was generated on or after the requested date and liquidated
        ' on or before it.
        lsSql = "SELECT * FROM PRSTMSSaldosCertificacion WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios.Trim & "'  AND FechaGeneracion>='" & sFecha.ToString("yyyy/MM/dd") &
            "' AND FechaLiquidacion<='" & sFecha.ToString("yyyy/MM/dd") & "' AND Ctivo = '" & Replace(sCredito, "'", "''") & "' FOR XML AUTO,TYPE"

        lXmlRta = loGSQL.sql_SeleccionRegistrosXML(lsSql, li, lsRet)

        ' Failures while closing the connection are swallowed, so the query result is still
        ' returned.
        Try
            loGSQL.closeConnection()
            loGSQL = Nothing
        Catch ex As Exception

        End Try

        Return lXmlRta
    End Function

    ''' <summary>
    ''' Runs SP_GETCERT_FROM_LIQ with the credit, the tenant (read from Me.Idkatios) and the payment
    ''' date as typed parameters. It returns Nothing when the command cannot be created, when the
    ''' response root has an RTA child, or on any exception. In each of those cases
    ''' getSaldoCertificacion moves on to the table lookup.
    ''' </summary>
    Public Function getCert_FromLiq(ByVal sCtivo As String, ByVal dFechaPago As Date) As XmlDocument

        Try
            Dim loGSQL As New GSQL(Me.gsConexion)

            Dim liRet As Long
            Dim lsRet As String
            Dim lrCmd As SqlCommand
            Dim lrPrm As New SqlParameter
            lrCmd = loGSQL.crearComando(liRet, lsRet)
            If lrCmd Is Nothing Then
                loGSQL.closeConnection()
                Return Nothing
            End If

            Dim lrRta As XmlDocument

            lrCmd.CommandType = CommandType.StoredProcedure
            lrCmd.CommandText = "SP_GETCERT_FROM_LIQ"

            'PARAMETROS

            lrPrm = lrCmd.Parameters.Add("@CTIVO", SqlDbType.VarChar)
            lrPrm.Value = sCtivo

            lrPrm = lrCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            lrPrm.Value = Me.Idkatios

            ' SqlDbType.Date sends only the date part of dFechaPago to the procedure.
            lrPrm = lrCmd.Parameters.Add("@FECHAPAGO", SqlDbType.Date)
            lrPrm.Value = dFechaPago

            lrRta = New XmlDocument
            lrRta = loGSQL.sql_SeleccionRegistrosXMLExplicit(lrCmd, liRet, lsRet, False)

            ' An RTA element under the root is taken to mean no certificate came back. If
            ' DocumentElement is Nothing, the exception is caught and the method also returns
            ' Nothing.
            If Not lrRta.DocumentElement.SelectSingleNode("RTA") Is Nothing Then
                Return Nothing
            End If

            Return lrRta

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row into PRSTMSSaldosCertificacionTecFi from the first PRSTMSSaldosCertificacion
    ''' element found anywhere in the document. The tenant id comes from the class, and the other 25
    ''' columns come from the matching attributes.
    ''' </summary>
    Public Function addSaldoCertificacion(ByVal xCertificacion As XmlDocument) As XmlDocument
        Dim loGSQL As New GSQL(Me.gsConexion)
        Dim li As Long
        Dim ls As String
        Dim lXmlRta As New XmlDocument
        Dim lsSql As String

        Try

            Dim lrGlobales As Globales = Globales.GetInstance

            ' The column list and the value appends below must keep the same order. Each value is
            ' sent as a quoted string, and SQL Server converts it to the column type, so text that
            ' cannot convert makes the insert fail.
            lsSql = "Insert into PRSTMSSaldosCertificacionTecFi(IdKatios, IdPrestamo, Ctivo, FechaGeneracion, SaldoCapital, CXC, CuotaMes, SaldoMora, IntFinales, SegFinales, Aval, SComplementarios, GCobranza, SaldoFavor, OtrosDescuentos, Subtotal, SaldoCorriente, ValorTotal, ValorMoraCapital, ValorMoraIntereses, ValorMoraAval, ValorMoraSeguro, ValorMoraAporte, SaldoCapitalCuotaMes, CXCInteresesAnticipados, FechaLiquidacion) values ("
            lsSql = lsSql & "'" & gsIdKatios & "',"
            ' GetNamedItem returns Nothing for a missing attribute. Reading .Value then throws,
            ' and the Catch reports ERROR 1, so every one of the 25 attributes is required.
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("IdPrestamo").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Ctivo").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("FechaGeneracion").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCapital").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXC").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CuotaMes").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoMora").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("IntFinales").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SegFinales").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Aval").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SComplementarios").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("GCobranza").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoFavor").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("OtrosDescuentos").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCorriente").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorMoraCapital").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorMoraIntereses").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorMoraAval").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorMoraSeguro").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorMoraAporte").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCapitalCuotaMes").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXCInteresesAnticipados").Value.Trim, "'", "''") & "',"
            lsSql = lsSql & "'" & Replace(xCertificacion.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("FechaLiquidacion").Value.Trim, "'", "''") & "')"


            If loGSQL.SQL_EjecutaSentencia(lsSql, li, ls) Then
                ' Success here is reported as ERROR 0, not the "00000" that Movimiento_Reversar
                ' checks for, so callers must test this response accordingly.
                lXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return lXmlRta
            Else
                ' A failed statement gives error 10003, with the return code and message joined as
                ' in the reversal.
                Return lrGlobales.ArmarRtaError("10003", CStr(li) & ls)
            End If

        Catch ex As Exception
            ' Exceptions, such as a missing element or attribute, come back as ERROR 1 with the
            ' exception message in DESCRIPCION.
            lXmlRta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return lXmlRta
        End Try
    End Function
#End Region

#Region "Cargue de documentos Contratos"
    ''' <summary>
    ''' Returns every FileSystem row for this tenant and execution type, with no date or origin
    ''' filter.
    ''' </summary>
    Public Function getFilesSystem(ByVal isTipoEjecucion As String) As XmlDocument
        Dim lXmlRta As New System.Xml.XmlDocument
        Dim loGSQL As GSQL
        Dim lsSql As String
        Dim li As Long
        Dim lsRet As String
        Dim Consecutivo As String = ""

        loGSQL = New GSQL(Me.gsConexion)
        lsSql = "SELECT * FROM FILESYSTEM WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "'  AND TipoEjecucion='" & Replace(isTipoEjecucion, "'", "''") & "' FOR XML AUTO,TYPE"

        lXmlRta = loGSQL.sql_SeleccionRegistrosXML(lsSql, li, lsRet)

        Return lXmlRta
    End Function
#End Region

#Region "Documentos para Obligatorios del Cliente"
    ''' <summary>
    ''' Returns this tenant's folder definitions for the PERSONA entity with entity type CLIENTE, as
    ''' generic FOR XML RAW rows.
    ''' </summary>
    Public Function getDocsOBLCliente() As XmlDocument
        Dim lXmlRta As New System.Xml.XmlDocument
        Dim loGSQL As GSQL
        Dim lsSql As String
        Dim li As Long
        Dim lsRet As String
        Dim Consecutivo As String = ""

        loGSQL = New GSQL(Me.gsConexion)
        lsSql = "SELECT * FROM CarpetasXEntidad WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND Entidad='PERSONA' AND TipoEntidad='CLIENTE' FOR XML RAW,TYPE"

        lXmlRta = loGSQL.sql_SeleccionRegistrosXML(lsSql, li, lsRet)

        Return lXmlRta
    End Function
#End Region

#Region "Nombre Imagen Web"
    ''' <summary>
    ''' Builds the next file name for a person's folder as folder_document_sequence. The SQL first
    ''' turns " \" into "\" in PATH, then strips the prefix Persona\tdoc\ndoc\TipoProd\, then drops
    ''' the remaining backslashes before comparing with isCarpeta. For PATH
    ''' "Persona\CC\123\CLIENTE\Contratos\" the comparison value is "Contratos". With a maximum Cons
    ''' of 2 the result is "Contratos_123_3".
    ''' </summary>
    Public Function getNombreImagenPersona(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isTipoEjecucion As String, ByVal isCarpeta As String, ByVal isTipoEntidad As String) As String
        Dim lrDestino As String
        Dim lsRta As String = String.Empty
        Dim lrGSQL As New GSQL(Me.gsConexion)
        Dim lrXML As New System.Xml.XmlDocument
        Dim lsFile As String = ""
        Dim lsSql As String = ""
        Dim lidta As Long
        Dim lsIdKatios As String = gsIdKatios
        Dim Seq As Integer
        Dim lsNombreArchivo As String = ""
        Dim lrGlobales As Globales = Globales.GetInstance

        lsSql = "SELECT ISNULL(MAX(Cons),0) + 1 FROM FileSystem WHERE IdKatios='" & gsIdKatios & "' AND REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Persona\'+RTRIM(LTRIM(tdoc))+'\'+RTRIM(LTRIM(ndoc))+'\'+RTRIM(LTRIM(TipoProd))+'\',''),'\','')='" & Replace(isCarpeta, "'", "''") & "' AND TipoEjecucion='" & Replace(isTipoEjecucion, "'", "''") & "' AND ndoc='" & Replace(isNDoc, "'", "''") & "' AND tdoc='" & Replace(isTDoc, "'", "''") & "' AND TipoProd = '" & Replace(isTipoEntidad, "'", "''") & "' "
        ' With no matching rows ISNULL turns the maximum into 0, so the first name ends in _1.
        ' CInt throws on a non-numeric scalar.
        Seq = CInt(lrGSQL.sql_SeleccionValor(lsSql, lidta, lsRta))
        lsNombreArchivo = isCarpeta & "_" & isNDoc & "_" & CStr(Seq)
        Return lsNombreArchivo
    End Function

    ''' <summary>
    ''' Same naming rule as for persons, but the prefix stripped from PATH is
    ''' Producto\KASOCIADA\TipoProd\idProducto\, and the product number takes the place of the
    ''' document number. Product "77" in folder "Pagare" with no prior files gives "Pagare_77_1".
    ''' </summary>
    Public Function getNombreImagenProducto(ByVal isTipoProd As String, ByVal isNProd As String, ByVal isTipoEjecucion As String, ByVal isCarpeta As String, ByVal isKAsociada As String) As String
        Dim lrDestino As String
        Dim lsRta As String = String.Empty
        Dim lrGSQL As New GSQL(Me.gsConexion)
        Dim lrXML As New System.Xml.XmlDocument
        Dim lsFile As String = ""
        Dim lsSql As String = ""
        Dim lidta As Long
        Dim lsIdKatios As String = gsIdKatios
        Dim Seq As Integer
        Dim lsNombreArchivo As String = ""
        Dim lrGlobales As Globales = Globales.GetInstance

        lsSql = "SELECT ISNULL(MAX(Cons),0) + 1 FROM FileSystem WHERE IdKatios='" & gsIdKatios & "' AND REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Producto\'+RTRIM(LTRIM(KASOCIADA))+'\'+RTRIM(LTRIM(TipoProd))+'\'+RTRIM(LTRIM(idProducto))+'\',''),'\','')='" & Replace(isCarpeta, "'", "''") & "' AND TipoEjecucion='" & Replace(isTipoEjecucion, "'", "''") & "' AND TipoProd='" & Replace(isTipoProd, "'", "''") & "' AND idProducto='" & Replace(isNProd, "'", "''") & "' AND KASOCIADA= '" & Replace(isKAsociada, "'", "''") & "' "
        Seq = CInt(lrGSQL.sql_SeleccionValor(lsSql, lidta, lsRta))
        lsNombreArchivo = isCarpeta & "_" & isNProd & "_" & CStr(Seq)
        Return lsNombreArchivo
    End Function

    ''' <summary>
    ''' Runs the same query as getNombreImagenPersona. It returns the name only when the return code
    ''' lidta is 0, and the string "-1" otherwise. The sequence is held as Long and converted with
    ''' CLng.
    ''' </summary>
    Public Function getMaxDocPersonaLocal(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isTipoEjecucion As String, ByVal isCarpeta As String, ByVal isTipoEntidad As String, ByVal isNProd As String) As String
        Dim lrDestino As String
        Dim lsRta As String = String.Empty
        Dim lrGSQL As New GSQL(Me.gsConexion)
        Dim lrXML As New System.Xml.XmlDocument
        Dim lsFile As String = ""
        Dim lsSql As String = ""
        Dim lidta As Long
        Dim lsIdKatios As String = gsIdKatios
        Dim Seq As Long
        Dim lrGlobales As Globales = Globales.GetInstance

        lsSql = "SELECT ISNULL(MAX(Cons),0) + 1 FROM FileSystem WHERE IdKatios='" & gsIdKatios & "' AND REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Persona\'+RTRIM(LTRIM(tdoc))+'\'+RTRIM(LTRIM(ndoc))+'\'+RTRIM(LTRIM(TipoProd))+'\',''),'\','')='" & Replace(isCarpeta, "'", "''") & "' AND TipoEjecucion='" & Replace(isTipoEjecucion, "'", "''") & "' AND ndoc='" & Replace(isNDoc, "'", "''") & "' AND tdoc='" & Replace(isTDoc, "'", "''") & "' AND TipoProd = '" & Replace(isTipoEntidad, "'", "''") & "' "
        Seq = CLng(lrGSQL.sql_SeleccionValor(lsSql, lidta, lsRta))
        ' lidta is filled by sql_SeleccionValor, so the name is built only after the lookup
        ' reports code 0.
        If lidta = 0 Then
            Return isCarpeta & "_" & isNDoc & "_" & CStr(Seq)
        Else
            Return CStr(-1)
        End If
    End Function
#End Region

End Class
