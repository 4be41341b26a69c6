' Reads configuration from SQL Server stored procedures and returns each result as an XmlDocument.
' Every public function follows the same steps: build a GSQL wrapper over a connection string, get
' a command from crearComando, set the procedure name and parameters, then run it through
' sql_SeleccionRegistrosXMLExplicit, which returns the document and reports an error code through
' lError. Most calls are scoped by the instance values gsConexion and Idkatios. When no command
' can be created, the connection is closed and Nothing is returned; when lError is nonzero, the
' result becomes a fixed RESPUESTA document with ERROR 10. obtenerSECDocPerfilCarp runs its
' procedure twice and merges the two results.
Imports Fachada.Storage.SQL
Imports System.Xml
Imports System.Management
Imports System.Configuration
Imports Fachada.Storage.Misc
Imports WE7EncCLV

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the rows of SP_GetOficinasComerciales for the document type and number given, scoped
    ''' to this instance's Idkatios, as XML. It returns Nothing if no command could be created, and
    ''' the ERROR 10 document if execution fails.
    ''' </summary>
    Public Function obtenerOficinasAsociadasComerciales(isTDoc As String, isNDoc As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        ' crearComando reports failure by returning Nothing and filling lError and sError by
        ' reference; neither value is read on that path.
        oSqlComand = oDb.crearComando(lError, sError)

        ' The connection is closed here before returning Nothing, so callers must check for
        ' Nothing as well as for the ERROR 10 document.
        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_GetOficinasComerciales"

        ' Idkatios comes from the class instance rather than the caller, so every query from this
        ' method is limited to that instance's value.
        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParameter.Value = isTDoc

        oParameter = oSqlComand.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParameter.Value = isNDoc

        ' The final False is passed by every method here except obtenerSECDocPerfilCarp, which
        ' passes True.
        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        ' The document returned by the call is reused and overwritten, so the caller gets only the
        ' fixed code 10 and text, not sError.
        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Same flow as obtenerOficinasAsociadasComerciales, but runs SP_GetCargosAsociados with the
    ''' same three parameters.
    ''' </summary>
    Public Function obtenerCargosAsociados(isTDoc As String, isNDoc As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_GetCargosAsociados"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParameter.Value = isTDoc

        oParameter = oSqlComand.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParameter.Value = isNDoc

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function

    Public Function obtenerSECProcesosPerfil(ByVal sPerfil As String, ByVal sTipo As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_GETProcesosEmpresaV2"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oParameter = oSqlComand.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParameter.Value = sTipo

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function

    ''' <summary>
    ''' Runs SP_SECActividadesPerfil for sPerfil within Idkatios; the success result is returned
    ''' exactly as the query produced it, with no RESPUESTA wrapper.
    ''' </summary>
    Public Function obtenerSECActividadesPerfil(ByVal sPerfil As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECActividadesPerfil"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function

    ''' <summary>
    ''' Runs SP_SECProcesosExpPerfil with the same two parameters and the same error handling as
    ''' obtenerSECActividadesPerfil.
    ''' </summary>
    Public Function obtenerSECProcesosExpPerfil(ByVal sPerfil As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECProcesosExpPerfil"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Runs SP_SECCauPerfilCarp for sPerfil and returns its XML unchanged on success.
    ''' </summary>
    Public Function obtenerSECCauPerfilCarp(ByVal sPerfil As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECCauPerfilCarp"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function

    ''' <summary>
    ''' Builds a result from two runs of SP_SECDocPerfilCarp. The first run has empty state values.
    ''' If sEstado and sSubEstado are both non-blank, a second run with those values replaces
    ''' matching sub-options. sEntidad and sTipoEntidad are comma-separated lists paired by
    ''' position.
    ''' </summary>
    Public Function obtenerSECDocPerfilCarp(ByVal sPerfil As String, ByVal sEntidad As String, ByVal sTipoEntidad As String, ByVal sEstado As String, ByVal sSubEstado As String) As XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim oResultado As New XmlDocument
        Dim oResultado1o As New XmlDocument
        Dim oI18N As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim iNumNodos As Long
        Dim sEtiqueta As String
        Dim sTipoEtiqueta As String
        Dim oNodeOp1o As XmlNode
        Dim oNodeOp2o As XmlNode

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECDocPerfilCarp"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oParameter = oSqlComand.Parameters.Add("@Entidad", SqlDbType.VarChar)
        oParameter.Value = sEntidad

        ' The first run always sends empty @Estado and @SubEstado, whatever the caller passed, so
        ' it produces the base tree that the second run may override.
        oParameter = oSqlComand.Parameters.Add("@Estado", SqlDbType.VarChar)
        oParameter.Value = String.Empty

        oParameter = oSqlComand.Parameters.Add("@SubEstado", SqlDbType.VarChar)
        oParameter.Value = String.Empty

        oParameter = oSqlComand.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
        oParameter.Value = sTipoEntidad

        ' This call passes True as the final argument, unlike the other queries here; the same
        ' value is used for the second run.
        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, True)
        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            ' A blank value in either field is enough to skip the second run, so the base result
            ' is returned as is. Clearing the two locals does not change that result.
            If sEstado.Trim.Equals(String.Empty) OrElse sSubEstado.Trim.Equals(String.Empty) Then
                sEstado = String.Empty
                sSubEstado = String.Empty
            Else
                ' The same command is reused, so its parameters must be cleared first; otherwise
                ' adding @IdKatios and the others again would give the command duplicate parameter
                ' names.
                oSqlComand.Parameters.Clear()

                oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
                oSqlComand.CommandText = "SP_SECDocPerfilCarp"

                oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                oParameter.Value = Idkatios

                oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
                oParameter.Value = sPerfil

                oParameter = oSqlComand.Parameters.Add("@Entidad", SqlDbType.VarChar)
                oParameter.Value = sEntidad

                oParameter = oSqlComand.Parameters.Add("@Estado", SqlDbType.VarChar)
                oParameter.Value = sEstado

                oParameter = oSqlComand.Parameters.Add("@SubEstado", SqlDbType.VarChar)
                oParameter.Value = sSubEstado

                oParameter = oSqlComand.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
                oParameter.Value = sTipoEntidad

                ' If this second run fails, the merge is skipped and the base result from the
                ' first run is returned without an error document.
                oResultado1o = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, True)
                If lError = 0 Then
                    ' Entities and types are matched by position, so the lists must have the same
                    ' number of items. For example, "A,B" with "X,Y" gives pairs A/X and B/Y,
                    ' while "A,B" with "X" skips the merge entirely.
                    If sEntidad.Split(",").Length = sTipoEntidad.Split(",").Length Then
                        ' Each iteration splits both strings again; iNumNodos runs from 0 to the
                        ' item count minus 1.
                        For iNumNodos = 0 To sEntidad.Split(",").Length - 1
                            sEtiqueta = sEntidad.Split(",")(iNumNodos)
                            sTipoEtiqueta = sTipoEntidad.Split(",")(iNumNodos)
                            ' Empty items are skipped, so "A,,B" with "X,,Y" merges only A/X and
                            ' B/Y.
                            If Not sEtiqueta.Trim.Equals(String.Empty) AndAlso Not sTipoEtiqueta.Trim.Equals(String.Empty) Then
                                ' translate upper-cases only the ASCII letters of @ID, and the
                                ' token is upper-cased but not trimmed. This makes the match
                                ' case-insensitive but sensitive to spaces: "A, B" looks for " B".
                                ' The node is MENU/OPCION with the entity ID, then its child
                                ' OPCION with the type ID.
                                oNodeOp1o = oResultado.SelectSingleNode("//MENU/OPCION [translate(@ID,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & sEtiqueta.ToUpper & "']/OPCION [translate(@ID,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & sTipoEtiqueta.ToUpper & "']")
                                ' The same XPath runs against the second result, so both trees are
                                ' searched with the same entity and type pair.
                                oNodeOp2o = oResultado1o.SelectSingleNode("//MENU/OPCION [translate(@ID,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & sEtiqueta.ToUpper & "']/OPCION [translate(@ID,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & sTipoEtiqueta.ToUpper & "']")
                                ' The base node is replaced only when the second result has this
                                ' node and it holds at least one OPCION child; an empty node from
                                ' the second run leaves the base one in place.
                                If Not oNodeOp2o Is Nothing AndAlso Not oNodeOp2o.SelectNodes("OPCION").Count <= 0 Then
                                    If Not oNodeOp1o Is Nothing Then
                                        ' The old child is removed from its entity parent before
                                        ' the new one is added, so the entity does not end up with
                                        ' two nodes for the same type.
                                        oResultado.SelectSingleNode("//MENU/OPCION [translate(@ID,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & sEtiqueta.ToUpper & "']").RemoveChild(oNodeOp1o)
                                    End If
                                    ' ImportNode(oNodeOp2o, True) makes a deep copy owned by
                                    ' oResultado, which AppendChild requires because the node
                                    ' belongs to another document. The copy goes at the end, so
                                    ' the replaced type moves after its siblings.
                                    oResultado.SelectSingleNode("//MENU/OPCION [translate(@ID,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & sEtiqueta.ToUpper & "']").AppendChild(oResultado.ImportNode(oNodeOp2o, True))
                                End If
                            End If
                        Next
                    End If
                End If

            End If
        End If

        Return oResultado
    End Function

    ''' <summary>
    ''' Runs SP_SECCausalesPerfilConf for sPerfil within Idkatios, with the same Nothing and ERROR
    ''' 10 paths as the other single-query methods.
    ''' </summary>
    Public Function obtenerSECCausalesPerfilConf(ByVal sPerfil As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECCausalesPerfilConf"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Runs SP_SECDocPerfilConf for sPerfil; on success the query's document is returned unchanged.
    ''' </summary>
    Public Function obtenerSECDocPerfilConf(ByVal sPerfil As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECDocPerfilConf"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Runs SP_SECFiltroPerfilConf for sPerfil under the same pattern and error handling.
    ''' </summary>
    Public Function obtenerSECFiltroPerfilConf(ByVal sPerfil As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECFiltroPerfilConf"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Runs SP_SECCauPerfilConf for sPerfil; it differs from obtenerSECCausalesPerfilConf only in
    ''' the procedure it calls.
    ''' </summary>
    Public Function obtenerSECCauPerfilConf(ByVal sPerfil As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECCauPerfilConf"

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Chooses one of three procedures based on sTipo, then sends the same three parameters
    ''' (Idkatios, sIdAplicacion, sPerfil) to whichever is chosen.
    ''' </summary>
    Public Function obtenerSECOpcionesConf(ByVal sIdAplicacion As String, ByVal sPerfil As String, ByVal sTipo As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure

        ' The comparison trims but is case-sensitive, so "BOTONES " selects the button procedure
        ' while "botones" falls through to SP_SECOpcionesMenuConf. A Nothing sTipo raises an
        ' exception here, because Trim is called before any check.
        If sTipo.Trim.Equals("BOTONES") Then : oSqlComand.CommandText = "SP_SECOpcionesMenuConfBtn"
        ElseIf sTipo.Trim.Equals("FINANCIERO") Then : oSqlComand.CommandText = "SP_SECFinancieroConf"
        Else
            oSqlComand.CommandText = "SP_SECOpcionesMenuConf"
        End If

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@IdAplicacion", SqlDbType.VarChar)
        oParameter.Value = sIdAplicacion

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Like obtenerSECOpcionesConf but with only two choices: "BOTONES", checked after Trim and
    ''' case-sensitive, selects the button procedure, and any other value selects
    ''' SP_SECOpcionesMenuConfGeneral.
    ''' </summary>
    Public Function obtenerSECOpcionesConfGeneral(ByVal sIdAplicacion As String, ByVal sPerfil As String, ByVal sTipo As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure

        ' sTipo must not be Nothing, because Trim is called on it directly.
        If sTipo.Trim.Equals("BOTONES") Then : oSqlComand.CommandText = "SP_SECOpcionesMenuConfGeneralBtn"
        Else
            oSqlComand.CommandText = "SP_SECOpcionesMenuConfGeneral"
        End If

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@IdAplicacion", SqlDbType.VarChar)
        oParameter.Value = sIdAplicacion

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Returns the options for one form (sIdForma) of an application and sPerfil. Unlike the
    ''' methods above, a successful result is wrapped in a RESPUESTA element with ERROR 0.
    ''' </summary>
    Public Function obtenerSECOpcionesPag(ByVal sIdAplicacion As String, ByVal sIdForma As String, ByVal sPerfil As String, ByVal sTipo As String) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure

        ' This check accepts Nothing and ignores case, so "financiero" and " Financiero " both
        ' select SP_SECFinancierosPag, and Nothing selects SP_SECOpcionesMenuPag.
        If sTipo IsNot Nothing AndAlso sTipo.Trim.ToUpper.Equals("FINANCIERO") Then
            oSqlComand.CommandText = "SP_SECFinancierosPag"
        ElseIf sTipo IsNot Nothing AndAlso sTipo.Trim.ToUpper.Equals("CAPTURAS") Then
            oSqlComand.CommandText = "SP_SECCapturas"
        Else
            oSqlComand.CommandText = "SP_SECOpcionesMenuPag"
        End If

        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@IdAplicacion", SqlDbType.VarChar)
        oParameter.Value = sIdAplicacion

        oParameter = oSqlComand.Parameters.Add("@IdForma", SqlDbType.VarChar)
        oParameter.Value = sIdForma

        oParameter = oSqlComand.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParameter.Value = sPerfil

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            ' The query's root element is placed inside a success envelope. For example, a result
            ' whose root is <X/> becomes <RESPUESTA><ERROR>0</ERROR><X/></RESPUESTA>, so callers
            ' read ERROR the same way on both paths.
            oResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + oResultado.DocumentElement.OuterXml + "</RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Queries SP_SECOpciones using five category values plus sTipo and bForma. It is the only
    ''' method here that uses neither gsConexion nor Idkatios, and it wraps a successful result in
    ''' RESPUESTA with ERROR 0.
    ''' </summary>
    Public Function obtenerSECOpciones(ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal bForma As Boolean) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As GSQL
        Dim oParameter As SqlClient.SqlParameter
        Dim sError As String

        ' The connection string is read from the SQLSTR application setting. If that key is
        ' missing, AppSettings returns Nothing and calling ToString on it throws.
        oDb = New GSQL(System.Configuration.ConfigurationManager.AppSettings("SQLSTR").ToString)
        oParameter = New SqlClient.SqlParameter

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECOpciones"

        ' The category values are sent as SqlDbType.Char rather than VarChar.
        oParameter = oSqlComand.Parameters.Add("@Cat1", SqlDbType.Char)
        oParameter.Value = sCat1

        oParameter = oSqlComand.Parameters.Add("@Cat2", SqlDbType.Char)
        oParameter.Value = sCat2

        oParameter = oSqlComand.Parameters.Add("@Cat3", SqlDbType.Char)
        oParameter.Value = sCat3

        oParameter = oSqlComand.Parameters.Add("@Cat4", SqlDbType.Char)
        oParameter.Value = sCat4

        oParameter = oSqlComand.Parameters.Add("@Cat5", SqlDbType.Char)
        oParameter.Value = sCat5

        oParameter = oSqlComand.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParameter.Value = sTipo

        ' bForma is sent as the text "TRUE" or "FALSE", not as a bit value, so the procedure
        ' receives it as a string.
        oParameter = oSqlComand.Parameters.Add("@Forma", SqlDbType.VarChar)
        If bForma Then
            oParameter.Value = "TRUE"
        Else
            oParameter.Value = "FALSE"
        End If

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            ' On success the root element is wrapped in the same way as in obtenerSECOpcionesPag,
            ' so both methods give callers the same RESPUESTA/ERROR layout.
            oResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + oResultado.DocumentElement.OuterXml + "</RESPUESTA>")
        End If

        Return oResultado
    End Function


    ''' <summary>
    ''' Same inputs and result envelope as obtenerSECOpciones, but it connects through gsConexion
    ''' and runs SP_SECOpcionesEmp, scoped by Idkatios.
    ''' </summary>
    Public Function obtenerSECOpcionesEmpresa(ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal bForma As Boolean) As XmlDocument
        Dim lError As Long
        Dim oResultado As New XmlDocument
        Dim oSqlComand As SqlClient.SqlCommand
        Dim oDb As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim sError As String

        oSqlComand = oDb.crearComando(lError, sError)

        If oSqlComand Is Nothing Then
            oDb.closeConnection()
            Return Nothing
        End If

        oSqlComand.CommandType = System.Data.CommandType.StoredProcedure
        oSqlComand.CommandText = "SP_SECOpcionesEmp"

        ' Here @IdKatios and @Tipo are declared as Char, while the other methods send these values
        ' as VarChar.
        oParameter = oSqlComand.Parameters.Add("@IdKatios", SqlDbType.Char)
        oParameter.Value = Idkatios

        oParameter = oSqlComand.Parameters.Add("@Cat1", SqlDbType.Char)
        oParameter.Value = sCat1

        oParameter = oSqlComand.Parameters.Add("@Cat2", SqlDbType.Char)
        oParameter.Value = sCat2

        oParameter = oSqlComand.Parameters.Add("@Cat3", SqlDbType.Char)
        oParameter.Value = sCat3

        oParameter = oSqlComand.Parameters.Add("@Cat4", SqlDbType.Char)
        oParameter.Value = sCat4

        oParameter = oSqlComand.Parameters.Add("@Cat5", SqlDbType.Char)
        oParameter.Value = sCat5

        oParameter = oSqlComand.Parameters.Add("@Tipo", SqlDbType.Char)
        oParameter.Value = sTipo

        ' As in obtenerSECOpciones, the flag goes out as "TRUE" or "FALSE" text.
        oParameter = oSqlComand.Parameters.Add("@Forma", SqlDbType.VarChar)
        If bForma Then
            oParameter.Value = "TRUE"
        Else
            oParameter.Value = "FALSE"
        End If

        oResultado = oDb.sql_SeleccionRegistrosXMLExplicit(oSqlComand, lError, sError, False)

        If lError <> 0 Then
            oResultado.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            ' The success result gets the same ERROR 0 wrapper as obtenerSECOpciones, so the two
            ' methods give callers the same layout.
            oResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + oResultado.DocumentElement.OuterXml + "</RESPUESTA>")
        End If

        Return oResultado
    End Function
End Class
