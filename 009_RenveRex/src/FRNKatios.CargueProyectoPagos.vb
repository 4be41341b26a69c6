' Loads a payment project from a comma-separated file and records it. cargueProyectoPagoCliente
' fetches the ProyPagos record and passes it, with the process record, to cargueProyectoPagos.
' That method reads the file path and options from the process XML, checks each file line into a
' ListaPago item, and then calls adicionarDetalle and calculoComision in that order.
' adicionarDetalle turns the items into detail rows, bulk-copies them into proypagosdetalle,
' stores the project totals, and moves the shared ProcesosEA record through its progress and final
' state via updateProceso. ordenarPorFecha is a separate helper, not on that path, that rebuilds
' an XML document with the selected nodes sorted by an attribute.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Drawing

Imports System.Web.Services


Imports IDAutomation.NetAssembly.LinearBarcodeFont

Imports KTSSecurity
Imports PrisaDex



Partial Public Class FRNKatios


#Region "Cargue de archivos"

    ''' <summary>
    ''' Builds a new document whose root is sElementoRaiz and whose children are the nodes matched
    ''' by sPath, ordered by the attribute atributoOrden; the input document is not modified.
    ''' </summary>
    Public Function ordenarPorFecha(ByVal xAjuste As XmlDocument, sElementoRaiz As String, sPath As String, atributoOrden As String) As XmlDocument

        Dim sAjuste As String = "<" & sElementoRaiz.Trim & ">"
        Dim xAjusteF As New XmlDocument
        ' The document is re-read into a read-only XPathDocument so the compiled sPath expression
        ' can carry a sort key through AddSort.
        Dim reader As System.IO.StringReader = New System.IO.StringReader(xAjuste.OuterXml)
        Dim xpathdoc As New XPathDocument(reader)
        Dim navigat As XPathNavigator = xpathdoc.CreateNavigator()
        Dim xp As XPathExpression = navigat.Compile(sPath)
        Dim eConsulta As XPathExpression = navigat.Compile("@" & atributoOrden)
        ' The sort key is evaluated relative to each matched node, so atributoOrden must be an
        ' attribute of those nodes; KTSCompare is the comparer that decides the order.
        xp.AddSort(eConsulta, New KTSCompare)

        Dim fichas As XPathNodeIterator = navigat.Select(xp)

        ' Each item is a navigator positioned on a matched node, read late-bound through OuterXML,
        ' in sorted order; with no matches the result is just the empty root, such as
        ' <PAGOS></PAGOS> for sElementoRaiz "PAGOS".
        For Each cabecera As Object In fichas
            sAjuste = sAjuste & cabecera.OuterXML
        Next

        sAjuste = sAjuste & "</" & sElementoRaiz.Trim & ">"
        ' LoadXml needs the concatenated text to be well-formed, so sElementoRaiz must be a valid
        ' element name.
        xAjusteF.LoadXml(sAjuste)

        Return xAjusteF
    End Function

    ''' <summary>
    ''' Entry point by project id: fetches the project and runs the file load with the given process
    ''' record, which defaults to Nothing.
    ''' </summary>
    Public Function cargueProyectoPagoCliente(ByVal idProyPago As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagoCliente", "ENTRO")
        Dim oProyPago As New ProyPagos
        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagoCliente", "Inicio Obtener proyecto de pagos numero " & idProyPago)
        ' Fetches the ProyPagos record for idProyPago; the three numeric arguments are passed as
        ' fixed values.
        oProyPago = get_ProYPagoC(idProyPago, 0, -1, 0)
        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagoCliente", "Fin Obtener proyecto de pagos numero " & idProyPago)
        Dim xAjusteFP As New XmlDocument
        Dim serProyPago As XmlSerializer
        Dim xAjuste As New XmlDocument
        Dim xResultado As New XmlDocument
        serProyPago = New XmlSerializer(GetType(ProyPagos))
        'Volver el objeto XML
        Using memStream As New MemoryStream
            serProyPago.Serialize(memStream, oProyPago)
            memStream.Flush()
            memStream.Seek(0, SeekOrigin.Begin)
            xAjusteFP.Load(memStream)
        End Using
        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagoCliente", "Inicio Cargue de proyecto de pagos numero " & idProyPago)
        ' The load result is cast to XmlDocument and returned to the caller.
        xResultado = DirectCast(cargueProyectoPagos(oProyPago, oProceso), XmlDocument)
        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagoCliente", "Fin Cargue de proyecto de pagos numero " & idProyPago)

        Return xResultado
    End Function
    ''' <summary>
    ''' Reads the payment file named in the process data and drives detail creation and commission
    ''' calculation; any exception in the block is caught and only traced, so the caller is not told
    ''' of failures.
    ''' </summary>
    Public Function cargueProyectoPagos(ByVal oProyPago As ProyPagos, ByVal oProceso As ProcesosEA)
        Dim sArchivo As String = ""
        Dim sLinea As String = ""
        Dim dValorCapital As Double
        Dim dValorCapitalCtivo As Double
        Dim iContador As Integer = 0
        Dim sResultadoValidacion As String = ""
        Dim bValidacionesProyecto As Boolean = False
        Dim oLista As ListaPago
        Dim srArchivo As StreamReader
        Dim lPagos As New List(Of ListaPago)
        Dim sTipoAdd As String = ""
        Dim sPagaduria As String = ""
        Dim xAditional As New XmlDocument
        Dim sTipoProyecto As String = ""

        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagos", "ENTRO")
        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagos", "Inicio Cargar Archivo para retomar detalles")
        '-------------------------------------------------------Retoma datos archivo CTRL---------------------------------------------------'
        Try

            ' Data1 must be XML holding ARCHIVO, TIPOADD and PAGADURIA. If any of the three is
            ' missing, or if oProceso is Nothing, the resulting exception ends up in the Catch
            ' below. VALIDACIONES is optional and stays False when absent.
            xAditional.LoadXml(oProceso.Data1)

            sArchivo = xAditional.SelectSingleNode("//ARCHIVO").InnerText.Trim
            sTipoAdd = xAditional.SelectSingleNode("//TIPOADD").InnerText.Trim
            sPagaduria = xAditional.SelectSingleNode("//PAGADURIA").InnerText.Trim
            If Not xAditional.SelectSingleNode("//VALIDACIONES") Is Nothing Then
                bValidacionesProyecto = xAditional.SelectSingleNode("//VALIDACIONES").InnerText.Trim
            End If
            Trace.we7Trace.GetInstance.escribir(0, "cargarProyectoPagos", "Archivo = " & sArchivo)
            ' A missing file throws, and the Catch below only traces the error.
            If File.Exists(sArchivo) Then
                srArchivo = New StreamReader(sArchivo)
                ' sLinea starts as "" so the loop runs at least once; ReadLine returns Nothing at
                ' end of file, which the inner guard skips before the loop stops.
                Do While Not sLinea Is Nothing
                    sLinea = srArchivo.ReadLine()

                    '-----------Validaciones Archivo---------------------------------------
                    If Not sLinea Is Nothing AndAlso Not sLinea.Trim = "" Then
                        ' Expected line layout: credit, date, amount, mora flag, reference.
                        ' Example "123,2021-03-01,150000,1,REF9" gives Ctivo 123, AplicaMora TRUE,
                        ' reference REF9 and adds 150000 to dValorCapital. Blank lines are
                        ' skipped.
                        If IsDate(sLinea.Split(",")(1).Trim) Then
                            ' The amount must be numeric and above zero; a zero or negative amount
                            ' only adds a message and the line is not added.
                            If IsNumeric(sLinea.Split(",")(2).Trim) AndAlso CDbl(sLinea.Split(",")(2).Trim) > 0 Then
                                oLista = New ListaPago
                                oLista._Ctivo = sLinea.Split(",")(0).Trim
                                oLista._FechaPago = sLinea.Split(",")(1).Trim
                                oLista._ValorPago = sLinea.Split(",")(2).Trim

                                ' dValorCapital sums only accepted lines and becomes the base for
                                ' calculoComision below.
                                dValorCapital += oLista._ValorPago
                                ' The fourth field is compared with 1 numerically, and any other
                                ' value gives FALSE. A line that reaches this point without a
                                ' fourth field raises an exception that ends the whole load at the
                                ' outer Catch.
                                If sLinea.Split(",")(3) = 1 Then
                                    oLista._AplicaMora = "TRUE"
                                Else
                                    oLista._AplicaMora = "FALSE"
                                End If
                                ' When the reference column is missing, a message is recorded but
                                ' the payment is still added to lPagos.
                                If sLinea.Split(",").Length > 4 AndAlso Not sLinea.Split(",")(4) Is Nothing Then
                                    oLista._Referencia = sLinea.Split(",")(4).Trim      'habilitar nueva columna referencia
                                Else
                                    sResultadoValidacion = sResultadoValidacion & "Error en el archivo de Pago. crédito:" & oLista._Ctivo & "  . No viene referencia <BR/>"
                                    Trace.we7Trace.GetInstance.escribir(0, "cargarProyectoPagos", "Error en el archivo de Pago. crédito:" & oLista._Ctivo & "  . No viene referencia")
                                End If
                                lPagos.Add(oLista)

                            Else
                                sResultadoValidacion = sResultadoValidacion & "Validar el valor del pago del crédito: " & sLinea.Split(",")(0).Trim & " es incorrecto <BR/>"
                                Trace.we7Trace.GetInstance.escribir(0, "cargarProyectoPagos", "Validar el valor del pago del crédito: " & sLinea.Split(",")(0).Trim & " es incorrecto")
                            End If
                        Else
                            sResultadoValidacion = sResultadoValidacion & "La fecha del pago del crédito: " & sLinea.Split(",")(0).Trim & " es incorrecta <BR/>"
                            Trace.we7Trace.GetInstance.escribir(0, "cargarProyectoPagos", "La fecha del pago del crédito: " & sLinea.Split(",")(0).Trim & " es incorrecta")
                        End If

                    End If
                Loop

                Trace.we7Trace.GetInstance.escribir(0, "cargarProyectoPagos", "Inicio Adicionar detalle completo del proyecto")
                ' adicionarDetalle runs first and already sets the process to TERMINADO or ERROR
                ' before the commission and concepts below are handled.
                adicionarDetalle(lPagos, oProyPago, sTipoAdd, sPagaduria, bValidacionesProyecto, oProceso)
                ' Commission is computed on the sum of accepted file amounts, and the resulting
                ' text is stored in XmlDescuentos before the concepts are associated.
                oProyPago.XmlDescuentos = calculoComision(dValorCapital, oProyPago.KAsociada, oProyPago.CodPagaduria, oProyPago.IdCuenta)
                asociarConceptosProYPago(oProyPago.Proyecto, oProyPago.XmlConceptos, oProyPago.XmlDescuentos)
                Trace.we7Trace.GetInstance.escribir(0, "cargarProyectoPagos", "Fin Adicionar detalle completo del proyecto")

            Else
                Throw New Exception("Error al cargar el archivo = " & sArchivo & " no existe")
            End If
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagos", "Error Cargar Archivo para retomar detalles Mensaje =" & ex.Message)
        End Try

        Trace.we7Trace.GetInstance.escribir(0, "cargueProyectoPagos", "SALIO")
    End Function
    ''' <summary>
    ''' Builds an OTRCON text of CON entries from the PAGO parameters configured for originadora,
    ''' then pads the entries with empty ones.
    ''' </summary>
    Private Function calculoComision(ByVal valor As Double, ByVal originadora As String, pagaduria As String, idCuenta As Decimal) As String
        Dim sXmlDescuentos As String = "<OTRCON><CON "
        Dim xpDatosKatios As New XmlDocument()
        Dim xpDatosProyectos As New XmlDocument()
        Dim osalida As New XmlDocument()
        xpDatosKatios = getDatosKatiosAsociados(originadora)
        ' Parameters are read only when the KAT entry whose Destino equals originadora has a
        ' non-empty PROYECTOS node; otherwise only the padding entries are produced.
        If Not xpDatosKatios.SelectSingleNode("RESPUESTA/KAT[@Destino='" & originadora & "']/PROYECTOS") Is Nothing AndAlso Not xpDatosKatios.SelectSingleNode("RESPUESTA/KAT[@Destino='" & originadora & "']/PROYECTOS").OuterXml = String.Empty Then
            xpDatosProyectos.LoadXml(xpDatosKatios.SelectSingleNode("RESPUESTA/KAT[@Destino='" & originadora & "']/PROYECTOS").OuterXml)
            For Each xp As XmlNode In xpDatosProyectos.SelectNodes("PROYECTOS/PROYECTO[@TIPO='PAGO']/PARAMETRO")
                Dim id As String = xp.Attributes("ID").Value
                Dim accion As String
                Dim metodo As String
                Dim validacion As String
                Dim querySql As String

                Dim valorp As Double
                Dim valorIva As Double
                Dim tabla As String
                Dim campoSql As String
                Dim campoValidacion As String

                ' The Id is appended for every parameter, even when the checks below skip the rest
                ' of that entry.
                sXmlDescuentos = sXmlDescuentos & " Id='" & id & "' "
                validacion = xp.Attributes("VALIDACION").Value

                If validacion = "IdCuenta" Then
                    ' A parameter without VALORVALIDACION applies to any account; with it, the
                    ' value must equal idCuenta.
                    If xp.Attributes("VALORVALIDACION") Is Nothing Or (Not xp.Attributes("VALORVALIDACION") Is Nothing AndAlso Not xp.Attributes("VALORVALIDACION").Value Is Nothing AndAlso xp.Attributes("VALORVALIDACION").Value = idCuenta) Then
                        accion = xp.Attributes("ACCION").Value
                        If accion = "COM" Then
                            metodo = xp.Attributes("METODO").Value
                            If metodo = "VARIABLE" Then
                                Dim xrespuesta As New XmlDocument()
                                ' VALOR is read as table-column-keycolumn and needs at least three
                                ' dash-separated parts.
                                If xp.Attributes("VALOR").Value.Split("-").Count > 2 Then
                                    tabla = xp.Attributes("VALOR").Value.Split("-")(0)
                                    campoSql = xp.Attributes("VALOR").Value.Split("-")(1)
                                    campoValidacion = xp.Attributes("VALOR").Value.Split("-")(2)
                                End If
                                ' Reads the rate from the configured table; only for
                                ' PAGADURIAPAGOS is the key compared to pagaduria, with its
                                ' apostrophes doubled inside the SQL literal.
                                querySql = "SELECT ISNULL(" & campoSql & ",0) VALOR FROM " & tabla & " ROW WHERE " & campoValidacion & "="
                                If tabla = "PAGADURIAPAGOS" Then
                                    querySql = querySql & "'" & Replace(pagaduria, "'", "''") & "'"
                                End If
                                querySql = querySql & "FOR XML AUTO,TYPE"
                                ' With FOR XML AUTO the rows take the alias ROW and are read under
                                ' RESPUESTA. The stored value is a percentage: 2.5 on a valor of
                                ' 1,000,000 gives valorp 25,000.
                                xrespuesta = DirectCast(ejecutarQueryGenerico(querySql, "1", "0"), XmlDocument)
                                'obtenemos las comisiones 
                                valorp = valor * (CDec(xrespuesta.SelectSingleNode("RESPUESTA/ROW").Attributes("VALOR").Value) / 100)

                                sXmlDescuentos = sXmlDescuentos & " Concepto=''1'' "
                                sXmlDescuentos = sXmlDescuentos & " Memo=''Comisión pago " & xrespuesta.SelectSingleNode("RESPUESTA/ROW").Attributes("VALOR").Value & "'' "
                            ElseIf metodo = "FIJO" Then
                                ' FIJO uses VALOR directly as a factor, so 0.02 on 1,000,000 gives
                                ' 20,000.
                                valorp = valor * CDec(xp.Attributes("VALOR").Value)
                                sXmlDescuentos = sXmlDescuentos & " Concepto=''1'' "
                                sXmlDescuentos = sXmlDescuentos & " Memo=''Comisión pago " & xp.Attributes("VALOR").Value & "'' "
                            End If
                            ' The amount is rounded to whole units and written only when positive.
                            If valorp > 0 Then
                                sXmlDescuentos = sXmlDescuentos & " Valor=''" & Math.Round(valorp, 0) & "'' "
                            End If

                            sXmlDescuentos = sXmlDescuentos & " NoCredito='''' Tercero='''' DOCTercero=''''/>"
                        ElseIf accion = "ISC" Then
                            metodo = xp.Attributes("METODO").Value

                            If metodo = "FIJO" Then
                                valor = valorp * CDec(xp.Attributes("VALOR").Value)
                                sXmlDescuentos = sXmlDescuentos & "<CON Concepto=''4'' "
                                sXmlDescuentos = sXmlDescuentos & " Memo='Iva sobre comisión " & valorp & "'"
                                sXmlDescuentos = sXmlDescuentos & " Valor=''" & Math.Round(valorIva, 0) & "'' "
                                sXmlDescuentos = sXmlDescuentos & "NoCredito='''' Tercero='''' Valor=''0'' DOCTercero='''' />"""
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Pads from the parameter count up to 3. One parameter adds Ids 1, 2 and 3; no parameters
        ' or no PROYECTOS adds Ids 0 to 3; more than three parameters adds none.
        For i As Integer = xpDatosProyectos.SelectNodes("PROYECTOS/PROYECTO[@TIPO='PAGO']/PARAMETRO").Count To 3
                    sXmlDescuentos = sXmlDescuentos & "<CON Id=''" & i & "'' Concepto=''0'' Memo='''' NoCredito='''' Tercero='''' Valor=''0'' DOCTercero='''' />"
        Next

        sXmlDescuentos = sXmlDescuentos & "</OTRCON>"

        ' The result is returned as text, not as an XmlDocument.
        Return sXmlDescuentos
    End Function
    ''' <summary>
    ''' Turns the payment items into detail rows, writes them in one bulk copy, saves the project
    ''' totals, and reports progress and the final state on oProceso.
    ''' </summary>
    Private Sub adicionarDetalle(ByVal lPagos As List(Of ListaPago), ByVal oProyPago As ProyPagos, ByVal sTipoAdd As String, ByVal sPagaduriaP As String, ByVal bAplicaValidaciones As Boolean, ByVal oProceso As ProcesosEA)
        Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "ENTRO")
        Dim xProyPago As New XmlDocument
        Dim xCapitalizacion As New XmlDocument
        Dim ds As New DataSet

        Dim bCambioTipoActivo As Boolean
        Dim dValorCapital As Double = 0
        Dim lProyPagosD As New List(Of ProYPagoDetalle)
        Dim oProyPagoD As New ProYPagoDetalle
        Dim dTotal As Decimal = 0
        ' The item count is the progress divisor; with an empty list the loop never runs, so no
        ' division by zero occurs.
        Dim dTotalW As Decimal = lPagos.Count
        Dim dPorcentaje As Decimal = 0
        Dim xTerceroFnd As New XmlDocument
        Dim ctivoserv As String = ""
        Dim iNoOperaciones As Integer = 0
        Dim xR As New XmlDocument

        xR.AppendChild(xR.CreateElement("RESPUESTA"))
        ' The bulk copy uses the shared Conexion, and FireTriggers makes the destination table's
        ' insert triggers run.
        Dim bulkDetallePagos As New SqlBulkCopy(Conexion, SqlBulkCopyOptions.FireTriggers)

        Try
            Dim xAjusteFP As New XmlDocument
            Dim serProyPago As XmlSerializer
            serProyPago = New XmlSerializer(GetType(ProyPagos))

            'Volver el objeto XML
            Using memStream As New MemoryStream
                serProyPago.Serialize(memStream, oProyPago)
                memStream.Flush()
                memStream.Seek(0, SeekOrigin.Begin)
                xAjusteFP.Load(memStream)
            End Using
            lProyPagosD = New List(Of ProYPagoDetalle)

            ' The project's Detalle list is reset before the new items are processed.
            oProyPago.Detalle = New List(Of ProYPagoDetalle)

            bCambioTipoActivo = False

            'Se realiza un bulkcopy para copiar los datos desde memoria a la BD
            Dim tDetallePagos As New DataTable
            ' Column order matters because the mappings below are by ordinal.
            tDetallePagos.Columns.AddRange({New DataColumn("IdKatios", GetType(String)),
                      New DataColumn("Ctivo", GetType(String)),
                      New DataColumn("CodCtivo", GetType(Decimal)),
                      New DataColumn("IdPrestamo", GetType(Decimal)),
                      New DataColumn("Valor", GetType(Decimal)),
                      New DataColumn("XMLTrx", GetType(String)),
                      New DataColumn("Proyecto", GetType(String)),
                      New DataColumn("CantidadTitulos", GetType(Integer)),
                      New DataColumn("FPago", GetType(Date)),
                      New DataColumn("ValorPago", GetType(Decimal)),
                      New DataColumn("Memo", GetType(String)),
                      New DataColumn("AplicaMora", GetType(String)),
                      New DataColumn("StatusDetalle", GetType(Integer)),
                      New DataColumn("DescripcionStatus", GetType(String)),
                      New DataColumn("IdDiario", GetType(Decimal)),
                      New DataColumn("Referencia", GetType(String))}) 'AGrp 09/03/2021

            iNoOperaciones = 0

            ' Items with an empty Ctivo are not passed to adicionarDetalleFor, which receives the
            ' shared DataTable, the serialized project and whether a pagaduria was given.
            For Each orden In lPagos


                If Not orden._Ctivo = "" Then
                    adicionarDetalleFor(sTipoAdd, Not sPagaduriaP = String.Empty, ctivoserv, orden._Ctivo, xTerceroFnd, xAjusteFP, oProyPago, oProyPagoD, iNoOperaciones, orden, True, sPagaduriaP, tDetallePagos, bAplicaValidaciones)
                End If

                dValorCapital = dValorCapital + oProyPagoD.ValorPago
                ' Each item adds half a unit, so the loop stops at 50 percent; with four items
                ' progress goes 12.5, 25, 37.5, 50.
                dTotal = dTotal + 0.5
                dPorcentaje = (dTotal * 100) / dTotalW

                ' The process record is written only when the percentage grows.
                If dPorcentaje > oProceso.Avance Then
                    oProceso.Avance = dPorcentaje
                    updateProceso(oProceso)
                End If
            Next
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "Inicio Copiar datos a BD")
            bulkDetallePagos.ColumnMappings.Clear()
            ' Source column i maps to destination column i+1, so destination column 0 is not
            ' filled from the table.
            bulkDetallePagos.ColumnMappings.Add(0, 1)
            bulkDetallePagos.ColumnMappings.Add(1, 2)
            bulkDetallePagos.ColumnMappings.Add(2, 3)
            bulkDetallePagos.ColumnMappings.Add(3, 4)
            bulkDetallePagos.ColumnMappings.Add(4, 5)
            bulkDetallePagos.ColumnMappings.Add(5, 6)
            bulkDetallePagos.ColumnMappings.Add(6, 7)
            bulkDetallePagos.ColumnMappings.Add(7, 8)
            bulkDetallePagos.ColumnMappings.Add(8, 9)
            bulkDetallePagos.ColumnMappings.Add(9, 10)
            bulkDetallePagos.ColumnMappings.Add(10, 11)
            bulkDetallePagos.ColumnMappings.Add(11, 12)
            bulkDetallePagos.ColumnMappings.Add(12, 13)
            bulkDetallePagos.ColumnMappings.Add(13, 14)
            bulkDetallePagos.ColumnMappings.Add(14, 15)
            bulkDetallePagos.ColumnMappings.Add(15, 16) 'AGrp 09/03/2021
            bulkDetallePagos.DestinationTableName = "proypagosdetalle"
            ' All rows go in a single WriteToServer after the loop; if it fails, the project
            ' update is skipped and the Catch marks the process ERROR.
            bulkDetallePagos.WriteToServer(tDetallePagos)
            bulkDetallePagos.Close()
            oProceso.Avance = 75
            updateProceso(oProceso)
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "Fin Copiar datos a BD")
            ' The operation count and the summed payment value are set on the project before
            ' addProyPago stores it.
            oProyPago.NoOperaciones = iNoOperaciones
            oProyPago.ValorPago = dValorCapital

            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "Proyecto NoOperaciones = " & oProyPago.NoOperaciones)
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "Proyecto ValorPago = " & oProyPago.ValorPago)
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "Inicio actualizar Proyecto No = " & oProyPago.Ctivo)
            addProyPago(oProyPago)
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "Fin actualizar Proyecto No = " & oProyPago.Ctivo)

            ' The process reaches 100 and TERMINADO only after the project is stored.
            oProceso.Avance = 100
            oProceso.Estado = "TERMINADO"
            updateProceso(oProceso)
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "Error Mensaje = " & ex.Message)
            ' On any failure the process is still set to 100, with ERROR state and the message in
            ' ErrDesc.
            oProceso.Avance = 100
            oProceso.Estado = "ERROR"
            oProceso.ErrDesc = "Error Mensaje = " & ex.Message
            updateProceso(oProceso)
        End Try

        Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalle", "SALIO")
    End Sub

#End Region

End Class
