Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports PrisaDex

''' <summary>
''' Members that ServGenerales calls on FRNKatios (and on FRNLorrinix, the same class) and that no
''' other piece holds.
''' </summary>
Partial Public Class FRNKatios

    ''' <summary>
    ''' One transaction type of the company, as trx_Lista gives it: RESPUESTA/TRX with its DocIMP.
    ''' </summary>
    Public Function trxbyId(ByVal isIdTrx As String) As XmlDocument
        Return consultarXML("SELECT LTRIM(RTRIM(IdTrx)) AS IdTrx, LTRIM(RTRIM(Descripcion)) AS Descripcion, Tipo, DocIMP FROM TRX with(nolock) WHERE IDKATIOS=@IdKatios AND IdTrx=@IdTrx FOR XML AUTO",
                            False, "@IdKatios", gsIdKatios, "@IdTrx", isIdTrx)
    End Function

    ''' <summary>
    ''' The kinds of transaction type the company uses: one RESPUESTA/TRX element a kind, in TIPO.
    ''' </summary>
    Public ReadOnly Property TiposTRX As XmlDocument
        Get
            Return consultarXML("SELECT DISTINCT LTRIM(RTRIM(Tipo)) AS TIPO FROM TRX with(nolock) WHERE IDKATIOS=@IdKatios FOR XML AUTO", False, "@IdKatios", gsIdKatios)
        End Get
    End Property

    ''' <summary>
    ''' The heading of one section (isRowKey) of a journal entry with its detail rows
    ''' (SP_getEncDetalle), as RESPUESTA.
    ''' </summary>
    Public Function getEncDetalle(ByVal isIdDiario As String, ByVal isRowKey As String) As XmlDocument
        Return consultarXML("SP_getEncDetalle", True, "@IDKATIOS", gsIdKatios, "@IDDIARIO", isIdDiario, "@ROWKEY", isRowKey)
    End Function

    ''' <summary>
    ''' getAdicionalesxFondo's ADICIONALES document, loaded.
    ''' </summary>
    Public Function getAdicionalesxFondoV2(ByVal nombreP As String) As XmlDocument
        Dim xRta As New XmlDocument
        xRta.LoadXml(getAdicionalesxFondo(nombreP))
        Return xRta
    End Function

    ''' <summary>
    ''' empresa_ListaTrxsV3 by transaction kind (isTipoTrx) and loan consecutive (isCtivoPrestamo),
    ''' keeping the Diario rows of the transaction isIdTrx, of the follow-up isSeguimiento and whose
    ''' description holds isDescripcion, each filter only when given.
    ''' </summary>
    Public Function empresa_ListaTrxsV4(ByVal F1 As Date, ByVal F2 As Date, ByVal isIdTrx As String, ByVal isEstado As String,
                                        ByVal isCliente As String, ByVal isCtivoPrestamo As String, ByVal isCuenta As String,
                                        ByVal isFlagFechaDia As String, ByVal isSolicitud As String, ByVal isCausal As String,
                                        ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String,
                                        ByVal isOficina As String, ByVal isCuentaGen As String, ByVal isSeguimiento As String,
                                        ByVal isTipoTrx As String, ByVal isDescripcion As String, ByVal isEsPadre As String) As XmlDocument
        Dim xRta As XmlDocument = empresa_ListaTrxsV3(F1, F2, isTipoTrx, isEstado, isCliente, isCuenta, isFlagFechaDia, isCtivoPrestamo,
                                                      isSolicitud, isCausal, isUsuarioActivo, isTercero, isComercial, isOficina, isCuentaGen, isEsPadre)
        If xRta Is Nothing Then Return Nothing
        For Each xDiario As XmlNode In xRta.SelectNodes("RESPUESTA/Diario")
            If (isIdTrx <> "" AndAlso valorAtributo(xDiario, "IdTrx").Trim() <> isIdTrx) OrElse
               (isSeguimiento <> "" AndAlso valorAtributo(xDiario, "IdSeguimiento") <> isSeguimiento) OrElse
               (isDescripcion <> "" AndAlso valorAtributo(xDiario, "Descripcion").IndexOf(isDescripcion, StringComparison.OrdinalIgnoreCase) < 0) Then
                xDiario.ParentNode.RemoveChild(xDiario)
            End If
        Next
        Return xRta
    End Function

    Private Shared Function valorAtributo(ByVal xNodo As XmlNode, ByVal sNombre As String) As String
        Return If(xNodo.Attributes(sNombre) Is Nothing, "", xNodo.Attributes(sNombre).Value)
    End Function

    ''' <summary>
    ''' Signs in with a token: ValidaAuthByToken gives the token's user (TDOC, NDOC), read then as a
    ''' system user. Nothing when the token is not valid.
    ''' </summary>
    Public Function Persona_IngresoPorToken(ByVal isToken As String) As UsuarioActivo
        Dim xToken As XmlDocument = consultarXML("ValidaAuthByToken", True, "@IDKATIOS", gsIdKatios, "@TOKEN", isToken)
        Dim xUsuario As XmlNode = If(xToken Is Nothing, Nothing, xToken.SelectSingleNode("RESPUESTA/*[@TDOC and @NDOC]"))
        If xUsuario Is Nothing Then Return Nothing
        Dim xDatos As XmlDocument = usuariosSistema_getUsuario(xUsuario.Attributes("TDOC").Value, xUsuario.Attributes("NDOC").Value)
        If xDatos Is Nothing OrElse xDatos.SelectSingleNode("RESPUESTA/UsuarioSistema") Is Nothing Then Return Nothing
        Return New XmlSerializer(GetType(UsuarioActivo)).Deserialize(New StringReader(xDatos.SelectSingleNode("RESPUESTA/UsuarioSistema").OuterXml))
    End Function

    ''' <summary>
    ''' Adds the PQR (OBVANEX_ADDPQRS) and answers it as stored, with its consecutive number;
    ''' Nothing when the database refuses it.
    ''' </summary>
    Public Function addPQRS(ByVal oPQRS As PQRS, ByVal isUsuarioActivo As String, ByVal isUsuarioProceso As String) As PQRS
        Return ejecutarPQRS("OBVANEX_ADDPQRS", oPQRS, isUsuarioActivo, isUsuarioProceso, "")
    End Function

    ''' <summary>
    ''' Changes the PQR's data (OBVANEX_UPDPQRS): "OK", or the database's error.
    ''' </summary>
    Public Function modificarPQRS(ByVal oPQRS As PQRS, ByVal isUsuarioActivo As String) As String
        Dim sError As String = ""
        ejecutarPQRS("OBVANEX_UPDPQRS", oPQRS, isUsuarioActivo, "", sError)
        Return If(sError = "", "OK", sError)
    End Function

    ''' <summary>
    ''' The PQR of the company with the consecutive number isID (OBVANEX_GETPQRS), or Nothing.
    ''' </summary>
    Public Function PQR_getPqrByID(ByVal isID As String) As PQRS
        Return ejecutarPQRS("OBVANEX_GETPQRS", New PQRS With {.Consecutivo = isID}, "", "", "")
    End Function

    Private Function ejecutarPQRS(ByVal sProcedimiento As String, ByVal oPQRS As PQRS, ByVal isUsuarioActivo As String,
                                  ByVal isUsuarioProceso As String, ByRef sError As String) As PQRS
        Dim xRta As XmlDocument = consultarXML(sProcedimiento, True, "@IDLORRINIX", gsIdKatios, "@CONSECUTIVO", oPQRS.Consecutivo,
                                               "@TDOC", oPQRS.TDoc, "@NDOC", oPQRS.NDoc, "@TEMA", oPQRS.Tema, "@DESCRIPCION", oPQRS.Descripcion,
                                               "@NUMEROFACTURA", oPQRS.NumeroFactura, "@ESTADO", oPQRS.Estado,
                                               "@USUARIOACTIVO", isUsuarioActivo, "@USUARIOPROCESO", isUsuarioProceso)
        If xRta Is Nothing OrElse xRta.SelectSingleNode("RESPUESTA/ERROR") IsNot Nothing Then
            sError = If(xRta Is Nothing, "Sin conexion", xRta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText)
            Return Nothing
        End If
        If xRta.SelectSingleNode("RESPUESTA/PQRS") Is Nothing Then Return Nothing
        Return New XmlSerializer(GetType(PQRS)).Deserialize(New StringReader(xRta.SelectSingleNode("RESPUESTA/PQRS").OuterXml))
    End Function

    ''' <summary>
    ''' Runs a text query or a procedure (bProcedimiento) with its parameters, given as name and value
    ''' pairs (Nothing goes as ""), and answers its RESPUESTA; Nothing without a connection, and
    ''' RESPUESTA/ERROR 10003 with the reason when the database refuses it.
    ''' </summary>
    Private Function consultarXML(ByVal sComando As String, ByVal bProcedimiento As Boolean, ByVal ParamArray aParametros() As String) As XmlDocument
        Dim lError As Long
        Dim sError As String = ""
        Dim oSQL As New GSQL(gsConexion)
        Dim oComando As SqlCommand = oSQL.crearComando(lError, sError)
        If oComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If
        oComando.CommandType = If(bProcedimiento, CommandType.StoredProcedure, CommandType.Text)
        oComando.CommandText = sComando
        For i As Integer = 0 To aParametros.Length - 1 Step 2
            oComando.Parameters.Add(aParametros(i), SqlDbType.VarChar, Math.Max(1, If(aParametros(i + 1), "").Length)).Value = If(aParametros(i + 1), "")
        Next
        Dim xRta As XmlDocument = oSQL.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sError)
        oSQL.closeConnection()
        If lError <> 0 Then
            xRta = New XmlDocument
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION/></RESPUESTA>")
            xRta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText = lError & sError
        End If
        Return xRta
    End Function

End Class
