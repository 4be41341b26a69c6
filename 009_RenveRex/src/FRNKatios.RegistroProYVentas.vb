' Stores a user's profile and permission settings, records sale and sale-detail changes, and loads
' a loan object with its related data. insertarProcesos decides between update and insert on
' UsuariosSistema by a lookup query. It then replaces the user's office and position link rows
' from two XML lists, returning either a RESPUESTA document with ERROR 0 or an error document
' built by Globales. The registrar_* methods hand ProyVentas or ProyVentasDetalle objects to
' proyVentas_add or proyVentasDetalle_add and set Ctivo to "-1" when the reply's ERROR is
' non-zero. get_OPrestamoObj and get_CtivoFondondeador read through GSQL commands, the latter
' inside either the caller's transaction or one it opens and commits itself.
Imports System.Web
Imports System.Data.SqlClient
Imports System.Math
Imports PrisaDex
Imports System.Xml.Serialization
Imports System.Xml
Imports System.IO
Partial Public Class FRNKatios

    ''' <summary>
    ''' Doubles every single quote so the value can sit between quotes in a SQL literal, e.g. O'Neil
    ''' becomes O''Neil; Nothing is handed back as Nothing.
    ''' </summary>
    Private Shared Function textoSqlSeguro(ByVal sValor As String) As String
        If sValor Is Nothing Then
            Return sValor
        End If
        Return sValor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Upserts the UsuariosSistema row keyed by idKatios, TDoc and NDoc, then rebuilds the
    ''' OficinasXUsuario and CargosXUsuario rows for the same TDoc and NDoc. Extra settings (cargo,
    ''' estado, load method, state change, product, filter and activity permissions, causales) come
    ''' from optional nodes under /RESPUESTA in xParametros.
    ''' </summary>
    Public Function insertarProcesos(ByVal isIdKatios As String, ByVal Tdoc As String, ByVal Ndoc As String, _
                        ByVal xmlProcesos As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal empresa As String, _
                        ByVal oficina As String, ByVal perfilaccion As String, ByVal usuario As Boolean, _
                        ByVal sPERMenu As String, ByVal sPERExportar As String, ByVal sPERImportar As String, ByVal sPERProcesos As String, ByVal sPERDocumentos As String, _
                        ByVal sPERFinancieros As String, _
                        ByVal xParametros As XmlDocument, ByVal sPERProcesosExp As String, ByVal sXMLOficinas As String, ByVal sXMLCargos As String) As XmlDocument

        Dim oGSQL As New GSQL(gsConexion)
        Dim nNoRegs As Long
        Dim sError As String = ""
        Dim sSQL As String = ""

        Dim sExiste As String
        Dim isCargo, isEstado, isMetCarga, isCambioEstado, isPERProducto, isPERFiltros, isPERActividades As String
        Dim isRta As String

        Dim oDatosUsuarioXml As New XmlDocument
        Dim xmlOficinas As XmlDocument
        Dim principal As String
        Dim nodeOficinas As XmlNodeList
        Dim oficinaxusuario As String
        Dim xmlCargos As XmlDocument
        Dim cargoxusuario As String
        Dim nodeCargos As XmlNodeList

        'Se define el cargo del usuario
        isCargo = ""
        isEstado = ""

        xmlOficinas = New XmlDocument
        xmlCargos = New XmlDocument

        ' Integer literals become the string "0" by implicit conversion, so "0" is what gets
        ' stored when METODOCARGA or CAMBIOESTADO is absent.
        isMetCarga = 0
        isCambioEstado = 0
        isPERProducto = String.Empty
        isPERFiltros = String.Empty
        ' Default for PERCausales. When a nested /RESPUESTA/RESPUESTA node exists, its OuterXml
        ' replaces it, so the stored value keeps the element's own tags.
        isRta = "<RESPUESTA></RESPUESTA>"

        ' Each node overrides its default only when present; a missing node keeps the value set
        ' above.
        If Not xParametros.SelectSingleNode("/RESPUESTA/CARGO") Is Nothing Then
            isCargo = xParametros.SelectSingleNode("/RESPUESTA/CARGO").InnerText
        End If
        If Not xParametros.SelectSingleNode("/RESPUESTA/ESTADO") Is Nothing Then
            isEstado = xParametros.SelectSingleNode("/RESPUESTA/ESTADO").InnerText
        End If
        If Not xParametros.SelectSingleNode("/RESPUESTA/METODOCARGA") Is Nothing Then
            isMetCarga = xParametros.SelectSingleNode("/RESPUESTA/METODOCARGA").InnerText
        End If
        If Not xParametros.SelectSingleNode("/RESPUESTA/CAMBIOESTADO") Is Nothing Then
            isCambioEstado = xParametros.SelectSingleNode("/RESPUESTA/CAMBIOESTADO").InnerText
        End If
        If Not xParametros.SelectSingleNode("/RESPUESTA/PERPRODUCTO") Is Nothing Then
            isPERProducto = xParametros.SelectSingleNode("/RESPUESTA/PERPRODUCTO").InnerText
        End If
        If Not xParametros.SelectSingleNode("/RESPUESTA/PERFILTROS") Is Nothing Then
            isPERFiltros = xParametros.SelectSingleNode("/RESPUESTA/PERFILTROS").InnerText
        End If
        If Not xParametros.SelectSingleNode("/RESPUESTA/PERACTIVIDADES") Is Nothing Then
            isPERActividades = xParametros.SelectSingleNode("/RESPUESTA/PERACTIVIDADES").InnerText
        End If
        If Not xParametros.SelectSingleNode("/RESPUESTA/RESPUESTA") Is Nothing Then
            isRta = xParametros.SelectSingleNode("/RESPUESTA/RESPUESTA").OuterXml
        End If

        Dim usu As Integer
        Dim oGlobales As Globales = Globales.GetInstance()

        ' usu is written unquoted in the update and quoted in the insert, as 1 or 0.
        If usuario = True Then
            usu = 1
        Else
            usu = 0
        End If

        ' nivel1 and oficina must not be Nothing, because ToUpper is called on them directly. Only
        ' nivel2 and nivel3 are tested for Nothing. An empty value becomes "0" by implicit
        ' conversion.
        If nivel1.ToUpper = "" Then
            nivel1 = 0
        End If

        If oficina.ToUpper = "" Then
            oficina = 0
        End If

        If (nivel2 Is Nothing) Then
            nivel2 = 0
        ElseIf nivel2.ToUpper = "" Then
            nivel2 = 0
        End If

        If (nivel3 Is Nothing) Then
            nivel3 = 0
        ElseIf nivel3.ToUpper = "" Then
            nivel3 = 0
        End If

        'Verifica si el usuario esta registrado
        sSQL = "SELECT TDoc FROM UsuariosSistema WHERE NDoc ='" + textoSqlSeguro(Ndoc) + "' AND TDoc='" + textoSqlSeguro(Tdoc) + "' AND idKatios='" & textoSqlSeguro(isIdKatios) & "' for xml auto"
        ' The FOR XML AUTO query returns an XML fragment when a matching row exists. A non-empty
        ' result picks the update branch below, and an empty one picks the insert.
        sExiste = oGSQL.sql_SeleccionValor(sSQL, nNoRegs, sError)

        'Insercion de la persona en la base de datos nativa
        If sExiste <> String.Empty Then
            ' The update branch also writes PERFiltros from the parameters.
            sSQL = "update UsuariosSistema set NomPerfil='" + textoSqlSeguro(perfilaccion) + "', Nivel1 ='" + textoSqlSeguro(nivel1) + "' , Nivel2='" + textoSqlSeguro(nivel2) + "', nivel3='" + textoSqlSeguro(nivel3) + "', MismoUsuario=" & usu & _
            ", oficina='" & textoSqlSeguro(oficina) & "' , EmpresaA='" & textoSqlSeguro(empresa) & _
            "', PerfilProcesos='" & textoSqlSeguro(xmlProcesos) & "', PERMenu='" & textoSqlSeguro(sPERMenu) & "', PERExportar='" & textoSqlSeguro(sPERExportar) & "', PERImportar='" & textoSqlSeguro(sPERImportar) & "', PERProcesos='" & textoSqlSeguro(sPERProcesos) & "', PERProcesosExp='" & textoSqlSeguro(sPERProcesosExp) & "', PERDocumentos='" & textoSqlSeguro(sPERDocumentos) & "', PERFinancieros='" & textoSqlSeguro(sPERFinancieros) & "', Cargo='" & textoSqlSeguro(isCargo) & "', Estado='" & textoSqlSeguro(isEstado) & "', PERCausales= '" & textoSqlSeguro(isRta) & "', METODOCARGA='" & textoSqlSeguro(isMetCarga) & "', CambiosEstadosProceso='" & textoSqlSeguro(isCambioEstado) & "', PERProductos='" & textoSqlSeguro(isPERProducto) & "', PERFiltros='" & textoSqlSeguro(isPERFiltros) & "', PERActividades='" & textoSqlSeguro(isPERActividades) & "' where idKatios='" & textoSqlSeguro(isIdKatios) & "'and TDoc='" & textoSqlSeguro(Tdoc) & "' and NDoc='" & textoSqlSeguro(Ndoc) & "'"
        Else
            ' CInt(oficina) needs a numeric office string here, otherwise it throws
            ' InvalidCastException. After a successful insert, sSQL is replaced by an update that
            ' sets Estado 1 and Tipo 01 on the matching Personas row. That statement is run by the
            ' shared execution below.
            sSQL = "insert into UsuariosSistema(idKatios, TDoc, NDoc, Nivel1, Nivel2, nivel3, MismoUsuario, oficina, EmpresaA,  PerfilProcesos, NomPerfil, PERMenu, PERExportar, PERImportar, PERProcesos, PERProcesosEXP, PERDocumentos, PERFinancieros, Cargo, Estado, PerCausales, METODOCARGA,CambiosEstadosProceso, PERProductos, PERFiltros, PERActividades) values ('" & textoSqlSeguro(isIdKatios) & "','" & textoSqlSeguro(Tdoc) & "','" & textoSqlSeguro(Ndoc) & "','" & textoSqlSeguro(nivel1) & "','" & textoSqlSeguro(nivel2) & "','" & textoSqlSeguro(nivel3) & "','" & usu & "', '" & CInt(oficina) & "','" & textoSqlSeguro(empresa) & "', '" & textoSqlSeguro(xmlProcesos) & "', '" & textoSqlSeguro(perfilaccion) & "', '" & textoSqlSeguro(sPERMenu) & "', '" & textoSqlSeguro(sPERExportar) & "', '" & textoSqlSeguro(sPERImportar) & "', '" & textoSqlSeguro(sPERProcesos) & "', '" & textoSqlSeguro(sPERProcesosExp) & "', '" & textoSqlSeguro(sPERDocumentos) & "', '" & textoSqlSeguro(sPERFinancieros) & "', '" & textoSqlSeguro(isCargo) & "', '" & textoSqlSeguro(isEstado) & "','" & textoSqlSeguro(isRta) & "','" & textoSqlSeguro(isMetCarga) & "','" & textoSqlSeguro(isCambioEstado) & "','" & textoSqlSeguro(isPERProducto) & "','" & textoSqlSeguro(isPERFiltros) & "','" & textoSqlSeguro(isPERActividades) & "')"
            If oGSQL.SQL_EjecutaSentencia(sSQL, nNoRegs, sError) = True Then
                sSQL = "update Personas set Estado='1', Tipo='01' where NDoc ='" + textoSqlSeguro(Ndoc) + "' AND TDoc='" + textoSqlSeguro(Tdoc) + "' AND idKatios='" & textoSqlSeguro(isIdKatios) & "'"
            End If
        End If

        ' Runs the statement sSQL holds at this point: the UsuariosSistema update, or the Personas
        ' update after an insert. On failure it returns error 10003 with the row count prepended
        ' to the error text.
        If oGSQL.SQL_EjecutaSentencia(sSQL, nNoRegs, sError) = False Then
            Return oGlobales.ArmarRtaError("10003", nNoRegs & sError)
        End If


        ' Office links are replaced as a whole: delete all rows for the user, then insert one per
        ' listed office. If the delete reports failure, no inserts run and processing continues
        ' with positions.
        sSQL = "DELETE OficinasXUsuario "
        sSQL = sSQL & " WHERE  IDKatios = '" & gsIdKatios & "' AND TDoc='" & textoSqlSeguro(Tdoc) & "' AND NDoc='" & textoSqlSeguro(Ndoc) & "' "
        ' The XML is parsed before the delete runs, so malformed or empty sXMLOficinas throws
        ' XmlException and leaves the existing office rows in place.
        xmlOficinas.LoadXml(sXMLOficinas)
        If oGSQL.SQL_EjecutaSentencia(sSQL, nNoRegs, sError) = True Then
            ' Expected shape is PERFIL/OFICINAS/OPCION elements carrying OFCodigo and Principal
            ' attributes. objeto is late bound, so Attributes("...").value is resolved at run
            ' time.
            nodeOficinas = xmlOficinas.SelectNodes("/PERFIL/OFICINAS/OPCION")
            If Not nodeOficinas Is Nothing Then
                For Each objeto In nodeOficinas
                    oficinaxusuario = String.Empty
                    principal = String.Empty
                    ' Each node gets its own Try so a node missing OFCodigo or Principal is
                    ' skipped without stopping the rest. A failed insert returns an error.
                    Try
                        oficinaxusuario = objeto.Attributes("OFCodigo").value
                        principal = objeto.Attributes("Principal").value

                        If oficinaxusuario <> String.Empty AndAlso principal <> String.Empty Then

                            ' Example: two OPCION nodes, OFCodigo 5 with Principal 1 and OFCodigo
                            ' 7 with Principal 0, give two rows. If the second insert fails, the
                            ' first row stays and the method returns error 10003.
                            sSQL = "INSERT INTO OficinasXUsuario (IDKatios, OFCodigo, TDoc, NDoc, Principal) VALUES ("
                            sSQL = sSQL + "'" + gsIdKatios + "',"
                            sSQL = sSQL + "'" + textoSqlSeguro(oficinaxusuario) + "',"
                            sSQL = sSQL + "'" + textoSqlSeguro(Tdoc) + "',"
                            sSQL = sSQL + "'" + textoSqlSeguro(Ndoc) + "',"
                            sSQL = sSQL + "'" + textoSqlSeguro(principal) + "')"
                            If oGSQL.SQL_EjecutaSentencia(sSQL, nNoRegs, sError) = False Then
                                Return oGlobales.ArmarRtaError("10003", nNoRegs & sError)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End If

        ' Same delete-then-reinsert pattern for positions, reading PERFIL/CARGOS/OPCION with only
        ' the IDCargo attribute. The sXMLCargos parse also happens before the delete.
        sSQL = "DELETE CargosXUsuario "
        sSQL = sSQL & " WHERE  IDKatios = '" & gsIdKatios & "' AND TDoc='" & textoSqlSeguro(Tdoc) & "' AND NDoc='" & textoSqlSeguro(Ndoc) & "' "
        xmlCargos.LoadXml(sXMLCargos)
        If oGSQL.SQL_EjecutaSentencia(sSQL, nNoRegs, sError) = True Then
            nodeCargos = xmlCargos.SelectNodes("/PERFIL/CARGOS/OPCION")
            If Not nodeCargos Is Nothing Then
                For Each objeto In nodeCargos
                    cargoxusuario = String.Empty
                    Try
                        cargoxusuario = objeto.Attributes("IDCargo").value
                        If cargoxusuario <> String.Empty Then

                            sSQL = "INSERT INTO CargosXUsuario (IDKatios, IDCargo, TDoc, NDoc) VALUES ("
                            sSQL = sSQL + "'" + gsIdKatios + "',"
                            sSQL = sSQL + "'" + textoSqlSeguro(cargoxusuario) + "',"
                            sSQL = sSQL + "'" + textoSqlSeguro(Tdoc) + "',"
                            sSQL = sSQL + "'" + textoSqlSeguro(Ndoc) + "')"
                            If oGSQL.SQL_EjecutaSentencia(sSQL, nNoRegs, sError) = False Then
                                Return oGlobales.ArmarRtaError("10003", nNoRegs & sError)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End If

        ' Unless an office or position insert failed, the result is ERROR 0, even if some office
        ' or position nodes were skipped for a missing attribute.
        oDatosUsuarioXml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Return oDatosUsuarioXml

    End Function


    ''' <summary>
    ''' Builds a ProyVentas from the sale id, the active user and the project's state fields. It
    ''' passes that object to caja_AdministrativoProyVentas with today's date, an empty CATEGORIAS
    ''' document, the codes "6901" and "AEPV", and the project's TRX, then returns that call's XML
    ''' unchanged.
    ''' </summary>
    Public Function procesar_Venta(ByVal idVenta As String, ByVal NDocUsuarioActivo As String, ByVal TDocUsuarioActivo As String,
                oDataProyecto As PrisaDex.PProyecto) As XmlDocument


        Dim xmlProyCategorias As New XmlDocument
        xmlProyCategorias.LoadXml("<CATEGORIAS/>")
        Dim xmlCaja As New XmlDocument

        Dim oProyVentas As New ProyVentas
        oProyVentas.IdLorrinix = gsIdKatios
        oProyVentas.Ctivo = idVenta
        oProyVentas.NDocF = NDocUsuarioActivo
        oProyVentas.TDocF = TDocUsuarioActivo

        oProyVentas.EstadoP = oDataProyecto.EstadoP
        oProyVentas.Estado = oDataProyecto.Estado
        oProyVentas.EstadoPA = oDataProyecto.EstadoPA
        oProyVentas.EstadoA = oDataProyecto.EstadoA
        oProyVentas.EstadoGeneral = oDataProyecto.EstadoGeneral

        ' E.g. idVenta "42" gives "Termina Venta 42", which is also passed as the description
        ' argument of the cash call.
        oProyVentas.Observacion = "Termina Venta " & idVenta


        xmlCaja = caja_AdministrativoProyVentas(Now.Date, TDocUsuarioActivo, NDocUsuarioActivo, oProyVentas.Observacion, xmlProyCategorias,
                        0, "6901", gsIdKatios, "AEPV", 0, oDataProyecto.TRX,
                        oProyVentas.Ctivo, oProyVentas, "", "", "")

        Return xmlCaja
    End Function

    ''' <summary>
    ''' Serializes oPrestamo with XmlSerializer into XMLTrx, then stores the detail through
    ''' proyVentasDetalle_add. Callers detect failure by Ctivo being "-1" on the returned object.
    ''' </summary>
    Public Function registrar_CambioProYVentasDetalle(oPrestamo As Prestamos, iProyVentasDetalle As ProyVentasDetalle, sNDocUsuarioActivo As String, sTDocUsuarioActivo As String) As ProyVentasDetalle
        Dim oProyVentasDetalle = iProyVentasDetalle
        Dim sRespuestaVentas As String

        Dim xmlPrestamo As New XmlDocument
        Dim serializer As New XmlSerializer(GetType(Prestamos))

        ' Serialize leaves the stream at its end, so the Seek back to 0 is required for Load to
        ' read the document. Finally disposes the stream even when serialization throws.
        Dim strm As MemoryStream = New MemoryStream
        Try
            serializer.Serialize(strm, oPrestamo)
            strm.Flush()
            strm.Seek(0, SeekOrigin.Begin)
            xmlPrestamo.Load(strm)
        Finally
            If Not strm Is Nothing Then
                strm.Dispose()
            End If
        End Try
        oProyVentasDetalle.XMLTrx = xmlPrestamo.OuterXml

        Dim xRta As XmlDocument = proyVentasDetalle_add(oProyVentasDetalle)
        Dim oAd As New AdminXml(xRta)
        ' The ERROR text is read as a Long and compared with "0", so any non-zero code, e.g.
        ' 10003, marks the record with Ctivo "-1".
        If CLng(oAd.XmlTraerValor("/RESPUESTA/ERROR")) <> "0" Then
            oProyVentasDetalle.Ctivo = "-1"
        End If

        Return oProyVentasDetalle
    End Function

    ''' <summary>
    ''' Adds the loan's amounts to the running totals of the given ProyVentas, then stores it
    ''' through proyVentas_add. As in the detail variant, a non-zero ERROR sets Ctivo to "-1".
    ''' </summary>
    Public Function registrar_CambioProYVentas(oPrestamo As Prestamos, iProyVentas As ProyVentas) As ProyVentas
        Dim oProyVentas = iProyVentas

        Dim xmlPrestamo As New XmlDocument
        Dim serializer As New XmlSerializer(GetType(Prestamos))

        Dim strm As MemoryStream = New MemoryStream
        Try
            serializer.Serialize(strm, oPrestamo)
            strm.Flush()
            strm.Seek(0, SeekOrigin.Begin)
            xmlPrestamo.Load(strm)
        Finally
            If Not strm Is Nothing Then
                strm.Dispose()
            End If
        End Try
        ' Totals accumulate onto existing values. Example: ValorCuota 100 with CantidadVendidos 3
        ' adds 300 to ValorFacial, so calling twice with the same loan adds 600.
        oProyVentas.ValorFacial += oPrestamo.ValorCuota * oPrestamo.CantidadVendidos
        oProyVentas.ValorNegociado += oPrestamo.VNegociadoV

        Dim xRta As XmlDocument = proyVentas_add(oProyVentas)
        Dim oAd As New AdminXml(xRta)
        If CLng(oAd.XmlTraerValor("/RESPUESTA/ERROR")) <> "0" Then
            oProyVentas.Ctivo = "-1"
        End If

        Return oProyVentas
    End Function

    ''' <summary>
    ''' Variant without a loan argument: the detail is stored exactly as given, with no XMLTrx set
    ''' here.
    ''' </summary>
    Public Function registrar_CambioProYVentasDetalleV3(iProyVentasDetalle As ProyVentasDetalle, sNDocUsuarioActivo As String, sTDocUsuarioActivo As String) As ProyVentasDetalle
        Dim oProyVentasDetalle = iProyVentasDetalle
        Dim sRespuestaVentas As String

        Dim xRta As XmlDocument = proyVentasDetalle_add(oProyVentasDetalle)
        Dim oAd As New AdminXml(xRta)
        If CLng(oAd.XmlTraerValor("/RESPUESTA/ERROR")) <> "0" Then
            oProyVentasDetalle.Ctivo = "-1"
        End If

        Return oProyVentasDetalle
    End Function

    ''' <summary>
    ''' Variant that stores the ProyVentas as given, without adding any loan amounts to ValorFacial
    ''' or ValorNegociado.
    ''' </summary>
    Public Function registrar_CambioProYVentasV3(iProyVentas As ProyVentas) As ProyVentas
        Dim oProyVentas = iProyVentas

        Dim xRta As XmlDocument = proyVentas_add(oProyVentas)
        Dim oAd As New AdminXml(xRta)
        If CLng(oAd.XmlTraerValor("/RESPUESTA/ERROR")) <> "0" Then
            oProyVentas.Ctivo = "-1"
        End If

        Return oProyVentas
    End Function

    ''' <summary>
    ''' Runs SP_GETPRESTAMO for the current gsIdKatios and the loan id, and deserializes the
    ''' returned rows into a PRSTSM. It returns Nothing when no command can be created, when the
    ''' result has no root element, or when the root has no child rows.
    ''' </summary>
    Public Function get_OPrestamoObj(isCtivo As String, ByVal sUrlStorage As String) As PRSTSM
        Dim oCnx As New GSQL(gsConexion)
        Dim nNoRegs As Long
        Dim sError As String

        Dim oResp As XmlDocument
        Dim oCmd As SqlCommand
        Dim oParam As SqlParameter
        Dim oRespuesta As New XmlDocument

        oParam = New SqlParameter
        oCmd = oCnx.crearComando(nNoRegs, sError)
        If oCmd Is Nothing Then
            oCnx.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETPRESTAMO"
        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@IdPrestamo ", SqlDbType.Int)
        ' isCtivo is a string assigned to an Int parameter, so it must hold digits by the time the
        ' command executes.
        oParam.Value = isCtivo

        oResp = New XmlDocument
        oResp = oCnx.sql_SeleccionRegistrosXMLExplicit(oCmd, nNoRegs, sError, False)

        If Not oResp.DocumentElement Is Nothing Then

            Dim oPrestamo As New PRSTSM
            ' Each child node is deserialized into a new object that replaces oPrestamo, so with
            ' several rows the last one is returned.
            For Each xnode As XmlNode In oResp.DocumentElement.ChildNodes
                Dim drSerial As New XmlSerializer(oPrestamo.GetType())
                Dim srPrestamo As System.IO.StringReader
                Dim trPrestamo As XmlTextReader
                srPrestamo = New System.IO.StringReader(xnode.OuterXml)


                trPrestamo = New XmlTextReader(srPrestamo)

                oPrestamo = DirectCast(drSerial.Deserialize(trPrestamo), PRSTSM)
            Next
            If oResp.DocumentElement.ChildNodes.Count > 0 Then
                ' The related loads share one Try. If one throws, the later assignments are
                ' skipped silently; e.g. a failing getPagos leaves Adicionales, UrlStorage and
                ' Venta unset, while cargarPRSTMSCC still runs.
                Try
                    oPrestamo.Pagos = Me.getPagos(isCtivo)
                    oPrestamo.cargarAdministrativos()
                    oPrestamo.Adicionales = get_AdicionalesPrestamo(oPrestamo.IdPrestamo)
                    oPrestamo.UrlStorage = sUrlStorage
                    oPrestamo.Venta = get_VentaPrestamo(oPrestamo.IdPrestamo, oPrestamo.IdCuentaOrden)

                Catch ex As Exception
                End Try

                cargarPRSTMSCC(oPrestamo, oResp)
                Return oPrestamo
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Returns two values from SPObtenerCtivoFondeador joined by a hyphen. When the caller passes
    ''' oCmdEjecutar, its transaction is used and left open for the caller. Otherwise a transaction
    ''' is opened here, then committed and its connection closed before returning. Returns Nothing
    ''' when no transaction command can be created.
    ''' </summary>
    Public Function get_CtivoFondondeador(gsIdTrx As String, Optional oCmdEjecutar As SqlCommand = Nothing) As String
        Dim oCnx As New GSQL(gsConexion)
        Dim nNoRegs As Long
        Dim sError As String

        Dim oResp As New XmlDocument

        Dim esInicioTransaccion As Boolean = False

        Dim nodoRta1 As XmlNode

        Dim nCtivoRta As Integer = 0
        Dim nTRXRta As Long = 0

        sError = ""
        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = oCnx.crearTransaccion(nNoRegs, sError)
            esInicioTransaccion = True
        End If

        If oCmdEjecutar Is Nothing Then
            oCnx.closeConnection()
            Return Nothing
        End If

        Dim Consulta1 As String = "SPObtenerCtivoFondeador '" & gsIdKatios & "' ,'" & textoSqlSeguro(gsIdTrx) & "'"

        oResp = oCnx.sql_SP(Consulta1, oCmdEjecutar, nNoRegs, sError)

        ' The row is read only when nNoRegs comes back 0; any other value leaves the result at
        ' "0-0". A self-opened transaction is committed on both paths.
        If nNoRegs = 0 Then
            If esInicioTransaccion Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            End If
            nodoRta1 = oResp.SelectSingleNode("/RESPUESTA/row")
            If Not nodoRta1 Is Nothing Then
                ' Col0 is converted implicitly to Integer, so it must be numeric text within
                ' Integer range.
                nCtivoRta = nodoRta1.Attributes("Col0").InnerText
                ' CLng reads Col1 into the Long nTRXRta.
                nTRXRta = CLng(nodoRta1.Attributes("Col1").InnerText)
            End If

        Else
            If esInicioTransaccion Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            End If
        End If

        ' Example: Col0 12 and Col1 3456 give "12-3456"; with no row returned, the result is
        ' "0-0".
        Return nCtivoRta & "-" & nTRXRta
    End Function

End Class
