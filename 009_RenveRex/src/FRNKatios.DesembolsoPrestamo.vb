Imports RenveRex.SM
Imports PrisaDex
Imports System.Xml
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports PrisaDex.General
Imports PrisaDex.Prestamos
Imports PrisaDex.Transaccional
Imports PrisaDex.Reparto


Partial Public Class FRNKatios

#Region "Variables"
#End Region


#Region "Prestamos"

    Public Function prestamos_Desembolso(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal IdPrestamo As String, ByVal dvalor As Double, ByVal dFecha As Date, ByVal sMemo As String, Optional ByVal sXMLCategorias As String = "", Optional ByVal tHerencia As String = "P", Optional ByVal idSeguimiento As String = "0", Optional ByVal sXMLGiro As String = "", Optional ByVal bCreaDiario As Boolean = True, Optional dFechaInicial As Date = Nothing, Optional ByVal sConceptos As String = "") As XmlDocument
        Dim oXml As New XmlDocument
        Dim DXml As New XmlDocument
        Dim gsql As GSQL = New GSQL(gsConexion)
        Dim g As Globales = Globales.GetInstance()
        Dim oParametro As New SqlParameter
        Dim oPrestamo As PRSTSM

        Dim sDescripcionError As String
        Dim oCmdEjecutar As SqlCommand

        Dim iTransaccion As Long

        Dim xmlLiquidacion As New XmlDocument

        Dim sIdDocumentoDesembolso As String = "DESEMBOLSO"

        Dim ORespuestaData As New XmlDocument
        Dim iLineaAct As Long = 0

        Dim ODatosProducto As New XmlDocument
        Dim OFormasDesembolso As New XmlDocument
        Dim OEmpresaTrxs As New XmlDocument
        Dim ODatosParametros As New XmlDocument
        Dim sTipoDesembolso As String = ""
        Dim ORtaTxnAuditoriaReferencias As New XmlDocument
        Dim OFechasDesembolso As New XmlDocument
        Dim OPlanDesembolso As New XmlDocument
        Dim OdesembolsoFrec As New XmlDocument
        Dim ORtaTxnAuditoria As New XmlDocument

        Dim sCodXSL As String = String.Empty
        Dim sXML As String = String.Empty
        Dim sIDREP As String = String.Empty

        Dim ODatosConfiguracion As New XmlDocument
        Dim sTipoPrstmo As String = "1"

        Dim sIdTransaccion As String
        Dim sidTrxOriginacion As String
        Dim procesaBloque As String
        Dim orespuestaDiario As XmlDocument

        Try
            ORespuestaData.LoadXml("<RESPUESTA>" & sXMLCategorias & "</RESPUESTA>")
        Catch exdata As Exception
        End Try

        Dim sIdTDoc As String
        Dim sNDoc As String
        Dim sDescripcionCuenta As String
        Dim sSaldo As String
        Dim sTotalRetanqueo As String

        If FRNCmd Is Nothing Then

            oCmdEjecutar = gsql.crearTransaccion(iTransaccion, sDescripcionError)
            If oCmdEjecutar Is Nothing Then
                gsql.closeConnection()
                Return Nothing
            End If

        Else

            oCmdEjecutar = FRNCmd

        End If
        Try
            oPrestamo = get_OPrestamo(IdPrestamo, oCmdEjecutar, iTransaccion, "1")
            ODatosProducto = empresa_DProductosxFondo(oPrestamo.Producto)


            Dim ONProducto As XmlNode = ODatosProducto.SelectSingleNode("/RESPUESTA/row")



            OEmpresaTrxs.LoadXml(ONProducto.SelectSingleNode("//TrxsPPal").InnerXml)

            If Not ONProducto.Attributes("PRODCONFGEN") Is Nothing Then
                'Creamos el documento para saber cual es la configuracion.
                ODatosConfiguracion.LoadXml(ONProducto.Attributes("PRODCONFGEN").InnerText)
                If Not ODatosConfiguracion.SelectSingleNode("GENERAL/DESEMBOLSO") Is Nothing AndAlso Not ODatosConfiguracion.SelectSingleNode("GENERAL/DESEMBOLSO").Attributes("MNTFECHADESEMBOLSO") Is Nothing Then

                    sTipoPrstmo = ODatosConfiguracion.SelectSingleNode("GENERAL/DESEMBOLSO").Attributes("MNTFECHADESEMBOLSO").Value

                End If

            End If

            If OEmpresaTrxs.SelectSingleNode("//TRX[@TRX='" & sIdDocumentoDesembolso.Trim.ToUpper & "']") Is Nothing Then
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If

            If OEmpresaTrxs.SelectSingleNode("//TRX[@TRX='" & sIdDocumentoDesembolso.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            sIdTransaccion = OEmpresaTrxs.SelectSingleNode("//TRX[@TRX='" & sIdDocumentoDesembolso.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

            If (sIdTransaccion.Trim.Equals(String.Empty)) Then
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If

            Dim iIdTransaccionDiario As String
            Dim iIdCtivo As String
            Dim sCtivo As String

            If bCreaDiario Then
                orespuestaDiario = crearTransaccionDiario(sIdTransaccion, dvalor, oPrestamo.TDoc.Trim + "-" + oPrestamo.NDoc.Trim, oPrestamo.Descripcion, oPrestamo.IdPrestamo, "", dFecha, oCmdEjecutar, tHerencia, idSeguimiento, "0", sXMLGiro, sTDocUsuarioActivo, sNDocUsuarioActivo)

                If orespuestaDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then Throw New Exception("Error creando transaccion en el diario")
                If orespuestaDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then Throw New Exception("Error al crear la transaccion")
                If orespuestaDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
                If orespuestaDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
                iIdTransaccionDiario = orespuestaDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                iIdCtivo = orespuestaDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                sCtivo = orespuestaDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
            Else
                iIdTransaccionDiario = idSeguimiento
            End If

            If Not oPrestamo.PRSTMSSALDOS Is Nothing Then
                If oPrestamo.SaldoDesembolsado = 0 Then
                    procesaBloque = "0"

                    ''Estamos sobre el primer desembolso, se dispara TX de originacion
                    sidTrxOriginacion = TrxOriginacionCredito(oPrestamo, oCmdEjecutar, tHerencia, idSeguimiento, sXMLGiro, sTDocUsuarioActivo, sNDocUsuarioActivo)
                    If sidTrxOriginacion = 0 Then
                        sidTrxOriginacion = iIdTransaccionDiario
                    End If
                Else
                    procesaBloque = "*"
                End If
                If sTipoPrstmo = "0" Then
                    oPrestamo.FechaDesembolso = dFecha
                    oPrestamo.FechaInicial = dFecha
                End If

                oPrestamo.Pagos = getPagos(IdPrestamo)
                If oPrestamo.PRSTMSSALDOS.SaldoCapital = 0 AndAlso sTipoPrstmo = "1" Then
                    oPrestamo.FechaDesembolso = dFecha
                    oPrestamo.FechaInicial = dFechaInicial
                End If
                If oPrestamo.PRSTMSSALDOS.SaldoCapital = 0 AndAlso sTipoPrstmo = "2" Then
                    oPrestamo.FechaDesembolso = dFecha
                    oPrestamo.FechaInicial = dFecha.AddMonths(Math.Round(oPrestamo.DiasIncorporacion / 30, 0))
                End If

                If sConceptos <> "" Then
                    prestamosConcepto_InsertUpdate(IdPrestamo, sConceptos, oCmdEjecutar, iTransaccion)
                End If

                OPlanDesembolso.LoadXml(oPrestamo.TraerPlanXML(False).OuterXml)
                Try
                    OPlanDesembolso.DocumentElement.AppendChild(OPlanDesembolso.ImportNode(ORespuestaData.SelectSingleNode("/RESPUESTA/Categorias"), True))
                Catch exdata As Exception

                End Try
                Dim sIdCuentaIngreso As String = 0

                Dim sDIIDesembolso As String
                Dim sCtaTerceroDestino As String
                If Trim(sXMLGiro) <> String.Empty Then
                    Dim ODatosCuenta As New XmlDocument

                    ODatosCuenta.LoadXml(sXMLGiro)
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA").Attributes("IDCUENTA") Is Nothing Then sIdCuentaIngreso = ODatosCuenta.SelectSingleNode("RESPUESTA").Attributes("IDCUENTA").Value
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("NDOC") Is Nothing Then sNDoc = ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("NDOC").Value
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("TDOC") Is Nothing Then sIdTDoc = ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("TDOC").Value
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("DESCRIPCIONCUENTA") Is Nothing Then sDescripcionCuenta = ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("DESCRIPCIONCUENTA").Value
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("VALORPENDIENTE") Is Nothing Then sSaldo = ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("VALORPENDIENTE").Value
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("TOTALRETANQUEOS") Is Nothing Then sTotalRetanqueo = ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("TOTALRETANQUEOS").Value
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("DII") Is Nothing Then sDIIDesembolso = ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("DII").Value
                    If Not ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("IDCUENTADDESEMBOLSODESTINO") Is Nothing Then sCtaTerceroDestino = ODatosCuenta.SelectSingleNode("RESPUESTA/CUENTA").Attributes("IDCUENTADDESEMBOLSODESTINO").Value
                End If

                ODatosParametros.LoadXml("<PARAMETROS><ATR ID='IDCUENTADDESEMBOLSODESTINO'>" & System.Security.SecurityElement.Escape(sCtaTerceroDestino) & " </ATR><ATR ID='DII'>" & System.Security.SecurityElement.Escape(sDIIDesembolso) & " </ATR><ATR ID='TOTALRETANQUEOS'>" & System.Security.SecurityElement.Escape(sTotalRetanqueo) & " </ATR><ATR ID='Valor'>" & dvalor & " </ATR><ATR ID='TDOCTERCERO'>" & System.Security.SecurityElement.Escape(sIdTDoc) & " </ATR><ATR ID='NDOCTERCERO'>" & System.Security.SecurityElement.Escape(sNDoc) & " </ATR><ATR ID='IDCUENTA'>" & System.Security.SecurityElement.Escape(sIdCuentaIngreso) & " </ATR><ATR ID='VALORPENDIENTE'>" & System.Security.SecurityElement.Escape(sSaldo) & " </ATR><ATR ID='DESCRIPCIONCUENTA'>" & System.Security.SecurityElement.Escape(sDescripcionCuenta) & " </ATR></PARAMETROS>")

                xmlLiquidacion = oPrestamo.Desembolso(ODatosParametros, oCmdEjecutar, iIdTransaccionDiario, iTransaccion)

                OPlanDesembolso.LoadXml(oPrestamo.TraerPlanXML(False).OuterXml)
                Try
                    OPlanDesembolso.DocumentElement.AppendChild(OPlanDesembolso.ImportNode(xmlLiquidacion.SelectSingleNode("/RESPUESTA/DIARIO"), True))
                Catch ex As Exception

                End Try

                sTipoDesembolso = xmlLiquidacion.SelectSingleNode("/RESPUESTA/DESEMBOLSO").InnerText


                OFormasDesembolso.LoadXml(ONProducto.Attributes("Trxs").InnerText)

                If procesaBloque = "0" Then

                    If Not OFormasDesembolso.SelectSingleNode("/TRXS/TRX[@TRX='ORIGINACION']") Is Nothing Then
                        OFormasDesembolso.LoadXml(OFormasDesembolso.SelectSingleNode("/TRXS/TRX[@TRX='ORIGINACION']").OuterXml)
                        ORtaTxnAuditoria = AplicarContabilidadTotal(OFormasDesembolso, sIdDocumentoDesembolso, OPlanDesembolso, oCmdEjecutar, iTransaccion, dvalor, oPrestamo.Descripcion.Trim(), "0", "", "", sidTrxOriginacion, oPrestamo.IdPrestamo, oPrestamo.TDoc + "-" + oPrestamo.NDoc)

                        If OFormasDesembolso.SelectSingleNode("TRX").Attributes("CODXSL") IsNot Nothing Then sCodXSL = OFormasDesembolso.SelectSingleNode("TRX").Attributes("CODXSL").Value
                        If OFormasDesembolso.SelectSingleNode("TRX").Attributes("XML") IsNot Nothing Then sXML = OFormasDesembolso.SelectSingleNode("TRX").Attributes("XML").Value
                        If OFormasDesembolso.SelectSingleNode("TRX").Attributes("IDREP") IsNot Nothing Then sIDREP = OFormasDesembolso.SelectSingleNode("TRX").Attributes("IDREP").Value
                        iTransaccion = Convert.ToInt64(CDec(ORtaTxnAuditoria.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                        iLineaAct = Convert.ToInt64(CDec(ORtaTxnAuditoria.SelectSingleNode("RESPUESTA/LACUM").InnerText))
                        If iLineaAct <> 0 AndAlso iTransaccion <> 0 Then
                            If FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                                oCmdEjecutar.Transaction.Rollback()
                                gsql.closeConnection()
                            End If
                            oXml.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>" & "ERROR EN ORIGINACION " & iTransaccion & " </DESCRIPCION></RESPUESTA>")

                            Return oXml

                        End If
                    End If
                End If
                OFormasDesembolso.LoadXml(ONProducto.Attributes("Trxs").InnerText)

                If Not OFormasDesembolso.SelectSingleNode("/TRXS/TRX[@TRX='" & sIdDocumentoDesembolso.Trim.ToUpper & "' and  @TIPO='" & sTipoDesembolso.Trim.ToUpper & "']") Is Nothing Then

                    If Not OFormasDesembolso.SelectSingleNode("/TRXS/TRX[@TRX='" & sIdDocumentoDesembolso.Trim.ToUpper & "' and  @TIPO='" & sTipoDesembolso.Trim.ToUpper & "' and @METODO='" & procesaBloque & "']") Is Nothing Then
                        OFormasDesembolso.LoadXml(OFormasDesembolso.SelectSingleNode("/TRXS/TRX[@TRX='" & sIdDocumentoDesembolso.Trim.ToUpper & "' and  @TIPO='" & sTipoDesembolso.Trim.ToUpper & "' and @METODO='" & procesaBloque & "']").OuterXml)
                    Else
                        OFormasDesembolso.LoadXml(OFormasDesembolso.SelectSingleNode("/TRXS/TRX[@TRX='" & sIdDocumentoDesembolso.Trim.ToUpper & "' and  @TIPO='" & sTipoDesembolso.Trim.ToUpper & "']").OuterXml)
                    End If

                    ORtaTxnAuditoria = AplicarContabilidadTotal(OFormasDesembolso, sIdDocumentoDesembolso, OPlanDesembolso, oCmdEjecutar, iTransaccion, dvalor, oPrestamo.Descripcion.Trim(), "0", "", "", iIdTransaccionDiario, oPrestamo.IdPrestamo, oPrestamo.TDoc + "-" + oPrestamo.NDoc)
                    iTransaccion = Convert.ToInt64(CDec(ORtaTxnAuditoria.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                    iLineaAct = Convert.ToInt64(CDec(ORtaTxnAuditoria.SelectSingleNode("RESPUESTA/LACUM").InnerText))

                    If OFormasDesembolso.SelectSingleNode("TRX").Attributes("CODXSL") IsNot Nothing Then sCodXSL = OFormasDesembolso.SelectSingleNode("TRX").Attributes("CODXSL").Value
                    If OFormasDesembolso.SelectSingleNode("TRX").Attributes("XML") IsNot Nothing Then sXML = OFormasDesembolso.SelectSingleNode("TRX").Attributes("XML").Value
                    If OFormasDesembolso.SelectSingleNode("TRX").Attributes("IDREP") IsNot Nothing Then sIDREP = OFormasDesembolso.SelectSingleNode("TRX").Attributes("IDREP").Value


                    If sCodXSL <> String.Empty Then
                        Dim nodo As XmlNode = ORtaTxnAuditoria.CreateElement("CODXSL")
                        nodo.InnerText = sCodXSL
                        ORtaTxnAuditoria.SelectSingleNode("RESPUESTA").AppendChild(nodo)
                    End If

                    If sXML <> String.Empty Then
                        Dim nodo As XmlNode = ORtaTxnAuditoria.CreateElement("XML")
                        nodo.InnerText = sXML
                        ORtaTxnAuditoria.SelectSingleNode("RESPUESTA").AppendChild(nodo)
                    End If

                    If sIDREP <> String.Empty Then
                        Dim nodo As XmlNode = ORtaTxnAuditoria.CreateElement("IDREP")
                        nodo.InnerText = sIDREP
                        ORtaTxnAuditoria.SelectSingleNode("RESPUESTA").AppendChild(nodo)
                    End If

                    ''Respuesta final.
                    Dim [xOR] As New XmlDocument
                    [xOR].LoadXml(ORtaTxnAuditoria.OuterXml)



                    'Se va a actualizar el valor de la cuenta
                    ''Actualizamos el saldo de la cuenta de desembolso
                    Dim ORespuestasCuentas As New XmlDocument
                    ORespuestasCuentas = prestamos_UPDSaldoValorXCuenta(oCmdEjecutar, sIdCuentaIngreso, dvalor)

                    If ORespuestasCuentas.DocumentElement.SelectSingleNode("ERROR") IsNot Nothing AndAlso CInt(ORespuestasCuentas.DocumentElement.SelectSingleNode("ERROR").Value) > 0 Then
                        iLineaAct = iLineaAct + 1
                        iTransaccion = CInt(ORespuestasCuentas.DocumentElement.SelectSingleNode("ERROR").Value)
                    End If


                    If iLineaAct = 0 OrElse iTransaccion = 0 Then
                        ''Actualizamos la amortizacion. [prestamos_Amortizar]
                        Dim sXmlAmortizacion As String
                        Dim oAmoritzacionXML As New XmlDocument
                        Dim doXml As New XmlDocument
                        sXmlAmortizacion = getInfoNotas(oPrestamo)
                        oAmoritzacionXML.LoadXml(sXmlAmortizacion)
                        insertAmortizacion(oPrestamo, doXml, oAmoritzacionXML, iIdTransaccionDiario, oCmdEjecutar)

                        '2.	Ejecuta el método UPDEstadosTRX
                        'Desparametrizar idkatios. Se trae directamente del contexto.
                        updEstadoTRX(oCmdEjecutar, Idkatios, oPrestamo.IdPrestamo, iTransaccion, sDescripcionError)

                        If FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                            oCmdEjecutar.Transaction.Commit()
                            gsql.closeConnection()
                        End If

                        If Not [xOR] Is Nothing AndAlso Not [xOR].DocumentElement Is Nothing Then
                            Dim attTipoPrestamo As XmlAttribute = [xOR].CreateAttribute("TipoPrestamo")

                            attTipoPrestamo.Value = sTipoDesembolso.Trim.ToUpper()
                            If Not [xOR].SelectSingleNode("RESPUESTA/TRANSACCION") Is Nothing Then
                                [xOR].SelectSingleNode("RESPUESTA/TRANSACCION").Attributes.Append(attTipoPrestamo)
                            End If
                        End If
                        oXml.LoadXml([xOR].OuterXml)
                    Else
                        If FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                            oCmdEjecutar.Transaction.Rollback()
                            gsql.closeConnection()
                        End If
                        oXml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iTransaccion & "</DESCRIPCION></RESPUESTA>")
                    End If
                    ORtaTxnAuditoriaReferencias.LoadXml(ORtaTxnAuditoria.OuterXml)
                Else
                    If FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                        oCmdEjecutar.Transaction.Commit()
                        gsql.closeConnection()
                    End If
                    oXml.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
                End If
            Else
                Throw New Exception("Error: El prestamo no tiene saldos registrados")
            End If
        Catch ex As Exception
            If FRNCmd Is Nothing Then
                oCmdEjecutar.Transaction.Rollback()
                gsql.closeConnection()
            End If

            oXml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
        End Try

        Return oXml

    End Function

    Public Function TrxOriginacionCredito(ByVal oPrstsm As PRSTSM, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal tHerencia As String, ByVal idSeguimiento As String, ByVal sXMLGiro As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String) As String
        Dim OrtaTxns As New XmlDocument
        Dim OTxnsPPAl As New XmlDocument
        Dim sIdDoc As String = "ORIGINACION"
        Dim iIdTransaccion As String


        Dim orespuestaDiario As New XmlDocument

        OrtaTxns = empresa_DProductosxFondo(oPrstsm.Producto)
        Dim ONProducto As XmlNode = OrtaTxns.SelectSingleNode("/RESPUESTA/row")

        OTxnsPPAl.LoadXml(ONProducto.SelectSingleNode("//TrxsPPal").InnerXml)
        If OTxnsPPAl.SelectSingleNode("//TRX[@TRX='" & sIdDoc.Trim.ToUpper & "']") Is Nothing Then
            Return "0"
        End If

        If OTxnsPPAl.SelectSingleNode("//TRX[@TRX='" & sIdDoc.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
        End If

        iIdTransaccion = OTxnsPPAl.SelectSingleNode("//TRX[@TRX='" & sIdDoc.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

        If (iIdTransaccion.Trim.Equals(String.Empty)) Then
            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
        End If

        orespuestaDiario = crearTransaccionDiario(iIdTransaccion, 0, oPrstsm.TDoc.Trim + "-" + oPrstsm.NDoc.Trim, oPrstsm.Descripcion, oPrstsm.IdPrestamo, "", "", oCmdEjecutar, tHerencia, idSeguimiento, "0", sXMLGiro, sTDocUsuarioActivo, sNDocUsuarioActivo)

        Dim iIdDiario As String
        If orespuestaDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then Throw New Exception("Error creando transaccion en el diario")
        If orespuestaDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then Throw New Exception("Error al crear la transaccion")
        If orespuestaDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
        If orespuestaDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
        iIdDiario = orespuestaDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText

        Return iIdDiario

    End Function

    Public Function prestamos_UPDSaldoValorXCuenta(ByVal oCmdEjecutar As SqlCommand, ByVal sIdCuenta As String, ByVal dValor As Double, Optional ByVal isModificadoFuera As Boolean = False) As XmlDocument
        Dim gsql As GSQL
        Dim sql As String

        Dim OXml As New XmlDocument
        Dim t As Long

        Try
            gsql = New GSQL(gsConexion)

            'Create Transaction
            If isModificadoFuera Then
                oCmdEjecutar = gsql.crearTransaccion(t, sql)
                If oCmdEjecutar Is Nothing Then
                    gsql.closeConnection()
                    Return Nothing
                End If
            End If

            'Define sql statement
            oCmdEjecutar.Parameters.Clear()

            Dim sIdCuentaSql As String = Replace(sIdCuenta, "'", "''")

            'Saldo
            Dim sSQL As String = "SELECT Saldo FROM " & _
                                  "Cuentas WITH(NOLOCK) " & _
                                  "WHERE IdKatios = '" & gsIdKatios & "' AND " & _
                                  "CAST(IdCuenta AS VARCHAR) = '" & sIdCuentaSql & "' "

            Dim dV As String = gsql.sql_SeleccionValor(sSQL, oCmdEjecutar, t, sql)

            If t = 0 AndAlso dV <> "" Then

                oCmdEjecutar.Parameters.Clear()
                oCmdEjecutar.CommandType = CommandType.Text
                oCmdEjecutar.CommandText = "UPDATE ValorXCuenta SET SaldoActual = " & dV & " " & _
                                           "WHERE IdKatios = @IdKatios AND " & _
                                           "CAST(IdCuenta AS VARCHAR) = @IdCuenta "
                oCmdEjecutar.Parameters.AddWithValue("@IdKatios", gsIdKatios)
                oCmdEjecutar.Parameters.AddWithValue("@IdCuenta", sIdCuenta)
                'Execute Query
                gsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, t, sql)

                If t = 0 Then
                    OXml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    If isModificadoFuera Then
                        oCmdEjecutar.Transaction.Commit()
                        oCmdEjecutar.Connection.Close()
                    End If
                Else
                    OXml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & t & sql & "</DESCRIPCION></RESPUESTA>")
                    If isModificadoFuera Then
                        oCmdEjecutar.Transaction.Rollback()
                        oCmdEjecutar.Connection.Close()
                    End If
                End If
            Else
                OXml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & t & sql & "</DESCRIPCION></RESPUESTA>")
                If isModificadoFuera Then
                    oCmdEjecutar.Transaction.Rollback()
                    oCmdEjecutar.Connection.Close()
                End If
            End If
        Catch ex As Exception
            OXml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & t & ex.Message & "</DESCRIPCION></RESPUESTA>")
            If isModificadoFuera Then
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
            End If
        End Try
        Return OXml
    End Function
#End Region

End Class
