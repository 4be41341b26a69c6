' These methods read and write loan-account records (PrstmsCC) and personal bank-account records
' (PCuentas) through GSQL, and they also update a single column of a person record. Results are
' reported as small XML documents: RESPUESTA/ERROR holds 0 on success, and on failure it holds a
' code followed by a DESCRIPCION. The writing methods usually open a transaction with
' crearTransaccion, load the stored-procedure parameters onto the returned command, and run it.
' Depending on liError they then commit or roll back and close the connection.
' registrarPrstmsCCTransaccional instead runs on a command the caller supplies and leaves the
' transaction to the caller. Every query and procedure call in the file is filtered by, or passed,
' the class's Idkatios/gsIdKatios value.
Imports KTSMotores
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO

Partial Public Class FRNKatios
    ''' <summary>
    ''' Changes one column of the Personas row that matches the document number, the document type
    ''' and Idkatios. The column name is taken from the caller. The number of affected rows is not
    ''' checked, so an update that matches no row still returns ERROR 0.
    ''' </summary>
    Public Function UPD_PersonaxValor(isNombreC As String, isValorC As String, isNdoc As String, isTdoc As String) As XmlDocument

        Dim liNoRegistros As Int64
        Dim lsSQL As String = ""
        Dim lsMsg As String
        Dim lxdRespuesta As New XmlDocument


        Dim oDB As New GSQL(gsConexion)
        Dim Globales As Globales
        Globales = Globales.GetInstance
        ' Closing brackets in the column name are doubled so the name stays inside its [ ]
        ' delimiters, and single quotes in the values are doubled. For example, isNombreC "Email"
        ' with isValorC "O'Neil" produces SET [Email] ='O''Neil'.
        lsSQL = "UPDATE Personas SET [" & Replace(isNombreC, "]", "]]") & "] ='" & Replace(isValorC, "'", "''") & "' WHERE NDoc ='" & Replace(isNdoc, "'", "''") & "' AND TDoc ='" & Replace(isTdoc, "'", "''") & "' AND IdKatios ='" & Idkatios & "'"

        ' The description passed to ArmarRtaError joins the row count and the message with no
        ' separator, so 0 and "msg" become "0msg".
        If oDB.SQL_EjecutaSentencia(lsSQL, liNoRegistros, lsMsg) <> True Then Return Globales.ArmarRtaError("10003", CStr(liNoRegistros) & lsMsg)

        lxdRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Return lxdRespuesta

    End Function

    ''' <summary>
    ''' A null oProceso returns error 10003 without touching anything. Otherwise the process is
    ''' saved as PROCESANDO before any work starts. The success XML is returned whatever FachadaM2
    ''' reports; that outcome is recorded only in ErrDesc.
    ''' </summary>
    Function CargarPlantillaMotor2(ixTotales As XmlDocument, oProceso As PrisaDex.ProcesosEA) As System.Xml.XmlDocument
        Dim xDoc As New XmlDocument
        Dim bOK As Boolean = False
        Dim Globales As Globales
        Globales = Globales.GetInstance
        Dim ofachadaM2 As New Fachada.FachadaM2
        If Not oProceso Is Nothing Then

            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)
            'estructuro totales
            Dim lsIdSolicitud As String = ""
            ' If the totals document has no /RESPUESTA/IDSOLICITUD node, the method returns 10003
            ' and leaves the process stored with Estado PROCESANDO.
            If Not ixTotales.SelectSingleNode("/RESPUESTA/IDSOLICITUD") Is Nothing Then
                lsIdSolicitud = ixTotales.SelectSingleNode("/RESPUESTA/IDSOLICITUD").InnerText
                bOK = ofachadaM2.constructor(lsIdSolicitud)
                ' bOK.ToString stores "True" or "False" in ErrDesc, and the second updateProceso
                ' call persists it.
                oProceso.ErrDesc = bOK.ToString
                updateProceso(oProceso)
                Dim xDocRes As New XmlDocument
                xDocRes.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return xDocRes
            Else
                Return Globales.ArmarRtaError("10003", "No se pudo cargar los datos")
            End If
        Else
            Return Globales.ArmarRtaError("10003", "No se pudo cargar proceso")
        End If
    End Function
    ''' <summary>
    ''' Runs SP_GETPRSTMS for a loan and type inside a transaction, and closes the connection before
    ''' any deserialization. On success it returns the typed list and also hands back the raw XML
    ''' through the ByRef xPrstmsCC. On any error it returns Nothing and leaves xPrstmsCC unchanged.
    ''' </summary>
    Public Function getPRSTMSCC(Idprestamo As Int32, sTipo As String, Optional ByRef xPrstmsCC As System.Xml.XmlDocument = Nothing) As List(Of PrstmsCC)
        Dim xDoc As New XmlDocument
        Dim xD As New XmlDocument
        Dim bOK As Boolean = False
        Dim oDB As New GSQL(gsConexion)
        Dim cmd As SqlCommand
        Dim Globales As Globales
        Globales = Globales.GetInstance
        Dim liError As Int64
        Dim lsMsg As String = ""
        Dim sError As String
        Dim oPcuenta As New PrstmsCC
        Dim oListPcuenta As New List(Of PrstmsCC)
        Dim oPrmter As New SqlParameter
        cmd = oDB.crearTransaccion(liError, lsMsg)
        bOK = False
        cmd.Parameters.Clear()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "SP_GETPRSTMS"
        oPrmter = cmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oPrmter.Value = gsIdKatios
        oPrmter = cmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oPrmter.Value = Idprestamo
        oPrmter = cmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oPrmter.Value = sTipo
        ' The transaction is committed only when liError is 0 and rolled back otherwise, so a read
        ' error ends the transaction before the method returns Nothing.
        xD = oDB.sql_SeleccionRegistrosXMLExplicit(cmd, liError, lsMsg, False)
        If liError = 0 Then
            cmd.Transaction.Commit()
        Else
            cmd.Transaction.Rollback()
        End If
        oDB.closeConnection()
        If liError = 0 Then
            xPrstmsCC = xD
            ' Each child of the document element must match the XmlSerializer layout of PrstmsCC.
            ' If the result has no children, the method returns an empty list rather than Nothing,
            ' so callers can tell "no rows" apart from "error" by checking for Nothing.
            For Each loXN As XmlNode In xD.DocumentElement.ChildNodes
                Dim oSerializer As New Xml.Serialization.XmlSerializer(oPcuenta.GetType)
                ' Wrapping a single node's OuterXml in its own reader makes that element the root
                ' the serializer expects, so each row is deserialized on its own.
                Dim oXMLSR As New System.IO.StringReader(loXN.OuterXml)
                Dim oXMLR As XmlTextReader = New XmlTextReader(oXMLSR)
                ' oPcuenta is replaced with a fresh deserialized object on every pass, so each
                ' list entry is a separate instance. The object created at the declaration only
                ' supplies the type for the serializer.
                oPcuenta = CType(oSerializer.Deserialize(oXMLR), PrstmsCC)
                oListPcuenta.Add(oPcuenta)
            Next
            Return oListPcuenta
        End If
        Return Nothing
    End Function
    Public Function registrarPrstmsCC(oPrstmsCC As PrstmsCC, isTipoAdd As String) As XmlDocument

        Dim smsgE_ As String
        Dim liError As Int64
        Dim lsMsg As String
        Dim lxDoc As New XmlDocument
        Dim lxdRespuesta As New XmlDocument
        Dim ocmd As SqlCommand
        Dim oDB As New GSQL(gsConexion)
        Dim Globales As Globales
        Globales = Globales.GetInstance

        Dim oParameter As New SqlParameter

        ocmd = oDB.crearTransaccion(liError, lsMsg)
        If ocmd Is Nothing Then
            oDB.closeConnection()

            Return Nothing
        End If

        ocmd.Parameters.Clear()
        ocmd.CommandType = CommandType.StoredProcedure
        ocmd.CommandText = "APRSMTSCC"
        oParameter = ocmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = ocmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.Tipo

        oParameter = ocmd.Parameters.Add("@TDocEntidad", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.TDocEntidad

        oParameter = ocmd.Parameters.Add("@NDocEntidad", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.NDocEntidad

        oParameter = ocmd.Parameters.Add("@IdPrestamo", SqlDbType.Int)
        oParameter.Value = oPrstmsCC.IdPrestamo

        oParameter = ocmd.Parameters.Add("@FVencimiento", SqlDbType.Date)
        oParameter.Value = oPrstmsCC.FVencimiento

        oParameter = ocmd.Parameters.Add("@Producto", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.Producto

        oParameter = ocmd.Parameters.Add("@NoObligacion", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.NoObligacion

        oParameter = ocmd.Parameters.Add("@ValorCuota", SqlDbType.Decimal)
        oParameter.Value = oPrstmsCC.ValorCuota

        oParameter = ocmd.Parameters.Add("@ValorTotal", SqlDbType.Decimal)
        oParameter.Value = oPrstmsCC.ValorTotal

        oParameter = ocmd.Parameters.Add("@FDesembolso", SqlDbType.Date)
        oParameter.Value = oPrstmsCC.FDesembolso

        oParameter = ocmd.Parameters.Add("@VDesembolso", SqlDbType.Decimal)
        oParameter.Value = oPrstmsCC.VDesembolso

        oParameter = ocmd.Parameters.Add("@CuentaPrin", SqlDbType.VarChar)
        ' A null, empty or whitespace-only CuentaPrin is replaced with "00001" before it is sent.
        ' The replacement is written to the caller's object, so the caller sees "00001"
        ' afterwards.
        If oPrstmsCC.CuentaPrin Is Nothing OrElse oPrstmsCC.CuentaPrin.Trim.Equals(String.Empty) Then
            oPrstmsCC.CuentaPrin = "00001"
        End If
        oParameter.Value = oPrstmsCC.CuentaPrin


        oParameter = ocmd.Parameters.Add("@TipoAdd", SqlDbType.VarChar)
        oParameter.Value = isTipoAdd
        ' Success or failure is decided only by liError; the string returned by the call does not
        ' affect the response.
        smsgE_ = oDB.sql_EjecutarProcedimientoXTransaccion(ocmd, liError, lsMsg)
        If liError = 0 Then
            ocmd.Transaction.Commit()
            oDB.closeConnection()
            lxdRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ocmd.Transaction.Rollback()
            oDB.closeConnection()
            ' The description is the error number followed directly by the message, so 50000 and
            ' "x" give "50000x".
            lxdRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lxdRespuesta
    End Function
    ''' <summary>
    ''' Sends the same APRSMTSCC parameters as registrarPrstmsCC, but on a command that already
    ''' belongs to the caller's transaction. It never commits, rolls back or closes anything, so the
    ''' caller must end the transaction according to the returned ERROR value.
    ''' </summary>
    Public Function registrarPrstmsCCTransaccional(oPrstmsCC As PrstmsCC, oCmdEjecutar As SqlCommand, isTipoAdd As String) As XmlDocument

        Dim smsgE_ As String
        Dim liError As Int64
        Dim lsMsg As String
        Dim lxDoc As New XmlDocument
        Dim lxdRespuesta As New XmlDocument

        Dim oDB As New GSQL(gsConexion)
        Dim Globales As Globales
        Globales = Globales.GetInstance

        Dim oParameter As New SqlParameter

        ' Clearing the parameters removes anything the caller left on the shared command, so this
        ' method can run several times within one transaction.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "APRSMTSCC"
        oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.Tipo

        oParameter = oCmdEjecutar.Parameters.Add("@TDocEntidad", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.TDocEntidad

        oParameter = oCmdEjecutar.Parameters.Add("@NDocEntidad", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.NDocEntidad

        oParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int)
        oParameter.Value = oPrstmsCC.IdPrestamo

        oParameter = oCmdEjecutar.Parameters.Add("@FVencimiento", SqlDbType.Date)
        oParameter.Value = oPrstmsCC.FVencimiento

        oParameter = oCmdEjecutar.Parameters.Add("@Producto", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.Producto

        oParameter = oCmdEjecutar.Parameters.Add("@NoObligacion", SqlDbType.VarChar)
        oParameter.Value = oPrstmsCC.NoObligacion

        oParameter = oCmdEjecutar.Parameters.Add("@ValorCuota", SqlDbType.Decimal)
        oParameter.Value = oPrstmsCC.ValorCuota

        oParameter = oCmdEjecutar.Parameters.Add("@ValorTotal", SqlDbType.Decimal)
        oParameter.Value = oPrstmsCC.ValorTotal

        oParameter = oCmdEjecutar.Parameters.Add("@FDesembolso", SqlDbType.Date)
        oParameter.Value = oPrstmsCC.FDesembolso

        oParameter = oCmdEjecutar.Parameters.Add("@VDesembolso", SqlDbType.Decimal)
        oParameter.Value = oPrstmsCC.VDesembolso

        oParameter = oCmdEjecutar.Parameters.Add("@CuentaPrin", SqlDbType.VarChar)
        If oPrstmsCC.CuentaPrin Is Nothing OrElse oPrstmsCC.CuentaPrin.Trim.Equals(String.Empty) Then
            oPrstmsCC.CuentaPrin = "00001"
        End If
        oParameter.Value = oPrstmsCC.CuentaPrin


        oParameter = oCmdEjecutar.Parameters.Add("@TipoAdd", SqlDbType.VarChar)
        oParameter.Value = isTipoAdd
        ' The GSQL instance created here only executes the statement. The connection and
        ' transaction are the ones attached to oCmdEjecutar.
        smsgE_ = oDB.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, liError, lsMsg)
        If liError = 0 Then
            lxdRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            lxdRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lxdRespuesta
    End Function
    ''' <summary>
    ''' Lists a person's accounts as FOR XML RAW rows, with the filter chosen by sTipo. "PAGADURIA"
    ''' joins PCuentasPag, matches IdPagaduria against sNdoc, ignores sTdoc and applies no
    ''' account-type filter. "CHEQUE" matches the owner and keeps only PCTipoCuenta '3'. Any other
    ''' value matches the owner and excludes type '3'.
    ''' </summary>
    Public Function getCuentasxTNDoc(sNdoc As String, sTdoc As String, sTipo As String) As XmlDocument

        Dim xDoc As XmlDocument
        Dim oDB As New GSQL(gsConexion)
        Dim liNoRegistros As Int64
        Dim lsMsg As String
        Dim lsSQL As String
        Dim lxDocresp As New XmlDocument
        lsSQL = "select pc.PCIdCuenta, "
        lsSQL &= "pc.TDoc, "
        lsSQL &= "pc.NDoc, "
        lsSQL &= "pt.Nombres As NombresTit,  "
        ' When no third-party document is stored, the third-party document and name fall back to
        ' the holder's own. NombreCorto has no such fallback and comes back null whenever the LEFT
        ' JOIN finds no third party.
        lsSQL &= "ISNULL(pc.TDocC, pc.TDoc) as TDocC, "
        lsSQL &= "ISNULL(pc.NDocC,pc.ndoc) as NDocC, "
        lsSQL &= "isnull(pTer.Nombres, pt.nombres) as NombresTercero, "
        lsSQL &= "ISNULL(pc.PCIdBanco,'') as PCIdBanco, "
        lsSQL &= "ISNULL(pc.PCNombreBanco,'') as PCNombreBanco, "
        lsSQL &= "PC.PCTipoCuenta, "
        lsSQL &= "ISNULL(pc.PCNoCuenta,'') as PCNoCuenta, "
        lsSQL &= "pc.PCDescTipoCuenta, "
        lsSQL &= "pTer.NOMBRECORTO NombreCorto, "
        lsSQL &= "pc.Alias, "
        lsSQL &= "ISNULL(pc.Referencia,'') AS Referencia, "
        lsSQL &= "CAST(pc.TipoPago AS VARCHAR(MAX)) AS TipoPago "

        If sTipo = "PAGADURIA" Then
            lsSQL &= "from PCuentas pc "
            lsSQL &= "INNER JOIN PCuentasPag pcpag WITH(NOLOCK) ON pc.idkatios =pcpag.idkatios AND pc.tdoc=pcpag.tdoc AND pc.ndoc=pcpag.ndoc AND pc.pcidcuenta=pcpag.pcidcuenta "
        Else
            lsSQL &= "from PCuentas pc "
        End If

        ' The holder join is INNER, so an account whose owner has no Personas row under the same
        ' Idkatios is left out of the result.
        lsSQL &= "INNER JOIN Personas pt on pt.NDoc = pc.NDoc and pt.TDoc = pc.TDoc and pt.IdKatios = pc.IdKatios "
        lsSQL &= "LEFT JOIN Personas pTer on pTer.NDoc = pc.NDocC and pTer.TDoc = pc.TDocC and pTer.IdKatios = pc.IdKatios "
        If sTipo = "PAGADURIA" Then

            ' sNdoc and sTdoc have single quotes doubled before they are placed in the WHERE
            ' clause, matching the escaping used in UPD_PersonaxValor.
            lsSQL &= "WHERE PCPag.IdPagaduria ='" & Replace(sNdoc, "'", "''") & "' AND PC.IdKatios ='" & Me.Idkatios & "' "
        Else
            lsSQL &= "WHERE PC.NDoc ='" & Replace(sNdoc, "'", "''") & "' AND PC.TDoc ='" & Replace(sTdoc, "'", "''") & "' AND PC.IdKatios ='" & Me.Idkatios & "' "
        End If
        If sTipo = "CHEQUE" Then
            lsSQL &= " AND PCTipoCuenta ='3' "
        Else
            If sTipo <> "PAGADURIA" Then
                lsSQL &= " AND PCTipoCuenta <>'3' "
            End If


        End If
        ' Accounts with PRINCIPAL set are listed first. FOR XML RAW, TYPE returns each row as a
        ' row element with the columns as attributes.
        lsSQL &= " ORDER BY pc.PRINCIPAL DESC FOR XML RAW, TYPE "
        lxDocresp = oDB.sql_SeleccionRegistrosXML(lsSQL, liNoRegistros, lsMsg)

        Return lxDocresp

    End Function
    ''' <summary>
    ''' Saves an account through SP_AUPCuentas. When bActualizar is False, a new PCIdCuenta is
    ''' assigned as the highest existing id for this Idkatios plus one; when it is True, the caller
    ''' must already have set PCIdCuenta.
    ''' </summary>
    Public Function registrarPCuentas(oPCuentas As PrisaDex.PCuentas, Optional bActualizar As Boolean = False) As XmlDocument

        Dim smsgE_ As String
        Dim liError As Int64
        Dim lsMsg As String = ""
        Dim lxdRespuesta As New XmlDocument
        Dim ocmd As SqlCommand
        Dim oDB As New GSQL(gsConexion)
        Dim Globales As Globales

        Globales = Globales.GetInstance

        Dim oParameter As New SqlParameter
        Dim sMaxID As String
        If bActualizar = False Then
            ' This first maximum is read outside any transaction. Its value is overwritten inside
            ' the transaction, but a read failure here sets liError and sends the method to the
            ' ERROR 1 branch.
            Dim sSql As String = "select max(pcidcuenta) from PCuentas where IdKatios ='" & Idkatios & "' "
            sMaxID = oDB.sql_SeleccionValor(sSql, liError, lsMsg)
            ' sMaxID is a String, so the arithmetic relies on VB implicit conversion. A table with
            ' no accounts returns a non-numeric value, which becomes 0 and then id 1, and "41"
            ' becomes 42.
            If Not IsNumeric(sMaxID) Then
                sMaxID = 0
            End If
            oPCuentas.PCIdCuenta = sMaxID + 1
        End If

        If liError = 0 Then
            ocmd = oDB.crearTransaccion(liError, lsMsg)
            If ocmd Is Nothing Then
                oDB.closeConnection()
                lxdRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION></RESPUESTA>")
                Return lxdRespuesta
            End If
            If bActualizar = False Then
                oParameter = ocmd.Parameters.Add("@idKatios", SqlDbType.VarChar, 20)
                oParameter.Value = Idkatios
                ' UPDLOCK with HOLDLOCK rereads the maximum under a range lock held until the
                ' commit or rollback. A concurrent insert therefore waits instead of taking the
                ' same next number.
                sMaxID = oDB.sql_SeleccionValor("select max(pcidcuenta) from PCuentas WITH (UPDLOCK, HOLDLOCK) where IdKatios = @idKatios", ocmd, liError, lsMsg)
                If Not IsNumeric(sMaxID) Then
                    sMaxID = 0
                End If
                oPCuentas.PCIdCuenta = sMaxID + 1
            End If

            ' Clearing the parameters removes the @idKatios added for the locking select, so the
            ' procedure's own @idKatios is not added twice.
            ocmd.Parameters.Clear()
            ocmd.CommandType = CommandType.StoredProcedure
            ocmd.CommandText = "SP_AUPCuentas"
            oParameter = ocmd.Parameters.Add("@idKatios", SqlDbType.VarChar)
            oParameter.Value = Idkatios
            oParameter = ocmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.tDocumento
            oParameter = ocmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.nDococumento
            ' The id is sent as VarChar even though it was computed as a number.
            oParameter = ocmd.Parameters.Add("@PCIdCuenta", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.PCIdCuenta
            oParameter = ocmd.Parameters.Add("@PCIdBanco", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.PCIdBanco
            oParameter = ocmd.Parameters.Add("@PCNombreBanco", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.PCNombreBanco
            oParameter = ocmd.Parameters.Add("@PCTipoCuenta", SqlDbType.Int)
            oParameter.Value = oPCuentas.PCTipoCuenta
            oParameter = ocmd.Parameters.Add("@PCNoCuenta", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.PCNoCuenta
            oParameter = ocmd.Parameters.Add("@PCDescTipoCuenta", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.PCDescTipoCuenta

            oParameter = ocmd.Parameters.Add("@TDocC", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.tDocumentoTercero

            oParameter = ocmd.Parameters.Add("@NDocC", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.nDococumentoTercero

            oParameter = ocmd.Parameters.Add("@Principal", SqlDbType.Bit)
            oParameter.Value = oPCuentas.PRINCIPAL

            oParameter = ocmd.Parameters.Add("@Alias", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.AliasC

            oParameter = ocmd.Parameters.Add("@Referencia", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.Referencia

            ' TiposPago is sent as an Xml parameter; getCuentasxTNDoc later reads the same column
            ' back cast to VARCHAR(MAX).
            oParameter = ocmd.Parameters.Add("@TipoPago", SqlDbType.Xml)
            oParameter.Value = oPCuentas.TiposPago

            smsgE_ = oDB.sql_EjecutarProcedimientoXTransaccion(ocmd, liError, lsMsg)
            If liError = 0 Then
                ocmd.Transaction.Commit()
                oDB.closeConnection()
                lxdRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                ocmd.Transaction.Rollback()
                oDB.closeConnection()
                lxdRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION></RESPUESTA>")
            End If

            Return lxdRespuesta
        Else
            ' This branch is reached only on the insert path, when the preliminary maximum read
            ' fails. On the update path liError is still 0 when it is tested.
            lxdRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION></RESPUESTA>")
            Return lxdRespuesta
        End If


    End Function
    ''' <summary>
    ''' Links an account to a pagaduría, or unlinks it when bEliminar is True, through
    ''' SP_AUPCuentasPagaduria, using a transaction of its own. The connection is closed on every
    ''' exit.
    ''' </summary>
    Public Function registrarPCuentasPagaduria(oPCuentas As PrisaDex.PCuentas, bEliminar As Boolean) As XmlDocument

        Dim smsgE_ As String
        Dim liError As Int64
        Dim lsMsg As String = ""
        Dim lxdRespuesta As New XmlDocument
        Dim ocmd As SqlCommand
        Dim oDB As New GSQL(gsConexion)
        Dim Globales As Globales

        Globales = Globales.GetInstance

        Dim oParameter As New SqlParameter

        ' liError is an Int64 local that has not been assigned yet, so it is 0 here and the
        ' transaction branch runs.
        If liError = 0 Then
            ocmd = oDB.crearTransaccion(liError, lsMsg)
            If ocmd Is Nothing Then
                oDB.closeConnection()
                lxdRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION></RESPUESTA>")
                Return lxdRespuesta
            End If

            ocmd.Parameters.Clear()
            ocmd.CommandType = CommandType.StoredProcedure
            ocmd.CommandText = "SP_AUPCuentasPagaduria"
            oParameter = ocmd.Parameters.Add("@idKatios", SqlDbType.VarChar)
            oParameter.Value = Idkatios
            oParameter = ocmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.tDocumento
            oParameter = ocmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.nDococumento
            oParameter = ocmd.Parameters.Add("@PCIdCuenta", SqlDbType.VarChar)
            oParameter.Value = oPCuentas.PCIdCuenta
            oParameter = ocmd.Parameters.Add("@IdPagaduria", SqlDbType.VarChar)
            ' @IdPagaduria is taken from PCNoCuenta, so callers put the pagaduría identifier in
            ' that field. getCuentasxTNDoc later filters on the same value through
            ' PCPag.IdPagaduria.
            oParameter.Value = oPCuentas.PCNoCuenta
            oParameter = ocmd.Parameters.Add("@Eliminar", SqlDbType.Bit)
            oParameter.Value = bEliminar

            smsgE_ = oDB.sql_EjecutarProcedimientoXTransaccion(ocmd, liError, lsMsg)
            If liError = 0 Then
                ocmd.Transaction.Commit()
                oDB.closeConnection()
                lxdRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                ocmd.Transaction.Rollback()
                oDB.closeConnection()
                ' The description is the error number followed directly by the message, in the
                ' same form as in the other writing methods.
                lxdRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION></RESPUESTA>")
            End If

            Return lxdRespuesta
        Else
            lxdRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & CStr(liError) & lsMsg & "</DESCRIPCION><RESPUESTA>")
            Return lxdRespuesta
        End If


    End Function

End Class
