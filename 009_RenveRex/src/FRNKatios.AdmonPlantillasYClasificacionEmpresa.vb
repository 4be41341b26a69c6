' Data-access methods that update journal transactions and read or write export templates,
' control-panel processes, sales adjustments, classification levels, profiles, offices and
' associated companies, each returning an XmlDocument. Each method opens its own GSQL over
' gsConexion. It either fills a stored-procedure command or builds SQL text with single quotes
' doubled, then runs it. It returns either the XML the query produces or a RESPUESTA document with
' ERROR and DESCRIPCION elements. updDetTRX alone works inside a transaction, committing only
' after the header and every detail line succeed. Several queries take the company key from the
' shared gsIdKatios or Idkatios fields.
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class FRNKatios

    ''' <summary>
    ''' Updates a journal header with SP_UPDDiarioTRX, then each line of oDiarioTRX.Detalle with
    ''' SP_UPDDetalleTRX, all on one command and one transaction. The first failure rolls everything
    ''' back and returns ERROR 10004. Full success commits and returns ERROR 0. If no transaction
    ''' can be created it returns Nothing rather than XML, so callers must check for Nothing.
    ''' </summary>
    Public Function updDetTRX(IdKatios As String, oDiarioTRX As PrisaDex.DiarioTRX) As XmlDocument

        Dim rta As New XmlDocument
        Dim doc As New XmlDocument
        Dim cmd As SqlClient.SqlCommand
        Dim oSQL As New GSQL(gsConexion)
        Dim Cnsc As Globales = Globales.GetInstance()
        Dim Param As New SqlClient.SqlParameter
        Dim lError As Long
        Dim sMsj As String
        Dim res As String
        ' crearTransaccion hands back a command already bound to an open connection and
        ' transaction, or Nothing with lError and sMsj filled.
        cmd = oSQL.crearTransaccion(lError, sMsj)
        If cmd Is Nothing Then
            oSQL.closeConnection()
            Return Nothing '' cnstante de error
        Else
            ' Every parameter here and in the detail loop is declared VarChar, so Fecha, Debito,
            ' Credito and Valor reach the procedure as text.
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SP_UPDDiarioTRX"
            Param = cmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            Param.Value = IdKatios
            Param = cmd.Parameters.Add("@IdDiario", SqlDbType.VarChar)
            Param.Value = oDiarioTRX.IdDiario
            Param = cmd.Parameters.Add("@Fecha", SqlDbType.VarChar)
            Param.Value = oDiarioTRX.Fecha
            Param = cmd.Parameters.Add("@Referencia", SqlDbType.VarChar)
            Param.Value = oDiarioTRX.Referencia
            Param = cmd.Parameters.Add("@Ref1", SqlDbType.VarChar)
            Param.Value = oDiarioTRX.Ref1
            Param = cmd.Parameters.Add("@Ref2", SqlDbType.VarChar)
            Param.Value = oDiarioTRX.Ref2
            Param = cmd.Parameters.Add("@Memo", SqlDbType.VarChar)
            Param.Value = oDiarioTRX.Memo
            Param = cmd.Parameters.Add("@Tercero", SqlDbType.VarChar)
            Param.Value = oDiarioTRX.Tercero

            ' The header must succeed before any detail runs; the empty Then branch just falls
            ' through to the detail loop.
            res = oSQL.sql_EjecutarProcedimientoXTransaccion(cmd, lError, sMsj)
            If lError = 0 Then

            Else
                ' Rollback comes before closeConnection so the header change is discarded while
                ' the transaction is still live.
                cmd.Transaction.Rollback()
                oSQL.closeConnection()
                'Regresar error
                doc.LoadXml("<RESPUESTA>" &
                               "<ERROR>10004</ERROR>" &
                                "<DESCRIPCION>" & lError & sMsj & "</DESCRIPCION>" &
                                "</RESPUESTA>")
                Return doc
            End If

            'Ahora el detalle

            For Each oDet As PrisaDex.DetTRX In oDiarioTRX.Detalle
                'Armar el proc para actualizar detalle
                cmd.Parameters.Clear()
                ' Parameters were cleared just above because the command is reused; without Clear,
                ' Add would stack duplicate names. Reusing the command keeps its Transaction, so
                ' each detail joins the header's transaction.
                cmd.CommandText = "SP_UPDDetalleTRX"
                Param = cmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                Param.Value = IdKatios
                Param = cmd.Parameters.Add("@IdDiario", SqlDbType.VarChar)
                Param.Value = oDiarioTRX.IdDiario
                Param = cmd.Parameters.Add("@IdDetalle", SqlDbType.VarChar)
                Param.Value = oDet.IdDetalle
                Param = cmd.Parameters.Add("@Memo", SqlDbType.VarChar)
                Param.Value = oDet.Memo
                Param = cmd.Parameters.Add("@Debito", SqlDbType.VarChar)
                Param.Value = oDet.Debito
                Param = cmd.Parameters.Add("@Credito", SqlDbType.VarChar)
                Param.Value = oDet.Credito

                Param = cmd.Parameters.Add("@Valor", SqlDbType.VarChar)
                Param.Value = oDet.Valor
                ' Details run in collection order; an empty Detalle collection commits the header
                ' update alone.
                res = oSQL.sql_EjecutarProcedimientoXTransaccion(cmd, lError, sMsj)
                If lError = 0 Then

                Else
                    ' This rollback undoes the header and every earlier detail line, not just the
                    ' failing one.
                    cmd.Transaction.Rollback()
                    oSQL.closeConnection()
                    'Regresar error
                    doc.LoadXml("<RESPUESTA>" &
                                   "<ERROR>10004</ERROR>" &
                                    "<DESCRIPCION>" & lError & sMsj & "</DESCRIPCION>" &
                                    "</RESPUESTA>")
                    Return doc
                End If
            Next
            ' Commit is reached only after the header and all detail lines reported lError 0.
            cmd.Transaction.Commit()
            oSQL.closeConnection()
            doc.LoadXml("<RESPUESTA>" &
                                    "<ERROR>0</ERROR>" &
                                    "</RESPUESTA>")
        End If


        Return doc

    End Function


