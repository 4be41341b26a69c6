' Records a credit-request transaction for ProyVentas and sends the matching notification email.
' Depending on the transaction code, it first reloads the beneficiary, amount and terms from the
' solicitudes or diario table. It then passes everything to caja_AdministrativoProyVentas, and
' when that reply carries ERROR 0 it fills a text template and mails it. Every result is an
' XmlDocument with RESPUESTA, ERROR and DESCRIPCION elements; a lookup that finds no row returns
' ERROR 1 at once, with nothing posted or mailed. gsIdKatios is read but never assigned here; it
' must be non-empty for anything to be posted, and the value CC makes code 0021 mail every fund
' that accepts requests.
Imports System.Xml
Imports EnvioMail
Imports PrisaDex

Partial Public Class FRNKatios
    '--------------------------
    '-- DATOS UTILIZADOS POR -- 
    '-- <CC>  <Centro Cultural>
    '--------------------------

    ''' <summary>Caja Administrativa para ProyVentas</summary>
    ''' <param name="isIdKatios">Administrador o Inversionista</param>
    ''' <param name="isTDoc">Tipo de Documento</param>
    ''' <param name="isNDoc">Numero de Documento</param>
    ''' <param name="isIPOrigen">IP de donde se realiza la transaccion</param>
    ''' <param name="idTotal">Valor</param>
    ''' <param name="isCuentaOrigen">Nombre del Inversionista</param>
    ''' <param name="isDato1">Clase de Cuenta del Inversionista</param>
    ''' <param name="idtrx">Identificador de la Transacción. 0022=Solicitud, 0024=Aceptar, 0025=Rechazar</param>
    ''' <param name="isRef2">IdSolicitud</param>
    Function caja_AdminProyVentas(ByVal isIdKatios As String, ByVal isTDoc As String, _
                                        ByVal isNDoc As String, ByVal isIPOrigen As String, _
                                        ByVal idfecha As Date, _
                                        ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, _
                                        ByVal xCategoria As String, ByVal idTotal As Double, _
                                        ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, _
                                        ByVal idtrx As String, _
                                        ByVal isRef2 As String, Optional ByVal ioSolicitud As ProyVentas = Nothing, _
                                        Optional ByVal idPrestamo As String = "", Optional ByVal estado As String = "", Optional ByVal subestado As String = "") As XmlDocument

        '---
        Dim RespuestaXML As New XmlDocument
        Dim xDoc As New XmlDocument
        Dim lsConsSC1 As String
        Dim lsBasDat As String
        Dim loGSQL As GSQL
        Dim lnFecha As Long
        Dim lsError1 As String
        Dim loPersResp As Xml.XmlNode
        Dim lsNomFnd As String
        Dim lsCodProducto As String
        Dim lsTexto As String
        Dim lsNombre As String
        Dim lsEmail As SM1968
        Dim lobSolicitud As Boolean
        Dim lsIdTran As String
        Dim loKatios As XmlNode
        Dim lsKatios As XmlNodeList
        Dim lobEnviar As Boolean
        Dim lsNFondo As String

        ' The database name comes from getEmpresaBDat, and every query in this method goes through
        ' the single loGSQL instance built on it.
        lsBasDat = getEmpresaBDat()
        loGSQL = New GSQL(lsBasDat)
        ' lobSolicitud is set to True here and is not changed later in this method, so it only
        ' matters in the test inside the 0021 loop.
        lobSolicitud = True
        lsEmail = New SM1968
        Dim loCat As New XmlDocument
        ' xCategoria must be well-formed XML; LoadXml throws before any query runs if it is not.
        loCat.LoadXml(xCategoria)

        lsIdTran = idtrx
        ' si es solicitud de credito
        If lsIdTran = "0022" Then
            ' Code 0022 loads the stored request. Single quotes in isRef2 are doubled so the value
            ' stays inside the quoted literal, and "for xml auto" returns each column as an
            ' attribute of a solicitudes element, which is the shape the XPath below reads.
            lsConsSC1 = "select * from solicitudes " & _
                                " where IdSolicitud = '" & Replace(isRef2, "'", "''") & "' for xml auto"
            xDoc = loGSQL.sql_SeleccionRegistros(lsConsSC1, lnFecha, lsError1)
            loPersResp = xDoc.SelectSingleNode("/RESPUESTA/solicitudes")
            If loPersResp Is Nothing Then
                RespuestaXML.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Solicitud No Existe</DESCRIPCION></RESPUESTA>")
                Return RespuestaXML
            End If
            ' The caller's beneficiary, amount and description are replaced by the stored values;
            ' for example, Plazo 12 and isRef2 "S100" give the description "P(12) S100".
            isTDocBen = Trim(loPersResp.Attributes().GetNamedItem("TDoc").InnerText)
            isNDocBen = Trim(loPersResp.Attributes().GetNamedItem("NDoc").InnerText)
            idTotal = CDec(loPersResp.Attributes().GetNamedItem("Valor").InnerText)
            isDescripcion = "P(" & loPersResp.Attributes().GetNamedItem("Plazo").InnerText & ") " & isRef2
        ElseIf lsIdTran = "0024" Or lsIdTran = "0025" Then
            ' si Acepta o declina la propuesta de credito
            lsConsSC1 = "select * from diario " & _
                                " where IdDiario = '" & Replace(isDato2, "'", "''") & "' for xml auto"
            ' The fund name is saved before isDato1 is overwritten from the diario row, so @FONDO@
            ' in the 0024/0025 mails still shows what the caller passed.
            lsNomFnd = isDato1
            xDoc = loGSQL.sql_SeleccionRegistros(lsConsSC1, lnFecha, lsError1)
            loPersResp = xDoc.SelectSingleNode("/RESPUESTA/diario")
            If loPersResp Is Nothing Then
                RespuestaXML.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Diario No Existe</DESCRIPCION></RESPUESTA>")
                Return RespuestaXML
            End If
            ' lsNombre is set only in this branch; the 0024 and 0025 mails use it to look up the
            ' client's PEREmail.
            lsNombre = Trim(loPersResp.Attributes().GetNamedItem("Nombre").InnerText)
            isDato1 = Trim(loPersResp.Attributes().GetNamedItem("Dato1").InnerText)
            isDato2 = Trim(loPersResp.Attributes().GetNamedItem("Dato2").InnerText)
            idTasa = CDec(loPersResp.Attributes().GetNamedItem("Tasa").InnerText)
            idTotal = CDec(loPersResp.Attributes().GetNamedItem("Valor").InnerText)
            isTDocBen = Trim(loPersResp.Attributes().GetNamedItem("TDoc").InnerText)
            isNDocBen = Trim(loPersResp.Attributes().GetNamedItem("NDoc").InnerText)
            ' Str puts a leading space before non-negative numbers, so Tasa 1.5, Dato1 250000 and
            ' Dato2 12 give "i( 1.5) Cuota(250000) P(12) ".
            isDescripcion = "i(" & Str(idTasa) & ") " & "Cuota(" & isDato1 & ") " & "P(" & isDato2 & ") "
        End If

        ' An empty gsIdKatios skips posting entirely and returns the ERROR 1 reply built at the
        ' end.
        If gsIdKatios <> "" Then

            ' The posting reply is copied through OuterXml into RespuestaXML and is returned
            ' unchanged for every code except 0021, which overwrites it below.
            RespuestaXML.LoadXml(caja_AdministrativoProyVentas(idfecha, isTDocBen, isNDocBen, isDescripcion, loCat, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, idPrestamo, estado, subestado).OuterXml)
            ' The reply is expected to contain /RESPUESTA/ERROR; for any value other than "0", no
            ' mail is sent and the failure reply is returned as it is.
            If RespuestaXML.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                Select Case lsIdTran
                    Case "0025"
                        ' CDbl("") would throw when @CUOTA@ is formatted, so an empty installment
                        ' becomes "0"; note that Format(0, "###,###,###") then yields an empty
                        ' string, because # prints no digit for zero.
                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If

                        ' IdDiario is the identifier of the journal entry that the posting just
                        ' created.
                        lsCodProducto = RespuestaXML.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes().GetNamedItem("IdDiario").InnerText

                        lsEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        lsEmail.Para = TraerColumnaCliente(lsNombre, "PEREmail")
                        lsEmail.Asunto = "Propuesta RECHAZADA " & isNDocBen


                        lsTexto = TraerTexto("EmailRechazarCredito.txt")
                        lsTexto = lsTexto.Replace("@IDUSUARIO@", isNDocBen)
                        lsTexto = lsTexto.Replace("@IDSOLICITUD@", isRef2)
                        lsTexto = lsTexto.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        lsTexto = lsTexto.Replace("@FONDO@", Trim(lsNomFnd))
                        ' Amounts use culture group separators, e.g. 1500000 becomes "1,500,000";
                        ' the rate format "###.##" turns 12.5 into "12.5".
                        lsTexto = lsTexto.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        lsTexto = lsTexto.Replace("@PLAZO@", isDato2)
                        lsTexto = lsTexto.Replace("@INTERES@", Format(idTasa, "###.##"))
                        lsTexto = lsTexto.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
                        lsEmail.Texto = lsTexto
                        lsEmail.Send(False, "", "", False)

                    Case "0024"
                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If

                        lsCodProducto = RespuestaXML.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes().GetNamedItem("IdDiario").InnerText

                        lsEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        lsEmail.Para = TraerColumnaCliente(lsNombre, "PEREmail")
                        ' Only the acceptance mail carries a fixed copy recipient.
                        lsEmail.CC = "copia.credito@correo.example"
                        lsEmail.Asunto = "Propuesta ACEPTADA " & isNDocBen


                        lsTexto = TraerTexto("EmailAceptarCredito.txt")
                        lsTexto = lsTexto.Replace("@IDUSUARIO@", isNDocBen)
                        lsTexto = lsTexto.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        lsTexto = lsTexto.Replace("@FONDO@", Trim(lsNomFnd))
                        lsTexto = lsTexto.Replace("@IDSOLICITUD@", isRef2)
                        lsTexto = lsTexto.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        lsTexto = lsTexto.Replace("@PLAZO@", isDato2)
                        lsTexto = lsTexto.Replace("@INTERES@", Format(idTasa, "###.##")) 'Porcentaje no va "%"
                        lsTexto = lsTexto.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
                        lsEmail.Texto = lsTexto
                        lsEmail.Send(False, "", "", False)

                    ' Code 0023 has no lookup above, so the amount, rate, term and installment in
                    ' this mail come straight from the caller's parameters, and the recipient is
                    ' found by the beneficiary's document type and number.
                    Case "0023"
                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If
                        lsCodProducto = RespuestaXML.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes().GetNamedItem("IdDiario").InnerText
                        lsEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        lsEmail.Para = TraerColumnaPersona(isTDocBen, isNDocBen, "PEREmail")
                        lsEmail.Asunto = "Estudio de Credito " & gsIdKatios


                        lsTexto = TraerTexto("EmailPropuestaCredito.txt")
                        lsTexto = lsTexto.Replace("@IDSOLICITUD@", isRef2)
                        lsTexto = lsTexto.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        lsTexto = lsTexto.Replace("@FONDO@", Trim(gsIdKatios))
                        lsTexto = lsTexto.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        lsTexto = lsTexto.Replace("@PLAZO@", isDato2)
                        lsTexto = lsTexto.Replace("@INTERES@", Format(idTasa, "###.##")) 'Porcentaje no va "%"
                        lsTexto = lsTexto.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
                        ' Both links carry the request id, the caller's isIdKatios as Folder and
                        ' the new IdDiario as IdPropuesta, so the recipient's answer can be tied
                        ' to this exact proposal; only the Id value differs, APR for accept and
                        ' RPR for reject.
                        lsTexto = lsTexto.Replace("@LINKACEPTAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=APR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(lsCodProducto))
                        lsTexto = lsTexto.Replace("@LINKRECHAZAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=RPR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(lsCodProducto))
                        lsEmail.Texto = lsTexto
                        lsEmail.Send(False, "", "", False)

                    ' Code 0022 mails the requester identified by isTDoc/isNDoc using the "Email"
                    ' column, unlike the other cases, and rereads NDoc, Valor and Plazo from the
                    ' solicitudes row loaded at the start.
                    Case "0022"
                        lsEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        lsEmail.Para = TraerColumnaPersona(isTDoc, isNDoc, "Email")
                        lsEmail.Asunto = "Estudio de Credito " & isDato1


                        lsTexto = TraerTexto("EmailEstudioCredito.txt")
                        lsTexto = lsTexto.Replace("@IDSOLICITUD@", isRef2)
                        lsTexto = lsTexto.Replace("@FECHA@", Trim(Now.ToLongDateString))
                        lsTexto = lsTexto.Replace("@FONDO@", Trim(isDato1))
                        lsTexto = lsTexto.Replace("@IDUSUARIO@", Trim(loPersResp.Attributes().GetNamedItem("NDoc").InnerText))
                        ' Valor is reparsed with CDbl here rather than taken from idTotal, so the
                        ' mail shows the stored text value formatted, e.g. "2000000" becomes
                        ' "2,000,000".
                        lsTexto = lsTexto.Replace("@VALOR@", Format(CDbl(Trim(loPersResp.Attributes().GetNamedItem("Valor").InnerText)), "###,###,###"))
                        lsTexto = lsTexto.Replace("@PLAZO@", Trim(loPersResp.Attributes().GetNamedItem("Plazo").InnerText))
                        lsEmail.Texto = lsTexto
                        lsEmail.Send(False, "", "", False)

                    Case "0021"
                        ' When gsIdKatios is CC, the request is broadcast to each fund row with
                        ' Tipo 'Fondo' and recibir=1; any other value mails only its own
                        ' administrator.
                        If gsIdKatios = "CC" Then
                            lsConsSC1 = "select * from katios " & _
                                                " where Tipo = 'Fondo' and recibir=1 for xml auto"
                            xDoc = loGSQL.sql_SeleccionRegistros(lsConsSC1, lnFecha, lsError1)
                            ' If no fund qualifies, the loop sends nothing, but the fixed success
                            ' reply below is still returned.
                            lsKatios = xDoc.DocumentElement.SelectNodes("/RESPUESTA/katios")

                            For Each loKatios In lsKatios
                                lobEnviar = True
                                If lobEnviar And lobSolicitud Then
                                    lsNFondo = Trim(loKatios.Attributes().GetNamedItem("IdKatios").InnerText)
                                    lsEmail.De = TraerCorreoAdministrador(gsIdKatios)
                                    lsEmail.Para = Trim(TraerCorreoAdministrador(lsNFondo))
                                    ' Funds whose administrator address trims to empty are
                                    ' skipped, so one missing address does not stop mail to the
                                    ' others.
                                    If lsEmail.Para <> "" Then
                                        lsEmail.Asunto = "Solicitud de Credito para " & lsNFondo

                                        lsTexto = TraerTexto("EmailSolCredito.txt")
                                        lsTexto = lsTexto.Replace("@IDSOLICITUD@", isRef2)
                                        lsTexto = lsTexto.Replace("@FECHA@", Trim(Now.ToLongDateString))
                                        lsTexto = lsTexto.Replace("@FONDO@", Trim(loKatios.Attributes().GetNamedItem("IdKatios").InnerText))
                                        lsTexto = lsTexto.Replace("@IDUSUARIO@", isNDocBen)
                                        lsTexto = lsTexto.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                                        lsTexto = lsTexto.Replace("@PLAZO@", isDato2)
                                        lsTexto = lsTexto.Replace("@DESTINO@", isDescripcion)
                                        ' Each fund gets a link with Id=CRE, the request id and
                                        ' its own IdKatios as Folder, so the fund that follows the
                                        ' link can be told apart.
                                        lsTexto = lsTexto.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & lsNFondo)

                                        lsEmail.Texto = lsTexto
                                        lsEmail.Send(False, "", "", False)
                                    End If
                                End If
                            Next
                        Else
                            ' Sender and recipient are both the current administrator's address,
                            ' so the request notice goes to that same administrator.
                            lsEmail.De = TraerCorreoAdministrador(gsIdKatios)
                            lsEmail.Para = Trim(TraerCorreoAdministrador(gsIdKatios))
                            lsEmail.Asunto = "Solicitud de Credito para " & gsIdKatios

                            lsTexto = TraerTexto("EmailSolCredito.txt")
                            lsTexto = lsTexto.Replace("@IDSOLICITUD@", isRef2)
                            lsTexto = lsTexto.Replace("@FECHA@", Trim(Now.ToLongDateString))
                            lsTexto = lsTexto.Replace("@FONDO@", Trim(gsIdKatios))
                            lsTexto = lsTexto.Replace("@IDUSUARIO@", isNDocBen)
                            lsTexto = lsTexto.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                            lsTexto = lsTexto.Replace("@PLAZO@", isDato2)
                            lsTexto = lsTexto.Replace("@DESTINO@", isDescripcion)
                            lsTexto = lsTexto.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & gsIdKatios)

                            lsEmail.Texto = lsTexto
                            lsEmail.Send(False, "", "", False)

                        End If

                        ' For 0021 the posting reply, including any TRANSACCION node, is replaced
                        ' by this fixed success message after the mails are sent.
                        RespuestaXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")
                End Select
            End If
        Else
            RespuestaXML.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
        End If
        ' The returned document is the lookup error, the posting reply, the 0021 success message
        ' or the missing-Idkatios error, whichever was set last.
        Return (RespuestaXML)
    End Function

End Class
