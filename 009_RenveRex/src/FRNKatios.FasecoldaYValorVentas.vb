' Part of the FRNKatios class that runs long batch jobs over funder sales and writes their results
' to XML files, totals tables or the database. CargarPlantillaV12 reads the job type from
' /DATOS/TIPO and hands the request and a PrisaDex.ProcesosEA record to one of the export or
' recalculation methods. The batch methods share one pattern: load a list of sales or loans,
' process each item, update the process record's Avance or Estado through updateProceso, and
' return a small RESPUESTA document whose LISTA names the output file. UpdateFasecoldaBatch
' instead converts Fasecolda descriptions into parameter codes before each update. The class
' fields gsTdocF and gsNdocF must be set before buscaFondeador is used as a List predicate.
Imports System.IO
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports Fachada
Imports System.Math


Partial Public Class FRNKatios

    ''' <summary>
    ''' Esta Funcion Actualiza la base de datos y compara los cambios  a nivel de Marca, Modelo y Ciudad 
    ''' con el fin de entregará la respuesta proporcionada por Fasecolda
    ''' </summary>
    Function UpdateFasecoldaBatch(ByVal ixTotales As XmlDocument, ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument
        ' The Globales instance is taken before the Try so the Catch can build the error response
        ' with ArmarRtaError.
        Dim oG As Globales = Globales.GetInstance
        Try

            Dim ordprodfasec As XmlDocument
            Dim ordprodfasecRta As XmlDocument

            Dim docParametros As XmlDocument

            Dim xdoc As XmlDocument
            Dim xnodeListTB As XmlNodeList
            Dim xnodeTBValor As XmlNode
            Dim sFileName As String
            Dim sTexto As String
            Dim iConta As Integer = 0
            Dim iContaItem As Integer = 0
            Dim oResp As XmlDocument
            Dim docRta As XmlDocument
            Dim bExisten As Boolean = False
            Dim valorNode As XmlNode
            Dim iExito As Integer = 0
            Dim iItemstoUpdate As Integer = 0

            docRta = New XmlDocument
            ordprodfasecRta = New XmlDocument
            ordprodfasec = New XmlDocument
            docParametros = New XmlDocument
            bExisten = False
            ' The item count is the denominator of the progress percentage below; an input with no
            ' RESPUESTA nodes skips the loop and still returns the fixed success response.
            iItemstoUpdate = ixTotales.SelectNodes("/FASECOLDA/RESPUESTA").Count
            Trace.we7Trace.GetInstance.escribir(1, "Empezo Actualizacion Fasecolda, Items a actualizar:" & iItemstoUpdate, "Entro")

            For Each valorNode In ixTotales.SelectNodes("/FASECOLDA/RESPUESTA")
                ' bExisten is reset for each item and set to True when any of the three lookups
                ' fails. Despite its name, True means the item is skipped.
                bExisten = False
                ordprodfasec = New XmlDocument
                docParametros = New XmlDocument

                ' The parameter groups are fetched again for every item, three calls per RESPUESTA
                ' node.
                docParametros = get_Parametros("2", True, False)

                ' Marca, Modelo and Ciudad descriptions are replaced by their Nivel codes from
                ' parameter groups 2, 3 and 5. Each description is quoted with LiteralXPath, so
                ' quote characters in it are matched as text.
                Dim valormarca As Boolean = docParametros.SelectSingleNode("/RESPUESTA/TBLParametros[@Descripcion=" & LiteralXPath(valorNode.SelectSingleNode("Marca").InnerText) & "]/@Nivel") IsNot Nothing
                If valormarca Then
                    ' The node's text is overwritten in place, so the Modelo and Ciudad error
                    ' messages below show the Marca code rather than its description once this
                    ' succeeds.
                    valorNode.SelectSingleNode("Marca").InnerText = docParametros.SelectSingleNode("/RESPUESTA/TBLParametros[@Descripcion=" & LiteralXPath(valorNode.SelectSingleNode("Marca").InnerText) & "]/@Nivel").InnerText
                Else
                    Trace.we7Trace.GetInstance.escribir(1, "Error", "No existe marca " & valorNode.SelectSingleNode("Marca").InnerText & " del modelo: " & valorNode.SelectSingleNode("Modelo").InnerText & ", Ciudad: " & valorNode.SelectSingleNode("Ciudad").InnerText)
                    ' A missing Marca does not stop the Modelo and Ciudad lookups, so one item can
                    ' log up to three errors before it is skipped.
                    bExisten = True
                End If
                docParametros = New XmlDocument
                docParametros = get_Parametros("3", True, False)

                Dim valorModelo As Boolean = docParametros.SelectSingleNode("/RESPUESTA/TBLParametros[@Descripcion=" & LiteralXPath(valorNode.SelectSingleNode("Modelo").InnerText) & "]/@Nivel") IsNot Nothing
                If valorModelo Then

                    valorNode.SelectSingleNode("Modelo").InnerText = docParametros.SelectSingleNode("/RESPUESTA/TBLParametros[@Descripcion=" & LiteralXPath(valorNode.SelectSingleNode("Modelo").InnerText) & "]/@Nivel").InnerText
                Else

                    Trace.we7Trace.GetInstance.escribir(1, "Error", "No existe Modelo " & valorNode.SelectSingleNode("Modelo").InnerText & "de la marca: " & valorNode.SelectSingleNode("Marca").InnerText & ", Ciudad: " & valorNode.SelectSingleNode("Ciudad").InnerText)

                    bExisten = True
                End If
                docParametros = New XmlDocument
                docParametros = get_Parametros("5", True, False)

                Dim valorCiudad As Boolean = docParametros.SelectSingleNode("/RESPUESTA/TBLParametros[@Descripcion=" & LiteralXPath(valorNode.SelectSingleNode("Ciudad").InnerText) & "]/@Nivel") IsNot Nothing
                If valorCiudad Then

                    valorNode.SelectSingleNode("Ciudad").InnerText = docParametros.SelectSingleNode("/RESPUESTA/TBLParametros[@Descripcion=" & LiteralXPath(valorNode.SelectSingleNode("Ciudad").InnerText) & "]/@Nivel").InnerText
                Else

                    Trace.we7Trace.GetInstance.escribir(1, "Error", "No existe Ciudad " & valorNode.SelectSingleNode("Ciudad").InnerText & " del Modelo: " & valorNode.SelectSingleNode("Modelo").InnerText & ", Marca: " & valorNode.SelectSingleNode("Marca").InnerText)

                    bExisten = True
                End If

                If bExisten = False Then

                    ' Each item is loaded into a document of its own so updFasecolda receives a
                    ' RESPUESTA root carrying only that item's already converted codes.
                    ordprodfasec.LoadXml(valorNode.OuterXml)

                    ordprodfasecRta = updFasecolda(ordprodfasec)


                    ' Success requires an ERROR node whose text equals 0. A response with no ERROR
                    ' node counts as a failure.
                    If Not ordprodfasecRta.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing AndAlso ordprodfasecRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then
                        iExito = 1
                    Else
                        iExito = 0
                    End If
                    If iExito = 1 Then
                        ' iContaItem is still the count before this item, so progress lags by one.
                        ' With 4 items the fourth success reports CInt(100 * 3 / 4) = 75. The
                        ' counter also advances on skipped items.
                        oProceso.Avance = CInt(100 * iContaItem / iItemstoUpdate)
                        updateProceso(oProceso)

                        Trace.we7Trace.GetInstance.escribir(1, "Exitoso", "Avance Fasecolda " & oProceso.Avance)
                    Else
                        ' A failed update resets Avance to 0 and records the error state, but the
                        ' loop continues with the next item. A later success sets Avance again but
                        ' does not clear Estado.
                        oProceso.Avance = 0
                        oProceso.Estado = "Error al actualizar Fasecolda"
                        updateProceso(oProceso)
                        Trace.we7Trace.GetInstance.escribir(1, "Error", "Error al actualizar Fasecolda. Marca:" & valorNode.SelectSingleNode("Marca").InnerText & "Modelo:" & valorNode.SelectSingleNode("Modelo").InnerText & "Ciudad:" & valorNode.SelectSingleNode("Ciudad").InnerText)
                    End If

                End If

                ' The counter advances for every node, whether it was updated, failed or skipped,
                ' so it stays aligned with iItemstoUpdate.
                iContaItem += 1
            Next

            ' The reply has a fixed file name because this batch writes no output file.
            docRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & "SinNombre.xml" & "</LISTA></RESPUESTA>")
            Return docRta
        Catch ex As Exception
            ' Any exception ends the whole batch. The process record is reset to 0 with the
            ' message as its state, and a 10003 error document is returned.
            oProceso.Avance = 0
            oProceso.Estado = ex.Message
            updateProceso(oProceso)
            Trace.we7Trace.GetInstance.escribir(1, "Error", ex.Message)
            Return oG.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    Function CargarPlantillaV12(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, idProceso As String) As XmlDocument
        ' Without a process record there is nothing to report progress on, so the request is
        ' rejected with error 10003 before any work starts.
        Dim oProceso As PrisaDex.ProcesosEA = getOProcesoEA(idProceso)
        Dim oRta As New XmlDocument
        Dim oG As Globales = Globales.GetInstance
        If Not oProceso Is Nothing Then
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)
            Dim sT As String = ""
            ' A missing TIPO node leaves sT empty, which falls into Case Else.
            If Not ixTotales.SelectSingleNode("/DATOS/TIPO") Is Nothing Then sT = ixTotales.SelectSingleNode("/DATOS/TIPO").InnerText
            ' The match is done on the upper-cased type, so "vad" and "VAD" select the same
            ' export. MAD and MADLOG both call maduracion and differ only in the last argument.
            Select Case sT.ToUpper

                Case "VAD"
                    Return ExportarvalorAlDia(ixTotales, sNombre, oProceso)

                Case "RCOM"
                    Return recompras(ixTotales, sNombre, oProceso)

                Case "MAD"
                    Return maduracion(ixTotales, sNombre, oProceso, "")

                Case "VADL"

                    Return valorAlDiaxLibranza(ixTotales, sNombre, oProceso)

                Case "AJVE" '' Ajustar Ventas
                    Return Exportar_AjustarVentas(ixTotales, sNombre, oProceso)

                Case "MADLOG"
                    Return maduracion(ixTotales, sNombre, oProceso, "LOG")

                Case "UVP" 'Update valor de compra
                    Return Exportar_UpdateValorCompra(ixTotales, sNombre, oProceso)
                Case "VCV"

                    Return Exportar_ValidarCapitalVencimiento(ixTotales, sNombre, oProceso)
                Case "TVAD"
                    Return CalculoTotalValorAlDia(ixTotales, sNombre, oProceso)
                Case Else

            End Select
        Else
            Return oG.ArmarRtaError("10003", "No se pudo cargar proceso")
        End If
        ' This is reached for an unknown or empty type and returns Nothing, with the process left
        ' in PROCESANDO.
        Return Nothing
    End Function

    Private Function CalculoTotalValorAlDia(ixTotales As XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument
        Dim oTotales As New PrisaDex.Totales
        Dim oDoc2 As New XmlDocument
        Dim tc As String
        Dim oReader As System.IO.StreamReader
        Dim oWriter As System.IO.StreamWriter

        Dim linea As String
        Dim ValorFondeador As Decimal = 0

        Dim oRta As New XmlDocument
        Dim sLibranza As String
        Dim CActivo As String
        Dim iCuota As Integer
        Dim dFecha As Date
        Dim sNdoF As String
        Dim sTdoF As String
        Dim iTipoProceso As Integer
        Dim oPr As RenveRex.PRSTSM
        Dim oNodeLibranza As XmlNode
        Dim dFechaI As Date
        Dim dFechaF As Date
        Dim oDocVentas As XmlDocument
        Dim iValorAldiaKDT As Decimal = 0
        Dim iNodeT As XmlNode
        Dim iValorTotal As Decimal = 0
        Dim iFondeador As String = ""
        Dim iNumDias As Integer = 0
        Dim lFodeadores As New List(Of PrisaDex.Fondeador)
        Dim oFondeador As Fondeador
        ' The funder list is loaded once and reused for every day. Each funder's ValorFondeador
        ' serves as the running total for the current day.
        lFodeadores = get_Fondeadores()

        dFechaI = CDate(Trim(ixTotales.SelectSingleNode("DATOS/FECHA").InnerText))
        dFechaF = CDate(Trim(ixTotales.SelectSingleNode("DATOS/FECHAF").InnerText))

        ' The span is inclusive: FECHAF two days after FECHA gives iNumDias 2, and the loop runs
        ' for xD = 0, 1 and 2. If FECHAF is before FECHA the loop does not run and sNombre keeps
        ' the value passed in.
        iNumDias = DateDiff(DateInterval.Day, dFechaI, dFechaF)
        Dim dFechaInicio As Date = dFechaI

        For xD As Integer = 0 To iNumDias
            dFechaI = dFechaInicio.AddDays(xD)

            ' Each day writes its own Recalculo file. The "yyy" year pattern prints the full
            ' four-digit year, so names sort by date.
            sNombre = aoStorage.PathBase + "\Docs\PlantillaDC\Recalculo_" & Format(dFechaI, "yyyMMdd") & ".xml"
            oWriter = New System.IO.StreamWriter(sNombre)
            oDocVentas = New XmlDocument
            oDocVentas = getVentas(dFechaI, "", "", 8, "0")
            For Each oFondeador In lFodeadores
                ' Totals are reset at the start of each day, so every inserted Totales row holds
                ' one day's sum rather than a running sum over the range.
                oFondeador.ValorFondeador = 0
            Next

            linea = "<RESPUESTA>"
            oWriter.WriteLine(linea)

            For Each iNodeT In oDocVentas.SelectNodes("RESPUESTA/vxf")
                Dim iValorAD As Integer = 0
                CActivo = iNodeT.SelectSingleNode("p").Attributes("Ctivo").Value
                iFondeador = iNodeT.Attributes("Proyecto").Value
                ' The result of ValorAlDia is converted to Double and stored in an Integer, so it
                ' is rounded to a whole number before it is written and summed.
                iValorAD = Convert.ToDouble(ValorAlDia(Me.Idkatios, iNodeT.Attributes("IdPrestamo").Value, Format(dFechaI, "yyyy/MM/dd"), iFondeador))

                linea = "<VXF LIBRANZA='" & CActivo & "' VALOR='" & iValorAD & "' DIA='" & Format(dFechaI, "yyyy/MM/dd") & "'/>"
                oWriter.WriteLine(linea)

                updateProceso(oProceso)
                ' buscaFondeador reads these two fields, so they must be set to this sale's
                ' document before Exists and Find are called.
                gsNdocF = iNodeT.Attributes("NDocF").Value
                gsTdocF = iNodeT.Attributes("TDocF").Value
                ' Sales whose funder document is not in the list still appear in the file but add
                ' to no total.
                If lFodeadores.Exists(AddressOf buscaFondeador) Then
                    oFondeador = lFodeadores.Find(AddressOf buscaFondeador)
                    oFondeador.ValorFondeador = oFondeador.ValorFondeador + iValorAD
                End If

            Next

            linea = "</RESPUESTA>"
            oWriter.WriteLine(linea)
            oWriter.Close()
            ' A Totales row is inserted for every funder each day, including funders with no
            ' sales, whose value stays 0.
            For Each oFondeador In lFodeadores
                oTotales = New PrisaDex.Totales
                oTotales.Fecha = dFechaI
                oTotales.Tipo = "Valor Al Dia"
                oTotales.Descripcion = oFondeador.Nombre
                oTotales.Valor = oFondeador.ValorFondeador
                Dim lrta As New XmlDocument
                lrta = insertTotales(oTotales)
            Next

        Next
        Dim doc As New XmlDocument
        ' sNombre was overwritten inside the loop, so LISTA names only the last day's file.
        doc.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombre & "</LISTA></RESPUESTA>")

        Return doc

    End Function

    Public Function Exportar_ValidarCapitalVencimiento(ixTotales As XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument
        Dim oTotales As New PrisaDex.Totales
        Dim oDoc2 As New XmlDocument

        Dim linea As String
        Dim ValorFondeador As Double = 0

        Dim oRtaCalcularValorAlDia As New XmlDocument

        Dim oRta As New XmlDocument
        Dim sLibranza As String
        Dim CActivo As String
        Dim iCuota As Integer
        Dim dFecha As Date
        Dim idProyecto As String = ""
        Dim oDoc As New XmlDocument
        Dim oNodeLibranzasAVal As XmlNode
        Dim oNodeLibranzaAVal As XmlNode
        Dim oDocFin As New XmlDocument
        Dim mValorCompra As String
        Dim sNombreEnt As String = ""
        Dim oFondeadores As New List(Of PrisaDex.Fondeador)
        oFondeadores = get_Fondeadores()


        Dim oDV As New XmlDocument
        Dim oDTF As New XmlDocument
        Dim dFC As Date 'Fecha de calculo
        Dim dFechaV As Date
        Dim mValorAD As Decimal = 0
        Dim mTasaNegociada As Decimal
        Dim mInvalidaValor As Decimal
        Dim oDocProb As XmlDocument
        Dim mValorPresente As Decimal


        Dim sTasa As String

        Dim NewValorC As String


        Dim ixQ As Integer
        Dim iConta As Decimal = 0
        Dim iTotalItems As Decimal = 0
        Dim oPR As PRSTSM

        Dim ixDoc As New XmlDocument
        Dim sNomB As String
        Dim oDocRta = New XmlDocument
        Dim LISTADOCS As String

        ' Without a funder document number, all sales are checked (mode -1) and the file is
        ' sNombre.xml. With one, only that funder's sales are read (mode 6) and the funder's name
        ' is added to the file name.
        If ixTotales.SelectSingleNode("DATOS/NDOCF") Is Nothing OrElse Trim(ixTotales.SelectSingleNode("DATOS/NDOCF").InnerText) = String.Empty Then
            oDocRta = getVentas(Now, "", "", -1, "0")
            sNomB = sNombre & ".xml"
        Else
            Dim sT As String = Trim(ixTotales.SelectSingleNode("DATOS/TDOCF").InnerText)

            Dim sN As String = Trim(ixTotales.SelectSingleNode("DATOS/NDOCF").InnerText)
            oDocRta = getVentas(Now, sN, sT, 6, "0")
            Dim oFo As New PrisaDex.Fondeador
            oFo = get_FondeadoreXDocumento(sT & "-" & sN)
            sNomB = sNombre & "-" & oFo.Nombre & ".xml"
        End If
        ' Any earlier report of the same name is deleted first, so the file holds only this run's
        ' problems.
        If System.IO.File.Exists(sNomB) Then
            System.IO.File.Delete(sNomB)
        End If

        Dim oWriter As New System.IO.StreamWriter(sNomB)

        Dim ixDocRta As New XmlDocument
        Dim ixNode As XmlNode
        Dim sTasax As String = ""


        Dim xDoc As New XmlDocument

        Dim sTexto As String

        sTexto = "<RESPUESTA>"
        oWriter.WriteLine(sTexto)
        iTotalItems = oDocRta.SelectNodes("RESPUESTA/vxf").Count
        For Each ixNode In oDocRta.SelectNodes("RESPUESTA/vxf")
            ' Errors are caught per sale and written as PROBLEMA lines, so one bad loan does not
            ' stop the report.
            Try

                iConta = iConta + 1
                Dim CapitalAlVencimiento As Decimal = 0
                ixDocRta = New XmlDocument
                CActivo = ixNode.SelectSingleNode("p").Attributes("Ctivo").Value
                idProyecto = CStr(ixNode.Attributes("Proyecto").Value)
                oPR = get_OPrestamo(CActivo, "2")
                ' The loan is looked up by its Ctivo code, then its sale to this project is read
                ' to get the negotiated value and the due schedule (VND nodes).
                Dim idPrestamo As String = oPR.IdPrestamo
                ixDocRta = get_VentaPrestamo(oPR.IdPrestamo, idProyecto)

                Dim valorNegociacion As Object = ixDocRta.SelectSingleNode("RESPUESTA/VXF").Attributes("ValorNegociacion").Value

                Dim sCuentaOrden As String = ixDocRta.SelectSingleNode("RESPUESTA/VXF").Attributes("CuentaOrden").Value
                Dim xNodeVN As XmlNode

                For Each xNodeVN In ixDocRta.SelectNodes("RESPUESTA/VXF/VND")
                    dFechaV = xNodeVN.Attributes.GetNamedItem("FechaVencimiento").Value
                    Dim capitalInv As Decimal = CDbl(xNodeVN.Attributes.GetNamedItem("CapitalAlVencimiento").Value)
                    Dim cuota As Integer = xNodeVN.Attributes.GetNamedItem("Cuota").Value
                    Dim valorTasa As Decimal
                    sTasa = getDTFTasaUltimoAjuste(dFechaV, idPrestamo, sCuentaOrden, ixDocRta.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, ixDocRta.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)
                    Dim tmp As Integer = 0
                    ' The rate from the last DTF adjustment is used when it is numeric. Otherwise
                    ' the sale's own Tasa attribute is used.
                    If IsNumeric(sTasa) Then
                        valorTasa = sTasa
                    Else
                        valorTasa = CDbl(ixDocRta.SelectSingleNode("RESPUESTA/VXF").Attributes("Tasa").Value)
                    End If


                    CapitalAlVencimiento = oPR.valorAldia(dFechaV, valorTasa, tmp, idProyecto)
                    ' This statement leaves ValorFondeador equal to the computed capital. The next
                    ' line gives the drop from the previous capital to this one, and
                    ' valorNegociacion then holds this capital for the next due. For example, a
                    ' value of 1,000,000 and a capital of 900,000 give mInvalidaValor 100,000.
                    ValorFondeador -= ValorFondeador - Convert.ToDouble(CapitalAlVencimiento)
                    mInvalidaValor = valorNegociacion - ValorFondeador
                    valorNegociacion = ValorFondeador
                    ' Stored and computed amounts within ±100 of each other are accepted. Only
                    ' larger differences are written as problems.
                    If capitalInv - mInvalidaValor <= 100 AndAlso capitalInv - mInvalidaValor >= -100 Then
                    Else
                        sTexto = "<PROBLEMA ERROR='ERROR CALCULO CV' PROYECTO='" & idProyecto & "' CTIVO='" & CActivo & "' fecha='" & dFechaV & "'  CAPIBD='" & capitalInv & "' CAPCAL='" & mInvalidaValor & " ' />"
                        oWriter.WriteLine(sTexto)

                    End If

                    If Not oProceso Is Nothing Then
                        ' iConta counts sales, not dues, so the percentage reflects sales started.
                        ' With no sales the loop does not run, so iTotalItems is never used as a
                        ' zero divisor.
                        oProceso.Avance = CInt((iConta * 100) / iTotalItems)

                        updateProceso(oProceso)

                    End If
                Next

            Catch ex As Exception
                ' dFechaV may still hold the last due of a previous sale when the failure happens
                ' before the schedule loop.
                sTexto = "<PROBLEMA ERROR='" & ex.Message & "' CTIVO='" & CActivo & "' fecha='" & dFechaV & "' />"
                oWriter.WriteLine(sTexto)
            End Try


        Next

        sTexto = "</RESPUESTA>"
        oWriter.WriteLine(sTexto)
        oWriter.Close()
        oDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNomB & "</LISTA></RESPUESTA>")
        Return oDoc
    End Function

    Public Function Exportar_CuotasPagadas(ixTotales As XmlDocument, sNombre As String,
                                         ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument

        Dim oTotales As New PrisaDex.Totales
        Dim oDoc2 As New XmlDocument

        Dim linea As String
        Dim ValorFondeador As Decimal = 0

        Dim oRta As New XmlDocument
        Dim sLibranza As String
        Dim CActivo As String
        Dim iCuota As Integer
        Dim dFecha As Date
        Dim idProyecto As String = ""
        Dim oDoc As New XmlDocument
        Dim oNodeLibranzasAVal As XmlNode
        Dim oNodeLibranzaAVal As XmlNode
        Dim oDocFin As New XmlDocument
        Dim mValorCompra As String
        Dim sNombreEnt As String = ""


        Dim oDV As New XmlDocument
        Dim oDTF As New XmlDocument
        Dim dFC As Date 'Fecha de calculo
        Dim mValorAD As Decimal = 0
        Dim mTasaNegociada As Decimal
        Dim mInvalidaValor As Decimal
        Dim oDocProb As XmlDocument
        Dim mValorPresente As Decimal
        Dim oDocFinT As XmlDocument
        Dim oNodet As XmlNode
        Dim sTasa As String
        Dim NewValorCompra As String
        Dim cvComp As String
        Dim ixQ As Integer
        Dim iConta As Decimal = 0
        Dim iTotalItems As Decimal = 0
        Dim oPR As PRSTSM
        Dim oTotal As New PrisaDex.Totales

        Dim docx As New XmlDocument
        Dim sPatron As String = ""

        Dim fechai, fechaf, dFechaReferencia As Date
        ' The reference date is required. Without a valid FECHA the process gets an error state
        ' and Nothing is returned before any file is touched.
        If ixTotales.SelectSingleNode("/DATOS/FECHA") IsNot Nothing AndAlso
            IsDate(ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText) Then
            dFechaReferencia = ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText
        Else
            oProceso.Estado = "Error no tiene formato Fecha"
            updateProceso(oProceso)
            Return Nothing
        End If

        Dim listFondeadores As New List(Of PrisaDex.Fondeador)
        listFondeadores = get_Fondeadores()

        Dim sNomp As String
        sNomp = sNombre & ".xml"
        ' An existing report of the same name is deleted so the new writer starts from an empty
        ' file.
        If System.IO.File.Exists(sNomp) Then
            System.IO.File.Delete(sNomp)
        End If

        ' The Using block closes the writer on every exit from the loop, including exceptions.
        Using oWriter As New System.IO.StreamWriter(sNomp)

        Dim oIdocx As New XmlDocument



        ' All sales are read (mode -1), with the current time as the reference.
        oIdocx = getVentas(Now, "", "", -1, "0")

        For Each oNode As XmlNode In oIdocx.SelectNodes("RESPUESTA/vxf")
            iConta = iConta + 1
            mInvalidaValor = 0
            CActivo = oNode.SelectSingleNode("p").Attributes("Ctivo").Value
            sPatron = oNode.Attributes("Proyecto").Value
            oPR = get_OPrestamo(CActivo, "2")

            fechai = oNode.Attributes("").Value
            fechaf = Now
            If Not oNode.Attributes("").Value Is Nothing Then
                dFechaReferencia = oNode.Attributes("").Value
            End If
            Dim iCuotaR As Integer = 0
            ' Each sale's loan is asked for its periods between the sale's start date and now.
            oPR.getPeriodos(fechai, fechaf, iCuotaR)


        Next
        End Using
    End Function

    Public Function Exportar_UpdateValorCompra(ixTotales As XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument
        Dim oG As Globales = Globales.GetInstance
        Try

            Dim lRta As New XmlDocument

            Dim rtaxml As XmlDocument
            Dim iTotal As Long = 0
            Dim iExito As Long = 0
            rtaxml = New XmlDocument
            iTotal = 0
            iExito = 0
            ' Every loan sold to a fund is recalculated. iTotal is the progress denominator, and
            ' an empty list skips the loop.
            rtaxml = getPrestamosVentaxFondo()


            ' calcularValorUpdate parses rates and dates with CDec and CDate, which follow the
            ' current culture, so culture() runs before the loop.
            culture()

            iTotal = rtaxml.DocumentElement.ChildNodes.Count
            For Each xnode As XmlNode In rtaxml.DocumentElement.ChildNodes
                ' Each node must carry IdPrestamo, TActual, FUPago and Proyecto. A missing one
                ' raises an exception that ends the batch in the Catch below.
                calcularValorUpdate(xnode.Attributes.GetNamedItem("IdPrestamo").Value, xnode.Attributes.GetNamedItem("TActual").Value, xnode.Attributes.GetNamedItem("FUPago").Value, xnode.Attributes.GetNamedItem("Proyecto").Value)
                iExito = iExito + 1
                ' Avance is 100 times the loans done over the total. With 3 loans it reports 33,
                ' 67 and 100 as each one finishes.
                oProceso.Avance = CInt((iExito * 100) / iTotal)
                updateProceso(oProceso)

            Next
            ' This export writes no file, so a fixed name is returned.
            lRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & "SinNombre.xml" & "</LISTA></RESPUESTA>")
            Return lRta

        Catch ex As Exception
            oProceso.Estado = ex.Message
            updateProceso(oProceso)
            Return oG.ArmarRtaError("10003", ex.Message)
        End Try

    End Function

    Public Sub calcularValorUpdate(sIdPrestamo As String, sTasa As String, sFechaUP As String, idProyecto As String)
        Dim dTasa As Decimal = CDec(sTasa)
        Dim dFechaUP As Date = CDate(sFechaUP)
        Dim oDocPrestamoVal As New XmlDocument
        ' The loan's full XML is loaded first so PRSTSM can be built from it directly rather than
        ' by id.
        oDocPrestamoVal = get_OPrestamoXML(sIdPrestamo, "", "1", False, "", True)
        Dim oPR As New PRSTSM(gsIdKatios, "", "", "", oDocPrestamoVal.OuterXml, False, True, "", "", "", Nothing, False, "")
        ' The value is computed on the loan's last payment date at its current rate and stored as
        ' the sale's new value by updateVentaXFondo.
        Dim valorAD As Decimal = oPR.valorAldia(dFechaUP, dTasa, 0, idProyecto)
        updateVentaXFondo(sIdPrestamo, valorAD)

    End Sub

    ''' <summary>
    ''' Predicate for the funders list: True for the funder whose document is gsTdocF/gsNdocF,
    ''' set by the caller before each search.
    ''' </summary>
    Private Function buscaFondeador(ByVal pi_oFondeador As PrisaDex.Fondeador) As Boolean
        ' Both the document type and the number must match, so two funders that share a number
        ' under different types are told apart.
        Return pi_oFondeador.TipoDoc = gsTdocF AndAlso pi_oFondeador.NoDoc = gsNdocF
    End Function

End Class
