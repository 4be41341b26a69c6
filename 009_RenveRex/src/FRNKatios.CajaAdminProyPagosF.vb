' Extends the partial class with cash-box entry points that prepare arguments and hand the posting
' to an administrative routine or to a Caja built over a ListaCuentas for the current gsIdKatios.
' Each returns an XmlDocument with a RESPUESTA root holding ERROR and DESCRIPCION.
' caja_AdminProyPagosF first fills beneficiary, amount and description from a solicitudes or
' diario row, depending on idtrx. It then calls caja_AdministrativoProyPagosF, and only when that
' returns ERROR "0" does it fill a text template and send a message for the transaction code.
' caja_Transferencia registers loan payments inside its own SQL transaction, commits, and then
' delegates the transfer to Caja; its overload uses a command supplied by the caller. gsIdKatios
' must be set before any of these is called, because each path reads it.
Option Strict Off
Option Explicit On

Imports PrisaDex
Imports ElraZo

Imports System.Xml
Imports System.Net.Mail
Imports System.Data.SqlClient

Partial Public Class FRNKatios

    ''' <summary>
    ''' Runs a project-payment transaction and then notifies the parties. The steps are: resolve the
    ''' data from the database for some codes, post through caja_AdministrativoProyPagosF, then
    ''' build and send the message that matches idtrx. The result is the posting response, except
    ''' for "0021", which replaces it with a fixed success message, and for the early lookup
    ''' failures, which return ERROR 1 before anything is posted.
    ''' </summary>
    Public Function caja_AdminProyPagosF(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String,
                                    ByVal isIPOrigen As String, ByVal idfecha As Date,
                                    ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String,
                                    ByVal xCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                    ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String,
                                    Optional ByVal ioSolicitud As ProyPagosF = Nothing, Optional ByVal idPrestamo As String = "",
                                    Optional estado As String = "", Optional subestado As String = "") As XmlDocument
        Dim osql As GSQL
        Dim sSQL As String
        Dim oXML As New Xml.XmlDocument
        Dim oXMLRet As XmlDocument
        Dim osqlRes As XmlDocument = New XmlDocument
        Dim oDiario As XmlNode
        Dim lReg As Long
        Dim eReg As String
        Dim gsEmpresaBDat As String = Me.getEmpresaBDat
        osql = New GSQL(gsEmpresaBDat)
        Dim Valida As Boolean = True
        Dim oEmail As New SM1968
        Dim finicio As XmlDocument = New XmlDocument
        Dim oKtsFondos As XmlNode
        Dim idDiario As String
        Dim idUsuario As String
        Dim idCtaOrigen As String
        Dim idIdProyecto As String
        Dim idNombreFondo As String
        Dim cuenta As String
        Dim Descripcion As String
        ' xCategoria is parsed before any branch, so text that is not well-formed XML raises an
        ' XmlException for every idtrx, even one that needs no categories.
        finicio.LoadXml(xCategoria)

        ' For "0022", "0024" and "0025", the values read from the stored row overwrite the
        ' caller's beneficiary, amount and description arguments. Every other code keeps its
        ' arguments as passed.
        Select Case idtrx
            Case "0022"
                ' Single quotes in isRef2 are doubled so the value stays inside the SQL literal.
                ' The node path below expects the row as an element named after the table, which
                ' is how FOR XML AUTO names rows.
                sSQL = "select * from solicitudes  where IdSolicitud = '" & Replace(isRef2, "'", "''") & "' for xml auto"
                oXMLRet = osql.sql_SeleccionRegistros(sSQL, lReg, eReg)
                oDiario = oXMLRet.SelectSingleNode("/RESPUESTA/solicitudes")
                ' A missing request stops the method before any posting or message, with ERROR 1.
                If oDiario Is Nothing Then
                    osqlRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Solicitud No Existe</DESCRIPCION></RESPUESTA>")
                    Return osqlRes
                End If
                ' GetNamedItem returns Nothing for an attribute that is absent. FOR XML AUTO
                ' leaves out NULL columns, so the row must carry TDoc, NDoc, Valor and Plazo.
                isTDocBen = Trim(oDiario.Attributes.GetNamedItem("TDoc").InnerText)
                isNDocBen = Trim(oDiario.Attributes.GetNamedItem("NDoc").InnerText)
                ' CDec parses Valor using the current culture's number format, and the result is
                ' then widened back into the Double idTotal.
                idTotal = CDec(oDiario.Attributes.GetNamedItem("Valor").InnerText)
                ' For example, a Plazo of "12" and an isRef2 of "S-5" give the description "P(12)
                ' S-5".
                isDescripcion = "P(" & oDiario.Attributes.GetNamedItem("Plazo").InnerText & ") " & isRef2

            Case "0024", "0025"
                sSQL = "select * from diario  where IdDiario = '" & Replace(isDato2, "'", "''") & "' for xml auto"
                ' cuenta keeps the caller's isDato1 before the diario row overwrites isDato1
                ' below. The "0024" and "0025" messages later use it as @FONDO@.
                cuenta = isDato1

                oXMLRet = osql.sql_SeleccionRegistros(sSQL, lReg, eReg)
                oDiario = oXMLRet.SelectSingleNode("/RESPUESTA/diario")
                If oDiario Is Nothing Then
                    osqlRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Diario No Existe</DESCRIPCION></RESPUESTA>")
                    Return osqlRes
                End If
                ' idNombreFondo is used only by the "0024" and "0025" branches of the notification
                ' step, which look up the recipient's PEREmail with it.
                idNombreFondo = Trim(oDiario.Attributes.GetNamedItem("Nombre").InnerText)
                isDato1 = Trim(oDiario.Attributes.GetNamedItem("Dato1").InnerText)
                isDato2 = Trim(oDiario.Attributes.GetNamedItem("Dato2").InnerText)
                idTasa = CDec(oDiario.Attributes.GetNamedItem("Tasa").InnerText)
                idTotal = CDec(oDiario.Attributes.GetNamedItem("Valor").InnerText)
                isTDocBen = Trim(oDiario.Attributes.GetNamedItem("TDoc").InnerText)
                isNDocBen = Trim(oDiario.Attributes.GetNamedItem("NDoc").InnerText)
                ' Str always writes a period as the decimal mark and prefixes positive numbers
                ' with a space. A Tasa of 1.5 with Dato1 "200" and Dato2 "12" therefore gives "i(
                ' 1.5) Cuota(200) P(12) ".
                isDescripcion = "i(" & Str(idTasa) & ") Cuota(" & isDato1 & ") P(" & isDato2 & ") "

            Case Else

        End Select


        ' The check uses the class-level gsIdKatios, not the isIdKatios argument. An empty value
        ' skips the posting and returns ERROR 1.
        If gsIdKatios <> "" Then


            ' The administrative response is copied into osqlRes through its OuterXml. It is
            ' returned unchanged when ERROR is not "0" or when idtrx has no branch below.
            osqlRes.LoadXml(caja_AdministrativoProyPagosF(idfecha, isTDocBen, isNDocBen, isDescripcion, finicio, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, idPrestamo, estado, subestado).OuterXml)
            If osqlRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                Select Case idtrx
                    Case "0025"
                        ' An empty isDato1 becomes "0" so that the CType to Double used for
                        ' @CUOTA@ does not fail on an empty string.
                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If
                        ' The posting response must contain a TRANSACCION element with an IdDiario
                        ' attribute, or this lookup fails.
                        idDiario = osqlRes.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes.GetNamedItem("IdDiario").InnerText


                        oEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        ' The rejection goes to the PEREmail of the client named in the diario
                        ' row, which was loaded in the first Select for this code.
                        oEmail.Para = TraerColumnaCliente(idNombreFondo, "PEREmail")
                        oEmail.Asunto = "Propuesta RECHAZADA " & isNDocBen

                        ' The placeholders are replaced one at a time. Any placeholder missing
                        ' from the template is simply skipped, and any left in the template that
                        ' is not listed here stays literally in the text.
                        Dim archivo = TraerTexto("EmailRechazarCredito.txt")
                        archivo = archivo.Replace("@IDUSUARIO@", isNDocBen)
                        archivo = archivo.Replace("@IDSOLICITUD@", isRef2)
                        archivo = archivo.Replace("@FECHA@", Trim(Now().ToLongDateString()))
                        archivo = archivo.Replace("@FONDO@", Trim(cuenta))
                        ' The "###,###,###" format rounds to whole units and groups digits with
                        ' the culture's separator, so 1234567.8 becomes "1,234,568". Because #
                        ' never forces a digit, a zero amount gives an empty string.
                        archivo = archivo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        archivo = archivo.Replace("@PLAZO@", isDato2)
                        ' The "###.##" format keeps at most two decimals and no leading zero, so
                        ' 1.5 gives "1.5" and 0.25 gives ".25".
                        archivo = archivo.Replace("@INTERES@", Format(idTasa, "###.##"))
                        archivo = archivo.Replace("@CUOTA@", Format(CType(isDato1, Double), "###,###,###"))

                        oEmail.Texto = archivo
                        oEmail.Send(False, "", "", False)

                    Case "0024"
                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If
                        idDiario = osqlRes.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes.GetNamedItem("IdDiario").InnerText

                        oEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        oEmail.Para = TraerColumnaCliente(idNombreFondo, "PEREmail")
                        ' Of all the notifications in this method, only the acceptance message
                        ' adds a fixed copy recipient.
                        oEmail.CC = "copia.credito@correo.example"
                        oEmail.Asunto = "Propuesta ACEPTADA " & isNDocBen

                        Dim archivo = TraerTexto("EmailAceptarCredito.txt")
                        archivo = archivo.Replace("@IDUSUARIO@", isNDocBen)
                        archivo = archivo.Replace("@FECHA@", Trim(Now().ToLongDateString()))
                        archivo = archivo.Replace("@FONDO@", Trim(cuenta))
                        archivo = archivo.Replace("@IDSOLICITUD@", isRef2)

                        archivo = archivo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        archivo = archivo.Replace("@PLAZO@", isDato2)
                        archivo = archivo.Replace("@INTERES@", Format(idTasa, "###.##"))
                        archivo = archivo.Replace("@CUOTA@", Format(CType(isDato1, Double), "###,###,###"))

                        oEmail.Texto = archivo
                        oEmail.Send(False, "", "", False)
                    Case "0023"
                        If isDato1 = "" Then
                            isDato1 = "0"
                        End If
                        idDiario = osqlRes.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes.GetNamedItem("IdDiario").InnerText

                        oEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        ' For "0023", the first Select did not override anything, so the
                        ' beneficiary documents come from the arguments, and the message goes to
                        ' that person's PEREmail.
                        oEmail.Para = TraerColumnaPersona(isTDocBen, isNDocBen, "PEREmail")
                        oEmail.Asunto = "Estudio de Credito " & gsIdKatios

                        Dim archivo = TraerTexto("EmailPropuestaCredito.txt")
                        archivo = archivo.Replace("@IDSOLICITUD@", isRef2)
                        archivo = archivo.Replace("@FECHA@", Trim(Now().ToLongDateString()))
                        archivo = archivo.Replace("@FONDO@", Trim(gsIdKatios))
                        archivo = archivo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                        archivo = archivo.Replace("@PLAZO@", isDato2)
                        archivo = archivo.Replace("@INTERES@", Format(idTasa, "###.##"))
                        archivo = archivo.Replace("@CUOTA@", Format(CType(isDato1, Double), "###,###,###"))

                        ' The accept and reject links differ only in Id, APR versus RPR. Both
                        ' carry the request, the caller's isIdKatios as Folder, and the IdDiario
                        ' just returned as IdPropuesta.
                        archivo = archivo.Replace("@LINKACEPTAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=APR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(idDiario))

                        archivo = archivo.Replace("@LINKRECHAZAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=RPR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(idDiario))
                        oEmail.Texto = archivo
                        oEmail.Send(False, "", "", False)
                    Case "0022"

                        oEmail.De = TraerCorreoAdministrador(gsIdKatios)
                        ' This message goes to the requester identified by isTDoc and isNDoc,
                        ' using their Email column, not to the beneficiary.
                        oEmail.Para = TraerColumnaPersona(isTDoc, isNDoc, "Email")
                        oEmail.Asunto = "Estudio de Credito " & isDato1

                        Dim archivo = TraerTexto("EmailEstudioCredito.txt")
                        archivo = archivo.Replace("@IDSOLICITUD@", isRef2)
                        archivo = archivo.Replace("@FECHA@", Trim(Now().ToLongDateString()))
                        archivo = archivo.Replace("@FONDO@", Trim(isDato1))
                        ' For "0022", oDiario still holds the solicitudes row loaded at the start,
                        ' so the user, amount and term are read from that row again rather than
                        ' from the reassigned parameters.
                        archivo = archivo.Replace("@IDUSUARIO@", Trim(oDiario.Attributes.GetNamedItem("NDoc").InnerText))
                        ' Valor is parsed again, this time as a Double, with the same
                        ' culture-dependent rules as the CDec above.
                        archivo = archivo.Replace("@VALOR@", Format(CType(Trim(oDiario.Attributes.GetNamedItem("Valor").InnerText), Double), "###,###,###"))
                        archivo = archivo.Replace("@PLAZO@", Trim(oDiario.Attributes.GetNamedItem("Plazo").InnerText))

                        oEmail.Texto = archivo
                        oEmail.Send(False, "", "", False)
                    Case "0021"

                        ' When gsIdKatios is "CC", the request is broadcast to every katios row
                        ' that has Tipo 'Fondo' and recibir=1. Any other value notifies only its
                        ' own administrator.
                        If gsIdKatios = "CC" Then
                            sSQL = "select * from katios  where Tipo = 'Fondo' and recibir=1 for xml auto"
                            oXMLRet = osql.sql_SeleccionRegistros(sSQL, lReg, eReg)
                            Dim xniDatos As XmlNodeList = oXMLRet.DocumentElement.SelectNodes("/RESPUESTA/katios")

                            For Each xiNodo As XmlNode In xniDatos
                                Valida = True

                                If Valida And Valida Then
                                    idIdProyecto = Trim(xiNodo.Attributes.GetNamedItem("IdKatios").InnerText)

                                    oEmail.De = TraerCorreoAdministrador(gsIdKatios)
                                    ' A fund whose administrator address is empty after trimming
                                    ' gets no message, and the loop moves on to the next fund.
                                    oEmail.Para = Trim(TraerCorreoAdministrador(idIdProyecto))
                                    If oEmail.Para <> "" Then
                                        oEmail.Asunto = "Solicitud de Credito para " & idIdProyecto

                                        Dim archivo = TraerTexto("EmailSolCredito.txt")
                                        archivo = archivo.Replace("@IDSOLICITUD@", isRef2)
                                        archivo = archivo.Replace("@FECHA@", Trim(Now().ToLongDateString()))
                                        archivo = archivo.Replace("@FONDO@", Trim(xiNodo.Attributes.GetNamedItem("IdKatios").InnerText))
                                        archivo = archivo.Replace("@IDUSUARIO@", isNDocBen)
                                        archivo = archivo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                                        archivo = archivo.Replace("@PLAZO@", isDato2)
                                        archivo = archivo.Replace("@DESTINO@", isDescripcion)
                                        ' Each fund receives a link with Id=CRE and its own
                                        ' IdKatios as Folder, so the same request can be opened
                                        ' separately from each fund.
                                        archivo = archivo.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & idIdProyecto)

                                        oEmail.Texto = archivo
                                        oEmail.Send(False, "", "", False)

                                    End If
                                End If
                            Next xiNodo
                        Else

                            ' Sender and recipient are both the administrator of the current
                            ' gsIdKatios.
                            oEmail.De = TraerCorreoAdministrador(gsIdKatios)
                            oEmail.Para = Trim(TraerCorreoAdministrador(gsIdKatios))

                            oEmail.Asunto = "Solicitud de Credito para " & gsIdKatios

                            Dim archivo = TraerTexto("EmailSolCredito.txt")
                            archivo = archivo.Replace("@IDSOLICITUD@", isRef2)
                            archivo = archivo.Replace("@FECHA@", Trim(Now().ToLongDateString()))
                            archivo = archivo.Replace("@FONDO@", Trim(gsIdKatios))
                            archivo = archivo.Replace("@IDUSUARIO@", isNDocBen)
                            archivo = archivo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                            archivo = archivo.Replace("@PLAZO@", isDato2)
                            archivo = archivo.Replace("@DESTINO@", isDescripcion)
                            archivo = archivo.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & gsIdKatios)

                            oEmail.Texto = archivo
                            oEmail.Send(False, "", "", False)
                        End If

                        ' For "0021", the posting response is replaced by this fixed success text,
                        ' so the caller never sees its TRANSACCION element.
                        osqlRes.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")
                End Select
            End If
        Else
            osqlRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
        End If
        Return osqlRes
    End Function


    ''' <summary>
    ''' Parses xCategoria and hands everything to caja_AdministrativoProyectos, passing an empty
    ''' string as its last argument. No lookups and no messages happen here.
    ''' </summary>
    Public Function caja_AdminProyectos(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String,
                                  ByVal isIPOrigen As String, ByVal idfecha As Date,
                                  ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String,
                                  ByVal xCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                  ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioProyecto As Proyecto, ByVal isIdProceso As String,
                                  Optional ByVal idPrestamo As String = "",
                                  Optional estado As String = "", Optional subestado As String = "") As XmlDocument
        Dim oXML As New Xml.XmlDocument
        Dim oXMLRet As New Xml.XmlDocument
        Dim osqlRes As XmlDocument = New XmlDocument
        Dim gsEmpresaBDat As String = Me.getEmpresaBDat
        Dim osql As GSQL
        Dim Valida As Boolean = True
        Dim oEmail As New SM1968
        Dim finicio As XmlDocument = New XmlDocument
        Dim idIdProyecto As String
        osql = New GSQL(gsEmpresaBDat)

        ' Malformed category XML raises here, before the gsIdKatios check, so it takes precedence
        ' over the "Idkatios No Existe" response.
        finicio.LoadXml(xCategoria)

        If gsIdKatios <> "" Then

            osqlRes.LoadXml(caja_AdministrativoProyectos(idfecha, isTDocBen, isNDocBen, isDescripcion, finicio, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioProyecto, isIdProceso, idPrestamo, estado, subestado, "").OuterXml)
        Else
            osqlRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
        End If
        Return osqlRes
    End Function

    ''' <summary>
    ''' Builds a fresh ListaCuentas and Caja on each call and forwards the arguments.
    ''' Caja.Administrativo takes isRef2 before isDato1 and isDato2, so the order here differs from
    ''' this method's own signature.
    ''' </summary>
    Public Function caja_Administrativo(ByVal idfecha As Date, ByVal isTDoc As String, ByVal isNDoc As String,
                                        ByVal isDescripcion As String, ByVal ixCategoria As Xml.XmlDocument,
                                        ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                        ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idTrx As String, ByVal isRef2 As String, ByVal xParametros As XmlDocument,
                                        Optional ByVal ioSolicitud As Solicitud = Nothing,
                                        Optional ByVal idPrestamo As String = "",
                                        Optional estado As String = "", Optional subestado As String = "",
                                        Optional ByVal sidTRX As String = "", Optional codIdTRX As String = "", Optional iIdDiario As Integer = -1) As Xml.XmlDocument
        Dim ocaja As Caja
        Dim olista As New ListaCuentas(gsConexion, gsIdKatios)

        ' This Caja is built with the document type and number of the transaction, whereas the
        ' Transferencia paths pass gsUsuarioActual.
        ocaja = New Caja(olista, gsConexion, gsIdKatios, isTDoc, isNDoc, gsIPOrigen)

        Return ocaja.Administrativo(idfecha, isTDoc, isNDoc, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, idTasa, idTrx, isRef2, isDato1, isDato2, xParametros, ioSolicitud, idPrestamo, estado, subestado, sidTRX, codIdTRX, iIdDiario)
    End Function


    'Transferencia entre cuentas
    Public Function caja_Transferencia(ByVal idfecha As Date,
                                       ByVal isBeneficiario As String,
                                       ByVal isDescripcion As String, ByVal ixCategoria As Xml.XmlDocument,
                                       ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                       ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idTrx As String,
                                       Optional ByVal idEmpresaAsociada As String = "") As Xml.XmlDocument

        ' Transfers between accounts. When the transaction definition's action is PAGAR, it first
        ' registers a payment for each category that names a loan, all within one SQL transaction
        ' that this method opens and closes. Only after that commit does Caja.Transferencia post
        ' the transfer.
        Dim olista As New ListaCuentas(gsConexion, gsIdKatios)

        Dim _existeCC As Long
        Dim existePrestamo As Boolean
        Dim strConn As String
        Dim lErrNum As Long = 0
        Dim sErrDes As String
        Dim ssql As String
        Dim xTRX, xRespuesta As Xml.XmlDocument

        Dim gssql As New GSQL(gsConexion)
        Dim cmdEjecutar As SqlCommand

        ' crearTransaccion returns a command already bound to an open transaction. Every loan
        ' payment below runs on this command, so the payments commit or roll back together.
        cmdEjecutar = gssql.crearTransaccion(lErrNum, sErrDes)



        Dim ac As String = ""
        Dim aplica As String = ""

        Dim hayCuentas As Boolean = False

        xTRX = New Xml.XmlDocument
        xRespuesta = New Xml.XmlDocument

        Try
        ' Both TRXDefinicion and Accion must be present. Otherwise no payment is registered, and
        ' the flow goes straight to the commit and the transfer.
        xTRX = getDetalleTRX(idTrx)

        If (Not xTRX.SelectSingleNode("/RESPUESTA/row/@TRXDefinicion") Is Nothing) And (Not xTRX.SelectSingleNode("/RESPUESTA/row/@Accion") Is Nothing) Then

            ' TRXDefinicion contains XML as text, and it is parsed into a second document whose
            ' TRXS tree decides which categories count.
            xRespuesta.LoadXml(xTRX.SelectSingleNode("/RESPUESTA/row/@TRXDefinicion").InnerText)
            ac = xTRX.SelectSingleNode("/RESPUESTA/row/@Accion").InnerText

            Select Case ac.ToUpper
                Case "PAGAR"

                    ' The OP of the CTA with IDREF SECCION1 chooses the side. "CR" selects
                    ' categories with Debito='0', and any other value selects those with
                    ' Credito='0'. A missing OP registers no payments.
                    If Not xRespuesta.SelectSingleNode("/TRXS/TRX/CTA[@IDREF='SECCION1']/@OP") Is Nothing Then
                        aplica = xRespuesta.SelectSingleNode("/TRXS/TRX/CTA[@IDREF='SECCION1']/@OP").InnerText
                        If aplica = "CR" Then
                            For Each nCat As Xml.XmlNode In ixCategoria.SelectNodes("/RESPUESTA/CATEGORIAS[@Debito='0']")
                                If Not nCat.Attributes("IdPrestamo") Is Nothing AndAlso Not nCat.Attributes("IdPrestamo").InnerText = "" Then
                                    Dim opr As PRSTSM = get_OPrestamoObj(nCat.Attributes("IdPrestamo").InnerText, "")
                                    Dim params As String = "<PARAMETROS>"
                                    ' For example, a category with Valor "150000" produces FPG set
                                    ' to today's date in yyyy/MM/dd form, VLR 150000 copied
                                    ' verbatim, and AMR and AMRS both set to 1.
                                    params = params & "<ATRIBUTO ID='FPG'>" & Now().Date.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & nCat.Attributes("Valor").InnerText & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                    params = params & "</PARAMETROS>"
                                    Dim docParams As New Xml.XmlDocument
                                    docParams.LoadXml(params)
                                    ' The same lErrNum, _existeCC and existePrestamo variables are
                                    ' handed to every pago call. They are what the commit decision
                                    ' and the follow-up update read after the loops.
                                    opr.pago(docParams, False, True, False, idEmpresaAsociada, "", opr.TraerPlanXML(False).OuterXml, nCat.Attributes("IdPrestamo").InnerText, False, cmdEjecutar, lErrNum, _existeCC, existePrestamo, False, False, "")
                                End If

                            Next
                        Else
                            ' This mirrors the loop above for the opposite side. It registers
                            ' payments only for categories marked Credito='0' that carry a
                            ' non-empty IdPrestamo.
                            For Each nCat As Xml.XmlNode In ixCategoria.SelectNodes("/RESPUESTA/CATEGORIAS[@Credito='0']")
                                If Not nCat.Attributes("IdPrestamo") Is Nothing AndAlso Not nCat.Attributes("IdPrestamo").InnerText = "" Then
                                    Dim opr As PRSTSM = get_OPrestamoObj(nCat.Attributes("IdPrestamo").InnerText, "")
                                    Dim params As String = "<PARAMETROS>"
                                    params = params & "<ATRIBUTO ID='FPG'>" & Now().Date.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & nCat.Attributes("Valor").InnerText & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                    params = params & "</PARAMETROS>"
                                    Dim docParams As New Xml.XmlDocument
                                    docParams.LoadXml(params)
                                    opr.pago(docParams, False, True, False, idEmpresaAsociada, "", opr.TraerPlanXML(False).OuterXml, nCat.Attributes("IdPrestamo").InnerText, False, cmdEjecutar, lErrNum, _existeCC, existePrestamo, False, False, "")
                                End If

                            Next
                        End If
                    End If
            End Select
        End If
        Catch
            ' Any exception rolls back every payment registered so far, closes the connection, and
            ' rethrows with the original stack.
            cmdEjecutar.Transaction.Rollback()
            gssql.closeConnection()
            Throw
        End Try

        ' The payments are committed only while lErrNum is still 0. Any other value discards them
        ' all and skips the transfer.
        If lErrNum = 0 Then
            cmdEjecutar.Transaction.Commit()
            gssql.closeConnection()
            If existePrestamo Then
                ' This runs after the commit, outside the payment transaction, and only when
                ' existePrestamo was set.
                prestamo_updMaracarPagoAnt(existePrestamo, _existeCC, lErrNum, sErrDes)
            End If

            Dim ocaja As Caja
            ocaja = New Caja(olista, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)

            ' The transfer is posted after the commit, so a failure in Transferencia does not undo
            ' the loan payments already stored.
            Return ocaja.Transferencia(idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, idTasa, idTrx, isDato1, isDato2, idEmpresaAsociada)

        Else
            Dim ret As New XmlDocument
            cmdEjecutar.Transaction.Rollback()
            gssql.closeConnection()
            ' The failure response carries code 10004 and a generic description, and sErrDes is
            ' not included.
            ret.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>Error</DESCRIPCION></RESPUESTA>")
            Return ret
        End If

    End Function
    ''' <summary>
    ''' This overload posts only the transfer, with no loan-payment step. It runs on the caller's
    ''' command, so the caller decides whether to commit or roll back.
    ''' </summary>
    Public Function caja_Transferencia(ByVal idfecha As Date,
                                   ByVal isBeneficiario As String,
                                   ByVal isDescripcion As String, ByVal ixCategoria As Xml.XmlDocument,
                                   ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                   ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idTrx As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, idEmpresaAsociada As String, tHerencia As String, sIdSeguimiento As String, isIdDiario As String, ByVal isCodCtivo As String, isCtivo As String) As Xml.XmlDocument
        Dim olista As New ListaCuentas(gsConexion, gsIdKatios)
        Dim ocaja As Caja
        ocaja = New Caja(olista, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        Return ocaja.Transferencia(idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, idTasa, idTrx, isDato1, isDato2, oCmdEjecutar, idEmpresaAsociada, tHerencia, sIdSeguimiento, isIdDiario, isCodCtivo, isCtivo)
    End Function



End Class
