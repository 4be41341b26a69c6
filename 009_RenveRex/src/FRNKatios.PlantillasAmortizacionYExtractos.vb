' Report and batch handlers, one per template type. Each handler loads a process record by id,
' marks it PROCESANDO through updateProceso, and then either writes a CSV itself (V22), delegates
' to a generator or a stored procedure, or returns error 10003 when the process is missing. Most
' handlers answer with a RESPUESTA document holding ERROR 0 and the produced name in LISTA. They
' read the class members TDocUsuarioActual and gsUsuarioActual, and V22 also uses URLBase and
' Idkatios. getFlagsDefecto builds a fixed XML flag fragment that has no root element.
Imports Microsoft.VisualBasic
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Math
Imports System.Object
Imports RenveRex.Globales
Imports Trace

Partial Public Class FRNKatios
    ''' <summary>
    ''' Reads the report date and the funder name from ixTotales, queries the funder's sold loans
    ''' that are open on that date, and writes one CSV row per loan. Each row carries the valorAldia
    ''' difference between two dates, and process progress is updated after every row.
    ''' </summary>
    Public Function CargarPlantillaV22(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As System.Xml.XmlNode, ByVal sNombre As String, ByVal idProceso As String, Optional ByVal pathFTP As String = "") As System.Xml.XmlDocument

        we7Trace.GetInstance.escribir(TraceInfoKTS.ContextoEnum.General, "CargarPlantillaV22 factura", "ENTRO")
        Dim oProceso As PrisaDex.ProcesosEA = getOProcesoEA(idProceso)
        Dim stgParams As String
        Dim sqlText As String
        Dim ixRta As New XmlDocument
        Dim iContador As Decimal = 0
        Dim ixDetalleAbonoXML, ixDoc As New System.Xml.XmlDocument
        Dim oPrestamo As PRSTSM
        Dim DiaCorte As Double
        Dim fechaCorte, fechaGeneracionInforme As Date
        Dim Fondeador As String
        Dim valorAldia As Decimal
        Dim tasaPres As Decimal
        Dim fechaAldia, fechainforme As Date
        Dim gestor As String
        Dim ajusteMora As Decimal
        Dim filaCSV, filaImp As String
        Dim cantRegistros As Decimal
        Dim archivo As System.IO.StreamWriter
        Dim globalFuntions As Globales = globales.GetInstance
        Dim IdProyecto_compra As String

        ' Both DATOS nodes must exist in ixTotales, or a NullReferenceException is raised before
        ' the process is touched. CDate parses the date with the current culture.
        fechaGeneracionInforme = CDate(ixTotales.SelectSingleNode("DATOS/FECHAGENERACION").InnerText)
        Fondeador = ixTotales.SelectSingleNode("DATOS/FONDEADOR").InnerText

        Dim nodoPrestamos, nodoCliente As XmlNode

        ' A row is kept when FPPAGO is on or before the report date and FUPAGO is null or after
        ' it, for the named funder only. Dates are formatted as yyyy/MM/dd and single quotes in
        ' the name are doubled. FOR XML AUTO makes one CREDITOS element per row with the columns
        ' as attributes, and it leaves out NULL columns, so every attribute read below needs a
        ' non-null column.
        sqlText = "SELECT * FROM (" _
                & "SELECT FORMAT(GETDATE(),'yyyy/MM/dd') FECHA_GENERACION," _
                & "PRE.IDPRESTAMO IDPRESTAMO ," _
                & "VXF.REFERENCIAF N_PAGARE," _
                & "FON.NOMBRE FONDEADOR, " _
                & "VXF.ESTADO ESTADO, " _
                & "ISNULL(VXF.SUBESTADO,'') SUBESTADO," _
                & "PRE.NDOC CC, " _
                & "PER.NOMBRES NOMBRES," _
                & "PYV.CTIVO VENTA," _
                & "VXF.FCOMPRA FECHA_VENTA, " _
                & "VXF.VALORCUOTACORRIENTE, " _
                & "VXF.TASA TASA, " _
                & "VXF.PROYECTO PROYECTO, " _
                & "VXF.IDCUENTA IDCUENTA, " _
                & "VXF.TDOCF TDOCF, " _
                & "VXF.NDOCF NDOCF ," _
                & "VXF.APLICAAJUSTE APLICA " _
                & "FROM VENTAXFONDO VXF " _
                & "INNER JOIN PRSTMS PRE ON PRE.IDPRESTAMO=VXF.IDPRESTAMO " _
                & "INNER JOIN PERSONAS PER ON PER.TDOC=PRE.TDOC AND PRE.NDOC=PER.NDOC " _
                & "INNER JOIN FONDEADOR FON ON FON.TDOC=VXF.TDOCF AND FON.NDOC=VXF.NDOCF " _
                & "INNER JOIN PROYVENTASDETALLE PYV ON PYV.PROYECTO=VXF.PROYECTO AND PYV.IDPRESTAMO=VXF.IDPRESTAMO " _
                & "WHERE  VXF.FPPAGO<= '" & Format(fechaGeneracionInforme, "yyyy/MM/dd") & "' " _
                & " AND (VXF.FUPAGO IS NULL OR VXF.FUPAGO > '" & Format(fechaGeneracionInforme, "yyyy/MM/dd") & "') AND FON.NOMBRE='" & Fondeador.Replace("'", "''") & "') CREDITOS FOR XML AUTO,TYPE "

        Dim ixprestamos As XmlDocument = ejecutarQueryGenerico(sqlText, "1", "0")
        ' The row count is the divisor for progress. With zero rows the loop body never runs, so
        ' no division by zero happens.
        cantRegistros = CDec(ixprestamos.SelectNodes("RESPUESTA/CREDITOS").Count)

        If Not oProceso Is Nothing Then

            ' The file is sNombre plus .csv, and StreamWriter overwrites an existing file. It is
            ' opened before Try, so a failure while creating it is not covered by the Finally
            ' block.
            archivo = New System.IO.StreamWriter(sNombre & ".csv")
            Try
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)
            ' The header has eight columns, matching the eight values that each row appends below.
            filaCSV = "FECHA_GENERACION,PAGARE,FECHA DE VENTA,NO VENTA,FECHA CORTE INFORME,CUOTA CORRIENTE, SALDO CAPITAL,INTERES CAUSADO AL CIERRE"
            archivo.WriteLine(filaCSV)

            For Each nodoPrestamos In ixprestamos.SelectNodes("RESPUESTA/CREDITOS")

                Dim IXdetallada As New XmlDocument
                Dim ixDatoPrestamo As New XmlDocument
                ' The loan XML is loaded fresh for each row, and PRSTSM receives the row's
                ' PROYECTO, so every calculation is scoped to that sale's project.
                ixDatoPrestamo = get_OPrestamoXML(nodoPrestamos.Attributes("IDPRESTAMO").Value, URLBase, "1", False, "", True)
                oPrestamo = New PRSTSM(Idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, ixDatoPrestamo.OuterXml, False, True, "", "", "", Nothing, True, nodoPrestamos.Attributes("PROYECTO").Value)


                ' The first column is the current date, while the report date goes in the fifth
                ' column.
                filaCSV = Format(Now, "yyyy/MM/dd") & ","
                filaCSV &= nodoPrestamos.Attributes("N_PAGARE").Value & ","
                filaCSV &= Format(CDate(nodoPrestamos.Attributes("FECHA_VENTA").Value), "yyyy/MM/dd") & ","
                filaCSV &= nodoPrestamos.Attributes("VENTA").Value & ","
                filaCSV &= Format(fechaGeneracionInforme, "yyyy/MM/dd") & ","
                filaCSV &= nodoPrestamos.Attributes("VALORCUOTACORRIENTE").Value & ","


                tasaPres = CDec(nodoPrestamos.Attributes("TASA").Value)
                fechainforme = CDate(oPrestamo.getFechaReal(fechaGeneracionInforme, nodoPrestamos.Attributes("PROYECTO").Value))

                'CALCULAR EL AJUSTE DE MORA (INTERESES MORATORIOS)
                valorAldia = oPrestamo.valorAldia(fechainforme, tasaPres, 0, nodoPrestamos.Attributes("PROYECTO").Value)
                ' The baseline is valorAldia at fechainforme using the sale rate. When APLICA is
                ' "1", every adjustment dated within fechainforme..fechaGeneracionInforme (both
                ' ends inclusive) adds VActual minus VAnterior to that baseline.
                If nodoPrestamos.Attributes("APLICA").Value = "1" Then

                    Dim ixAjustesVenta As New XmlDocument
                    ixAjustesVenta = Venta_getAjuste(nodoPrestamos.Attributes("IDPRESTAMO").Value, nodoPrestamos.Attributes("TDOCF").Value, nodoPrestamos.Attributes("NDOCF").Value)
                    For Each nodoAjustes As XmlNode In ixAjustesVenta.SelectNodes("RESPUESTA/AjusteVenta")
                        If CDate(nodoAjustes.Attributes("Fecha").Value) >= fechainforme AndAlso CDate(nodoAjustes.Attributes("Fecha").Value) <= fechaGeneracionInforme Then
                            ' The difference is computed in Double and then converted to Decimal.
                            ajusteMora = CDec((CDbl(nodoAjustes.Attributes("VActual").Value) - CDbl(nodoAjustes.Attributes("VAnterior").Value)))
                            valorAldia += ajusteMora
                        End If
                    Next
                Else
                    ajusteMora = 0
                End If

                ' The baseline is replaced by the value at the report date minus the baseline.
                ' Example: a value of 1000 at fechainforme plus one adjustment of 50 gives 1050; a
                ' value of 1200 at the report date then gives 150 for the seventh column.
                valorAldia = oPrestamo.valorAldia(fechaGeneracionInforme, tasaPres, 0, nodoPrestamos.Attributes("PROYECTO").Value) - valorAldia

                filaCSV &= valorAldia & ","
                ' The last column is the current installment minus that difference. With an
                ' installment of 400 and the 150 above, the row ends in 250.
                filaCSV &= (CDbl(nodoPrestamos.Attributes("VALORCUOTACORRIENTE").Value) - Convert.ToDouble(valorAldia))

                archivo.WriteLine(filaCSV)
                iContador += 1
                ' Progress is a percentage of processed rows. Example: 3 of 8 gives 37.5, which
                ' Convert.ToInt32 rounds to the even value 38.
                oProceso.Avance = Convert.ToInt32((iContador / cantRegistros) * 100)
                updateProceso(oProceso)
            Next
            Finally
            ' The file is closed even when a row throws, and the exception then propagates to the
            ' caller.
            archivo.Close()
            End Try

            ' LISTA holds a leading space and sNombre without the .csv extension.
            ixRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & "</LISTA></RESPUESTA>")
        Else
            ' The query has already run at this point, but no file is written and no process is
            ' updated.
            Return globalFuntions.ArmarRtaError("10003", "No se pudo cargar proceso")
        End If

        Return ixRta
    End Function

    Public Function CargarPlantillaV21(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As System.Xml.XmlNode, ByVal sNombre As String, ByVal idProceso As String, Optional ByVal pathFTP As String = "") As System.Xml.XmlDocument

        we7Trace.GetInstance.escribir(TraceInfoKTS.ContextoEnum.General, "CargarPlantillaV21 Amortizacion", "ENTRO")
        Dim oProceso As PrisaDex.ProcesosEA = getOProcesoEA(idProceso)
        Dim ixRta As New XmlDocument
        Dim globalFuntions As Globales = globales.GetInstance
        If Not oProceso Is Nothing Then
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)
            Dim _rtaNomArchivo As String
            ' The process is marked PROCESANDO before the generator runs. The generator's returned
            ' name is embedded in LISTA, and pathFTP is passed through.
            _rtaNomArchivo = generarAmortizacion(TDocUsuarioActual, gsUsuarioActual, oProceso, pathFTP)
            ixRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & _rtaNomArchivo & "</LISTA></RESPUESTA>")
        Else
            Return globalFuntions.ArmarRtaError("10003", "No se pudo cargar proceso")
        End If
        Return ixRta
    End Function

    Public Function CargarPlantillaV19(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As System.Xml.XmlNode, ByVal sNombre As String, ByVal idProceso As String) As System.Xml.XmlDocument
        Dim oProceso As PrisaDex.ProcesosEA = getOProcesoEA(idProceso)
        Dim ixRta As New XmlDocument
        Dim globalFuntions As Globales = globales.GetInstance
        If Not oProceso Is Nothing Then
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)
            Dim _rtaNomArchivo As String
            ' Same flow as V21, except that generarAmortizacionReal takes no FTP path.
            _rtaNomArchivo = generarAmortizacionReal(TDocUsuarioActual, gsUsuarioActual, oProceso)
            ixRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & _rtaNomArchivo & "</LISTA></RESPUESTA>")
        Else
            Return globalFuntions.ArmarRtaError("10003", "No se pudo cargar proceso")
        End If
        Return ixRta
    End Function

    Public Function CargarPlantillaV20(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As System.Xml.XmlNode, ByVal sNombre As String, ByVal idProceso As String) As System.Xml.XmlDocument

        Dim oProceso As PrisaDex.ProcesosEA = getOProcesoEA(idProceso)
        Dim stgName As String
        Dim ixRta As New XmlDocument
        Try
            we7Trace.GetInstance.escribir(TraceInfoKTS.ContextoEnum.Plantillas, "Plantillas 20 ", "Inicio")
            Dim globalFuntions As Globales = globales.GetInstance
            If Not oProceso Is Nothing Then
                oProceso.Estado = "PROCESANDO"
                updateProceso(oProceso)
                ' AndAlso stops InnerText from being read on a missing StoredName attribute, and
                ' an empty name counts as missing.
                If Not xNodePlantilla.Attributes("StoredName") Is Nothing AndAlso xNodePlantilla.Attributes("StoredName").InnerText <> "" Then
                    stgName = xNodePlantilla.Attributes("StoredName").InnerText
                    ' The stored procedure result is re-parsed through OuterXml, so ixRta gets a
                    ' copy of whatever structure ejecutarStoredGen returns.
                    ixRta.LoadXml(ejecutarStoredGen(stgName, ixTotales, sNombre, oProceso, iTipoArchivo).OuterXml)
                Else
                    ixRta.LoadXml(globalFuntions.ArmarRtaError("10003", "No se pudo el nombre del stored").OuterXml)
                End If
            Else
                we7Trace.GetInstance.escribir(TraceInfoKTS.ContextoEnum.Plantillas, "Plantillas 20 ", "Error oproceso Nothing")
                ixRta.LoadXml(globalFuntions.ArmarRtaError("10003", "No se pudo cargar proceso").OuterXml)
            End If

            we7Trace.GetInstance.escribir(TraceInfoKTS.ContextoEnum.Plantillas, "Plantillas 20 ", "Salio")


        Catch ex As Exception
            ' Any exception, including one from a null xNodePlantilla, becomes an ERROR 1 response
            ' carrying the message.
            we7Trace.GetInstance.escribir(TraceInfoKTS.ContextoEnum.Plantillas, "Plantillas 20 ", "Salio Error: " & ex.Message)
            ixRta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION> " & ex.Message & "</DESCRIPCION></RESPUESTA>")

        End Try

        Return ixRta


    End Function

    ''' <summary>
    ''' Returns a flag list whose values are fixed, apart from ASFCUOTA and APFCAPITAL.
    ''' </summary>
    Public Function getFlagsDefecto(ByVal iASFavor As Integer, ByVal isAPFCapital As Boolean) As String
        Dim sbFlags As String
        ' sbFlags starts as Nothing, which VB string concatenation treats as empty. iASFavor is
        ' written unchanged as the ASFCUOTA value.
        sbFlags &= "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" & iASFavor & """ />"
        If isAPFCapital Then
            sbFlags &= "<FLAG  NOMBRE=""APFCAPITAL"" APLICA=""" & 1 & """ />"
        Else
            sbFlags &= "<FLAG  NOMBRE=""APFCAPITAL"" APLICA=""" & 0 & """ />"
        End If

        sbFlags &= "<FLAG  NOMBRE=""APVCAPITAL"" APLICA=""" & 0 & """ />"
        sbFlags &= "<FLAG  NOMBRE=""APAGOVEN"" APLICA=""" & 1 & """ />"
        sbFlags &= "<FLAG  NOMBRE=""APACAPITAL"" APLICA=""" & 0 & """ />"
        sbFlags &= "<FLAG  NOMBRE=""APAGOACT"" APLICA=""" & 1 & """ />"
        sbFlags &= "<FLAG  NOMBRE=""APAGOFUT"" APLICA=""" & 1 & """ />"
        sbFlags &= "<FLAG  NOMBRE=""ASFAVOR"" APLICA=""" & 1 & """ />"


        ' The per-installment flags carry both APLICA and MORA attributes.
        sbFlags &= "<FLAG NOMBRE=""CAPITAL"" TIPO=""CUOTA"" APLICA=""" & 1 & """ MORA=""" & 1 & """/>"
        sbFlags &= "<FLAG NOMBRE=""INTERES"" TIPO=""CUOTA"" APLICA=""" & 1 & """ MORA=""" & 1 & """/>"
        sbFlags &= "<FLAG NOMBRE=""AVAL"" TIPO=""CUOTA"" APLICA=""" & 1 & """ MORA=""" & 0 & """/>"
        sbFlags &= "<FLAG NOMBRE=""APORTE"" TIPO=""CUOTA"" APLICA=""" & 1 & """ MORA=""" & 0 & """/>"
        sbFlags &= "<FLAG NOMBRE=""SEGURO"" TIPO=""CUOTA"" APLICA=""" & 1 & """ MORA=""" & 1 & """/>"
        sbFlags &= "<FLAG NOMBRE=""SANCIONES"" TIPO=""CUOTA"" APLICA=""" & 1 & """ MORA=""" & 0 & """/>"

        ' AVAL appears again here with TIPO TOTAL, so consumers must match on both NOMBRE and
        ' TIPO.
        sbFlags &= "<FLAG NOMBRE=""AVAL"" TIPO=""TOTAL"" APLICA=""" & 1 & """ MORA=""" & 0 & """/>"
        sbFlags &= "<FLAG NOMBRE=""SCOMPLEMENTARIOS"" TIPO=""TOTAL"" APLICA=""" & 1 & """ MORA=""" & 0 & """/>"
        sbFlags &= "<FLAG NOMBRE=""GCOBRANZA"" TIPO=""TOTAL"" APLICA=""" & 1 & """ MORA=""" & 0 & """/>"

        ' MADURADAS is the only element with child FLG entries, and it is closed after them.
        sbFlags &= "<FLAG NOMBRE=""MADURADAS"" TIPO=""CUOTA"" APLICA=""" & 1 & """>"
        sbFlags &= "<FLG NOMBRE=""CAPITAL"" TIPO=""CUOTA"" APLICA=""" & 0 & """/>"
        sbFlags &= "<FLG NOMBRE=""INTERES"" TIPO=""CUOTA"" APLICA=""" & 0 & """/>"
        sbFlags &= "<FLG NOMBRE=""APORTE"" TIPO=""CUOTA"" APLICA=""" & 0 & """/>"
        sbFlags &= "<FLG NOMBRE=""AVAL"" TIPO=""CUOTA"" APLICA=""" & 0 & """/>"
        sbFlags &= "<FLG NOMBRE=""SEGURO"" TIPO=""CUOTA"" APLICA=""" & 1 & """/>"


        sbFlags &= "</FLAG>"

        ' The result is a series of sibling elements with no root, so a caller must wrap it before
        ' loading it as an XML document.
        Return sbFlags
    End Function

    ''' <summary>
    ''' Template type 10: the account statements of the process, built with pathFTP; the file
    ''' name is returned in LISTA, as CargarPlantillaV21 does for the amortization tables.
    ''' </summary>
    Public Function CargarPlantillaV10(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As System.Xml.XmlNode, ByVal sNombre As String, ByVal idProceso As String, Optional ByVal pathFTP As String = "") As System.Xml.XmlDocument
        Dim oProceso As PrisaDex.ProcesosEA = getOProcesoEA(idProceso)
        Dim ixRta As New XmlDocument
        ' A missing process returns error 10003 before any status change.
        If oProceso Is Nothing Then Return Globales.GetInstance.ArmarRtaError("10003", "No se pudo cargar proceso")
        oProceso.Estado = "PROCESANDO"
        updateProceso(oProceso)
        ' The generarExtractos result is converted with CStr before it is placed into LISTA after
        ' a leading space.
        ixRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & CStr(generarExtractos(TDocUsuarioActual, gsUsuarioActual, oProceso, pathFTP)) & "</LISTA></RESPUESTA>")
        Return ixRta
    End Function

    ''' <summary>
    ''' Template type 11: the certificates of the process, built with pathFTP; the file name is
    ''' returned in LISTA.
    ''' </summary>
    Public Function CargarPlantillaV11(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As System.Xml.XmlNode, ByVal sNombre As String, ByVal idProceso As String, Optional ByVal pathFTP As String = "") As System.Xml.XmlDocument
        Dim oProceso As PrisaDex.ProcesosEA = getOProcesoEA(idProceso)
        Dim ixRta As New XmlDocument
        If oProceso Is Nothing Then Return Globales.GetInstance.ArmarRtaError("10003", "No se pudo cargar proceso")
        oProceso.Estado = "PROCESANDO"
        updateProceso(oProceso)
        ' Same pattern as V10: status first, then the generarCertificados result inserted into
        ' LISTA.
        ixRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & generarCertificados(TDocUsuarioActual, gsUsuarioActual, oProceso, pathFTP) & "</LISTA></RESPUESTA>")
        Return ixRta
    End Function

End Class
