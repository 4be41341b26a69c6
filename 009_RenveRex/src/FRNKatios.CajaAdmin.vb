#Region "Imports"

Imports System.Xml

#End Region

Partial Public Class FRNKatios


    Public Function caja_Admin(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal xCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal xParametros As System.Xml.XmlDocument, Optional ByVal ioSolicitud As PrisaDex.Solicitud = Nothing, Optional idPrestamo As String = "", Optional ByVal estado As String = "", Optional ByVal subestado As String = "", Optional iIDDiario As Integer = -1) As Xml.XmlDocument

        Dim xDespacho_Code As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim xRes As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim xRes2 As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim Validar As ValidaSolicitud = New ValidaSolicitud
        Dim lSinCausales As Boolean
        Dim sEmpresa As String = getEmpresaBDat()

        Dim oGSQL As GSQL = New GSQL(sEmpresa)

        Dim lContinuar As Boolean = True
        Dim lEnviar As Boolean
        Dim oCorreo As SM1968 = New SM1968
        Dim xParamCategoria As XmlDocument = New XmlDocument
        Dim iddoc As String

        Dim sFondo As String
        Dim snombre As String
        Dim lRegDiario As Long
        Dim xFondo As System.Xml.XmlNode
        Dim sMsgError As String
        Dim sSQL As String
        Dim xListaFondos As System.Xml.XmlNodeList
        Dim xFondos As System.Xml.XmlDocument
        Dim slink As String
        Dim xSol As System.Xml.XmlDocument
        Dim xRegSol2 As System.Xml.XmlNode

        'Validacion de Causales
        Try

            lSinCausales = Not (Validar.validaCuasales(ioSolicitud))
            If lSinCausales Then

                Dim oRespuesta = New System.Xml.XmlDocument
                oRespuesta.LoadXml("<RESPUESTA><ERROR>99</ERROR><DESCRIPCION>HAY CAUSALES ACTIVAS</DESCRIPCION></RESPUESTA>")
                Return oRespuesta

            End If

        Catch ex As Exception

        End Try

        xParamCategoria.LoadXml(xCategoria)

        Dim soption As String = idtrx
        Select Case soption

            Case "0022" 'SOLICITUD DE CREDITO

                sSQL = "select * from solicitudes  where IdSolicitud = '" & Replace(isRef2, "'", "''") & "' for xml auto"

                xSol = oGSQL.sql_SeleccionRegistros(sSQL, lRegDiario, sMsgError)
                xRegSol2 = xSol.SelectSingleNode("/RESPUESTA/solicitudes")
                If xRegSol2 Is Nothing Then
                    xRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Solicitud No Existe</DESCRIPCION></RESPUESTA>")
                    Return xRes
                End If

                isTDocBen = Trim(xRegSol2.Attributes("TDoc").InnerText)
                isNDocBen = Trim(xRegSol2.Attributes("NDoc").InnerText)
                idTotal = CDbl(CType(xRegSol2.Attributes("Valor").InnerText, Decimal))
                isDescripcion = "P(" & xRegSol2.Attributes("Plazo").InnerText & ") " & isRef2

            Case "0024", "0025" 'APROBAR RECHAZRAR

                sSQL = "select * from diario  where IdDiario = '" & Replace(isDato2, "'", "''") & "' for xml auto"
                sFondo = isDato1
                xSol = oGSQL.sql_SeleccionRegistros(sSQL, lRegDiario, sMsgError)
                xRegSol2 = xSol.SelectSingleNode("/RESPUESTA/diario")
                If xRegSol2 Is Nothing Then
                    xRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Registro No Existe</DESCRIPCION></RESPUESTA>")
                    Return xRes
                End If

                snombre = Trim(xRegSol2.Attributes("Nombre").InnerText)
                isDato1 = Trim(xRegSol2.Attributes("Dato1").InnerText)
                isDato2 = Trim(xRegSol2.Attributes("Dato2").InnerText)
                idTasa = CType(xRegSol2.Attributes("Tasa").InnerText, Decimal)
                idTotal = CDbl(CType(xRegSol2.Attributes("Valor").InnerText, Decimal))
                isTDocBen = Trim(xRegSol2.Attributes("TDoc").InnerText)
                isNDocBen = Trim(xRegSol2.Attributes("NDoc").InnerText)


                isDescripcion = "i(" & Str(idTasa) & ") Cuota(" & isDato1 & ") P(" & isDato2 & ") "

            Case Else

        End Select

        'TRANSACCION
        If gsIdKatios <> "" Then
            xRes.LoadXml(caja_Administrativo(idfecha, isTDocBen, isNDocBen, isDescripcion, xParamCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, xParametros, ioSolicitud, idPrestamo, estado, subestado, "", "", iIDDiario).OuterXml)

            If xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then

                Select Case soption
                    Case "0025"

                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If

                        iddoc = xRes.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
                        oCorreo.De = TraerCorreoAdministrador(gsIdKatios)
                        oCorreo.Para = TraerColumnaCliente(snombre, "PEREmail")
                        oCorreo.Asunto = "Propuesta RECHAZADA " & isNDocBen
                        Dim sTexto2 As String

                        sTexto2 = TraerTexto("EmailRechazarCredito.txt")
                        sTexto2 = sTexto2.Replace("@IDUSUARIO@", isNDocBen)
                        sTexto2 = sTexto2.Replace("@IDSOLICITUD@", isRef2)
                        sTexto2 = sTexto2.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        sTexto2 = sTexto2.Replace("@FONDO@", Trim(sFondo))
                        sTexto2 = sTexto2.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        sTexto2 = sTexto2.Replace("@PLAZO@", isDato2)
                        sTexto2 = sTexto2.Replace("@INTERES@", Format(idTasa, "###.##"))
                        sTexto2 = sTexto2.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))

                        oCorreo.Texto = sTexto2

                        oCorreo.Send(False, "", "", False)

                    Case "0024"
                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If

                        iddoc = xRes.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
                        oCorreo.De = TraerCorreoAdministrador(gsIdKatios)
                        oCorreo.Para = TraerColumnaCliente(snombre, "PEREmail")
                        oCorreo.CC = "revisor@correo.example"
                        oCorreo.Asunto = "Propuesta ACEPTADA " & isNDocBen
                        Dim sTexto2 As String

                        sTexto2 = TraerTexto("EmailAceptarCredito.txt")
                        sTexto2 = sTexto2.Replace("@IDUSUARIO@", isNDocBen)
                        sTexto2 = sTexto2.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        sTexto2 = sTexto2.Replace("@FONDO@", Trim(sFondo))
                        sTexto2 = sTexto2.Replace("@IDSOLICITUD@", isRef2)
                        sTexto2 = sTexto2.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        sTexto2 = sTexto2.Replace("@PLAZO@", isDato2)
                        sTexto2 = sTexto2.Replace("@INTERES@", Format(idTasa, "###.##"))
                        sTexto2 = sTexto2.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))

                        oCorreo.Texto = sTexto2

                        oCorreo.Send(False, "", "", False)

                    Case "0023"

                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If


                        iddoc = xRes.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
                        oCorreo.De = TraerCorreoAdministrador(gsIdKatios)
                        oCorreo.Para = TraerColumnaPersona(isTDocBen, isNDocBen, "PEREmail")
                        oCorreo.Asunto = "Estudio de Credito " & gsIdKatios
                        Dim sTexto2 As String

                        sTexto2 = TraerTexto("EmailPropuestaCredito.txt")
                        sTexto2 = sTexto2.Replace("@IDSOLICITUD@", isRef2)
                        sTexto2 = sTexto2.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        sTexto2 = sTexto2.Replace("@FONDO@", Trim(gsIdKatios))
                        sTexto2 = sTexto2.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        sTexto2 = sTexto2.Replace("@PLAZO@", isDato2)
                        sTexto2 = sTexto2.Replace("@INTERES@", Format(idTasa, "###.##"))
                        sTexto2 = sTexto2.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
                        sTexto2 = sTexto2.Replace("@LINKACEPTAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=APR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(iddoc))
                        sTexto2 = sTexto2.Replace("@LINKRECHAZAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=RPR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(iddoc))

                        oCorreo.Texto = sTexto2

                        oCorreo.Send(False, "", "", False)

                    Case "0022"

                        oCorreo.De = TraerCorreoAdministrador(gsIdKatios)
                        oCorreo.Para = TraerColumnaPersona(isTDoc, isNDoc, "Email")
                        oCorreo.Asunto = "Estudio de Credito " & isDato1
                        Dim sTexto2 As String

                        sTexto2 = TraerTexto("EmailEstudioCredito.txt")
                        sTexto2 = sTexto2.Replace("@IDSOLICITUD@", isRef2)
                        sTexto2 = sTexto2.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        sTexto2 = sTexto2.Replace("@FONDO@", Trim(isDato1))

                        sTexto2 = sTexto2.Replace("@IDUSUARIO@", Trim(xRegSol2.Attributes("NDoc").InnerText))
                        sTexto2 = sTexto2.Replace("@VALOR@", Format(CDbl(Trim(xRegSol2.Attributes("Valor").InnerText)), "###,###,###"))
                        sTexto2 = sTexto2.Replace("@PLAZO@", Trim(xRegSol2.Attributes("Plazo").InnerText))

                        oCorreo.Texto = sTexto2

                        oCorreo.Send(False, "", "", False)

                    Case "0021"

                        If gsIdKatios = "CC" Then
                            sSQL = "select * from katios  where Tipo = 'Fondo' and recibir=1 for xml auto"
                            xFondos = oGSQL.sql_SeleccionRegistros(sSQL, lRegDiario, sMsgError)
                            xListaFondos = xFondos.DocumentElement.SelectNodes("/RESPUESTA/katios")
                            For Each xFondo In xListaFondos
                                lEnviar = True
                                If lEnviar And lContinuar Then
                                    sFondo = Trim(xFondo.Attributes("IdKatios").InnerText)
                                    oCorreo.De = TraerCorreoAdministrador(gsIdKatios)
                                    oCorreo.Para = Trim(TraerCorreoAdministrador(sFondo))
                                    If oCorreo.Para <> "" Then
                                        oCorreo.Asunto = "Solicitud de Credito para " & sFondo
                                        Dim sTexto2 As String

                                        sTexto2 = TraerTexto("EmailSolCredito.txt")
                                        sTexto2 = sTexto2.Replace("@IDSOLICITUD@", isRef2)
                                        sTexto2 = sTexto2.Replace("@FECHA@", Trim(Now.ToLongDateString))
                                        sTexto2 = sTexto2.Replace("@FONDO@", Trim(xFondo.Attributes("IdKatios").InnerText))
                                        sTexto2 = sTexto2.Replace("@IDUSUARIO@", isNDocBen)
                                        sTexto2 = sTexto2.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                                        sTexto2 = sTexto2.Replace("@PLAZO@", isDato2)
                                        sTexto2 = sTexto2.Replace("@DESTINO@", isDescripcion)

                                        slink = gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & sFondo

                                        sTexto2 = sTexto2.Replace("@LINK@", slink)

                                        oCorreo.Texto = sTexto2
                                        oCorreo.Send(False, "", "", False)
                                    End If
                                End If
                            Next
                        Else
                            oCorreo.De = TraerCorreoAdministrador(gsIdKatios)
                            oCorreo.Para = Trim(TraerCorreoAdministrador(gsIdKatios))
                            oCorreo.Asunto = "Solicitud de Credito para " & gsIdKatios
                            Dim sTexto2 As String

                            sTexto2 = TraerTexto("EmailSolCredito.txt")
                            sTexto2 = sTexto2.Replace("@IDSOLICITUD@", isRef2)
                            sTexto2 = sTexto2.Replace("@FECHA@", Trim(Now.ToLongDateString))
                            sTexto2 = sTexto2.Replace("@FONDO@", Trim(gsIdKatios))
                            sTexto2 = sTexto2.Replace("@IDUSUARIO@", isNDocBen)
                            sTexto2 = sTexto2.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                            sTexto2 = sTexto2.Replace("@PLAZO@", isDato2)
                            sTexto2 = sTexto2.Replace("@DESTINO@", isDescripcion)

                            slink = gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & gsIdKatios

                            sTexto2 = sTexto2.Replace("@LINK@", slink)

                            oCorreo.Texto = sTexto2
                            oCorreo.Send(False, "", "", False)
                        End If

                        xRes.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")

                End Select

            End If
        Else
            xRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
        End If

        If xRes.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing AndAlso CDbl(xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText) = 0 And Not iIDDiario = -1 Then

            If xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then

                Dim sIdPres As String
                sIdPres = idPrestamo
                Dim sModo As String
                sModo = "PROCESO"
                Dim oProceso As RNProceso = New RNProceso(isIdKatios, TDocUsuarioActual, gsUsuarioActual)
                Dim iError As Integer
                iError = 0


                If isDato2 = "RASL" Then
                    iError = oProceso.cambiarEstado(isIdKatios, "TRAMITE", sIdPres, estado, subestado, "", "", sModo, isTDoc, isNDoc, iIDDiario, True, False, False, "", "", Nothing, "")
                ElseIf isDato2 = "CESL" Then
                    iError = oProceso.cambiarEstado(isIdKatios, "TRAMITE", sIdPres, estado, subestado, "", "", sModo, isTDoc, isNDoc, iIDDiario, False, True, False, "", "", Nothing, "")
                Else
                    iError = oProceso.cambiarEstado(isIdKatios, "TRAMITE", sIdPres, estado, subestado, "", "", sModo, isTDoc, isNDoc, iIDDiario, False, False, False, "", "", Nothing, "")
                End If


                If iError <> 0 Then
                    xRes.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR><DESCRIPCION>Error no Esperado</DESCRIPCION></RESPUESTA>")
                End If

            End If

        End If

        Return xRes

    End Function


End Class
