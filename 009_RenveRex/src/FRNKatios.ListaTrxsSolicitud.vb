Imports System.IO
Imports System.Xml

Imports OfficeOpenXml

Imports ElraZo

Partial Public Class FRNKatios

#Region "Consultas - Reportes"

    Public Function empresa_ListaTrxsSolicitud(ByVal isIdKatios As String, ByVal iIndice As Integer, ByVal isIdSolicitud As String) As XmlDocument
        Dim ldDoc As New XmlDocument
        Dim ls_Sql As String
        Dim ln_cuentaX As String
        Dim ln_nombrecuentaX As String

        Dim ln_Ingresos_BI As Decimal = 0
        Dim ln_Gastos_BI As Decimal = 0
        Dim ln_Activos As Decimal = 0
        Dim ln_Pasivos As Decimal = 0
        Dim ln_Impuestos As Decimal = 0
        Dim ln_ReteIca As Decimal = 0
        Dim ln_ReteIva As Decimal = 0
        Dim ln_RFteComision As Decimal = 0
        Dim ln_RFteServicios As Decimal = 0
        Dim ln_RFteActivo As Decimal = 0
        Dim ln_RFtePasivo As Decimal = 0

        Dim ln_TRXTipo As String = ""
        Dim ln_TRXIdTrx As String = ""
        Dim ln_TRXSigla As String = ""
        Dim ln_TRXDescripcion As String = ""
        Dim ln_TRXCtivo As String = ""

        Dim ln_FechaEfectiva As String = ""
        Dim ln_IdCliente As String = ""
        Dim ln_IdKatios As String = ""
        Dim ln_Memo As String = ""
        Dim ln_IdDiario As String = ""
        Dim ln_Valor As Decimal

        Dim ln_CodCtivo As String

        Dim cat As String
        Dim ctaContable As String
        Dim nomCta As String
        Dim ln_Total As Decimal

        Dim ln_estado As String

        Dim loNodes1 As XmlNodeList
        Dim loNodes2 As XmlNodeList

        Dim loNode As XmlNode
        Dim loNode1 As XmlNode
        Dim loNode2 As XmlNode
        Dim loNodeDet As XmlNode
        Dim loAttribute As XmlAttribute

        Dim lxdoc As XmlDocument
        Dim iNumdetalle As Integer

        Dim lotraxml As New GSQL(Me.gsConexion)
        Dim lnreg As Long
        Dim lcerror As String
        Dim lcCoteo As String

        Dim vrTrx As Decimal = 0

        Dim oG As Globales
        oG = Globales.GetInstance

        Dim categorias As XmlDocument
        Dim response As XmlDocument

        ls_Sql = ""
        ln_cuentaX = ""
        ln_nombrecuentaX = ""
        cat = ""
        ctaContable = ""
        nomCta = ""

        response = New XmlDocument
        response.AppendChild(response.CreateElement("RESPUESTA"))

        categorias = New XmlDocument
        categorias.AppendChild(categorias.CreateElement("CATEGORIAS"))

        Select Case iIndice
            Case 1
                ls_Sql = ""

                ls_Sql = ls_Sql & " SELECT  TOP 50  Diario.IdKatios, Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, TRX.Tipo, TRX.Sigla, Trx.CtivoDefault as CodCtivo, diario.Ctivo, diario.CodCtivo,Diario.Cuenta,  Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo,  Diario.Dato1, diario.Dato2, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado, detalle.IdCuenta , detalle.IdDiario as DiaDetalle, detalle.valor , Cdet.Nombre, cdet.Categoria, cdet.ctaContable   "
                ls_Sql = ls_Sql & " FROM         Diario INNER JOIN "
                ls_Sql = ls_Sql & " TRX ON Diario.IdTrx = TRX.IdTrx   and Diario.IdKatios = TRX.IdKatios INNER JOIN "
                ls_Sql = ls_Sql & " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta left join Detalle  On Diario.IdDiario = Detalle.IdDiario  left join Cuentas as Cdet on Detalle.IdCuenta = Cdet.IdCuenta "
                ls_Sql = ls_Sql & " WHERE Diario.Ref2 = '" & Replace(isIdSolicitud, "'", "''") & "'  "

                If isIdKatios.ToUpper <> "CC" Then
                    ls_Sql = ls_Sql & " And Diario.IdKatios = '" & Replace(isIdKatios, "'", "''") & "'  "
                End If
                ls_Sql = ls_Sql & " ORDER BY Diario.iddiario DESC for xml auto, type "

            Case 2
                ls_Sql = ""

                ls_Sql = ls_Sql & " SELECT top 100  Diario.IdKatios, Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, TRX.Tipo, TRX.Sigla, Trx.CtivoDefault as CodCtivo, diario.Ctivo, diario.CodCtivo,Diario.Cuenta,  Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo,  Diario.Dato1, diario.Dato2, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado, detalle.IdCuenta , detalle.IdDiario as DiaDetalle, detalle.valor , Cdet.Nombre, cdet.Categoria, cdet.ctaContable   "
                ls_Sql = ls_Sql & " FROM         Diario INNER JOIN "
                ls_Sql = ls_Sql & " TRX ON Diario.IdTrx = TRX.IdTrx   and Diario.IdKatios = TRX.IdKatios INNER JOIN "
                ls_Sql = ls_Sql & " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta left join Detalle  On Diario.IdDiario = Detalle.IdDiario  left join Cuentas as Cdet on Detalle.IdCuenta = Cdet.IdCuenta "
                ls_Sql = ls_Sql & " WHERE Diario.IdUsuario = '" & Replace(isIdSolicitud, "'", "''") & "' and Diario.Dato1<>'ADM'   and Diario.Memo not like '%1Usuario o Clave Invalida%' "

                If isIdKatios.ToUpper <> "CC" Then
                    ls_Sql = ls_Sql & " And Diario.IdKatios = '" & Replace(isIdKatios, "'", "''") & "'  "
                End If
                ls_Sql = ls_Sql & " ORDER BY Diario.iddiario DESC for xml auto, type "

        End Select

        lxdoc = lotraxml.sql_SeleccionRegistrosXML(ls_Sql, lnreg, lcerror)

        If lnreg = 0 Then

            aoStorage.putXML(lxdoc, "Trace\Trx1.xml", lcerror)

            loNodes1 = lxdoc.SelectNodes("/RESPUESTA/Diario")

            loNode2 = response.CreateNode(XmlNodeType.Element, "Categorias", "")

            Dim oCat As XmlNode
            Dim sigla As String


            For Each loNode In loNodes1

                ln_Ingresos_BI = 0
                ln_Gastos_BI = 0
                ln_Activos = 0
                ln_Pasivos = 0
                ln_Impuestos = 0
                ln_ReteIca = 0
                ln_ReteIva = 0
                ln_RFteComision = 0
                ln_RFteServicios = 0
                ln_RFteActivo = 0
                ln_RFtePasivo = 0

                If loNode.ChildNodes(0).Attributes.GetNamedItem("Tipo") IsNot Nothing Then
                    ln_TRXTipo = Trim(loNode.ChildNodes(0).Attributes.GetNamedItem("Tipo").InnerText)
                End If

                If loNode.ChildNodes(0).Attributes.GetNamedItem("trxidtrx") IsNot Nothing Then
                    ln_TRXIdTrx = Trim(loNode.ChildNodes(0).Attributes.GetNamedItem("trxidtrx").InnerText)
                End If

                If loNode.ChildNodes(0).Attributes.GetNamedItem("Sigla") IsNot Nothing Then
                    ln_TRXSigla = Trim(loNode.ChildNodes(0).Attributes.GetNamedItem("Sigla").InnerText)
                End If

                If loNode.ChildNodes(0).Attributes.GetNamedItem("Descripcion") IsNot Nothing Then
                    ln_TRXDescripcion = Trim(loNode.ChildNodes(0).Attributes.GetNamedItem("Descripcion").InnerText)
                End If

                If loNode.Attributes.GetNamedItem("CodCtivo") IsNot Nothing Then
                    ln_TRXCtivo = Trim(loNode.Attributes.GetNamedItem("CodCtivo").InnerText)
                End If

                If loNode.Attributes.GetNamedItem("FechaEfectiva") IsNot Nothing Then
                    ln_FechaEfectiva = Left(loNode.Attributes.GetNamedItem("FechaEfectiva").InnerText, 10)
                End If

                If loNode.Attributes.GetNamedItem("Ctivo") IsNot Nothing Then
                    ln_CodCtivo = Trim(loNode.Attributes.GetNamedItem("Ctivo").InnerText)
                End If

                If loNode.Attributes.GetNamedItem("Nombre") IsNot Nothing Then
                    ln_IdCliente = Trim(loNode.Attributes.GetNamedItem("Nombre").InnerText)
                End If

                If loNode.Attributes.GetNamedItem("Memo") IsNot Nothing Then
                    ln_Memo = Trim(loNode.Attributes.GetNamedItem("Memo").InnerText)
                End If

                If loNode.Attributes.GetNamedItem("Cuenta") IsNot Nothing Then
                    ln_cuentaX = Trim(loNode.Attributes.GetNamedItem("Cuenta").InnerText)
                End If

                If loNode.Attributes.GetNamedItem("Valor") IsNot Nothing Then
                    ln_Valor = Decimal.Parse(Trim(loNode.Attributes.GetNamedItem("Valor").InnerText), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
                End If

                If loNode.Attributes.GetNamedItem("IdKatios") IsNot Nothing Then
                    ln_IdKatios = Trim(loNode.Attributes.GetNamedItem("IdKatios").InnerText)
                End If
                If loNode.Attributes.GetNamedItem("IdDiario") IsNot Nothing Then
                    ln_IdDiario = Trim(loNode.Attributes.GetNamedItem("IdDiario").InnerText)
                End If

                If loNode.ChildNodes(0).ChildNodes(0).Attributes.GetNamedItem("NombreCuenta") IsNot Nothing Then
                    ln_nombrecuentaX = Trim(loNode.ChildNodes(0).ChildNodes(0).Attributes.GetNamedItem("NombreCuenta").InnerText)
                End If


                If loNode.Attributes.GetNamedItem("IdTrxEstado") IsNot Nothing Then
                    ln_estado = Trim(loNode.Attributes.GetNamedItem("IdTrxEstado").InnerText)
                End If


                ' Elementos hijos a visiualizar

                loNode1 = response.CreateNode(XmlNodeType.Element, "Trx", "")
                iNumdetalle = 0
                loNodes2 = loNode.SelectNodes("TRX/Cuentas/Detalle")

                For Each loNodeDet In loNodes2

                    lcCoteo = "0"
                    cat = "0"
                    ctaContable = "0"
                    vrTrx = 0

                    iNumdetalle += 1

                    If loNodeDet.Attributes.GetNamedItem("valor") IsNot Nothing Then
                        vrTrx = Decimal.Parse(loNodeDet.Attributes.GetNamedItem("valor").InnerText, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
                    End If

                    If loNodeDet.Attributes.GetNamedItem("IdCuenta") IsNot Nothing Then
                        lcCoteo = Trim(loNodeDet.Attributes.GetNamedItem("IdCuenta").InnerText)
                    End If

                    If loNodeDet.ChildNodes(0).Attributes.GetNamedItem("Nombre") IsNot Nothing Then
                        nomCta = Trim(loNodeDet.ChildNodes(0).Attributes.GetNamedItem("Nombre").InnerText)
                    End If
                    If loNodeDet.ChildNodes(0).Attributes.GetNamedItem("Categoria") IsNot Nothing Then
                        cat = Trim(loNodeDet.ChildNodes(0).Attributes.GetNamedItem("Categoria").InnerText)
                    End If

                    If loNodeDet.ChildNodes(0).Attributes.GetNamedItem("ctaContable") IsNot Nothing Then
                        ctaContable = Trim(loNodeDet.ChildNodes(0).Attributes.GetNamedItem("ctaContable").InnerText)
                    End If

                    sigla = Left(cat, 1)
                    Select Case sigla
                        Case "1"
                            ln_Activos += vrTrx
                        Case "2"
                            ln_Pasivos += vrTrx
                        Case "4"
                            ln_Ingresos_BI += vrTrx
                        Case "5"
                            ln_Gastos_BI += vrTrx
                    End Select

                    '-- Cuentas por categorias
                    Select Case cat
                        Case "240"
                            If ctaContable <> "2408" Then
                                ln_RFtePasivo += vrTrx
                            End If
                    End Select

                    Select Case ctaContable
                        Case "2408"
                            ln_Impuestos += vrTrx
                        Case "135515"
                            ln_RFteActivo += vrTrx
                        Case "2368"
                            ln_ReteIca += vrTrx
                        Case "2367"
                            ln_ReteIva += vrTrx
                        Case "236520"
                            ln_RFteComision += vrTrx
                        Case "236525"
                            ln_RFteServicios += vrTrx
                    End Select


                    loNodeDet = response.CreateNode(XmlNodeType.Element, "Detalle", "")

                    loAttribute = response.CreateAttribute("IdDetalle")
                    loAttribute.InnerText = iNumdetalle
                    loNodeDet.Attributes.Append(loAttribute)

                    loAttribute = response.CreateAttribute("Categoria")
                    loAttribute.InnerText = cat
                    loNodeDet.Attributes.Append(loAttribute)

                    loAttribute = response.CreateAttribute("IdCuenta")
                    loAttribute.InnerText = lcCoteo
                    loNodeDet.Attributes.Append(loAttribute)

                    If Trim(cat) = "125" Then
                        nomCta = "Cliente"
                    End If

                    loAttribute = response.CreateAttribute("Nombre")
                    loAttribute.InnerText = nomCta
                    loNodeDet.Attributes.Append(loAttribute)

                    loAttribute = response.CreateAttribute("Valor")
                    loAttribute.InnerText = vrTrx
                    loNodeDet.Attributes.Append(loAttribute)

                    loAttribute = response.CreateAttribute("CtaContable")
                    loAttribute.InnerText = ctaContable
                    loNodeDet.Attributes.Append(loAttribute)


                    loNode1.AppendChild(loNodeDet)


                    oCat = loNode2.SelectSingleNode("row[@CodCtivo='" & Trim(ln_TRXCtivo) & "' and @Nombre=" & LiteralXPath(nomCta) & "]")
                    If oCat Is Nothing Then
                        oCat = response.CreateNode(XmlNodeType.Element, "row", "")
                        loAttribute = response.CreateAttribute("CodCtivo")
                        loAttribute.InnerText = Trim(ln_TRXCtivo)
                        oCat.Attributes.Append(loAttribute)

                        loAttribute = response.CreateAttribute("Categoria")
                        loAttribute.InnerText = Trim(cat)
                        oCat.Attributes.Append(loAttribute)

                        loAttribute = response.CreateAttribute("Nombre")
                        loAttribute.InnerText = Trim(nomCta)
                        oCat.Attributes.Append(loAttribute)

                        loNode2.AppendChild(oCat)

                    End If

                Next

                Select Case UCase(ln_TRXSigla)

                    Case "FV", "IC", "AP"
                        ln_Total = ln_Ingresos_BI + ln_Gastos_BI - ln_Activos + ln_Pasivos
                    Case "RC"
                        ln_Total = ln_Ingresos_BI + ln_Gastos_BI + ln_Activos - ln_Pasivos
                    Case "CE", "DP"
                        ln_Total = ln_Ingresos_BI + ln_Gastos_BI + ln_Activos + ln_Pasivos
                    Case Else
                        ln_Total = ln_Ingresos_BI + ln_Gastos_BI + ln_Activos - ln_Pasivos
                End Select

                Select Case UCase(ln_TRXTipo)
                    Case "INGRESO"

                    Case Else

                End Select

                loAttribute = response.CreateAttribute("IdDiario")
                loAttribute.InnerText = ln_IdDiario
                loNode1.Attributes.Append(loAttribute)
                loAttribute = response.CreateAttribute("IdKatios")
                loAttribute.InnerText = ln_IdKatios
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("CodCtivo")
                loAttribute.InnerText = ln_TRXCtivo
                loNode1.Attributes.Append(loAttribute)

                Select Case ln_TRXCtivo
                    Case "1"
                        loAttribute = response.CreateAttribute("NomCtivo")
                        loAttribute.InnerText = "RC"
                        loNode1.Attributes.Append(loAttribute)

                    Case "2"
                        loAttribute = response.CreateAttribute("NomCtivo")
                        loAttribute.InnerText = "CE"
                        loNode1.Attributes.Append(loAttribute)

                    Case "3"
                        loAttribute = response.CreateAttribute("NomCtivo")
                        loAttribute.InnerText = "TR"
                        loNode1.Attributes.Append(loAttribute)

                    Case "4"
                        loAttribute = response.CreateAttribute("NomCtivo")
                        loAttribute.InnerText = "AD"
                        loNode1.Attributes.Append(loAttribute)

                    Case "5"
                        loAttribute = response.CreateAttribute("NomCtivo")
                        loAttribute.InnerText = "FV"
                        loNode1.Attributes.Append(loAttribute)

                    Case Else
                        loAttribute = response.CreateAttribute("NomCtivo")
                        loAttribute.InnerText = ln_TRXCtivo
                        loNode1.Attributes.Append(loAttribute)

                End Select

                loAttribute = response.CreateAttribute("TRXTipo")
                loAttribute.InnerText = ln_TRXTipo
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("TRXidTRX")
                loAttribute.InnerText = ln_TRXIdTrx
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("TRXSigla")
                loAttribute.InnerText = ln_TRXSigla
                loNode1.Attributes.Append(loAttribute)

                If ln_Total <> ln_Valor Then
                    ln_TRXDescripcion = "X" & ln_TRXDescripcion
                End If

                loAttribute = response.CreateAttribute("TRXDescripcion")
                loAttribute.InnerText = ln_TRXDescripcion
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("FechaEfectiva")
                loAttribute.InnerText = ln_FechaEfectiva
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("TRXCtivo")
                loAttribute.InnerText = ln_CodCtivo
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("IdCliente")
                loAttribute.InnerText = ln_IdCliente
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("Memo")
                loAttribute.InnerText = ln_Memo
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("Ingresos")
                loAttribute.InnerText = ln_Ingresos_BI
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("Gastos")
                loAttribute.InnerText = ln_Gastos_BI
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("Activos")
                loAttribute.InnerText = ln_Activos
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("Pasivos")
                loAttribute.InnerText = ln_Pasivos
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("RFteActivo")
                loAttribute.InnerText = ln_RFteActivo
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("RFtePasivo")
                loAttribute.InnerText = ln_RFtePasivo
                loNode1.Attributes.Append(loAttribute)


                loAttribute = response.CreateAttribute("Impuestos")
                loAttribute.InnerText = ln_Impuestos
                loNode1.Attributes.Append(loAttribute)
                loAttribute = response.CreateAttribute("ReteIca")
                loAttribute.InnerText = ln_ReteIca
                loNode1.Attributes.Append(loAttribute)
                loAttribute = response.CreateAttribute("ReteIva")
                loAttribute.InnerText = ln_ReteIva
                loNode1.Attributes.Append(loAttribute)
                loAttribute = response.CreateAttribute("RFteComisiones")
                loAttribute.InnerText = ln_RFteComision
                loNode1.Attributes.Append(loAttribute)
                loAttribute = response.CreateAttribute("RFteServicios")
                loAttribute.InnerText = ln_RFteServicios
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("ValorTotal")
                loAttribute.InnerText = ln_Valor
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("NombreCuenta")
                loAttribute.InnerText = ln_nombrecuentaX
                loNode1.Attributes.Append(loAttribute)

                loAttribute = response.CreateAttribute("Estado")
                loAttribute.InnerText = ln_estado
                loNode1.Attributes.Append(loAttribute)

                response.DocumentElement.AppendChild(loNode1)

            Next

            response.DocumentElement.AppendChild(loNode2)

            aoStorage.putXML(response, "Trace\Trx2.xml", lcerror)

            Return response
        Else
            Return oG.ArmarRtaError("10003", lnreg & lcerror)
        End If
    End Function


    '
    '   Consulta de transacciones para la empresa 
    '
    Public Function empresa_ConsultaTrx(ByVal isConsecutivo As String, Optional ByVal isCondicion As String = "") As XmlDocument

        Dim lotraxml As New GSQL(Me.gsConexion)
        Dim lnreg As Long
        Dim lcerror As String
        Dim ls_sql As String
        Dim lxdoc As XmlDocument
        Dim oG As Globales
        oG = Globales.GetInstance

        Try
            ls_sql = String.Empty

            If isCondicion = "" Then

                ls_sql = ls_sql & " SELECT Diario.IdKatios, Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, TRX.Tipo, TRX.Sigla, Trx.CtivoDefault as CodCtivo, diario.Ctivo, diario.CodCtivo,Diario.Cuenta,  Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo,  Diario.Dato1, diario.Dato2, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado, detalle.IdCuenta , detalle.IdDiario as DiaDetalle, detalle.valor , Cdet.Nombre, cdet.Categoria, cdet.ctaContable   "
                ls_sql = ls_sql & " FROM         Diario INNER JOIN "
                ls_sql = ls_sql & " TRX ON Diario.IdTrx = TRX.IdTrx   and Diario.IdKatios = TRX.IdKatios INNER JOIN "
                ls_sql = ls_sql & " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta left join Detalle  On Diario.IdDiario = Detalle.IdDiario  left join Cuentas as Cdet on Detalle.IdCuenta = Cdet.IdCuenta "
                ls_sql = ls_sql & " WHERE ( Diario.IdTrx <> '0035' "

                If gsIdKatios <> "CC" Then
                    ls_sql = ls_sql & "  and Diario.IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' "
                End If

                If isConsecutivo <> "" Then
                    ls_sql = ls_sql & "  AND diario.Ctivo in (" & ListaSql(isConsecutivo) & ")  "
                End If

                ls_sql = ls_sql & " ) "

                ls_sql = ls_sql & " ORDER BY Diario.iddiario DESC for xml auto, type "


            Else
                ls_sql = ls_sql & "select * from diario "
                ls_sql = ls_sql & isCondicion
            End If


            lxdoc = lotraxml.sql_SeleccionRegistrosXML(ls_sql, lnreg, lcerror)

            If lnreg = 0 Then
                Return lxdoc
            Else
                Return oG.ArmarRtaError("10003", lnreg & lcerror)
            End If


        Catch ex As Exception
            Return oG.ArmarRtaError("10003", lnreg & lcerror)
        End Try

    End Function
    Public Function getRutaReportePRSTMS(ByVal xReporte As XmlDocument, ByVal sRuta As String) As XmlDocument

        Dim oG As Globales
        oG = Globales.GetInstance

        Try
            Dim ds As New DataSet
            Dim f As New System.IO.FileInfo(sRuta)
            If f.Exists Then
                f.Delete()
                f = New System.IO.FileInfo(sRuta)
            End If
            Dim xResp As New XmlDocument
            Dim reader As XmlReader
            reader = New XmlTextReader(New StringReader(xReporte.OuterXml))
            ds.ReadXml(reader)
            If ds.Tables.Count > 0 Then
                Using pck As New ExcelPackage(f)
                    Dim ws = pck.Workbook.Worksheets.Add("Log")

                    ws.Cells("A1").LoadFromDataTable(ds.Tables(0), True)
                    pck.Save()
                End Using
                xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><RUTA>" + System.Security.SecurityElement.Escape(sRuta) + "</RUTA></RESPUESTA>")
                Return xResp
            End If
            Return oG.ArmarRtaError("10003", "No hay datos para guardar en el excel")
        Catch ex As Exception
            Return oG.ArmarRtaError("10003", ex.Message)
        End Try

    End Function

    Private Shared Function ListaSql(ByVal s As String) As String
        Dim partes() As String = s.Split(","c)
        For i As Integer = 0 To partes.Length - 1
            partes(i) = "'" & Replace(Trim(partes(i)).Trim("'"c), "'", "''") & "'"
        Next
        Return String.Join(",", partes)
    End Function

#End Region

End Class
