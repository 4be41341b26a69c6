Imports System.Data.SqlClient
Imports System.Xml
Imports System.Math


Partial Public Class FRNKatios

    Public Function crearTransaccionDiario(ByVal iIdTrxPPal As String, ByVal idValor As Double, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal isCuentaOrigen As String, ByVal sRef As String, ByVal sFPago As String, oCmdEjecutar As SqlClient.SqlCommand, Optional ByVal sHerencia As String = "P",
        Optional ByVal sIdSeguimiento As String = "0", Optional ByVal sDato1 As String = "0", Optional ByVal sXMLGiro As String = "", Optional ByVal sTDocUsuario As String = "", Optional ByVal sNDocUsuario As String = "", Optional ByVal sRef2 As String = "", Optional ByVal sObservacion As String = "", Optional ByVal sDato3 As String = "") As XmlDocument
        Dim lErrorRet As Long
        Dim sDetaErrorRet As String
        Dim loXMLRet As New XmlDocument
        Dim loXMLReembolso As XmlDocument
        Dim loCaja As Caja
        Dim loLCtas As ListaCuentas
        Dim loGenSQL As GSQL
        Dim bRetornarTransaccion As Boolean
        loXMLReembolso = New XmlDocument
        loLCtas = New ListaCuentas(gsConexion, gsIdKatios)
        loGenSQL = New GSQL(gsConexion)
        bRetornarTransaccion = False
        Try
            If sFPago = String.Empty Then sFPago = DateTime.Now.ToString("yyyy/MM/dd")
            If oCmdEjecutar Is Nothing Then
                oCmdEjecutar = loGenSQL.crearTransaccion(lErrorRet, sDetaErrorRet)
                If oCmdEjecutar Is Nothing Then
                    loGenSQL.closeConnection()
                    Return Nothing
                End If
                bRetornarTransaccion = True
            End If

            loXMLReembolso.LoadXml("<CATEGORIAS></CATEGORIAS>")

            loCaja = New Caja(loLCtas, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
            loXMLRet = loCaja.crearTransaccionDiario(sFPago, isBeneficiario, isDescripcion, loXMLReembolso, idValor, isCuentaOrigen, 0, iIdTrxPPal, sDato1, sRef, oCmdEjecutar, String.Empty, sHerencia, sIdSeguimiento, sXMLGiro, sTDocUsuario, sNDocUsuario, sRef2, sObservacion, sDato3)
            If bRetornarTransaccion Then
                If Not oCmdEjecutar.Transaction Is Nothing Then
                    oCmdEjecutar.Transaction.Commit()
                End If
                If oCmdEjecutar.Connection.State = ConnectionState.Open Then oCmdEjecutar.Connection.Close()
            End If
            Return loXMLRet
        Catch ex As Exception
            If bRetornarTransaccion Then
                If Not oCmdEjecutar.Transaction Is Nothing Then
                    oCmdEjecutar.Transaction.Rollback()
                End If
                If oCmdEjecutar.Connection.State = ConnectionState.Open Then oCmdEjecutar.Connection.Close()
            End If
            loXMLRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + TextoXml(ex.Message) + "</DESCRIPCION></RESPUESTA>")
        End Try
        Return loXMLRet
    End Function

    Private Shared Function TextoXml(ByVal sValor As String) As String
        If sValor Is Nothing Then Return String.Empty
        Return System.Security.SecurityElement.Escape(sValor)
    End Function


    'aplicar contabilidad sobre las diferentes lineas de un cdt
    Public Function AplicarContabilidadTotal(ByVal TRX As XmlDocument, sOperacion As String, ByVal Xdoc As XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByVal lError As Long, ByVal dvalor As Double, ByVal isMemo As String, ByVal idSeguimiento As Integer, ByVal sRef As String, ByVal sFPago As String, ByVal isIdDiario As String, ByVal isCuentaOrigen As String, ByVal isBeneficiario As String) As XmlDocument
        Dim dCtaIng As Double = dvalor
        Dim sIDTRX As String = ""
        Dim ldLACUM As Long = 0
        Dim xDocRet As XmlDocument = New XmlDocument
        Dim xDocTmp As XmlDocument = New XmlDocument
        Dim xDocPrest As XmlDocument = New XmlDocument
        Dim bPassError As Boolean = True
        Dim lErrorRet As Long
        Dim sXMLVT As String
        Dim sMem As String
        Dim sIdFondo As String
        Dim sIdFondo1 As String
        Dim sTCat As String
        Dim xCat As XmlNode
        Dim sXML As String = ""
        Dim xNode As XmlNode, xNodeC As XmlNode, xNodeM As XmlNode, xCat2 As XmlNode, xCta As XmlNode, xCat3 As XmlNode
        Dim xDocValores As New XmlDocument, xNodeCta As XmlNodeList
        Dim xDoc2 As XmlDocument
        Dim xNode2 As XmlNode
        Dim xattr As XmlAttribute
        Dim xCatN As XmlNode, xCta1 As XmlNode, xCta2 As XmlNode
        Dim xDocA As XmlDocument
        Dim xNodeEle As XmlNode, xNodeEstP As XmlNode, xNodePRESTAMO As XmlNode
        Dim sXMLp As String
        Dim xNodeVlr As XmlNode
        Dim xDoc3 As XmlDocument
        If sFPago = String.Empty Then sFPago = DateTime.Now.ToString("yyyy/MM/dd")
        If Not TRX.DocumentElement.Attributes.GetNamedItem("NIVEL") Is Nothing Then
            If TRX.DocumentElement.Attributes.GetNamedItem("NIVEL").Value = "1" Then
                sIDTRX = TRX.SelectSingleNode("TRX").Attributes("IDTRX").Value
                sIdFondo1 = get_CtivoFondo(sIDTRX, oCmdEjecutar, -1)
                sIdFondo = sIdFondo1.Split("-")(0)
                sMem = sIdFondo1.Split("-")(1)
                sXML = "<XMLVALORES>"
                sXML = sXML & Xdoc.OuterXml
                'de una vez se carga la contabilidad del ahorrador
                sXML = sXML & "<PARAMETROS><ATR ID=""Valor"" >" & dvalor & "</ATR><ATR ID=""IdTRX"">" & TextoXml(sIDTRX) & "</ATR><ATR ID=""Memo"">" & TextoXml(isMemo) & "</ATR><ATR ID=""REF"" >" & TextoXml(sRef) & "</ATR><ATR ID=""FECHAP"" >" & TextoXml(sFPago) & "</ATR></PARAMETROS>"
                sXML = sXML & "</XMLVALORES>"
                xDocValores.LoadXml(sXML)
                'la cuenta de ingresos se usa para los valores de las categorias
                If Not TRX.DocumentElement.SelectSingleNode("CTA[@IDREF='@INGRESOS']") Is Nothing Then
                    xNode = TRX.DocumentElement.SelectSingleNode("CTA[@IDREF='@INGRESOS']")
                    For Each xNodeC In Xdoc.DocumentElement.SelectSingleNode("Pagos").ChildNodes
                        If xNodeC.Attributes.GetNamedItem("Cuenta").Value <> String.Empty Then
                            xCat = xNode.CloneNode(True)
                            xCat.Attributes.GetNamedItem("IDREF").Value = "VALOR"
                            xCat.Attributes.GetNamedItem("Valor").Value = xNodeC.Attributes.GetNamedItem("Valor").Value
                            xCat.Attributes.GetNamedItem("Categoria").Value = xNodeC.Attributes.GetNamedItem("Cuenta").Value
                            TRX.DocumentElement.AppendChild(xCat)
                        End If
                    Next

                    TRX.DocumentElement.RemoveChild(xNode)
                End If
                xDocTmp = AplicarContabilidad(TRX, xDocValores, UsuarioActual, TDocUsuarioActual, isCuentaOrigen, isBeneficiario, oCmdEjecutar, "P", idSeguimiento, isIdDiario, sMem, sIdFondo)
                If Not xDocTmp.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                    If IsNumeric(xDocTmp.SelectSingleNode("/RESPUESTA/ERROR").InnerText) Then
                        If CDbl(xDocTmp.SelectSingleNode("/RESPUESTA/ERROR").InnerText) > 0 Then
                            Return xDocTmp
                        End If
                    End If
                End If
                idSeguimiento = xDocTmp.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value
            Else
                xDoc2 = New XmlDocument
                xDoc2.LoadXml(Xdoc.OuterXml)
                sIDTRX = TRX.SelectSingleNode("TRX").Attributes("IDTRX").Value
                sIdFondo1 = get_CtivoFondo(sIDTRX, oCmdEjecutar, -1)
                sIdFondo = sIdFondo1.Split("-")(0)
                sMem = sIdFondo1.Split("-")(1)
                sXML = "<XMLVALORES>"
                sXML = sXML & Xdoc.OuterXml
                'de una vez se carga la contabilidad del ahorrador
                sXML = sXML & "<PARAMETROS><ATR ID=""Valor"" >" & dvalor & "</ATR><ATR ID=""IdTRX"">" & TextoXml(sIDTRX) & "</ATR><ATR ID=""Memo"">" & TextoXml(isMemo) & "</ATR>><ATR ID=""REF"" >" & TextoXml(sRef) & "</ATR><ATR ID=""FECHAP"" >" & TextoXml(sFPago) & "</ATR></PARAMETROS>"
                sXML = sXML & "</XMLVALORES>"
                xDocValores.LoadXml(sXML)
                'la cuenta de ingresos se usa para los valores de las categorias
                If Not TRX.DocumentElement.SelectSingleNode("CTA[@IDREF='@INGRESOS']") Is Nothing Then
                    xNodeM = TRX.DocumentElement.SelectSingleNode("CTA[@IDREF='@INGRESOS']")
                    For Each xNodeC In Xdoc.DocumentElement.SelectSingleNode("Pagos").ChildNodes
                        If xNodeC.Attributes.GetNamedItem("Cuenta").Value <> String.Empty Then
                            xNode = xNodeM.CloneNode(True)
                            xNode.Attributes.GetNamedItem("IDREF").Value = "VALOR"
                            xNode.Attributes.GetNamedItem("Valor").Value = xNodeC.Attributes.GetNamedItem("Valor").Value
                            xNode.Attributes.GetNamedItem("Categoria").Value = xNodeC.Attributes.GetNamedItem("Cuenta").Value
                            TRX.DocumentElement.AppendChild(xNode)
                        End If
                    Next

                    TRX.DocumentElement.RemoveChild(xNodeM)
                End If
                xDocTmp = AplicarContabilidad(TRX, xDocValores, UsuarioActual, TDocUsuarioActual, isCuentaOrigen, isBeneficiario, oCmdEjecutar, "P", idSeguimiento, isIdDiario, sMem, sIdFondo)
                idSeguimiento = xDocTmp.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value
                'Genero el quivalente a los Abonos del Giro (abono a cajas )            
                For Each xNode2 In TRX.SelectNodes("TRX/TRX")
                    sIDTRX = xNode2.Attributes("IDTRX").Value
                    sIdFondo1 = get_CtivoFondo(sIDTRX, oCmdEjecutar, -1)
                    sIdFondo = sIdFondo1.Split("-")(0)
                    sMem = sIdFondo1.Split("-")(1)
                    xDocRet.LoadXml(xNode2.OuterXml)
                    xNodeCta = Xdoc.SelectNodes("PRESTAMO/DIARIO/TIPOTRX/ENCABEZADO")
                    For Each xNodeC In xNodeCta
                        xDoc2.DocumentElement.AppendChild(xDoc2.ImportNode(xNodeC, True))
                        If Not xNodeC.Attributes.GetNamedItem("VALOR") Is Nothing Then
                            dCtaIng = CDbl(xNodeC.Attributes.GetNamedItem("VALOR").Value)
                        Else
                            dCtaIng = dvalor
                        End If

                        'crear el xml sin cargar los cdatos del giro
                        sXML = "<XMLVALORES>"
                        sXML = sXML & xDoc2.OuterXml
                        'de una vez se carga la contabilidad del ahorrador
                        sXML = sXML & "<PARAMETROS><ATR ID=""Valor"" >" & dCtaIng & "</ATR><ATR ID=""IdTRX"">" & TextoXml(sIDTRX) & "</ATR><ATR ID=""Memo"">" & TextoXml(isMemo) & "</ATR>><ATR ID=""REF"" >" & TextoXml(sRef) & "</ATR><ATR ID=""FECHAP"" >" & TextoXml(sFPago) & "</ATR></PARAMETROS>"
                        sXML = sXML & "</XMLVALORES>"
                        xDocValores.LoadXml(sXML)
                        xDocTmp = AplicarContabilidad(xDocRet, xDocValores, UsuarioActual, TDocUsuarioActual, isCuentaOrigen, isBeneficiario, oCmdEjecutar, "H", idSeguimiento, isIdDiario, sMem, sIdFondo)
                        If xDocTmp.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
                            If lError = 0 Then
                                ldLACUM = ldLACUM + CLng(xDocTmp.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
                            End If
                        End If
                    Next
                Next
            End If
        Else
            If Not TRX.SelectSingleNode("TRX/TRX") Is Nothing Then
                'Aplica para reembolso de gastos, en donde las operaciones son traslados
                xDocPrest = New XmlDocument
                sXMLVT = "<TRX "
                For Each xattr In TRX.SelectSingleNode("TRX").Attributes
                    sXMLVT = sXMLVT & xattr.Name & "='" & TextoXml(xattr.Value) & "' "
                Next
                sXMLVT = sXMLVT & "/> "
                xDocPrest.LoadXml(sXMLVT)
                sIDTRX = xDocPrest.SelectSingleNode("TRX").Attributes("IDTRX").Value
                sIdFondo1 = get_CtivoFondo(sIDTRX, oCmdEjecutar, -1)
                sIdFondo = sIdFondo1.Split("-")(0)
                sMem = sIdFondo1.Split("-")(1)
                sXML = "<XMLVALORES>"
                sXML = sXML & Xdoc.OuterXml
                'de una vez se carga la contabilidad del ahorrador
                sXML = sXML & "<PARAMETROS><ATR ID=""Valor"" >" & dvalor & "</ATR><ATR ID=""IdTRX"">" & TextoXml(sIDTRX) & "</ATR><ATR ID=""Memo"">" & TextoXml(sOperacion & " " & isMemo) & "</ATR>><ATR ID=""REF"" >" & TextoXml(sRef) & "</ATR><ATR ID=""FECHAP"" >" & TextoXml(sFPago) & "</ATR></PARAMETROS>"
                sXML = sXML & "</XMLVALORES>"
                xDocValores.LoadXml(sXML)

                xDocTmp = AplicarContabilidad(xDocPrest, xDocValores, UsuarioActual, TDocUsuarioActual, isCuentaOrigen, isBeneficiario, oCmdEjecutar, "P", idSeguimiento, isIdDiario, sMem, sIdFondo)
                idSeguimiento = xDocTmp.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value
                'la cuenta de ingresos se usa para los valores de las categorias
                If Not TRX.DocumentElement.SelectSingleNode("CTA[@IDREF='@INGRESOS']") Is Nothing Then
                    xNode = TRX.DocumentElement.SelectSingleNode("CTA[@IDREF='@INGRESOS']")
                    For Each xNodeC In Xdoc.DocumentElement.SelectSingleNode("Pagos").ChildNodes
                        If xNodeC.Attributes.GetNamedItem("Cuenta").Value <> String.Empty Then
                            xCat = xNode.CloneNode(True)
                            xCat.Attributes.GetNamedItem("IDREF").Value = "VALOR"
                            xCat.Attributes.GetNamedItem("Valor").Value = xNodeC.Attributes.GetNamedItem("Valor").Value
                            xCat.Attributes.GetNamedItem("Categoria").Value = xNodeC.Attributes.GetNamedItem("Cuenta").Value
                            TRX.DocumentElement.AppendChild(xCat)
                        End If
                    Next

                    TRX.DocumentElement.RemoveChild(xNode)
                End If
                'Genero los cargos para cada orden de la opeacion, 
                For Each xNode2 In TRX.SelectNodes("TRX/TRX")
                    'verificar si es un reembolso de gastos             
                    'lcreamos la diferencia del iva para la cuenta del gasto para asegurar que cuadren las partidas
                    If Not xNode2.SelectSingleNode("CTA[@IDREF='@INGRESOS']") Is Nothing Then
                        xCta = xNode2.SelectSingleNode("CTA[@IDREF='@INGRESOS']")
                        For Each xCat2 In Xdoc.DocumentElement.SelectSingleNode("Categorias").ChildNodes
                            If xCat2.Attributes.GetNamedItem("Cuenta").Value <> String.Empty Then
                                xCat = xCta.CloneNode(True)
                                xCat.Attributes.GetNamedItem("IDREF").Value = "VALOR"
                                xCat.Attributes.GetNamedItem("Valor").Value = xCat2.Attributes.GetNamedItem("Valor").Value
                                xCat.Attributes.GetNamedItem("Categoria").Value = xCat2.Attributes.GetNamedItem("Cuenta").Value
                                xNode2.AppendChild(xCat)
                            End If
                        Next

                        xNode2.RemoveChild(xCta)
                    Else
                        'verificar si es un reembolso de gastos
                        If Not xNode2.SelectSingleNode("CTA[@IDREF='@IVA']") Is Nothing Then
                            xCat = xNode2.SelectSingleNode("CTA[@IDREF='@IVA']")
                            xCat3 = xNode2.SelectSingleNode("CTA[@IDREF='@DIFIVA']")

                            If Not Xdoc.SelectSingleNode(xCat.Attributes.GetNamedItem("Valor").Value) Is Nothing Then
                                sTCat = Xdoc.SelectSingleNode(xCat.Attributes.GetNamedItem("Valor").Value).InnerText
                            Else
                                sTCat = 0
                            End If
                            xCat.Attributes.GetNamedItem("IDREF").Value = "VALOR"
                            If Not xCat3 Is Nothing AndAlso IsNumeric(sTCat) AndAlso CDbl(sTCat) <> 0 Then
                                xCat3.Attributes.GetNamedItem("Valor").Value = Math.Round(CDec(sTCat) / 1.16, 0)
                                xCat.Attributes.GetNamedItem("Valor").Value = Math.Round(CDec(sTCat) - CDec(xCat3.Attributes.GetNamedItem("Valor").Value))
                            Else
                                If Not xCat3 Is Nothing Then xCat3.Attributes.GetNamedItem("Valor").Value = 0
                                xCat.Attributes.GetNamedItem("Valor").Value = 0
                            End If

                        Else
                            'verificar si es un reembolso de gastos
                            If Not xNode2.SelectSingleNode("CTA[@IDREF='@SPREAD']") Is Nothing Then
                                For Each xCat2 In xNode2.SelectNodes("CTA[@IDREF='@SPREAD']")
                                    xCat2.Attributes.GetNamedItem("IDREF").Value = "VALOR"
                                    If Not Xdoc.SelectSingleNode(xCat2.Attributes.GetNamedItem("Valor").Value) Is Nothing Then
                                        sTCat = Xdoc.SelectSingleNode(xCat2.Attributes.GetNamedItem("Valor").Value).InnerText
                                    Else
                                        sTCat = 0
                                    End If
                                    xCat2.Attributes.GetNamedItem("Valor").Value = CDec(sTCat) * 0.03
                                Next
                            End If
                        End If
                    End If
                    xDoc3 = New XmlDocument
                    xDoc3.LoadXml(xNode2.OuterXml)
                    sIDTRX = xNode2.Attributes("IDTRX").Value
                    sIdFondo1 = get_CtivoFondo(sIDTRX, oCmdEjecutar, -1)
                    sIdFondo = sIdFondo1.Split("-")(0)
                    sMem = sIdFondo1.Split("-")(1)
                    xDocA = New XmlDocument
                    xDocA = Me.getDetalleTRX(sIDTRX)
                    sXMLp = xDocA.SelectSingleNode("RESPUESTA/row").Attributes("Descripcion").Value

                    sXML = "<XMLVALORES>"
                    sXML = sXML & Xdoc.OuterXml
                    'de una vez se carga la contabilidad del ahorrador
                    sXML = sXML & "<PARAMETROS><ATR ID=""Valor"" >" & dvalor & "</ATR><ATR ID=""IdTRX"">" & TextoXml(sIDTRX) & "</ATR><ATR ID=""Memo"">" & TextoXml(isMemo) & "</ATR>><ATR ID=""REF"" >" & TextoXml(sRef) & "</ATR><ATR ID=""FECHAP"" >" & TextoXml(sFPago) & "</ATR></PARAMETROS>"
                    sXML = sXML & "</XMLVALORES>"
                    xDocValores.LoadXml(sXML)

                    xDocTmp = AplicarContabilidad(xDoc3, xDocValores, UsuarioActual, TDocUsuarioActual, isCuentaOrigen, isBeneficiario, oCmdEjecutar, "H", idSeguimiento, isIdDiario, sMem, sIdFondo)
                    If xDocTmp.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" And lError = 0 Then
                        ldLACUM = ldLACUM + CLng(xDocTmp.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
                    End If
                Next
            Else
                'Genero el quivalente a los Abonos del Giro (abono a cajas )
                sIDTRX = TRX.SelectSingleNode("TRX").Attributes("IDTRX").Value
                sIdFondo1 = get_CtivoFondo(sIDTRX, oCmdEjecutar, -1)
                sIdFondo = sIdFondo1.Split("-")(0)
                sMem = sIdFondo1.Split("-")(1)
                sXML = "<XMLVALORES>"
                sXML = sXML & Xdoc.OuterXml
                'de una vez se carga la contabilidad del ahorrador
                sXML = sXML & "<PARAMETROS><ATR ID=""Valor"" >" & dvalor & "</ATR><ATR ID=""IdTRX"">" & TextoXml(sIDTRX) & "</ATR><ATR ID=""Memo"">" & TextoXml(isMemo) & "</ATR>><ATR ID=""REF"" >" & TextoXml(sRef) & "</ATR><ATR ID=""FECHAP"" >" & TextoXml(sFPago) & "</ATR></PARAMETROS>"
                sXML = sXML & "</XMLVALORES>"
                xDocValores.LoadXml(sXML)

                xDocTmp = AplicarContabilidad(TRX, xDocValores, UsuarioActual, TDocUsuarioActual, isCuentaOrigen, isBeneficiario, oCmdEjecutar, "P", idSeguimiento, isIdDiario, sMem, sIdFondo)
                idSeguimiento = xDocTmp.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value
            End If
        End If
        xDocTmp.LoadXml("<RESPUESTA><ERROR> " & lError & "</ERROR><LACUM> " & ldLACUM & "</LACUM><TRANSACCION  IdDiario='" & idSeguimiento & "' /></RESPUESTA>")
        Return xDocTmp
    End Function
End Class
