' Turns stored capture data and database rows into XML documents for the partial class FRNKatios.
' armarXMLAdicionales groups the VCD children of one parent element into ADICIONAL groups and adds
' captured values to the product document from getAdicionalesxFondo. The prestamo_* functions run
' FOR XML queries for one IdPrestamo under the shared gsIdKatios and gsConexion.
' empresa_SolicitudesSinAsignarVA builds one filtered SELECT from its arguments. Each query
' function returns the GSQL XML result, or the document from Globales.ArmarRtaError with code
' 10003 and the error number and id joined together.
Option Strict Off
Imports System.Xml
Imports PrisaDex.Entidades
Imports PrisaDex.ClasesBase


Partial Public Class FRNKatios

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil. Nothing comes back unchanged, and VB concatenation then treats it as an
    ''' empty string.
    ''' </summary>
    Private Shared Function sqlLiteralSeguro(ByVal sValor As String) As String
        If sValor Is Nothing Then Return sValor
        Return sValor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Both outputs are ByRef. xNodeEnacezado receives a new ADICIONALES element that is created by
    ''' xRpta but never appended to it, and xADCNProducto is reloaded. If sNombrePadre is not found
    ''' under the document element, ADICIONALES stays empty and xADCNProducto is left unchanged.
    ''' </summary>
    Public Sub armarXMLAdicionales(ByRef xRpta As XmlDocument, ByVal sNombrePadre As String, ByRef xADCNProducto As XmlDocument, ByRef xNodeEnacezado As XmlNode)
        xNodeEnacezado = xRpta.CreateElement("ADICIONALES")
        If xRpta.DocumentElement.SelectSingleNode(sNombrePadre) IsNot Nothing Then
            Dim xGrupoI, xNodeADCP, xNodeVDC As XmlNode
            Dim sIndice, sEstructura As String

            Dim xAtributoI As XmlAttribute
            ' Only VCD children whose IdCaptura starts with EST are grouped here. IdCaptura is
            ' read as three underscore-separated parts: EST_5_2 gives Estructura 5 and Indice 2.
            ' An IdCaptura with fewer than three parts makes GetValue(2) throw.
            For Each xNodeVDC In xRpta.DocumentElement.SelectSingleNode(sNombrePadre).SelectNodes("VCD[starts-with(@IdCaptura,'EST')]")
                'Aqui se debe manejar le armado de las estructuras fijas
                'aqui se arma los demas 
                sIndice = xNodeVDC.Attributes.GetNamedItem("IdCaptura").Value.Split("_").GetValue(2)
                sEstructura = xNodeVDC.Attributes.GetNamedItem("IdCaptura").Value.Split("_").GetValue(1)
                ' Looks for an existing group with the same Indice and Estructura, so all VCD
                ' entries of one item end up under one ADICIONAL element. A new group is created
                ' only on the first match.
                xGrupoI = xNodeEnacezado.SelectSingleNode("ADICIONAL[@Indice='" & sIndice & "' and @Estructura='" + sEstructura + "']")

                If xGrupoI Is Nothing Then
                    xGrupoI = xRpta.CreateElement("ADICIONAL")
                    xAtributoI = xRpta.CreateAttribute("Indice")
                    xAtributoI.Value = sIndice
                    xGrupoI.Attributes.Append(xAtributoI)
                    xAtributoI = xRpta.CreateAttribute("Estructura")
                    xAtributoI.Value = sEstructura
                    xGrupoI.Attributes.Append(xAtributoI)

                    xNodeEnacezado.AppendChild(xGrupoI)
                End If

                ' Each VCD becomes one row carrying its description and value. The row is appended
                ' before TDoc and NDoc are added, which is harmless because it is the same node
                ' object.
                xNodeADCP = xRpta.CreateElement("row")
                xAtributoI = xRpta.CreateAttribute("Descripcion")
                xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("DescripcionVCD").Value
                xNodeADCP.Attributes.Append(xAtributoI)
                xAtributoI = xRpta.CreateAttribute("Valor")
                xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value
                xNodeADCP.Attributes.Append(xAtributoI)

                xGrupoI.AppendChild(xNodeADCP)
                ' A hyphenated value is split into a document type and number: 'CC - 123' gives
                ' TDoc CC and NDoc 123. Only the first two pieces are used, so 'CC-1-2' gives NDoc
                ' 1. Without a hyphen both attributes are still added empty, so every row has the
                ' same attribute set.
                If xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value.Contains("-") = True Then
                    xAtributoI = xRpta.CreateAttribute("TDoc")
                    xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value.Split("-")(0).Trim
                    xNodeADCP.Attributes.Append(xAtributoI)
                    xAtributoI = xRpta.CreateAttribute("NDoc")
                    xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value.Split("-")(1).Trim
                    xNodeADCP.Attributes.Append(xAtributoI)
                Else
                    xAtributoI = xRpta.CreateAttribute("TDoc")
                    xAtributoI.Value = ""
                    xNodeADCP.Attributes.Append(xAtributoI)
                    xAtributoI = xRpta.CreateAttribute("NDoc")
                    xAtributoI.Value = ""
                    xNodeADCP.Attributes.Append(xAtributoI)
                End If
            Next
            'Debo recorrer la estructura de valores por defecto 
            'Aquí coloco los combos 
            xADCNProducto.LoadXml(getAdicionalesxFondo(xRpta.DocumentElement.SelectSingleNode(sNombrePadre).Attributes.GetNamedItem("Producto").Value))


            ' Walks each GRUPO child of the product document loaded just above. Each child is
            ' matched to the VCD whose IdCaptura is its TIPO and codigo joined by an underscore,
            ' e.g. TIPO A with codigo 7 looks up A_7.
            For Each xGrupoI In xADCNProducto.DocumentElement.SelectNodes("GRUPO")
                For Each xNodeADCP In xGrupoI.ChildNodes
                    xNodeVDC = xRpta.DocumentElement.SelectSingleNode(sNombrePadre).SelectSingleNode("VCD[@IdCaptura='" & xNodeADCP.Attributes.GetNamedItem("TIPO").Value & "_" & xNodeADCP.Attributes.GetNamedItem("codigo").Value & "']")
                    ' Children with no captured value get empty Valor, DescripcionV, TDoc and
                    ' NDoc, so readers find all four attributes on every child. The attributes are
                    ' created by xADCNProducto because they are appended to that document's nodes.
                    If xNodeVDC Is Nothing Then
                        xAtributoI = xADCNProducto.CreateAttribute("Valor")
                        xAtributoI.Value = ""
                        xNodeADCP.Attributes.Append(xAtributoI)
                        xAtributoI = xADCNProducto.CreateAttribute("DescripcionV")
                        xAtributoI.Value = ""
                        xNodeADCP.Attributes.Append(xAtributoI)
                        xAtributoI = xADCNProducto.CreateAttribute("TDoc")
                        xAtributoI.Value = ""
                        xNodeADCP.Attributes.Append(xAtributoI)
                        xAtributoI = xADCNProducto.CreateAttribute("NDoc")
                        xAtributoI.Value = ""
                        xNodeADCP.Attributes.Append(xAtributoI)
                    Else
                        xAtributoI = xADCNProducto.CreateAttribute("Valor")
                        xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value
                        xNodeADCP.Attributes.Append(xAtributoI)
                        xAtributoI = xADCNProducto.CreateAttribute("DescripcionV")
                        xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("DescripcionVCD").Value
                        xNodeADCP.Attributes.Append(xAtributoI)
                        ' Same hyphen rule as for the rows above. The first piece becomes TDoc and
                        ' the second becomes NDoc.
                        If xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value.Contains("-") = True Then
                            xAtributoI = xADCNProducto.CreateAttribute("TDoc")
                            xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value.Split("-")(0).Trim
                            xNodeADCP.Attributes.Append(xAtributoI)
                            xAtributoI = xADCNProducto.CreateAttribute("NDoc")
                            xAtributoI.Value = xNodeVDC.Attributes.GetNamedItem("ValorVCD").Value.Split("-")(1).Trim
                            xNodeADCP.Attributes.Append(xAtributoI)
                        Else
                            xAtributoI = xADCNProducto.CreateAttribute("TDoc")
                            xAtributoI.Value = ""
                            xNodeADCP.Attributes.Append(xAtributoI)
                            xAtributoI = xADCNProducto.CreateAttribute("NDoc")
                            xAtributoI.Value = ""
                            xNodeADCP.Attributes.Append(xAtributoI)
                        End If
                    End If
                Next
            Next

            ' Each ESTRUCTURA gets an appended child named EST plus its ID, e.g. ID 3 gives EST3.
            ' That child is filled with one DATA element per consecutive item number n, found as
            ' VCD entries with IdCaptura EST_id_n and starting at n = 1.
            For Each xNodeE As XmlNode In xADCNProducto.DocumentElement.SelectNodes("ESTRUCTURA")
                Dim sID As String = xNodeE.Attributes.GetNamedItem("ID").Value
                Dim lSigue As Boolean = True
                Dim nItem As Integer = 1
                xGrupoI = xADCNProducto.CreateElement("EST" + sID)
                xNodeE.AppendChild(xGrupoI)
                ' The loop stops at the first item number with no matching VCD. If only items 1, 2
                ' and 4 exist, item 4 is never read.
                While (lSigue = True)
                    Dim nDatosEncontrados As XmlNodeList = xRpta.DocumentElement.SelectSingleNode(sNombrePadre).SelectNodes("VCD[@IdCaptura='EST_" & sID & "_" & nItem & "']")
                    If nDatosEncontrados.Count > 0 Then
                        xNodeADCP = xADCNProducto.CreateElement("DATA")
                        xAtributoI = xADCNProducto.CreateAttribute("Item")
                        ' Option Strict Off lets the Integer item number be assigned to the
                        ' attribute's string value.
                        xAtributoI.Value = nItem
                        xNodeADCP.Attributes.Append(xAtributoI)
                        For Each xNodeV As XmlNode In nDatosEncontrados
                            ' Every VCD sharing one IdCaptura becomes an attribute of the same
                            ' DATA element, named by DescripcionVCD and valued by ValorVCD. A
                            ' description that is not a valid XML name makes CreateAttribute
                            ' throw. A repeated name replaces the earlier attribute, because
                            ' Append on the attribute collection removes the existing one first.
                            xAtributoI = xADCNProducto.CreateAttribute(xNodeV.Attributes.GetNamedItem("DescripcionVCD").Value)
                            xAtributoI.Value = xNodeV.Attributes.GetNamedItem("ValorVCD").Value
                            xNodeADCP.Attributes.Append(xAtributoI)
                        Next
                        xGrupoI.AppendChild(xNodeADCP)
                        nItem = nItem + 1
                    Else
                        lSigue = False
                    End If
                End While
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns every Amortizacion row for the current IdKatios and the given loan as FOR XML AUTO
    ''' elements. On a query error it returns the 10003 error document instead.
    ''' </summary>
    Public Function prestamo_getAmortizacionCliente(ByVal isPrestamo As String) As XmlDocument
        Dim sIdError As String
        Dim lError As Int64
        Dim oGC As Globales = Globales.GetInstance
        Dim xTmp As New XmlDocument
        'Busco las solicitudes de tipo pendiente 
        Dim sQ As String = ""
        Dim oGsql As New GSQL(gsConexion)
        sQ = sQ & " SELECT * " & _
             " FROM Amortizacion " & _
             " WHERE IdKatios='" & gsIdKatios & "'" & _
             " AND IdPrestamo='" & sqlLiteralSeguro(isPrestamo) & "'" & _
             " FOR XML AUTO, TYPE  "

        xTmp = oGsql.sql_SeleccionRegistrosXML(sQ, lError, sIdError)
        If lError = 0 Then
            Return xTmp
        Else
            Return oGC.ArmarRtaError("10003", lError & sIdError)
        End If
    End Function

    ''' <summary>
    ''' Runs on the caller's SqlCommand through sql_SeleccionRegistrosXMLTrx instead of a command of
    ''' its own. CommandType is set to Text and Parameters is cleared first, so settings from
    ''' earlier use of the command do not carry into this text query.
    ''' </summary>
    Public Function prestamo_getVentasTrx(ByVal isPrestamo As String, oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument
        Dim sIdError As String
        Dim lError As Int64
        Dim oGC As Globales = Globales.GetInstance
        Dim xTmp As New XmlDocument
        'Busco las solicitudes de tipo pendiente 
        Dim sQ As String = ""
        Dim oGsql As New GSQL(gsConexion)
        oCmdEjecutar.CommandType = CommandType.Text
        oCmdEjecutar.Parameters.Clear()
        ' Joins VentaXFondo to VentaDetalle and Fondeador. ISNULL turns a missing collection
        ' account or payment method into an empty string and a missing CapitalAlVencimiento or
        ' TipoDocumento into 0. Only detail rows with TipoF 'F' are returned. Unlike
        ' prestamo_getVentas, the join ignores Proyecto and the rows are not ordered.
        sQ = sQ & " SELECT ISNULL(FD.FDCuentaRecaudo,'') AS FDCuentaRecaudo,ISNULL(FD.FDMetodologiaPago,'') AS FDMetodologiaPago,FD.NDoc,FD.TDoc,VD.Cuota, FD.Nombre, VD.IdCuenta as CuentaFondo,isnull(VD.CapitalAlVencimiento,0) as CapitalAlVencimiento,isnull(VD.TipoDocumento,0) as TipoDocumento " & _
                " FROM VentaXFondo VF WITH(NOLOCK) INNER JOIN  VentaDetalle VD WITH(NOLOCK) ON VF.IdKatios=VD.IdKatios AND VF.IdPrestamo =VD.IdPrestamo INNER JOIN Fondeador FD WITH(NOLOCK)" & _
                " ON  VF.TDocF=FD.TDoc AND VF.NDocF=FD.NDoc AND VF.IdKatios=FD.IdKatios" & _
                " WHERE VF.IdKatios='" & gsIdKatios & "'" & _
                " AND VF.IdPrestamo='" & sqlLiteralSeguro(isPrestamo) & "' AND VD.TipoF='F' FOR XML AUTO, TYPE  "

        xTmp = oGsql.sql_SeleccionRegistrosXMLTrx(sQ, oCmdEjecutar, lError, sIdError)
        If lError = 0 Then
            Return xTmp
        Else
            Return oGC.ArmarRtaError("10003", lError & sIdError)
        End If
    End Function

    ''' <summary>
    ''' Writes a trace entry before and after the query. The GSQL connection is closed on both
    ''' outcomes, and any exception while closing is swallowed, so the result or the error document
    ''' is still returned.
    ''' </summary>
    Public Function prestamo_getVentas(ByVal isPrestamo As String) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(1, "Prestamo " & isPrestamo, "get_OPrestamoPagoTrx getVentas Inicio")
        Dim sIdError As String
        Dim lError As Int64
        Dim oGC As Globales = Globales.GetInstance
        Dim xTmp As New XmlDocument
        'Busco las solicitudes de tipo pendiente 
        Dim sQ As String = ""
        Dim oGsql As New GSQL(gsConexion)
        ' The loan's FDCuentaRecaudoFond is used unless it is empty or NULL, and
        ' FDMetodologiaPagoFOND is used unless it is -1 or NULL; otherwise the Fondeador values
        ' apply. For example, a loan method of -1 falls back to FD.FDMetodologiaPago. Rows are
        ' ordered by Proyecto, then Cuota, and the due date is formatted yyyy/MM/dd.
        sQ = sQ & " SELECT CASE WHEN P.FDCuentaRecaudoFond='' or P.FDCuentaRecaudoFond is null THEN ISNULL(FD.FDCuentaRecaudo,'') ELSE ISNULL(P.FDCuentaRecaudoFond,'') End AS FDCuentaRecaudo,CASE WHEN P.FDMetodologiaPagoFOND=-1 or  p.FDMetodologiaPagoFOND is null THEN ISNULL(FD.FDMetodologiaPago,'') ELSE ISNULL(P.FDMetodologiaPagoFOND,'') End AS FDMetodologiaPago,FD.NDoc,FD.TDoc,VD.Proyecto,VD.Cuota, FD.Nombre, VD.IdCuenta as CuentaFondo,isnull(VD.CapitalAlVencimiento,0) as CapitalAlVencimiento,isnull(VD.TipoDocumento,0) as TipoDocumento ,format (vd.FechaVencimiento ,'yyyy/MM/dd') as FechaVencimiento  " & _
                " FROM VentaXFondo VF WITH(NOLOCK) INNER JOIN  VentaDetalle VD WITH(NOLOCK) ON VF.IdKatios=VD.IdKatios AND VD.Proyecto=VF.Proyecto AND VF.IdPrestamo =VD.IdPrestamo INNER JOIN Fondeador FD WITH(NOLOCK)" & _
                " ON VF.TDocF=FD.TDoc AND VF.NDocF=FD.NDoc AND VF.IdKatios=FD.IdKatios INNER JOIN Prstms P WITH(NOLOCK) ON P.IdPrestamo = VF.IdPrestamo  AND P.IdKatios=VF.IdKatios" & _
                " WHERE VF.IdKatios='" & gsIdKatios & "'" & _
                " AND VF.IdPrestamo='" & sqlLiteralSeguro(isPrestamo) & "'  ORDER BY VD.Proyecto, VD.Cuota FOR XML AUTO, TYPE  "

        xTmp = oGsql.sql_SeleccionRegistrosXML(sQ, lError, sIdError)
        Trace.we7Trace.GetInstance.escribir(1, "Prestamo " & isPrestamo, "get_OPrestamoPagoTrx getVentas Fin")
        If lError = 0 Then
            Try
                oGsql.closeConnection()
                oGsql = Nothing
            Catch ex As Exception

            End Try
            Return xTmp
        Else
            Try
                oGsql.closeConnection()
                oGsql = Nothing
            Catch ex As Exception

            End Try
            Return oGC.ArmarRtaError("10003", lError & sIdError)
        End If
    End Function
    ''' <summary>
    ''' Builds one SELECT over SolicitudesxFondo joined to TProcesos and the latest TDetalleProcesos
    ''' row, then appends filters for subestado, assigned official, request id, search text and
    ''' causales. sBusqueda is either free text or a LOCAL;flag;text triple that switches to a
    ''' number, document or name search limited to a date window.
    ''' </summary>
    Function empresa_SolicitudesSinAsignarVA(ByVal isEstadoP As String, _
                                    ByVal isSubEstado As String, _
                                    ByVal TDocFuncionario As String, _
                                    ByVal NDocFuncionario As String, _
                                    ByVal sIdProceso As String, _
                                    ByVal sBusqueda As String, sCausales As String) _
                                    As XmlDocument

        Dim xRta As New XmlDocument
        Dim sQ As String
        Dim oGsql As New GSQL(gsConexion)
        Dim lError As Int64
        Dim sIdError As String
        Dim sNDocDejar As String = String.Empty
        ' An NDocFuncionario of -1 is remembered in sNDocDejar and then cleared. This skips the
        ' official filter and also turns off the unassigned-only filter applied further down.
        If NDocFuncionario = "-1" Then
            sNDocDejar = "-1"
            NDocFuncionario = ""
        End If

        Dim oGC As Globales = Globales.GetInstance
        sQ = ""
        sQ = sQ & " SELECT  "
        sQ = sQ & " SXF.IdKatios,ltrim(rtrim(IdSolicitud)) AS IdSolicitud,Fecha,TPR.SubEstado AS Estado,"
        sQ = sQ & " Dias,Valor,Plazo,ValorCuota,ValorAdmin,"
        sQ = sQ & " Interes,Producto,ValorSeguro, "
        sQ = sQ & " SEGFactor,SXF.NDoc,SXF.TDoc,Solidarios,Descripcion, "
        ' Observacion is the number of ACTIVO CausalesXProceso rows for the request.
        sQ = sQ & " (select COUNT(cp.idkatios) from CausalesXProceso cp WITH(NOLOCK) where cp.IdKatios='" & gsIdKatios & "' and cp.Ctivo=SXF.IDSOLICITUD AND CP.CPEstado='ACTIVO') as Observacion,"
        sQ = sQ & " TDP.NDoc AS NDocFuncionarioA,"
        sQ = sQ & " TDP.TDoc AS TDocFuncionarioA,"
        sQ = sQ & "  TPR.Estado AS EstadoP, ISNULL(TPR.PRPrioridad,3) AS PRPrioridad, ISNULL (SXF.PCIdCuenta,'') AS CuentaDesembolso,ISNULL (SXF.Desembolso,'') AS TipoDesembolso,"
        sQ = sQ & " SXF.KAsociada,SXF.Comercial,SXF.PGCodigo,SXF.OFCodigo"
        sQ = sQ & " ,isnull(TPR.TDoc,'') AS TDocAsig,isnull(TPR.NDoc,'') AS NDocAsig "
        sQ = sQ & " FROM"
        sQ = sQ & " SolicitudesxFondo SXF WITH(NOLOCK) "
        sQ = sQ & " INNER JOIN TProcesos TPR WITH(NOLOCK) ON SXF.IdKatios=TPR.IDKatios AND SXF.IdSolicitud=TPR.Ctivo"
        sQ = sQ & " INNER JOIN TDetalleProcesos TDP WITH(NOLOCK) ON SXF.IdKatios=TDP.IDKatios AND SXF.IdSolicitud=TDP.Ctivo"
        ' Keeps only the TDetalleProcesos row with the latest FechaHoraIni for each request. This
        ' gives one row per request unless two rows share that maximum.
        sQ = sQ & " 	AND TDP.FechaHoraIni = (SELECT MAX(FechaHoraIni) FROM TDetalleProcesos WITH(NOLOCK) "
        sQ = sQ & " 	WHERE IDKatios='" & gsIdKatios & "' AND Ctivo=SXF.IdSolicitud)"
        sQ = sQ & " WHERE SXF.IdKatios='" & gsIdKatios & "'"
        If NDocFuncionario <> String.Empty Then

            ' A comma list of subestados becomes an IN list, so 'A,B' turns into IN ('A','B').
            ' Quotes are doubled before the commas are expanded, so the quotes added by the
            ' expansion stay intact.
            If isSubEstado <> String.Empty Then sQ = sQ & " AND TPR.SubEstado in ('" & sqlLiteralSeguro(isSubEstado).Replace(",", "','") & "') "
            sQ = sQ & " AND TPR.NDoc='" & sqlLiteralSeguro(NDocFuncionario) & "'" &
                    " AND TPR.TDoc='" & sqlLiteralSeguro(TDocFuncionario) & "'  "

        Else
            If isSubEstado <> String.Empty Then sQ = sQ & " AND TPR.SubEstado in ('" & sqlLiteralSeguro(isSubEstado).Replace(",", "','") & "') "
            ' With no official given, a three-part sBusqueda whose third part is blank limits
            ' results to requests with no assigned NDoc. This does not apply when the caller
            ' passed -1 as NDocFuncionario.
            If sBusqueda.Split(";").Count = 3 AndAlso sBusqueda.Split(";")(2).Trim = "" AndAlso Not sNDocDejar = "-1" Then
                sQ = sQ & " AND (TPR.NDoc IS NULL or TPR.NDoc='') "
            End If

        End If
        If Not sIdProceso = String.Empty Then sQ = sQ & " AND SXF.IdSolicitud='" & sqlLiteralSeguro(sIdProceso) & "' "
        Dim lUltimosPendientes As Boolean = False
        Dim lIdOTrue As Boolean = False
        Dim sBusquedaNumSolicitud As String = String.Empty
        Dim lExisten As Boolean = False
        ' The LOCAL form, e.g. 'LOCAL;FALSE;4521'. It sets lIdOTrue, which skips the generic LIKE
        ' search further down. A second part that is exactly TRUE sets lUltimosPendientes, which
        ' skips the date-window probing.
        If sBusqueda.Split(";").Count = 3 AndAlso sBusqueda.Split(";")(0).Trim.Equals("LOCAL") Then
            lIdOTrue = True
            If sBusqueda.Split(";")(1).Trim.Equals("TRUE") Then
                lUltimosPendientes = True
            End If
            sBusqueda = sBusqueda.Split(";")(2).Trim
            If sBusqueda <> String.Empty Then
                ' Numeric text up to 1000000 is read as a request number, so 4521 compares the
                ' cast IdSolicitud to 4521. Larger numbers such as 80123456 must equal SXF.NDoc.
                ' Any other text is a LIKE match on Descripcion.
                If IsNumeric(sBusqueda) AndAlso sBusqueda <= 1000000 Then
                    'Esta buscando una solicitud 
                    sBusquedaNumSolicitud = " AND CAST(SXF.IdSolicitud as NUMERIC(18,0))= '" & sqlLiteralSeguro(sBusqueda) & "' "
                ElseIf IsNumeric(sBusqueda) AndAlso sBusqueda > 1000000 Then
                    'Esta buscando un documento 
                    sBusquedaNumSolicitud = " AND SXF.NDoc = '" & sqlLiteralSeguro(sBusqueda) & "' "
                Else
                    'Está buscando un prestatario 
                    sBusquedaNumSolicitud = " AND SXF.Descripcion like '%" & sqlLiteralSeguro(sBusqueda) & "%' "
                End If
                ' Tries up to three date windows with COUNT queries and adds the first window that
                ' has matches to the filter. If none match, no date limit is added, and the first
                ' failing count returns the error document.
                If Not lUltimosPendientes Then


                    Dim sFecha1Calc, sFecha2Calc As Date
                    Dim sQConteo, sRta As String
                    ' The first window starts on day 1 of the current month. For a run in month 5,
                    ' it counts requests dated from the first of month 5 onward.
                    sFecha2Calc = Now.Year & "/" & Now.Month & "/01"
                    'Buscar en el mes menos X
                    sQConteo = " SELECT COUNT(1) FROM SolicitudesxFondo SXF with(nolock) WHERE SXF.IdKatios = '" & gsIdKatios.Trim & "' "
                    sQConteo = sQConteo & sBusquedaNumSolicitud
                    sQConteo = sQConteo & " AND SXF.Fecha >= '" & sFecha2Calc.ToString("yyyy/MM/dd") & " 00:00:00' "
                    sRta = oGsql.sql_SeleccionValor(sQConteo, lError, sIdError)
                    If lError = 0 Then
                        If Not sRta.Trim.Equals("0") Then
                            lExisten = True
                            sBusquedaNumSolicitud = sBusquedaNumSolicitud & " AND SXF.Fecha >= '" & sFecha2Calc.ToString("yyyy/MM/dd") & " 00:00:00' "
                        End If
                    Else
                        Return oGC.ArmarRtaError("10003", lError & sIdError)
                    End If

                    If Not lExisten Then
                        ' The second window runs from two months before that first day through the
                        ' end of the first day itself. For example, month 5 day 1 gives month 3
                        ' day 1 00:00:00 to month 5 day 1 23:59:59.
                        sFecha1Calc = sFecha2Calc
                        sFecha2Calc = sFecha1Calc.AddMonths(-2)
                        'Buscar en el mes menos (X-1)
                        sQConteo = " SELECT COUNT(1) FROM SolicitudesxFondo SXF with(nolock) WHERE SXF.IdKatios = '" & gsIdKatios.Trim & "' "
                        sQConteo = sQConteo & sBusquedaNumSolicitud
                        sQConteo = sQConteo & " AND SXF.Fecha BETWEEN '" & sFecha2Calc.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & sFecha1Calc.ToString("yyyy/MM/dd") & " 23:59:59' "
                        sRta = oGsql.sql_SeleccionValor(sQConteo, lError, sIdError)
                        If lError = 0 Then
                            If Not sRta.Trim.Equals("0") Then
                                lExisten = True
                                sBusquedaNumSolicitud = sBusquedaNumSolicitud & " AND SXF.Fecha BETWEEN '" & sFecha2Calc.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & sFecha1Calc.ToString("yyyy/MM/dd") & " 23:59:59' "
                            End If
                        Else
                            Return oGC.ArmarRtaError("10003", lError & sIdError)
                        End If
                    End If

                    If Not lExisten Then
                        ' The third window moves back by two more months, e.g. month 1 day 1 to
                        ' month 3 day 1 23:59:59. Adjacent windows therefore share their boundary
                        ' day.
                        sFecha1Calc = sFecha2Calc
                        sFecha2Calc = sFecha1Calc.AddMonths(-2)
                        'Buscar en el mes menos (X-2)
                        sQConteo = " SELECT COUNT(1) FROM SolicitudesxFondo SXF with(nolock) WHERE SXF.IdKatios = '" & gsIdKatios.Trim & "' "
                        sQConteo = sQConteo & sBusquedaNumSolicitud
                        sQConteo = sQConteo & " AND SXF.Fecha BETWEEN '" & sFecha2Calc.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & sFecha1Calc.ToString("yyyy/MM/dd") & " 23:59:59' "
                        sRta = oGsql.sql_SeleccionValor(sQConteo, lError, sIdError)
                        If lError = 0 Then
                            If Not sRta.Trim.Equals("0") Then
                                lExisten = True
                                sBusquedaNumSolicitud = sBusquedaNumSolicitud & " AND SXF.Fecha BETWEEN '" & sFecha2Calc.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & sFecha1Calc.ToString("yyyy/MM/dd") & " 23:59:59' "
                            End If
                        Else
                            Return oGC.ArmarRtaError("10003", lError & sIdError)
                        End If
                    End If


                End If
            Else
                ' Empty LOCAL search text limits results to requests dated within the last 30
                ' days.
                sBusquedaNumSolicitud = sBusquedaNumSolicitud & " AND SXF.Fecha >= '" & Now.AddDays(-30).ToString("yyyy/MM/dd") & " 00:00:00' "
            End If
            sQ = sQ & sBusquedaNumSolicitud
        End If
        ' Outside the LOCAL form, non-empty sBusqueda is matched as a substring against NDoc,
        ' IdSolicitud or Descripcion.
        If Not lIdOTrue Then
            If sBusqueda <> String.Empty Then
                sQ = sQ & " AND (SXF.NDoc like '%" & sqlLiteralSeguro(sBusqueda) & "%'"
                sQ = sQ & "  OR IdSolicitud like '%" & sqlLiteralSeguro(sBusqueda) & "%'"
                sQ = sQ & "  OR Descripcion like '%" & sqlLiteralSeguro(sBusqueda) & "%')"
            End If
        End If

        ' A non-empty sCausales adds an OR branch. It also returns requests of this IdKatios that
        ' are not terminado and have an active CausalesXProceso whose CNo is in the comma list.
        ' Because AND binds tighter than OR, the earlier filters do not restrict this branch.
        If Not Trim(sCausales) = String.Empty Then

            Dim xRtaUsu As New XmlDocument

            ' Loads the system user list so the official's OFICINA setting can be read.
            xRtaUsu = usuariosSistema_lista(gsUsuarioActual)
            sQ = sQ & "  OR  (SXF.IdKatios='" & gsIdKatios & "' and TPR.EstadoGeneral<> 'terminado' and  SXF.IdSolicitud IN (SELECT Ctivo FROM CausalesXProceso CXP WHERE " &
                        " CXP.IdKatios='" & Idkatios & "' AND CXP.CNo IN (SELECT VALUE FROM SPLIT(',','" & sqlLiteralSeguro(sCausales) & "')) AND CXP.CPEstado='Activo' "
            ' If the user list has this official with an OFICINA other than 0, the causales branch
            ' is further limited to the official's offices in OficinasXUsuario.
            Dim xNodeUsu As XmlNode = xRtaUsu.SelectSingleNode("/RESPUESTA/USU[@NDOC='" & NDocFuncionario & "']")
            If xNodeUsu IsNot Nothing AndAlso xNodeUsu.Attributes("OFICINA").InnerText <> "0" Then
                sQ = sQ & " and SXF.OFCodigo IN (SELECT OFCodigo FROM OficinasXUsuario OFU WHERE OFU.IDKatios=SXF.IdKatios AND OFU.NDoc='" & sqlLiteralSeguro(NDocFuncionario) & "' AND OFU.TDoc='" & sqlLiteralSeguro(TDocFuncionario) & "' )"
            End If
            ' Closes both the IN subquery and the parenthesis that opened the OR branch.
            sQ = sQ & "))"
        End If
        ' Requests with no priority are sorted as priority 3, then by process creation time. FOR
        ' XML RAW returns one row element per request.
        sQ = sQ & " 	ORDER BY ISNULL(TPR.PRPrioridad,3) ASC,TPR.FechaHoraCreacion ASC  FOR XML RAW,TYPE"
        xRta = oGsql.sql_SeleccionRegistrosXML(sQ, lError, sIdError)
        If lError = 0 Then
            Return xRta
        Else
            Return oGC.ArmarRtaError("10003", lError & sIdError)
        End If
    End Function

End Class
