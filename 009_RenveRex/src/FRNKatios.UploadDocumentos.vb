' Records uploaded documents with their dynamic captures in the database and reads them back as
' XML, always scoped to the current gsIdKatios. AddDetalleUploadDocumento opens one transaction
' and passes the same command through each step: the diary entry from crearTransaccionDiario, the
' captures via registrarAdicionalesUploadDocumentos, and the detail insert. It commits, and only
' after that does it try to link the document to two references. Each read method opens its own
' transaction, runs a FOR XML query, and commits or rolls back depending on the error code.
' Failures come back as a RESPUESTA document with ERROR and DESCRIPCION. The exception is a
' command that cannot be opened, where the add and read methods return Nothing.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web
Imports System.IO
Imports System.Net.Mail

Partial Public Class FRNKatios

    ''' <summary>
    ''' Saves one uploaded document as a diary entry, its dynamic captures and a detail row, all in
    ''' one transaction. It returns Nothing if no transaction opens or loDetalleUD is Nothing.
    ''' Otherwise RESPUESTA has ERROR 0 on success, 1 when the diary entry or captures fail, and the
    ''' stored procedure's own code when the insert fails. ERROR 1004 means the document was
    ''' committed but linking it to sReferencia1/sReferencia2 failed.
    ''' </summary>
    Public Function AddDetalleUploadDocumento(ByVal loDetalleUD As PrisaDex.DetalleUploadDoc, _
                                              ByVal sIdTrx As String, _
                                              ByVal sMemo As String, _
                                              ByVal xAdicionales As XmlDocument, _
                                              ByVal sTDocUsuario As String, _
                                              ByVal sNDocUsuario As String, _
                                              Optional ByVal sReferencia1 As String = "", _
                                              Optional ByVal sReferencia2 As String = "") As XmlDocument

        Dim lErr As Long
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmdEjecutar As SqlCommand
        Dim p_oParam As New SqlParameter
        Dim sError As String = ""
        Dim oXmlGeneral As New XmlDocument
        Dim xmlResDP As New XmlDocument
        Dim sDocGenerar As String = ""


        ' The returned command carries an open connection and transaction. It is passed to every
        ' later step, so a single rollback here undoes the diary entry, the captures and the
        ' detail row together.
        oCmdEjecutar = oGSQL.crearTransaccion(lErr, sError)

        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            Dim sConcepto As String = ""
            Dim lIdDiario As Integer = 0

            'Formar el concepto
            If Not loDetalleUD Is Nothing Then

                'Consultar el concepto contable
                If Not loDetalleUD.CodSecundario = String.Empty Then
                    sConcepto = loDetalleUD.CodPrincipal & "-" & loDetalleUD.CodSecundario
                Else
                    sConcepto = loDetalleUD.CodPrincipal
                End If

            Else
                ' A Nothing detail must be caught before the diary call, which reads
                ' loDetalleUD.CodPrincipal. The opened transaction is still rolled back and closed
                ' so the connection is not left pending.
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
                Return Nothing
            End If

            'Crea la trensaccion en Diraio
            xmlResDP = crearTransaccionDiario(sIdTrx, _
                                            0, _
                                            sConcepto, _
                                            sMemo, _
                                            "6901", _
                                            gsIdKatios, _
                                            String.Empty, _
                                            oCmdEjecutar, _
                                            "P", _
                                            "0", _
                                            loDetalleUD.CodPrincipal, _
                                            "", _
                                            sTDocUsuario, _
                                            sNDocUsuario, _
                                            "", _
                                            "", _
                                            "")

            ' The diary result counts as success only when RESPUESTA/ERROR exists and its value is
            ' zero or negative; a positive code falls to the Else below and is reported as ERROR
            ' 1.
            If Not xmlResDP.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
                If CType(xmlResDP.SelectSingleNode("RESPUESTA/ERROR").InnerText, Integer) <= 0 Then

                    'Se tomo el id de la transaccion creada
                    If Not xmlResDP.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        Try
                            ' The attribute text is converted to Integer on assignment. A
                            ' non-numeric value throws, and the Catch turns that into a rollback
                            ' and an ERROR 1 response rather than continuing with IdDiario 0.
                            lIdDiario = xmlResDP.SelectSingleNode("//TRANSACCION/@IdDiario").Value.Trim
                        Catch ex As Exception
                            lIdDiario = 0
                            'Error al tomar la informacion del diario
                            oCmdEjecutar.Transaction.Rollback()
                            oCmdEjecutar.Connection.Close()
                            oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & "Error al crear transaccion en el diario" & "</DESCRIPCION></RESPUESTA>")
                            Return oXmlGeneral
                        End Try

                        'Rregistra los capturads dinamicos del ud
                        Dim xmlGAdicionales As New XmlDocument
                        ' The command is passed with its open transaction, so the helper neither
                        ' commits nor closes it. Its delete and inserts stay pending until this
                        ' method commits or rolls back.
                        xmlGAdicionales = registrarAdicionalesUploadDocumentos(oCmdEjecutar, xAdicionales, lIdDiario.ToString)

                        If Not xmlGAdicionales.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
                            ' The captures helper reports failure as ERROR 10004, which is greater
                            ' than zero and lands here. Its DESCRIPCION is discarded and replaced
                            ' by a generic message.
                            If CType(xmlGAdicionales.SelectSingleNode("RESPUESTA/ERROR").InnerText, Integer) > 0 Then
                                oCmdEjecutar.Transaction.Rollback()
                                oCmdEjecutar.Connection.Close()
                                oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & "Error al adicionar las capturas dinamicas" & "</DESCRIPCION></RESPUESTA>")
                                Return oXmlGeneral
                            End If
                        End If

                        'Adicinar el detalle del ud
                        oCmdEjecutar.Parameters.Clear()
                        ' The preceding Parameters.Clear is required because the command still
                        ' holds the capture procedures' parameters; without it they would be sent
                        ' to SP_ADDDetalleUploadDoc as well.
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure
                        oCmdEjecutar.CommandText = "SP_ADDDetalleUploadDoc"

                        p_oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                        p_oParam.Value = gsIdKatios

                        p_oParam = oCmdEjecutar.Parameters.Add("@Entidad", SqlDbType.VarChar)
                        p_oParam.Value = loDetalleUD.Entidad

                        p_oParam = oCmdEjecutar.Parameters.Add("@CodPrincipal", SqlDbType.VarChar)
                        p_oParam.Value = loDetalleUD.CodPrincipal

                        p_oParam = oCmdEjecutar.Parameters.Add("@CodSecundario", SqlDbType.VarChar)
                        p_oParam.Value = loDetalleUD.CodSecundario

                        ' The diary id links this detail row to the entry created above; it is
                        ' held as Integer but sent as Float.
                        p_oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.Float)
                        p_oParam.Value = lIdDiario

                        p_oParam = oCmdEjecutar.Parameters.Add("@xPathDocumento", SqlDbType.VarChar)
                        p_oParam.Value = loDetalleUD.XPathDocumento

                        ' The upload date is the application server's clock at insert time, while
                        ' FechaDocumento comes from the caller's detail object.
                        p_oParam = oCmdEjecutar.Parameters.Add("@FechaCargue", SqlDbType.DateTime)
                        p_oParam.Value = Date.Now

                        p_oParam = oCmdEjecutar.Parameters.Add("@OficinaCargue", SqlDbType.VarChar)
                        p_oParam.Value = loDetalleUD.OficinaCargue

                        p_oParam = oCmdEjecutar.Parameters.Add("@FechaDocumento", SqlDbType.DateTime)
                        p_oParam.Value = loDetalleUD.FechaDocumento

                        oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lErr, sError)

                        ' The success response is prepared and the transaction committed before
                        ' the association step, so a later association failure cannot undo the
                        ' saved document.
                        If lErr = 0 Then
                            oXmlGeneral.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                            oCmdEjecutar.Transaction.Commit()
                            oCmdEjecutar.Connection.Close()

                            'Se asocia el documento (Referencia 1 y 2) al detalle del proyecto (Parametro Negocio)
                            Try
                                ' VB And evaluates both sides; both references must be non-empty
                                ' for the association to run. Otherwise oXmlGeneral keeps the
                                ' ERROR 0 response set above.
                                If sReferencia1 <> "" And sReferencia2 <> "" Then
                                    Dim xmlPais As XmlDocument
                                    xmlPais = UPDDetalleUploadDocumentos(loDetalleUD.Entidad, _
                                                                         loDetalleUD.CodPrincipal, _
                                                                         lIdDiario, _
                                                                         sReferencia1, _
                                                                         sReferencia2)

                                    ' The association result is read relative to its document
                                    ' element, not a fixed RESPUESTA path. A positive ERROR turns
                                    ' the overall answer into 1004, with the helper's DESCRIPCION
                                    ' appended when present.
                                    If Not xmlPais.DocumentElement.SelectSingleNode("ERROR") Is Nothing AndAlso _
                                    CType(xmlPais.DocumentElement.SelectSingleNode("ERROR").InnerText, Integer) > 0 Then
                                        If Not xmlPais.DocumentElement.SelectSingleNode("DESCRIPCION") Is Nothing Then
                                            ' SecurityElement.Escape replaces <, >, &, quotes and
                                            ' apostrophes with entities so reference text and
                                            ' messages keep the string well-formed for LoadXml.
                                            ' Example: reference "A&B" becomes "A&amp;B".
                                            oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>" & "Se agrego el documento, pero no se pudo asociar al proyecto " & System.Security.SecurityElement.Escape(sReferencia2) & ", Error: " & _
                                                                 System.Security.SecurityElement.Escape(xmlPais.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText) & "</DESCRIPCION></RESPUESTA>")
                                        Else
                                            oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>" & "Se agrego el documento, pero no se pudo asociar al proyecto " & System.Security.SecurityElement.Escape(sReferencia2) & "</DESCRIPCION></RESPUESTA>")
                                        End If
                                    Else
                                        oXmlGeneral.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                                    End If
                                End If
                            Catch ex As Exception
                                ' Any exception in the association, including a Nothing result
                                ' from UPDDetalleUploadDocumentos, becomes a 1004 response instead
                                ' of propagating, since the document is already committed.
                                oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>" & "Se agrego el documento, pero no se pudo asociar al proyecto " & System.Security.SecurityElement.Escape(sReferencia2) & ", Error: " & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
                            End Try
                        Else
                            oCmdEjecutar.Transaction.Rollback()
                            oCmdEjecutar.Connection.Close()
                            ' On insert failure the stored procedure's own error code and text are
                            ' returned instead of the generic 1.
                            oXmlGeneral.LoadXml("<RESPUESTA><ERROR>" & lErr & "</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
                        End If

                        Return oXmlGeneral
                    Else
                        'No se ha tomado el id de la transacion
                        oCmdEjecutar.Transaction.Rollback()
                        oCmdEjecutar.Connection.Close()
                        oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & "Error al crear transaccion en el diario" & "</DESCRIPCION></RESPUESTA>")
                        Return oXmlGeneral
                    End If
                Else
                    'Error al crear la trensaccion
                    oCmdEjecutar.Transaction.Rollback()
                    oCmdEjecutar.Connection.Close()
                    oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & "Error al crear transaccion en el diario" & "</DESCRIPCION></RESPUESTA>")
                    Return oXmlGeneral
                End If
            Else
                ' Reached when the diary response has no RESPUESTA/ERROR node at all, which is
                ' treated like a failed diary entry.
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
                oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & "Error al crear transaccion en el diario" & "</DESCRIPCION></RESPUESTA>")
                Return oXmlGeneral
            End If

        End If

    End Function

    ''' <summary>
    ''' Lists the UploadDocumentos rows of the current gsIdKatios as &lt;UPLOAD&gt; holding one
    ''' &lt;UPLOAD_DOC&gt; element per row, optionally filtered by a substring. Example:
    ''' sParamBusqueda "fac" matches any row whose IdDocumentoCargue, NombreDocumento or Entidad
    ''' contains "fac" anywhere. It returns Nothing if no transaction opens and an ERROR 1 response
    ''' if the query fails.
    ''' </summary>
    Public Function GetInfoUploadDocumentos(Optional ByVal sParamBusqueda As String = "") As XmlDocument

        Dim oXmlGeneral As New XmlDocument
        Dim lErr As Long

        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmdEjecutar As SqlCommand
        Dim p_oParam As New SqlParameter

        Dim sError As String
        oCmdEjecutar = oGSQL.crearTransaccion(lErr, sError)

        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.Text

            If sParamBusqueda <> "" Then
                ' WITH(NOLOCK) reads without taking shared locks, so rows written by other
                ' sessions' uncommitted transactions may appear.
                oCmdEjecutar.CommandText &= "SELECT * FROM UploadDocumentos UD WITH(NOLOCK) "
                ' The search text is bound as a parameter and joined to the wildcards inside SQL,
                ' so it is matched as data, not run as SQL. Any % or _ it contains still acts as a
                ' LIKE wildcard.
                oCmdEjecutar.CommandText &= "WHERE UD.IdKatios = @IdKatios AND (UD.IdDocumentoCargue LIKE '%' + @ParamBusqueda + '%' OR UD.NombreDocumento LIKE '%' + @ParamBusqueda + '%' OR UD.Entidad LIKE '%' + @ParamBusqueda + '%') "
                oCmdEjecutar.CommandText &= "FOR XML RAW ('UPLOAD_DOC'), ROOT('UPLOAD')"
            Else
                oCmdEjecutar.CommandText &= "SELECT * FROM UploadDocumentos UD WITH(NOLOCK) "
                oCmdEjecutar.CommandText &= "WHERE UD.IdKatios = @IdKatios "
                oCmdEjecutar.CommandText &= "FOR XML RAW ('UPLOAD_DOC'), ROOT('UPLOAD')"
            End If

            p_oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            p_oParam.Value = If(gsIdKatios, "")

            ' @ParamBusqueda is bound even for the unfiltered query, which never references it and
            ' so ignores it. If(x, "") turns Nothing into an empty string so neither parameter is
            ' sent as null.
            p_oParam = oCmdEjecutar.Parameters.Add("@ParamBusqueda", SqlDbType.VarChar)
            p_oParam.Value = If(sParamBusqueda, "")

            oXmlGeneral = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lErr, sError, False)

            ' Even a pure read runs inside a transaction here, so it is committed on success or
            ' rolled back on failure to end it before the connection closes.
            If lErr = 0 Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            Else
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
                oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            End If

            Return oXmlGeneral
        End If

    End Function

    ''' <summary>
    ''' Replaces the dynamic captures stored for one diary id with those in xAdicionales. It deletes
    ''' all existing ones, then inserts one row per //EST/DATA node, stopping at the first failing
    ''' insert. Given a command, it only adds work to the caller's transaction. Given Nothing, it
    ''' opens its own, writes it back through ByRef, and commits or rolls back itself. It returns
    ''' ERROR 0 on success and 10004 on failure.
    ''' </summary>
    Public Function registrarAdicionalesUploadDocumentos(ByRef oCmdEjecutar As SqlCommand, ByVal xAdicionales As XmlDocument, ByVal sIdDiario As String) As XmlDocument

        Dim xmlResultado As New XmlDocument
        Dim xmlGeneral As New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter
        ' vlError marks that this method opened the transaction and therefore owns committing,
        ' rolling back and closing it; it stays False when the caller's command is reused.
        Dim vlError As Boolean = False
        Dim vlErr, i As Long
        Dim vsErr As String

        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = oGSQL.crearTransaccion(vlErr, vsErr)

            If oCmdEjecutar Is Nothing Then
                oGSQL.closeConnection()
                ' The DESCRIPCION begins with the numeric error code glued directly to the text,
                ' for example code 5 gives "5No se creo la transaccion BD".
                xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & vlErr & "No se creo la transaccion BD" & "</DESCRIPCION></RESPUESTA>")
                Return xmlResultado
            Else
                vlError = True
            End If
        End If

        'Eliminar las capturas dinamicas del detalle
        oCmdEjecutar.Parameters.Clear()
        ' Deleting first means a second call for the same diary id ends with exactly the new set
        ' of captures rather than duplicates.
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_DELCapturasDUploadDocumentos"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.VarChar)
        oParam.Value = sIdDiario

        oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, vlErr, vsErr)

        If vlErr = 0 Then
            'Se realiza el proceso de registrar los dtalles
            For Each nodo As XmlNode In xAdicionales.SelectNodes("//EST/DATA")

                'Se adiciona el detalle al ud
                oCmdEjecutar.Parameters.Clear()
                oCmdEjecutar.CommandType = CommandType.StoredProcedure
                oCmdEjecutar.CommandText = "SP_ADDCapturasDUploadDocumentos"

                oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                oParam.Value = gsIdKatios

                oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.VarChar)
                oParam.Value = sIdDiario

                oParam = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                ' Each DATA node must carry IdCaptura, Valor and Descripcion attributes, because
                ' GetNamedItem returns Nothing for a missing one and reading .Value from it
                ' throws. Only IdCaptura is trimmed; Valor and Descripcion are stored as given.
                oParam.Value = nodo.Attributes.GetNamedItem("IdCaptura").Value.Trim

                oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
                oParam.Value = nodo.Attributes.GetNamedItem("Valor").Value

                oParam = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                oParam.Value = nodo.Attributes.GetNamedItem("Descripcion").Value


                oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, vlErr, vsErr)

                If vlErr <> 0 Then
                    ' Leaving the loop keeps vlErr non-zero, which the check below turns into a
                    ' 10004 response. Inserts already made in this call stay in the transaction
                    ' until its owner rolls back.
                    Exit For
                End If
            Next

            ' With no DATA nodes the loop never runs, vlErr keeps the delete's 0, and the result
            ' is success with the diary's captures simply removed.
            If vlErr = 0 Then
                If vlError Then
                    ' A caller-supplied transaction is left for the caller to finish; the
                    ' Transaction check guards a command that carries none.
                    If Not oCmdEjecutar.Transaction Is Nothing Then
                        oCmdEjecutar.Transaction.Commit()
                    End If
                    oCmdEjecutar.Connection.Close()
                End If

                ' The success document holds the text "OK" directly after ERROR inside RESPUESTA;
                ' the callers shown read only RESPUESTA/ERROR.
                xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>OK</RESPUESTA>")
            Else
                If vlError Then
                    If Not oCmdEjecutar.Transaction Is Nothing Then
                        oCmdEjecutar.Transaction.Rollback()
                    End If
                    oCmdEjecutar.Connection.Close()
                End If
                ' Code and message are concatenated without a separator in DESCRIPCION, the same
                ' as in the delete-failure branch below.
                xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & vlErr & vsErr & "</DESCRIPCION></RESPUESTA>")
            End If
        Else
            If vlError Then
                If Not oCmdEjecutar.Transaction Is Nothing Then
                    oCmdEjecutar.Transaction.Rollback()
                End If
                oCmdEjecutar.Connection.Close()
            End If
            xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & vlErr & vsErr & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xmlResultado
    End Function

    ''' <summary>
    ''' Returns an entity's documents already linked to a given pair of references, as
    ''' &lt;DETUPLOAD&gt; holding &lt;DETUPLOAD_DOCS&gt; rows. Each row has a constant Check of 1
    ''' and xPathDocumento split into folder and file name. Rows with an empty path are excluded.
    ''' </summary>
    Public Function GetDetalleUploadDocumentosAsociados(ByVal sEntidad As String, ByVal sRef1 As String, ByVal sRef2 As String) As XmlDocument

        Dim oXmlGeneral As New XmlDocument
        Dim lErr As Long

        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmdEjecutar As SqlCommand
        Dim p_oParam As New SqlParameter

        Dim sError As String
        oCmdEjecutar = oGSQL.crearTransaccion(lErr, sError)

        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.Text

            oCmdEjecutar.CommandText = "SELECT 1 'Check', IdKatios, CodPrincipal, ISNULL(CodSecundario, '') 'CodSecundario', IdDiario, "
            ' Path keeps everything up to and including the last backslash, and File_Name
            ' everything after it. Example: 'C:\dir\a.pdf' has length 12, and its reverse has the
            ' first backslash at position 6. So Path is LEFT(x, 12 - 6 + 1) = 'C:\dir\', and
            ' File_Name reverses the first 5 reversed characters to give 'a.pdf'. A path with no
            ' backslash makes CHARINDEX return 0 and LEFT get length -1, which raises an error, so
            ' stored paths must contain one.
            oCmdEjecutar.CommandText &= "LEFT(xPathDocumento,LEN(xPathDocumento) - charindex('\',reverse(xPathDocumento),1) + 1) [Path], "
            oCmdEjecutar.CommandText &= "REVERSE(LEFT(REVERSE(xPathDocumento),CHARINDEX('\', REVERSE(xPathDocumento), 1) - 1)) [File_Name], FechaCargue "
            oCmdEjecutar.CommandText &= "FROM DetalleUploadDocumentos WITH(NOLOCK)"
            oCmdEjecutar.CommandText &= "WHERE IdKatios = @IdKatios AND Referencia1 = @Referencia1 AND Referencia2 = @Referencia2 "
            oCmdEjecutar.CommandText &= "AND Entidad = @Entidad AND xPathDocumento <> '' "
            oCmdEjecutar.CommandText &= "FOR XML RAW ('DETUPLOAD_DOCS'), ROOT('DETUPLOAD')"

            p_oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            p_oParam.Value = If(gsIdKatios, "")

            p_oParam = oCmdEjecutar.Parameters.Add("@Referencia1", SqlDbType.VarChar)
            ' Nothing references become empty strings. Such an argument matches only rows whose
            ' reference is '', never NULL ones, because equality with NULL is never true.
            p_oParam.Value = If(sRef1, "")

            p_oParam = oCmdEjecutar.Parameters.Add("@Referencia2", SqlDbType.VarChar)
            p_oParam.Value = If(sRef2, "")

            p_oParam = oCmdEjecutar.Parameters.Add("@Entidad", SqlDbType.VarChar)
            p_oParam.Value = If(sEntidad, "")

            oXmlGeneral = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lErr, sError, False)

            If lErr = 0 Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            Else
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
                oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            End If

            Return oXmlGeneral
        End If

    End Function

    ''' <summary>
    ''' Lists an entity's documents not yet linked to references, meaning both Referencia1 and
    ''' Referencia2 are NULL or empty, with Check fixed at 0 and the same Path/File_Name split.
    ''' Without sCodPrincipal it returns every such document of the entity; with it, it also filters
    ''' by sCodSecundario. The entity PAGADURIA gets joined queries with extra columns.
    ''' </summary>
    Public Function GetDetalleUploadDocumentosSinAsociar(ByVal sEntidad As String, _
                                                         Optional ByVal sCodPrincipal As String = "", _
                                                         Optional ByVal sCodSecundario As String = "") As XmlDocument

        Dim oXmlGeneral As New XmlDocument
        Dim lErr As Long

        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmdEjecutar As SqlCommand
        Dim p_oParam As New SqlParameter

        Dim sError As String
        oCmdEjecutar = oGSQL.crearTransaccion(lErr, sError)

        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.Text

            If sCodPrincipal = "" Then
                ' Trim and ToUpper let " pagaduria" select the same branch. sEntidad must not be
                ' Nothing here, since it is trimmed before the If(sEntidad, "") below.
                If sEntidad.Trim.ToUpper.Equals("PAGADURIA") Then
                    oCmdEjecutar.CommandText = "SELECT 0 'Check', dud.IdKatios, dud.Entidad, dud.CodPrincipal, ISNULL(dud.CodSecundario, '') 'CodSecundario', dud.IdDiario, "
                    oCmdEjecutar.CommandText &= "LEFT(dud.xPathDocumento,LEN(dud.xPathDocumento) - charindex('\',reverse(dud.xPathDocumento),1) + 1) [Path], "
                    ' For PAGADURIA each row also carries the payer name, the upload office name,
                    ' the diary memo and the captured total. It adds a Nit built from trimmed
                    ' TDoc, a hyphen and trimmed NDoc, so 'NIT ' and ' 123' give 'NIT-123'. A NULL
                    ' FechaDocumento is shown as the current database time.
                    oCmdEjecutar.CommandText &= "REVERSE(LEFT(REVERSE(dud.xPathDocumento),CHARINDEX('\', REVERSE(dud.xPathDocumento), 1) - 1)) [File_Name], dud.FechaCargue, ISNULL(dud.FechaDocumento,GETDATE()) AS FechaDocumento, pvf.Nombre AS DesCodPrincipal, ofi.OFNombre AS DescOficinaCargue, dia.Memo, vcp.Valor, (LTRIM(RTRIM(pvf.TDoc)) + '-' + LTRIM(RTRIM(pvf.NDoc))) AS Nit "
                    oCmdEjecutar.CommandText &= "FROM DetalleUploadDocumentos dud WITH(NOLOCK) "
                    oCmdEjecutar.CommandText &= "INNER JOIN PagaduriaVF pvf WITH(NOLOCK) ON pvf.idKatios = dud.IdKatios AND pvf.CodigoPag = dud.CodPrincipal "
                    oCmdEjecutar.CommandText &= "INNER JOIN Oficinas ofi WITH(NOLOCK) ON ofi.IdKatios = dud.IdKatios  AND ofi.OFCodigo = dud.OficinaCargue "
                    oCmdEjecutar.CommandText &= "INNER JOIN Diario dia WITH(NOLOCK) ON dia.IdKatios = dud.IdKatios AND dia.IdDiario = dud.IdDiario "
                    ' These are inner joins, so a document is left out if it has no matching
                    ' payer, office or diary entry, or no capture whose IdCaptura is
                    ' 'TXT_ValorTotal'.
                    oCmdEjecutar.CommandText &= "INNER JOIN ValoresCapturasDinamicas vcp WITH(NOLOCK) ON vcp.IdKatios = dud.IdKatios AND vcp.IdDiario = dud.IdDiario AND vcp.IdCaptura = 'TXT_ValorTotal' "
                    oCmdEjecutar.CommandText &= "WHERE dud.IdKatios = @IdKatios AND (dud.Referencia1 IS NULL OR dud.Referencia1 = '') AND (dud.Referencia2 IS NULL OR dud.Referencia2 = '') "
                    oCmdEjecutar.CommandText &= "AND dud.Entidad = @Entidad AND dud.xPathDocumento <> '' "
                    oCmdEjecutar.CommandText &= "FOR XML RAW ('DETUPLOAD_DOCS'), ROOT('DETUPLOAD')"
                Else
                    oCmdEjecutar.CommandText = "SELECT 0 'Check', IdKatios, Entidad, CodPrincipal, ISNULL(CodSecundario, '') 'CodSecundario', IdDiario, "
                    oCmdEjecutar.CommandText &= "LEFT(xPathDocumento,LEN(xPathDocumento) - charindex('\',reverse(xPathDocumento),1) + 1) [Path], "
                    oCmdEjecutar.CommandText &= "REVERSE(LEFT(REVERSE(xPathDocumento),CHARINDEX('\', REVERSE(xPathDocumento), 1) - 1)) [File_Name], FechaCargue, ISNULL(FechaDocumento,GETDATE()) AS FechaDocumento "
                    oCmdEjecutar.CommandText &= "FROM DetalleUploadDocumentos WITH(NOLOCK)"
                    oCmdEjecutar.CommandText &= "WHERE IdKatios = @IdKatios AND (Referencia1 IS NULL OR Referencia1 = '') AND (Referencia2 IS NULL OR Referencia2 = '') "
                    oCmdEjecutar.CommandText &= "AND Entidad = @Entidad AND xPathDocumento <> '' "
                    oCmdEjecutar.CommandText &= "FOR XML RAW ('DETUPLOAD_DOCS'), ROOT('DETUPLOAD')"
                End If
            Else
                If sEntidad.Trim.ToUpper.Equals("PAGADURIA") Then
                    ' @NIT takes NDoc from the payer with the given code; this lookup is not
                    ' limited by IdKatios. If several rows match, the variable keeps one of them;
                    ' if none match, it stays NULL and the join below returns no rows.
                    oCmdEjecutar.CommandText &= "DECLARE @NIT AS VARCHAR(50) "
                    oCmdEjecutar.CommandText &= "SELECT @NIT = NDoc FROM PagaduriaVF WHERE CodigoPag = @CodPrincipal "
                    oCmdEjecutar.CommandText &= "SELECT 0 'Check', dud.IdKatios, Entidad, CodPrincipal, ISNULL(CodSecundario, '') 'CodSecundario', dud.IdDiario, dia.Memo, "
                    oCmdEjecutar.CommandText &= "LEFT(xPathDocumento,LEN(xPathDocumento) - charindex('\',reverse(xPathDocumento),1) + 1) [Path], "
                    oCmdEjecutar.CommandText &= "REVERSE(LEFT(REVERSE(xPathDocumento),CHARINDEX('\', REVERSE(xPathDocumento), 1) - 1)) [File_Name], dud.FechaCargue, ISNULL(FechaDocumento,GETDATE()) AS FechaDocumento "
                    oCmdEjecutar.CommandText &= "FROM DetalleUploadDocumentos dud WITH(NOLOCK)"
                    ' The query has no dud.CodPrincipal = @CodPrincipal filter, only a join on
                    ' pvf.NDoc = @NIT. So documents of every payer code sharing that NDoc are
                    ' returned, not just those of sCodPrincipal.
                    oCmdEjecutar.CommandText &= "INNER JOIN PagaduriaVF pvf WITH(NOLOCK) ON pvf.idKatios = dud.IdKatios AND pvf.CodigoPag = dud.CodPrincipal AND pvf.NDoc = @NIT "
                    oCmdEjecutar.CommandText &= "INNER JOIN Diario dia WITH(NOLOCK) ON dia.IdKatios = dud.IdKatios AND dia.IdDiario = dud.IdDiario "
                    oCmdEjecutar.CommandText &= "WHERE dud.IdKatios = @IdKatios AND (Referencia1 IS NULL OR Referencia1 = '') AND (Referencia2 IS NULL OR Referencia2 = '') "
                    ' CodSecundario uses equality, so an empty sCodSecundario matches only rows
                    ' stored with '' and not NULL ones, even though output shows NULL as ''.
                    oCmdEjecutar.CommandText &= "AND CodSecundario = @CodSecundario "
                    oCmdEjecutar.CommandText &= "AND Entidad = @Entidad AND xPathDocumento <> '' "
                    oCmdEjecutar.CommandText &= "FOR XML RAW ('DETUPLOAD_DOCS'), ROOT('DETUPLOAD')"
                Else
                    oCmdEjecutar.CommandText = "SELECT 0 'Check', IdKatios, Entidad, CodPrincipal, ISNULL(CodSecundario, '') 'CodSecundario', IdDiario, "
                    oCmdEjecutar.CommandText &= "LEFT(xPathDocumento,LEN(xPathDocumento) - charindex('\',reverse(xPathDocumento),1) + 1) [Path], "
                    oCmdEjecutar.CommandText &= "REVERSE(LEFT(REVERSE(xPathDocumento),CHARINDEX('\', REVERSE(xPathDocumento), 1) - 1)) [File_Name], FechaCargue, ISNULL(FechaDocumento,GETDATE()) AS FechaDocumento "
                    oCmdEjecutar.CommandText &= "FROM DetalleUploadDocumentos WITH(NOLOCK)"
                    oCmdEjecutar.CommandText &= "WHERE IdKatios = @IdKatios AND (Referencia1 IS NULL OR Referencia1 = '') AND (Referencia2 IS NULL OR Referencia2 = '') "
                    oCmdEjecutar.CommandText &= "AND CodPrincipal = @CodPrincipal AND CodSecundario = @CodSecundario "
                    oCmdEjecutar.CommandText &= "AND Entidad = @Entidad AND xPathDocumento <> '' "
                    oCmdEjecutar.CommandText &= "FOR XML RAW ('DETUPLOAD_DOCS'), ROOT('DETUPLOAD')"
                End If
            End If

            ' All four parameters are bound whichever query was built; a query that does not
            ' reference @CodPrincipal or @CodSecundario ignores them.
            p_oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            p_oParam.Value = If(gsIdKatios, "")

            p_oParam = oCmdEjecutar.Parameters.Add("@Entidad", SqlDbType.VarChar)
            p_oParam.Value = If(sEntidad, "")

            p_oParam = oCmdEjecutar.Parameters.Add("@CodPrincipal", SqlDbType.VarChar)
            p_oParam.Value = If(sCodPrincipal, "")

            p_oParam = oCmdEjecutar.Parameters.Add("@CodSecundario", SqlDbType.VarChar)
            p_oParam.Value = If(sCodSecundario, "")

            oXmlGeneral = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lErr, sError, False)

            ' Same ending as the other reads: commit on success, otherwise roll back and replace
            ' the data with an ERROR 1 response carrying sError.
            If lErr = 0 Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            Else
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
                oXmlGeneral.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            End If

            Return oXmlGeneral
        End If

    End Function

End Class