#Region "PLANTILLAS"
    ''' <summary>
    ''' sOpcion "1" inserts a Plantilla row; any other value updates the row whose codPlantilla
    ''' matches. Each value is wrapped in single quotes with inner quotes doubled, so O'Neil becomes
    ''' 'O''Neil', and MaxNoReg is written as quoted text as well. Success returns ERROR 0; failure
    ''' goes through ArmarRtaError with code 10003.
    ''' </summary>
    Public Function AdmonPlantillas_Inset_Update(sOpcion As String, sCodPlatilla As String, sDesc As String, sSeparador As String, sRaiz As String, sTipoNovedad As String, sTipoEjec As String, sDestino As String, sMaxNoReg As String, sNombre As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim sMsj As String = ""
        Dim sSQl As String = ""
        Dim rta As New XmlDocument
        Dim cnsc As Globales = Globales.GetInstance()
        If sOpcion = "1" Then
            sSQl = "INSERT INTO Plantilla ( codPlantilla, Descripcion, Separador , Raiz , TipoNovedad , TipoEjecucion , Destino, MaxNoReg, NomArchivoSalida ) values ("
            sSQl &= "'" & Replace(sCodPlatilla, "'", "''") & "',"
            sSQl &= "'" & Replace(sDesc, "'", "''") & "',"
            sSQl &= "'" & Replace(sSeparador, "'", "''") & "',"
            sSQl &= "'" & Replace(sRaiz, "'", "''") & "',"
            sSQl &= "'" & Replace(sTipoNovedad, "'", "''") & "',"
            sSQl &= "'" & Replace(sTipoEjec, "'", "''") & "',"
            sSQl &= "'" & Replace(sDestino, "'", "''") & "',"
            sSQl &= "'" & Replace(sMaxNoReg, "'", "''") & "',"
            sSQl &= "'" & Replace(sNombre, "'", "''") & "')"
        Else
            ' In the update branch codPlantilla is only used in the WHERE clause, so the key
            ' itself is never changed.
            sSQl = "update Plantilla set Descripcion = '" & Replace(sDesc, "'", "''") & "', Separador = '" & Replace(sSeparador, "'", "''") & "', Raiz = '" & Replace(sRaiz, "'", "''") & "', TipoNovedad = '" & Replace(sTipoNovedad, "'", "''") & "', TipoEjecucion = '" & Replace(sTipoEjec, "'", "''") & "', Destino = '" & Replace(sDestino, "'", "''") & "', "
            sSQl &= " MaxNoReg= '" & Replace(sMaxNoReg, "'", "''") & "', "
            sSQl &= "NomArchivoSalida= '" & Replace(sNombre, "'", "''") & "'  WHERE codPlantilla = '" & Replace(sCodPlatilla, "'", "''") & "'"
        End If

        If oSQL.SQL_EjecutaSentencia(sSQl, lError, sMsj) Then
            rta.LoadXml("<RESPUESTA>" &
                               "<ERROR>0</ERROR>" &
                                "</RESPUESTA>")
            Return rta
        Else
            Return cnsc.ArmarRtaError("10003", lError & sMsj)
        End If

    End Function

    ''' <summary>
    ''' An empty code lists every template; otherwise only the matching codPlantilla. isnull turns
    ''' NULL columns into empty strings so each attribute is present, and FOR XML AUTO yields one
    ''' Plantilla element per row.
    ''' </summary>
    Public Function AdmonPlantillas_lista(sCodPlatilla As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim rta As New XmlDocument
        Dim sMsj As String
        Dim sSQL As String
        Dim cnsc As Globales = Globales.GetInstance()

        If sCodPlatilla = "" Then
            sSQL = " SELECT  isnull(codPlantilla, '')as codPlantilla,  isnull(Descripcion, '')as Descripcion,  isnull(Separador, '')as Separador , isnull(Raiz, '')as Raiz , isnull(TipoNovedad, '')as TipoNovedad, "
            sSQL &= " isnull(TipoEjecucion, '')as TipoEjecucion ,  isnull(Destino, '')as Destino,  isnull(MaxNoReg, '')as MaxNoReg,  isnull(NomArchivoSalida, '')as NomArchivoSalida  FROM Plantilla for xml auto"
        Else
            sSQL = " SELECT  isnull(codPlantilla, '')as codPlantilla,  isnull(Descripcion, '')as Descripcion,  isnull(Separador, '')as Separador , isnull(Raiz, '')as Raiz , isnull(TipoNovedad, '')as TipoNovedad, "
            sSQL &= " isnull(TipoEjecucion, '')as TipoEjecucion ,  isnull(Destino, '')as Destino,  isnull(MaxNoReg, '')as MaxNoReg,  isnull(NomArchivoSalida, '')as NomArchivoSalida  FROM Plantilla WHERE codPlantilla='" & Replace(sCodPlatilla, "'", "''") & "'  for xml auto"
        End If

        ' Errors come back through lError; only lError 0 counts as success, anything else is
        ' reported as ERROR 10003.
        rta = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sMsj)

        If lError = 0 Then

            Return rta

        Else

            'Regresar error
            rta.LoadXml("<RESPUESTA>" &
                           "<ERROR>10003</ERROR>" &
                            "<DESCRIPCION>" & lError & sMsj & "</DESCRIPCION>" &
                            "</RESPUESTA>")
            Return rta

        End If
    End Function

#End Region



    Public Function tableroControl_ProcesosEA(isIdKatios As String, sFechaIni As String, sFechaFin As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim rta As New XmlDocument
        Dim sMsj As String

        ' The procedure is called as plain text with positional arguments in the order key, start
        ' date, end date; the dates are passed through exactly as received.
        Dim sSQL As String = "SP_GETProcesosEATblControl '" & Replace(isIdKatios, "'", "''") & "','" & Replace(sFechaIni, "'", "''") & "','" & Replace(sFechaFin, "'", "''") & "'"
        Dim cnsc As Globales = Globales.GetInstance()

        rta = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sMsj)

        If lError = 0 Then

            Return rta

        Else

            'Regresar error
            rta.LoadXml("<RESPUESTA>" &
                           "<ERROR>10003</ERROR>" &
                            "<DESCRIPCION>" & lError & sMsj & "</DESCRIPCION>" &
                            "</RESPUESTA>")
            Return rta

        End If
    End Function

    Public Function ajustesVentas(sFechaIni As String, sFechaFin As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim rta As New XmlDocument
        Dim sMsj As String

        ' The company key comes from the class-level Idkatios, trimmed of surrounding spaces, not
        ' from an argument.
        Dim sSQL As String = "SP_GETAjustesVenta '" & Replace(Trim(Idkatios), "'", "''") & "','" & Replace(sFechaIni, "'", "''") & "','" & Replace(sFechaFin, "'", "''") & "'"
        Dim cnsc As Globales = Globales.GetInstance()
        rta = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sMsj)
        If lError = 0 Then
            Return rta
        Else
            'Regresar error
            rta.LoadXml("<RESPUESTA>" &
                           "<ERROR>10003</ERROR>" &
                            "<DESCRIPCION>" & lError & sMsj & "</DESCRIPCION>" &
                            "</RESPUESTA>")
            Return rta
        End If
    End Function


    Public Function clasificacionEmpresa(nivel1 As Integer, Optional nivel2 As Integer = 0, Optional nivel3 As Integer = 0) As XmlDocument

        Dim rta As New XmlDocument
        Dim doc As New XmlDocument
        Dim cmd As SqlClient.SqlCommand
        Dim oSQL As New GSQL(gsConexion)
        Dim Param As New SqlClient.SqlParameter
        Dim lError As Long
        Dim sMsj As String
        Dim cons As Globales = Globales.GetInstance()
        cmd = oSQL.crearComando(lError, sMsj)
        If cmd Is Nothing Then
            oSQL.closeConnection()
            Return Nothing '' cnstante de error
        Else
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SP_GetNivelesCla"
            Param = cmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            Param.Value = gsIdKatios
            'ejecutar sp
            Dim _xmlDoc As New XmlDocument
            _xmlDoc = oSQL.sql_SeleccionRegistrosXMLExplicit(cmd, lError, sMsj, False)
            If lError = 0 Then
                Return _xmlDoc
            Else
                rta.LoadXml("<RESPUESTA>" &
                             "<ERROR>10003</ERROR>" &
                              "<DESCRIPCION>" & lError & sMsj & "</DESCRIPCION>" &
                              "</RESPUESTA>")
                Return rta
            End If
        End If
    End Function

    ' Function encargada de obtener lista de los perfiles de un tipo de perfil
    Public Function PerfilClaEmpresasTipoPerfil(ByVal idKatios As String, ByVal isTipoPerfil As String) As XmlDocument
        Dim rta As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim sMsj As String
        Dim sSQL As String
        Dim cons As Globales = Globales.GetInstance()

        ' UNION ALL adds a row whose NomPerfil is 'SELECCIONE' alongside the profiles of that
        ' type. FOR XML RAW('PER') makes every row, including that one, a PER element.
        sSQL = "SELECT 'SELECCIONE' AS NomPerfil UNION ALL select NomPerfil from  Perfiles where IdKatios = '" & Replace(gsIdKatios, "'", "''") & "'" & " AND TipoPerfil = '" & Replace(isTipoPerfil, "'", "''") & "'" & " for xml RAW('PER'), type"

        Dim _xmlDoc As New XmlDocument
        ' lError is not examined here, so the caller receives whatever document
        ' sql_SeleccionRegistrosXML produced.
        _xmlDoc = oSQL.sql_SeleccionRegistrosXML(sSQL, lError, sMsj)
        Return _xmlDoc
    End Function
    ' Function encargada de obtener lista de los perfiles
    Public Function PerfilClaEmpresas(ByVal idKatios As String) As XmlDocument
        Dim rta As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim sMsj As String
        Dim sSQL As String
        Dim cons As Globales = Globales.GetInstance()
        ' With a single table, FOR XML AUTO names each element Perfiles with a NomPerfil
        ' attribute.
        sSQL = "select NomPerfil from  Perfiles where IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' for xml auto, type"
        Dim _xmlDoc As New XmlDocument
        _xmlDoc = oSQL.sql_SeleccionRegistrosXML(sSQL, lError, sMsj)
        Return _xmlDoc
    End Function

    Public Function oficinasClaEmpresa(isIdKatios As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim sMsj As String = ""

        ' The aliases make each oficinas element carry CODIGO and TEXTO attributes, a
        ' code/display-text pair.
        Dim sSQL As String = "select OFCodigo as CODIGO, OFUbicacion AS TEXTO from oficinas where IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' for xml auto , type"

        Return oSQL.sql_SeleccionRegistrosXML(sSQL, lError, sMsj)

    End Function


    Public Function oficinasxIDOficina(isIdKatios As String, isIdOficina As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)

        Dim cons As Globales = Globales.GetInstance()
        Dim sSQL As String
        Dim lError As Long
        Dim sMsj As String = ""
        Dim rta As New XmlDocument
        ' select * returns every column of the office as attributes of an oficinas element.
        sSQL = "select * from oficinas where IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' and OFCodigo ='" & Replace(isIdOficina, "'", "''") & "' for xml auto , type"
        rta = oSQL.sql_SeleccionRegistrosXML(sSQL, lError, sMsj)
        If lError = 0 Then
            ' The connection is closed on both paths, and any exception thrown while closing is
            ' swallowed so it cannot replace the result.
            Try
                oSQL.closeConnection()
                oSQL = Nothing
            Catch ex As Exception

            End Try
            Return rta
        Else
            Try
                oSQL.closeConnection()
                oSQL = Nothing
            Catch ex As Exception

            End Try
            Return cons.ArmarRtaError("10003", lError & sMsj)
        End If
    End Function

    Public Function empresasClaEmpresa(isIdKatios As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim lError As Long
        Dim sMsj As String = ""
        ' Joins KatiosAsociados (alias EMPRESA) to KATIOS (alias K) on the destination key, for
        ' the rows whose ORIGEN is the given key. FOR XML AUTO nests by alias in column order, so
        ' each K element carries Empresa and contains EMPRESA elements with the trimmed
        ' destination in an attribute named K, plus CODCtivo.
        Dim sSQL As String = "SELECT RTRIM(LTRIM(K.Empresa)) as Empresa, RTRIM(LTRIM(EMPRESA.DESTINO)) AS K, EMPRESA.CODCtivo FROM KatiosAsociados AS EMPRESA INNER JOIN KATIOS AS K ON K.IdKatios = EMPRESA.DESTINO  WHERE EMPRESA.ORIGEN='" & Replace(isIdKatios, "'", "''") & "' FOR XML AUTO, TYPE"

        Return oSQL.sql_SeleccionRegistrosXML(sSQL, lError, sMsj)

    End Function

End Class
