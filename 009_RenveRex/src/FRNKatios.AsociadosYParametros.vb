Imports System.Data.SqlClient
Imports PrisaDex
Imports System.Xml
Imports System.Configuration


Partial Public Class FRNKatios

    Public Function getProcesoEATableroAct() As XmlDocument
        Dim lError As Long
        Dim lsError As String
        Dim g As Globales
        Dim loXmlResp As XmlDocument
        loXmlResp = New XmlDocument

        Dim loCmd As SqlCommand
        Dim loGSQL As GSQL
        Dim lsDatos As String
        lsDatos = ConfigurationManager.AppSettings("SQLSTR").ToString

        loGSQL = New GSQL(lsDatos)
        loCmd = loGSQL.crearComando(lError, lsError)

        If loCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        loCmd.CommandType = CommandType.StoredProcedure
        loCmd.CommandText = "SP_ProcesosEAACT"


        loXmlResp = loGSQL.sql_SeleccionRegistrosXMLExplicit(loCmd, lError, lsError, False)

        If lError <> 0 Then
            loXmlResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return loXmlResp

    End Function

    Public Function getProcesoEATablero() As XmlDocument
        Dim lError As Long
        Dim lsError As String
        Dim g As Globales
        Dim loXmlResp As XmlDocument
        loXmlResp = New XmlDocument

        Dim loCmd As SqlCommand
        Dim loGSQL As GSQL
        Dim lsDatos As String
        lsDatos = ConfigurationManager.AppSettings("SQLSTR").ToString

        loGSQL = New GSQL(lsDatos)
        loCmd = loGSQL.crearComando(lError, lsError)

        If loCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        loCmd.CommandType = CommandType.StoredProcedure
        loCmd.CommandText = "SP_ProcesosEABD"


        loXmlResp = loGSQL.sql_SeleccionRegistrosXMLExplicit(loCmd, lError, lsError, False)

        If lError <> 0 Then
            loXmlResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return loXmlResp
    End Function

    Public Function getOProcesoEA(ByVal oProceso As String) As ProcesosEA
        Dim oProcesoEA As NExportarA
        oProcesoEA = New NExportarA(gsConexion, gsIdKatios)
        Return oProcesoEA.getOProcesoEA(oProceso)
    End Function

    Public Sub updateProceso(ByVal oProceso As ProcesosEA)
        Dim oProcesoEA As NExportarA
        oProcesoEA = New NExportarA(gsConexion, gsIdKatios)
        oProcesoEA.updateProceso(oProceso)
    End Sub

    Public Function getEmpresasKatios() As XmlDocument
        Dim oProcesoEA As NExportarA
        oProcesoEA = New NExportarA(gsConexion, gsIdKatios)
        Return oProcesoEA.getEmpresasKatios()
    End Function

    Public Function migrarCrearKatiosBDOrigen(ByVal isIdKatiosOrigen As String, ByVal isKatiosDestino As String, ByVal isParametros As String) As XmlDocument
        Dim oProcesoEA As NExportarA
        oProcesoEA = New NExportarA(gsConexion, gsIdKatios)
        Return oProcesoEA.migrarCrearKatiosBDOrigen(isIdKatiosOrigen, isKatiosDestino, isParametros)
    End Function

    Public Function existeBD(ByVal isBDName As String) As String
        Dim oProcesoEA As NExportarA
        oProcesoEA = New NExportarA(gsConexion, gsIdKatios)
        Return oProcesoEA.existeBD(isBDName)
    End Function

    Public Function UpdateStatusServicio(ByVal idServicio As String, ByVal numHilos As Integer, ByVal errDescripcion As String, ByVal dFechaAct As Date) As XmlDocument
        Dim oProcesoEA As NExportarA
        oProcesoEA = New NExportarA(gsConexion, gsIdKatios)
        Return oProcesoEA.UpdateStatusServicio(idServicio, numHilos, errDescripcion, dFechaAct)
    End Function

    Public Function UpdateStatusCtivosDiario(ByVal dFechaAct As Date) As XmlDocument
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lTotalCtivos As Integer = 0
        Dim lEstCtivos As Integer = 0
        Dim strsql As String
        Dim lError As Long
        Dim lsError As String = ""
        Dim loResp As XmlDocument = New XmlDocument
        Dim oProcesoEA As NExportarA
        oProcesoEA = New NExportarA(gsConexion, gsIdKatios)

        strsql = "select Valor  from CtivosxFondo where CodCtivo ='10003'"
        lTotalCtivos = CInt(loGSQL.sql_SeleccionValor(strsql, lError, lsError))

        strsql = "select max(iddiario) as maximo from Diario "
        lEstCtivos = CInt(loGSQL.sql_SeleccionValor(strsql, lError, lsError))

        If lEstCtivos = lTotalCtivos Then
            Return oProcesoEA.UpdateStatusServicio("CTIVO_DIARIO", 0, "Error Ctivos Iguales", dFechaAct)
        End If

        Return oProcesoEA.UpdateStatusServicio("CTIVO_DIARIO", 0, "EXITO", dFechaAct)
    End Function

    Public Function get_Asociados() As XmlDocument
        Dim lError As Long
        Dim lsError As String
        Dim g As Globales
        Dim lsSQL As String

        Dim loGSQL As GSQL = New GSQL(gsConexion)
        lsError = ""
        lsSQL = ""
        Dim loResp As XmlDocument = New XmlDocument
        g = Globales.GetInstance()

        lsSQL = "SELECT * FROM AsociadosxFondo "
        lsSQL = lsSQL + " where IdKatios='" + Idkatios + "'"
        lsSQL = lsSQL + "FOR XML AUTO, TYPE"

        loResp = loGSQL.sql_SeleccionRegistrosXML(lsSQL, lError, lsError)
        Return loResp
    End Function

    Public Function get_AsociadoxID(ByVal sTDoc As String, ByVal sNDoc As String) As Persona
        Dim oNProducto As NPersona = New NPersona(gsConexion, gsIdKatios)

        Return oNProducto.empresa_get_AsociadoxID(sTDoc, sNDoc)
    End Function


    Public Function get_AsociadosxGrupo(ByVal sGrupo As String) As List(Of Asociados)
        Dim oNProducto As NAsociado = New NAsociado(gsConexion, gsIdKatios)

        Return oNProducto.AsociadosxGrupo(sGrupo)
    End Function

    Public Function get_PlantillasXAsociado(ByVal sGrupo As String) As List(Of PlantillaxAsociado)
        Dim oNProducto As NAsociado = New NAsociado(gsConexion, gsIdKatios)

        Return oNProducto.PlantillasXAsociado(sGrupo)
    End Function

    Public Function ActualizarAsociado(ByVal asociados As Asociados, ByVal isNoDoc As String, ByVal isTDoc As String) As XmlDocument
        Dim lError As Long
        Dim lsError As String
        Dim g As Globales
        Dim lsSQL As String
        Dim lbCreado As Boolean
        Dim loGSQL As GSQL = New GSQL(gsConexion)

        lsError = ""
        lsSQL = ""
        Dim loResp As XmlDocument = New XmlDocument
        g = Globales.GetInstance()

        lsSQL = "UPDATE DetalleAsociados SET "
        lsSQL = lsSQL + "IdKatios = @IdKatios,"
        lsSQL = lsSQL + "TDoc = @TDoc,"
        lsSQL = lsSQL + "NDoc = @NDoc,"
        lsSQL = lsSQL + "TipoAsociado = @TipoAsociado,"
        lsSQL = lsSQL + "DN1 = @DN1,"
        lsSQL = lsSQL + "DN2 = @DN2,"
        lsSQL = lsSQL + "DN3 = @DN3,"
        lsSQL = lsSQL + "DN4 = @DN4,"
        lsSQL = lsSQL + "DN5 = @DN5,"
        lsSQL = lsSQL + "DS1 = @DS1,"
        lsSQL = lsSQL + "DS2 = @DS2,"
        lsSQL = lsSQL + "DS3 = @DS3,"
        lsSQL = lsSQL + "DS4 = @DS4,"
        lsSQL = lsSQL + "DS5 = @DS5,"
        lsSQL = lsSQL + "Estado = @Estado "
        lsSQL = lsSQL + "WHERE "
        lsSQL = lsSQL + "TDoc = @TDocAnt AND "
        lsSQL = lsSQL + "NDoc = @NDocAnt AND "
        lsSQL = lsSQL + "IdKatios = @IdKatios "

        lbCreado = ejecutarSentenciaAsociado(loGSQL, lsSQL, asociados, isTDoc, isNoDoc, lError, lsError)

        If lbCreado Then
            loResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loResp.LoadXml("<RESPUESTA><ERROR>12</ERROR></RESPUESTA>")
        End If

        Return loResp
    End Function

    Public Function adicionarAsociado(ByVal asociados As Asociados) As XmlDocument
        Dim lError As Long
        Dim lsError As String
        Dim g As Globales
        Dim lsSQL As String
        Dim lbCreado As Boolean
        Dim loGSQL As GSQL = New GSQL(gsConexion)

        lsError = ""
        lsSQL = ""
        Dim loResp As XmlDocument = New XmlDocument
        g = Globales.GetInstance()

        lsSQL = "INSERT INTO DetalleAsociados(IdKatios, TDoc, NDoc,TipoAsociado, DN1, DN2,DN3,DN4,DN5,DS1,DS2,DS3,DS4,DS5,Estado)"
        lsSQL = lsSQL + "values("
        lsSQL = lsSQL + "@IdKatios,"
        lsSQL = lsSQL + "@TDoc,"
        lsSQL = lsSQL + "@NDoc,"
        lsSQL = lsSQL + "@TipoAsociado,"
        lsSQL = lsSQL + "@DN1,"
        lsSQL = lsSQL + "@DN2,"
        lsSQL = lsSQL + "@DN3,"
        lsSQL = lsSQL + "@DN4,"
        lsSQL = lsSQL + "@DN5,"
        lsSQL = lsSQL + "@DS1,"
        lsSQL = lsSQL + "@DS2,"
        lsSQL = lsSQL + "@DS3,"
        lsSQL = lsSQL + "@DS4,"
        lsSQL = lsSQL + "@DS5,"
        lsSQL = lsSQL + "@Estado)"


        lbCreado = ejecutarSentenciaAsociado(loGSQL, lsSQL, asociados, Nothing, Nothing, lError, lsError)

        If lbCreado Then
            loResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loResp.LoadXml("<RESPUESTA><ERROR>12</ERROR></RESPUESTA>")
        End If

        Return loResp
    End Function

    Private Function ejecutarSentenciaAsociado(ByVal loGSQL As GSQL, ByVal isSQL As String, ByVal asociados As Asociados, ByVal isTDocAnt As String, ByVal isNoDocAnt As String, ByRef lError As Long, ByRef lsError As String) As Boolean
        Dim loCmd As SqlCommand = loGSQL.crearComando(lError, lsError)
        If loCmd Is Nothing Then
            loGSQL.closeConnection()
            Return False
        End If
        Try
            If loCmd.Connection.State <> ConnectionState.Open Then
                loCmd.Connection.Open()
            End If
            loCmd.CommandType = CommandType.Text
            loCmd.CommandText = isSQL
            loCmd.Parameters.AddWithValue("@IdKatios", If(CStr(Idkatios), ""))
            loCmd.Parameters.AddWithValue("@TDoc", If(CStr(asociados.TipoDoc), ""))
            loCmd.Parameters.AddWithValue("@NDoc", If(CStr(asociados.NoDoc), ""))
            loCmd.Parameters.AddWithValue("@TipoAsociado", "000" & CStr(asociados.TipoAsociado))
            loCmd.Parameters.AddWithValue("@DN1", If(CStr(asociados.DN1), ""))
            loCmd.Parameters.AddWithValue("@DN2", If(CStr(asociados.DN2), ""))
            loCmd.Parameters.AddWithValue("@DN3", If(CStr(asociados.DN3), ""))
            loCmd.Parameters.AddWithValue("@DN4", If(CStr(asociados.DN4), ""))
            loCmd.Parameters.AddWithValue("@DN5", If(CStr(asociados.DN5), ""))
            loCmd.Parameters.AddWithValue("@DS1", If(CStr(asociados.DS1), ""))
            loCmd.Parameters.AddWithValue("@DS2", If(CStr(asociados.DS2), ""))
            loCmd.Parameters.AddWithValue("@DS3", If(CStr(asociados.DS3), ""))
            loCmd.Parameters.AddWithValue("@DS4", If(CStr(asociados.DS4), ""))
            loCmd.Parameters.AddWithValue("@DS5", If(CStr(asociados.DS5), ""))
            loCmd.Parameters.AddWithValue("@Estado", If(CStr(asociados.Estado), ""))
            If isTDocAnt IsNot Nothing OrElse isNoDocAnt IsNot Nothing Then
                loCmd.Parameters.AddWithValue("@TDocAnt", If(isTDocAnt, ""))
                loCmd.Parameters.AddWithValue("@NDocAnt", If(isNoDocAnt, ""))
            End If
            loCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            lError = 1
            lsError = ex.Message
            Return False
        Finally
            loGSQL.closeConnection()
        End Try
    End Function

    Public Function getAsociadoxFondo(ByVal nombreP As String) As String
        Dim lError As Long
        Dim lsError As String
        Dim lsDatos As String
        lsDatos = getEmpresaBDat()
        Dim loGSQL As GSQL = New GSQL(lsDatos)
        Dim lsQuery As Object
        Dim lsResultado As String
        lsQuery = "  select asociados from ProductosxFondo where IdKatios = '" & Idkatios & "' and Nombre ='" & Replace(nombreP, "'", "''") & "'"
        lsResultado = loGSQL.sql_SeleccionValor(CStr(lsQuery), lError, lsError)
        Return lsResultado
    End Function

    Public Function get_IDEmpresasAsociadas(ByVal isDescripcion As String)
        Dim lError As Long
        Dim lsError As String
        Dim loGSQL As GSQL
        loGSQL = New GSQL(gsConexion)
        Dim loCmd As SqlCommand
        Dim loParams As New SqlParameter
        loCmd = loGSQL.crearTransaccion(lError, lsError)
        Dim lsSQL As String
        Dim lsValor As String


        If loCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lsSQL = "SELECT LTRIM(RTRIM(IdKatios)) as Empresa FROM  Katios K  WHERE Empresa = '" + Replace(isDescripcion, "'", "''") + "'"
        loCmd.CommandText = "SELECT LTRIM(RTRIM(IdKatios)) as Empresa FROM  Katios K  WHERE Empresa = '" + Replace(isDescripcion, "'", "''") + "'"
        lsValor = loGSQL.sql_SeleccionValor(lsSQL, loCmd, lError, lsError)

        If lError = 0 Then
            loCmd.Transaction.Commit()
            loGSQL.closeConnection()
        Else
            loCmd.Transaction.Rollback()
            loGSQL.closeConnection()
        End If
        Return lsValor
    End Function

    Public Function get_ParametrosxDescripcion(ByVal grupo As String, ByVal isAplicacion As Boolean, ByVal sDescripcion As String) As String
        Dim lError As Long
        Dim lsError As String
        Dim lsDatos As String
        Dim lsQuery As String

        lsDatos = getEmpresaBDat()
        Dim loGSQL As GSQL = New GSQL(lsDatos)
        Dim lsResultado As String
        lsQuery = "SELECT Nivel FROM TBLParametros with(nolock)"

        If grupo <> "" Then
            lsQuery = lsQuery + "WHERE grupo = '" + Replace(grupo, "'", "''") + "' and Descripcion='" + Replace(sDescripcion, "'", "''") + "' "
            If isAplicacion Then
                lsQuery += "And IDKatios = 'OBRILIO' "
            Else
                lsQuery = lsQuery + "And IDKatios = '" + gsIdKatios + "' "
            End If
        End If


        lsResultado = loGSQL.sql_SeleccionValor(lsQuery, lError, lsError)
        Return lsResultado

    End Function

    Public Function get_Parametros(ByVal grupo As String, ByVal isAplicacion As Boolean, ByVal bOrden As Boolean) As XmlDocument
        Dim lError As Long
        Dim lsError As String
        Dim lsDatos As String
        Dim lsQuery As String

        lsDatos = getEmpresaBDat()
        Dim loGSQL As GSQL = New GSQL(lsDatos)
        Dim loResp As XmlDocument = New XmlDocument
        lsQuery = "SELECT * FROM TBLParametros with(nolock)"

        If grupo <> "" Then
            lsQuery = lsQuery + "WHERE grupo = '" + Replace(grupo, "'", "''") + "' "
            If isAplicacion Then
                lsQuery += "And IDKatios = 'OBRILIO' "
            Else
                lsQuery = lsQuery + "And IDKatios = '" + gsIdKatios + "' "
            End If
        End If

        If bOrden Then
            lsQuery += " ORDER BY Descripcion FOR XML AUTO, TYPE"
        Else
            lsQuery += " ORDER BY Grupo,Nivel FOR XML AUTO, TYPE"
        End If

        loResp = loGSQL.sql_SeleccionRegistrosXML(lsQuery, lError, lsError)
        Return loResp

    End Function

    Public Function get_ParametrosNovedad(ByVal grupo As String, ByVal isCodigoPag As String) As XmlDocument
        Dim lError As Long
        Dim lsError As String
        Dim lsDatos As String
        Dim lsQuery As String

        lsDatos = getEmpresaBDat()
        Dim loGSQL As GSQL = New GSQL(lsDatos)
        Dim loResp As XmlDocument = New XmlDocument

        lsQuery = "DECLARE @Niveles AS VARCHAR(500) " +
            "SELECT @Niveles = Niveles FROM TipoNovedad tn WITH(NOLOCK) WHERE tn.IdKatios = '" & Idkatios & "' AND tn.CodigoPagaduria = '" & Replace(isCodigoPag, "'", "''") & "' " +
            "SELECT * FROM TBLParametros tbl WITH(NOLOCK) " +
            "WHERE tbl.Grupo = '" + Replace(grupo, "'", "''") + "' " +
            "AND tbl.Nivel IN (SELECT VALUE FROM SPLIT(',',@Niveles)) " +
            "FOR XML AUTO, TYPE"

        loResp = loGSQL.sql_SeleccionRegistrosXML(lsQuery, lError, lsError)
        Return loResp

    End Function

    Public Function exportarPlantilla(ByVal Codigo As String) As XmlDocument

        Dim lError As Long
        Dim lsError As String
        Dim g1 As Globales
        Dim lsSQL As String

        Dim loResp As XmlDocument = New XmlDocument
        Dim loResp2 As XmlDocument = New XmlDocument
        Dim loParams As New SqlParameter
        g1 = Globales.GetInstance()

        Dim arrDatosExcelCredito As New List(Of Object)
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        g1 = Globales.GetInstance()

        Dim oDrCredito As DataRow

        lsSQL = "SP_CuentasPrestamosUsuario'" & Trim(Idkatios) & "'"
        Dim oDtCredito As DataTable = loGSQL.sql_SeleccionValorDr(lsSQL, lError, lsError)
        Dim arrCreditoPlant As New List(Of String)

        Dim srutaplanti As String = "C:\Desarrollo\BD\Docs\PlantillaDC"
        Dim snombrearchivoplanti As String = "PL" & Codigo
        Dim sresp As String = String.Empty

        If aoStorage.existeDirectorio("Docs\PlantillaDC", sresp) Then
            srutaplanti = sresp
        End If


        If System.IO.File.Exists(srutaplanti & "\" & snombrearchivoplanti & ".txt") Then
            System.IO.File.Delete(srutaplanti & "\" & snombrearchivoplanti & ".txt")
        End If

        For Each oDrCredito In oDtCredito.Rows

            arrCreditoPlant = New List(Of String)
            For Each oDc As DataColumn In oDtCredito.Columns

                arrCreditoPlant.Add(Convert.ToString(oDrCredito.Item(oDc)))

            Next
            procesarRegistro(arrCreditoPlant, ",", Codigo, srutaplanti & "\" & snombrearchivoplanti)

            arrDatosExcelCredito.Add(arrCreditoPlant)
        Next
        ''solidarios
        Dim oDtSolidario As New DataTable
        g1 = Globales.GetInstance()

        lsSQL = "SP_Solidarios'" & Trim(Idkatios) & "'"
        oDtSolidario = loGSQL.sql_SeleccionValorDr(lsSQL, lError, lsError)
        Dim oDrSolidarios As DataRow
        Dim ArrStringData As New List(Of String)
        Dim arrSolidariosDatos As New List(Of Object)


        Dim srutaplantisol As String = "C:\Desarrollo\BD\Docs\PlantillaDC"
        Dim snombrearchivoplantiSol As String = "PLS" & Codigo

        If aoStorage.existeDirectorio("\Docs\PlantillaDC", sresp) Then
            srutaplantisol = sresp
        End If


        If System.IO.File.Exists(srutaplantisol & "\" & snombrearchivoplantiSol & ".txt") Then
            System.IO.File.Delete(srutaplantisol & "\" & snombrearchivoplantiSol & ".txt")
        End If

        For Each oDrSolidarios In oDtSolidario.Rows


            ArrStringData = New List(Of String)

            For Each oDs As DataColumn In oDtSolidario.Columns
                ArrStringData.Add(Convert.ToString(oDrSolidarios.Item(oDs)))
            Next

            procesarRegistro(ArrStringData, ",", Codigo, srutaplantisol & "\" & snombrearchivoplantiSol)
            arrSolidariosDatos.Add(ArrStringData)

        Next


        Dim srutaplantiad As String = "C:\Desarrollo\BD\Docs\PlantillaDC"
        Dim snombrearchivoplantiAd As String = "PLP" & Codigo

        If aoStorage.existeDirectorio("Docs\PlantillaDC", sresp) Then
            srutaplantiad = sresp
        End If


        If System.IO.File.Exists(srutaplantiad & "\" & snombrearchivoplantiAd & ".txt") Then
            System.IO.File.Delete(srutaplantiad & "\" & snombrearchivoplantiAd & ".txt")
        End If


        Dim xmlDocumentAsoc As New XmlDocument()
        Dim sscadena As String = ""
        Dim nodestexto As XmlNodeList
        Dim xmlnsmgr As XmlNamespaceManager

        Dim snombreidpres As String = String.Empty


        Dim loRespP As XmlDocument = New XmlDocument

        Dim stringvalores1 As String
        Dim arrValoresAdicionales As New List(Of String)

        Dim arrValoresCampAdicionales As New List(Of Object)

        Dim snombreidprest As String
        Dim path1 As String

        loRespP = loGSQL.sql_SeleccionRegistrosXMLExplicit(" select IdPrestamo,descripcion from prestamos PRE" & vbTab & "inner join personas PER on PRE.IdCliente=per.NDoc and per.IdKatios=pre.IdKatios where PRE.IdKatios='" & Idkatios & "' and PRE.IdEstado<>'CREADO' for xml auto", lError, lsError)
        Dim nodoprest1 As XmlNode = loRespP.SelectSingleNode("/RESPUESTA/PRE")

        For i As Integer = 0 To loRespP.SelectNodes("RESPUESTA/PRE").Count - 1

            nodoprest1 = loRespP.SelectNodes("RESPUESTA/PRE")(i)
            snombreidprest = Trim(nodoprest1.Attributes(1).InnerText)

            path1 = "Notas\" & Idkatios & "\" & snombreidprest & ".Xml"

            If aoStorage.existe(path1, sscadena) Then
                xmlDocumentAsoc = aoStorage.getXML(path1, sscadena)


                If Not xmlDocumentAsoc Is Nothing Then
                    xmlnsmgr = New XmlNamespaceManager(xmlDocumentAsoc.NameTable)
                    xmlnsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")

                    nodestexto = xmlDocumentAsoc.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Adicionales']/ss:Table/ss:Row", xmlnsmgr)

                    stringvalores1 = stringvalores1 + "<ADICIONALES>"

                    For Each nodetexto As Object In nodestexto

                        Dim scampoSol As String = ""
                        Dim svalor As String = ""

                        Try
                            If Not nodetexto.ChildNodes(0) Is Nothing Then

                                scampoSol = CStr(nodetexto.ChildNodes(0).ChildNodes(0).InnerText & " : ")
                            End If

                            If Not nodetexto.ChildNodes(1) Is Nothing Then


                                scampoSol = scampoSol + (nodetexto.ChildNodes(1).ChildNodes(0).InnerText & ",")
                            End If
                            arrValoresAdicionales.Add(scampoSol)

                        Catch ex As Exception

                        End Try
                    Next
                End If

            End If

        Next
        procesarRegistro(arrValoresAdicionales, ",", Codigo, srutaplantiad & "\" & snombrearchivoplantiAd)

        arrValoresCampAdicionales.Add(arrValoresAdicionales)


        ''concatenar
        ga_pt_escribirLineaExcelg(arrDatosExcelCredito, arrSolidariosDatos, arrValoresCampAdicionales, srutaplanti & "\" & snombrearchivoplanti)
        loResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Return loResp

    End Function

End Class
