' Builds XML reports over sold loans (the vxf nodes returned by getVentas): a value at a cut date
' per loan, optionally split into capital and interest; a repurchase listing; and a maturity check
' that compares instalment due dates with the cut date. Each public or private entry point reads
' its parameters from a /DATOS document and writes progress into the ProcesosEA record through
' updateProceso. Most of them stream one line per sale into sNombre.xml and return a RESPUESTA
' document that names the file. The shared fields gsNdocF, gsTdocF and gsFFestivo must be set
' before the buscaFondeador and buscaFestivo predicates are passed to List searches.
Imports PrisaDex
Imports Fachada
Imports System.Net.Mail
Imports System.Xml
Imports System.Xml.Schema
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.IsolatedStorage
Imports IDAutomation.LinearBarCode

Partial Public Class FRNKatios


    ''' <summary>
    ''' Returns the VentaXFondo rows for the current gsIdLorrinix as XML.
    ''' </summary>
    Public Function getPrestamosVentaxFondo() As System.Xml.XmlDocument
        ' The query text is built by hand, and the XML comes back from GSQL against the database
        ' named by getEmpresaBDat.
        Dim sqlReader As Long
        Dim oGsql As GSQL
        Dim oResultado As Object
        Dim xmlDatos As XmlDocument
        Dim sError As String
        Dim empresaBdat As String = getEmpresaBDat()
        oGsql = New GSQL(empresaBdat)
        xmlDatos = New XmlDocument
        ' Single quotes in gsIdLorrinix are doubled so the id stays inside its SQL string literal.
        ' FOR XML AUTO returns one element per row, named after the table, with the columns as
        ' attributes. Only paid rows (FUPago set) that have no purchase value yet are selected.
        oResultado = " SELECT * FROM  VentaXFondo WITH(NOLOCK) WHERE FUPago IS NOT NULL AND ValorCompra IS NULL AND IDKATIOS='" & Replace(gsIdLorrinix, "'", "''") & "' FOR XML AUTO "
        xmlDatos = oGsql.sql_SeleccionRegistrosXMLExplicit(oResultado, sqlReader, sError)

        Return xmlDatos

    End Function

    ''' <summary>
    ''' Checks the cut date and the funder document number and type in /DATOS, then hands them to
    ''' AjustarVentas. Each failed check writes its message to oProceso and returns an ArmarRtaError
    ''' document with code 10003. On success it returns a RESPUESTA whose LISTA names sNombre.xml.
    ''' </summary>
    Public Function Exportar_AjustarVentas(ixTotales As System.Xml.XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA) As System.Xml.XmlDocument

        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance

        Try

            Dim dFechaCorte As Date
            Dim sNdocFondeador As String
            Dim sTdocFondeador As String
            Dim ixResultado As New XmlDocument

            ' The date must parse with IsDate before the implicit Date conversion on the next
            ' assignment. Otherwise that conversion would throw.
            If ixTotales.SelectSingleNode("/DATOS/FECHA") Is Nothing OrElse Not IsDate(ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText) Then
                oProceso.Estado = "Error no tiene formato Fecha"
                Call updateProceso(oProceso)
                Return oGlobales.ArmarRtaError("10003", "Error no tiene formato fecha")
            Else
                dFechaCorte = ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText
            End If

            ' The text must convert to True through CBool. A nonzero number passes and "0" is
            ' rejected. Non-numeric, non-boolean text makes CBool throw, and the exception ends up
            ' in the outer Catch.
            If ixTotales.SelectSingleNode("/DATOS/NDOCF") Is Nothing OrElse Not CBool(ixTotales.SelectSingleNode("/DATOS/NDOCF").InnerText) Then
                oProceso.Estado = "Error no tiene numero de doc fondeador"
                Call updateProceso(oProceso)
                Return oGlobales.ArmarRtaError("10003", "Error no tiene numero de doc fondeador")
            Else
                sNdocFondeador = ixTotales.SelectSingleNode("/DATOS/NDOCF").InnerText
            End If

            If ixTotales.SelectSingleNode("/DATOS/TDOCF") Is Nothing OrElse Not CBool(ixTotales.SelectSingleNode("/DATOS/TDOCF").InnerText) Then
                oProceso.Estado = "Error no tiene tipo de doc fondeador"
                Call updateProceso(oProceso)
                Return oGlobales.ArmarRtaError("10003", "Error no tiene tipo de doc fondeador")
            Else
                sTdocFondeador = ixTotales.SelectSingleNode("/DATOS/TDOCF").InnerText
            End If

            ' Runs only after all three values have passed validation.
            Call AjustarVentas(dFechaCorte, sNdocFondeador, sTdocFondeador, oProceso)
            ixResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".xml</LISTA></RESPUESTA>")
            Return ixResultado

        Catch ex As Exception
            ' Exceptions return an error document without changing oProceso.Estado, unlike the
            ' validation branches above.
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Writes the value at the cut date of each sale to sNombre.xml. If /DATOS/DIVCUOTA is true,
    ''' the last due instalment is also split into capital and interest. Each sale's value is added
    ''' to its funder's totals, and one Totales row per funder is inserted afterwards. If the date
    ''' is missing or a step fails, it returns Nothing and records the reason in oProceso.Estado.
    ''' </summary>
    Public Function ExportarvalorAlDia(ixTotales As System.Xml.XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA) As System.Xml.XmlDocument
        Try

            Dim arrVentas As New XmlDocument
            Dim ixDoc As New XmlDocument
            Dim xmldocValor As New XmlDocument
            Dim dValorAlDia As Decimal = 0
            Dim totalProceso As Decimal = 0
            Dim numProceso As Decimal = 0
            Dim oTotales As New PrisaDex.Totales
            Dim ixResultado As New XmlDocument
            Dim rtaValorAlDia As Boolean = False
            Dim DescriPres As String = ""
            Dim dFechaCorte As Date
            Dim IdLibranza As String
            Dim ValorCapital As Decimal
            Dim ValorInteres As Decimal
            Dim sPathTxt As String
            Dim nodo As XmlNode
            Dim nodoCuota As XmlNode
            Dim s As StreamWriter
            Dim sLinea As String
            Dim oFondeador As PrisaDex.Fondeador

            If ixTotales.SelectSingleNode("/DATOS/FECHA") Is Nothing OrElse Not IsDate(ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText) Then
                oProceso.Estado = "Error no tiene formato Fecha"
                Call updateProceso(oProceso)
                Return Nothing
            Else
                dFechaCorte = ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText
            End If

            ' DIVCUOTA is optional. If it is absent or false, CAPITAL and INTERES are written as
            ' 0.
            If Not ixTotales.SelectSingleNode("/DATOS/DIVCUOTA") Is Nothing AndAlso CBool(ixTotales.SelectSingleNode("/DATOS/DIVCUOTA").InnerText) Then
                rtaValorAlDia = True
            End If

            Dim oFondeadores As New List(Of PrisaDex.Fondeador)
            oFondeadores = get_Fondeadores()
            sPathTxt = sNombre & ".xml"
            ' Any earlier file with the same name is removed so the StreamWriter starts from an
            ' empty file.
            If IO.File.Exists(sPathTxt) = True Then
                IO.File.Delete(sPathTxt)
            End If
            s = New StreamWriter(sPathTxt)
            ' The inner Try/Finally closes the writer even when a sale throws. The outer Catch
            ' then reports the error.
            Try

            ' Fixed arguments select which sales getVentas returns for the cut date.
            arrVentas = getVentas(dFechaCorte, "890927034", "3", 8, "0")

            sLinea = "<RESPUESTA>"
            s.WriteLine(sLinea)
            totalProceso = arrVentas.SelectNodes("RESPUESTA/vxf").Count

            For Each nodo In arrVentas.SelectNodes("RESPUESTA/vxf")
                numProceso = numProceso + 1

                dValorAlDia = 0
                IdLibranza = nodo.SelectSingleNode("p").Attributes("Ctivo").Value
                DescriPres = nodo.Attributes("Proyecto").Value
                ' ValorAlDia receives the date as yyyy/MM/dd text and the sale's project. The
                ' result goes through CDbl and is then stored as a Decimal.
                dValorAlDia = CDbl(ValorAlDia(Idkatios, nodo.Attributes("IdPrestamo").Value, Format(dFechaCorte, "yyyy/MM/dd"), DescriPres))

                If rtaValorAlDia Then
                    Dim xmlVenta As New XmlDocument
                    xmlVenta = New XmlDocument
                    Dim fechaAnterior As Date = Date.MinValue
                    Dim fechaVencimiento As Date
                    xmlVenta = get_VentaPrestamo(nodo.Attributes("IdPrestamo").Value, DescriPres)
                    ' The walk starts from the sale's purchase date. If only one instalment is
                    ' due, the purchase date therefore becomes fechaAnterior.
                    fechaVencimiento = xmlVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("FCompra").InnerText

                    ' Finds the last instalment due on or before the cut date and the date before
                    ' it. The Exit For assumes VND nodes come in ascending due-date order.
                    ' Example: dues on Jan 15, Feb 15 and Mar 15 with a Feb 20 cut give
                    ' fechaAnterior = Jan 15 and fechaVencimiento = Feb 15.
                    For Each nodoCuota In xmlVenta.SelectNodes("RESPUESTA/VXF/VND")
                        If CDate(nodoCuota.Attributes("FechaVencimiento").InnerText) <= dFechaCorte Then
                            fechaAnterior = fechaVencimiento
                            fechaVencimiento = nodoCuota.Attributes("FechaVencimiento").InnerText
                        Else
                            Exit For
                        End If
                    Next

                    ' fechaAnterior stays MinValue only when no instalment is due yet. Otherwise
                    ' capital is the drop in value between the two dates, and interest is the rest
                    ' of the current instalment. Example: values of 1,000,000 and 900,000 give a
                    ' capital of 100,000, and an instalment of 130,000 then gives 30,000 of
                    ' interest.
                    If fechaAnterior = Date.MinValue Then
                        ValorCapital = 0
                        ValorInteres = 0
                    Else
                        Dim valorAnterior As Decimal
                        Dim valorActual As Decimal
                        valorAnterior = ValorAlDia(Idkatios, nodo.Attributes("IdPrestamo").Value, CStr(fechaAnterior), DescriPres)
                        valorActual = ValorAlDia(Idkatios, nodo.Attributes("IdPrestamo").Value, CStr(fechaVencimiento), DescriPres)
                        ValorCapital = valorAnterior - valorActual
                        ValorInteres = CDec(nodo.SelectSingleNode("p").Attributes("ValorCuotaCorriente").Value) - ValorCapital
                    End If
                Else
                    ValorCapital = 0
                    ValorInteres = 0
                End If

                ' The line is built by concatenation. Only the funder name passes through
                ' SecurityElement.Escape, so a quote or ampersand in it cannot break the XML
                ' attribute.
                sLinea = "<VXF FVENTA='" & nodo.Attributes("FCompra").Value & "' LIBRANZA='" & IdLibranza & "' VALOR='" & dValorAlDia & "' DIA='" & Format(dFechaCorte, "yyyy/MM/dd") & "' FONDEADOR='" & System.Security.SecurityElement.Escape(nodo.SelectSingleNode("p/f").Attributes("nombre").Value) & "' INTERES='" & ValorInteres & "' CAPITAL='" & ValorCapital & "' />"

                s.WriteLine(sLinea)

                ' Percentage done. For example, the 3rd of 4 sales gives 75. An empty sale list
                ' never enters the loop, so there is no division by zero.
                oProceso.Avance = (numProceso * 100) / totalProceso

                Call updateProceso(oProceso)

                ' These shared fields are set immediately before the buscaFondeador searches
                ' below, for the current sale. Only sales whose funder is found in oFondeadores
                ' add to the totals.
                gsNdocF = nodo.Attributes("NDocF").Value
                gsTdocF = nodo.Attributes("TDocF").Value

                'grabar TOTALES
                If oFondeadores.Exists(AddressOf buscaFondeador) = True Then
                    oFondeador = oFondeadores.Find(AddressOf buscaFondeador)
                    oFondeador.ValorFondeador = oFondeador.ValorFondeador + dValorAlDia
                    oFondeador = oFondeadores.Find(AddressOf buscaFondeador)
                    oFondeador.Cantidad = oFondeador.Cantidad + 1
                End If
            Next

            sLinea = "</RESPUESTA>"
            s.WriteLine(sLinea)

            Finally
                s.Close()
            End Try

            ' One Totales row per funder from get_Fondeadores, including funders that matched no
            ' sale. Their Valor and Cantidad are whatever the loop left, starting from the values
            ' returned by get_Fondeadores. Each Fondeador is cast to Persona to reach Nombre.
            For Each oPreVenta As PrisaDex.Fondeador In oFondeadores
                oTotales = New PrisaDex.Totales
                oTotales.Fecha = dFechaCorte
                oTotales.Tipo = "Valor Al Dia"
                oTotales.Descripcion = CType(oPreVenta, PrisaDex.Persona).Nombre
                oTotales.Valor = oPreVenta.ValorFondeador
                oTotales.CANTIDAD = oPreVenta.Cantidad
                Dim arrTotales As New XmlDocument
                arrTotales = insertTotales(oTotales)
            Next

            oProceso.Avance = 100
            Call updateProceso(oProceso)
            ixResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".xml</LISTA></RESPUESTA>")
            Return ixResultado
        Catch ex As Exception
            oProceso.Estado = ex.Message
            Call updateProceso(oProceso)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the sales returned by getVentas for the current time and selection 4, one VXF line
    ''' each. A line holds the loan's value at its last payment date (FUPago) next to its purchase
    ''' value. The result goes to sNombre.xml with a RESPUESTA naming the file, or Nothing after
    ''' recording the error in oProceso.
    ''' </summary>
    Private Function recompras(ixTotales As System.Xml.XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA) As System.Xml.XmlDocument
        Try

            Dim arrVentas As New XmlDocument
            Dim ixDoc As New XmlDocument
            Dim arrCliente As New XmlDocument
            Dim dValorAlDia As Decimal = 0
            Dim totalProceso As Decimal = 0
            Dim numProceso As Decimal = 0
            Dim ValorCompra As Decimal = 0
            Dim DescriPres As String = ""
            Dim xmlResp As New XmlDocument
            Dim sPathTxt As String
            Dim fechaCompra As Date
            Dim nodo As XmlNode
            Dim s As StreamWriter
            Dim sLinea As String
            Dim IdLibranza As String

            sPathTxt = sNombre & ".xml"
            If IO.File.Exists(sPathTxt) = True Then
                IO.File.Delete(sPathTxt)
            End If
            s = New StreamWriter(sPathTxt)
            Try
            ' Uses Now rather than a date from ixTotales, so the selection depends on when the
            ' process runs.
            arrVentas = getVentas(Now, "890927034", "3", 4, "0")
            sLinea = "<RESPUESTA>"
            s.WriteLine(sLinea)
            totalProceso = arrVentas.SelectNodes("RESPUESTA/vxf").Count
            For Each nodo In arrVentas.SelectNodes("RESPUESTA/vxf")
                DescriPres = nodo.Attributes("Proyecto").Value
                numProceso = numProceso + 1
                dValorAlDia = 0
                IdLibranza = nodo.SelectSingleNode("p").Attributes("Ctivo").Value

                ' FUPago is converted implicitly to Date. It becomes the date at which the value
                ' is computed and the DIA that is written.
                fechaCompra = nodo.Attributes("FUPago").Value
                ' A sale without a ValorCompra attribute is reported with 0 instead of failing.
                If nodo.Attributes("ValorCompra") Is Nothing Then
                    ValorCompra = 0
                Else
                    ValorCompra = nodo.Attributes("ValorCompra").Value
                End If

                dValorAlDia = CDbl(ValorAlDia(Idkatios, nodo.Attributes("IdPrestamo").Value, Format(fechaCompra, "yyyy/MM/dd"), DescriPres))
                sLinea = "<VXF LIBRANZA='" & IdLibranza & "' DIA='" & Format(fechaCompra, "yyyy/MM/dd") & "'  VALORAlDia='" & dValorAlDia & "'  VALORCOMPRA='" & ValorCompra & "'/>"

                s.WriteLine(sLinea)

                oProceso.Avance = (numProceso * 100) / totalProceso

                Call updateProceso(oProceso)

            Next

            sLinea = "</RESPUESTA>"
            s.WriteLine(sLinea)

            Finally
                s.Close()
            End Try

            xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".xml</LISTA></RESPUESTA>")
            Return xmlResp

        Catch ex As Exception
            oProceso.Estado = ex.Message
            Call updateProceso(oProceso)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the maturity check over sold loans for the cut date. In LOG mode it selects sales for
    ''' Now with selection -1 and saves the id of each maturing loan to a LOG file. It also records
    ''' the count through insertLogProcesosAuto. Otherwise it calls caja_Administrativo once before
    ''' the loop and checks each loan without writing a file. The first failing loan aborts the
    ''' whole run with a 10003 error document.
    ''' </summary>
    Private Function maduracion(ixTotales As System.Xml.XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA, Optional sIsLog As String = "") As System.Xml.XmlDocument

        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()
        Dim resultadoxml As New XmlDocument
        Dim numProceso As Decimal
        Dim dFechaCorte As Date
        Dim DescriPres As String
        Dim ixResultado As XmlDocument
        Dim arrClientes As XmlDocument
        Dim numReg As Integer
        Dim oFestivos As List(Of PrisaDex.Festivos)
        Dim oTotales As PrisaDex.Totales
        Dim respuesta As String
        Dim cadena As String
        Dim totalProceso As Decimal
        Dim valorAPagar As Decimal
        Dim ixDoc As XmlDocument
        Dim arrVentas As XmlDocument
        Dim ixDocAbo As XmlDocument
        Dim xmlResultado As XmlDocument
        Dim nodo As XmlNode

        Try
            arrVentas = New XmlDocument
            ixDoc = New XmlDocument
            valorAPagar = 0
            totalProceso = 0
            numProceso = 0
            oTotales = New PrisaDex.Totales
            arrClientes = New XmlDocument
            ixResultado = New XmlDocument
            oFestivos = New List(Of PrisaDex.Festivos)
            cadena = "<RESPUESTA>"
            xmlResultado = New XmlDocument
            numReg = 0
            respuesta = ""
            ixDocAbo = New XmlDocument

            If ixTotales.SelectSingleNode("/DATOS/FECHA") Is Nothing OrElse Not IsDate(ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText) Then

                oProceso.Estado = ("Error no tiene formato Fecha")
                Call updateProceso(oProceso)

                ' Exit Try leaves the Try block without a Return, so the function returns Nothing
                ' after recording the error.
                Exit Try
            Else
                dFechaCorte = ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText
            End If

            ' In LOG mode the file name gets the LOGMaduracion.xml suffix. That full name is later
            ' used both for Save and in LISTA.
            If sIsLog = "LOG" Then
                sNombre = sNombre & "LOGMaduracion.xml"
                arrVentas = getVentas(Now, "890927034", "3", -1, "0")
            Else

                arrVentas = getVentas(dFechaCorte, "890927034", "3", 5, "0")
                Call caja_Administrativo(Now, "1", "10000001", "Proceso maduración de libranzas", arrClientes, 0, "6901", "0", "", 0, "502", "", ixDocAbo, Nothing, "", "", "", "", "", -1)

            End If

            oFestivos = get_Festivos()

            ' arrClientes was passed to caja_Administrativo above and is reset here to an empty
            ' CATEGORIAS element.
            arrClientes.LoadXml("<CATEGORIAS/>")

            totalProceso = arrVentas.SelectNodes("RESPUESTA/vxf").Count

            For Each nodo In arrVentas.SelectNodes("RESPUESTA/vxf")
                Try

                    ' Sales without a Proyecto attribute are skipped and do not advance
                    ' numProceso, so Avance can end below 100.
                    If nodo.Attributes("Proyecto") IsNot Nothing Then

                        DescriPres = nodo.Attributes("Proyecto").Value

                        ' The result is the loan id when the loan matures on the cut date,
                        ' otherwise "". The sIsLog argument is passed along unchanged.
                        respuesta = Maduracion_libranza(Idkatios, nodo.Attributes("IdPrestamo").Value, Format(dFechaCorte, "yyyy/MM/dd"), oFestivos, sIsLog, DescriPres)

                        numProceso = numProceso + 1

                        oProceso.Avance = (numProceso * 100) / totalProceso

                        Call updateProceso(oProceso)

                        ' And evaluates both sides. Only non-empty ids are collected, each as an
                        ' attribute of a MADURACION element.
                        If sIsLog = "LOG" And respuesta <> "" Then
                            cadena = cadena & "<MADURACION IDPRESTAMO='" & respuesta & "' />"
                        End If

                    End If

                Catch ex As Exception
                    oProceso.Estado = "Error prestamo:" & respuesta & "" & ex.Message
                    Call updateProceso(oProceso)
                    ' The error message includes respuesta, which still holds the result of the
                    ' last loan that completed.
                    Return oGlobales.ArmarRtaError("10003", ex.Message)
                End Try

            Next

            ' numReg counts the MADURACION elements, so an empty run logs 0.
            If sIsLog = "LOG" Then
                cadena = cadena & "</RESPUESTA>"
                xmlResultado.LoadXml(cadena)

                xmlResultado.Save(sNombre)
                If Not xmlResultado.SelectNodes("/RESPUESTA/MADURACION") Is Nothing Then
                    numReg = xmlResultado.SelectNodes("/RESPUESTA/MADURACION").Count
                End If

                If Not insertLogProcesosAuto(numReg, "Log Maduracion") Then
                    oProceso.Estado = "Error al insertar en tabla LogProcesosAuto"
                    Call updateProceso(oProceso)
                    Return oGlobales.ArmarRtaError("10003", "Error al insertar en tabla LogProcesosAuto")
                End If
            End If

            ' In LOG mode sNombre already ends in .xml, so the extension is only appended in the
            ' other mode.
            ixResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & If(sIsLog = "LOG", sNombre, sNombre & ".xml") & "</LISTA></RESPUESTA>")

            Return ixResultado

        Catch ex As Exception
            oProceso.Estado = "Error Gen. " & ex.Message
            Call updateProceso(oProceso)
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Value at the cut date (/DATOS/FECHA) of each sold loan (libranza), one VXF line per sale
    ''' in sNombre.xml, without the funder totals that ExportarvalorAlDia also records.
    ''' </summary>
    Private Function valorAlDiaxLibranza(ixTotales As System.Xml.XmlDocument, sNombre As String, ByRef oProceso As PrisaDex.ProcesosEA) As System.Xml.XmlDocument
        ' It shares the sale selection and the date format with ExportarvalorAlDia, and it writes
        ' the project as an extra attribute. A missing or invalid date returns Nothing after
        ' setting oProceso.Estado.
        Dim ixResultado As New XmlDocument
        Try
            If ixTotales.SelectSingleNode("/DATOS/FECHA") Is Nothing OrElse Not IsDate(ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText) Then
                oProceso.Estado = "Error no tiene formato Fecha"
                Call updateProceso(oProceso)
                Return Nothing
            End If
            Dim dFechaCorte As Date = CDate(ixTotales.SelectSingleNode("/DATOS/FECHA").InnerText)
            Dim arrVentas As XmlDocument = getVentas(dFechaCorte, "890927034", "3", 8, "0")
            Dim totalProceso As Decimal = arrVentas.SelectNodes("RESPUESTA/vxf").Count
            Dim numProceso As Decimal = 0
            ' With append set to False, any earlier file is overwritten. Using closes the file
            ' even when a sale throws, and the Catch then records the message.
            Using s As New StreamWriter(sNombre & ".xml", False)
                s.WriteLine("<RESPUESTA>")
                For Each nodo As XmlNode In arrVentas.SelectNodes("RESPUESTA/vxf")
                    numProceso = numProceso + 1
                    Dim dValorAlDia As Decimal = ValorAlDia(Idkatios, nodo.Attributes("IdPrestamo").Value, Format(dFechaCorte, "yyyy/MM/dd"), nodo.Attributes("Proyecto").Value)
                    s.WriteLine("<VXF LIBRANZA='" & nodo.SelectSingleNode("p").Attributes("Ctivo").Value & "' PROYECTO='" & nodo.Attributes("Proyecto").Value & "' VALOR='" & dValorAlDia & "' DIA='" & Format(dFechaCorte, "yyyy/MM/dd") & "' />")
                    oProceso.Avance = (numProceso * 100) / totalProceso
                    Call updateProceso(oProceso)
                Next
                s.WriteLine("</RESPUESTA>")
            End Using
            oProceso.Avance = 100
            Call updateProceso(oProceso)
            ixResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".xml</LISTA></RESPUESTA>")
            Return ixResultado
        Catch ex As Exception
            oProceso.Estado = ex.Message
            Call updateProceso(oProceso)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A sold loan matures on a cut date when one of its sold instalments falls due that day,
    ''' the due date moved past weekends and the holidays in oFestivos as the payment schedules
    ''' do. Returns the loan's id when it matures, otherwise "".
    ''' </summary>
    Private Function Maduracion_libranza(ByVal sIdKatios As String, ByVal sIdPrestamo As String, ByVal sFechaCorte As String, ByVal oFestivos As List(Of PrisaDex.Festivos), ByVal sIsLog As String, ByVal sProyecto As String) As String
        ' Checks each sold instalment of the loan in turn and stops at the first one whose
        ' adjusted due date equals the cut date.
        Dim xVenta As XmlDocument = get_VentaPrestamo(sIdPrestamo, sProyecto)
        For Each nodoCuota As XmlNode In xVenta.SelectNodes("RESPUESTA/VXF/VND")
            gsFFestivo = CDate(nodoCuota.Attributes("FechaVencimiento").InnerText)
            ' gsFFestivo is the shared field that buscaFestivo is given through Exists, so it must
            ' hold the candidate date before each check. Example: a due date on a Saturday moves
            ' to Sunday and then Monday. If Monday is in oFestivos, it moves on to Tuesday.
            While gsFFestivo.DayOfWeek = DayOfWeek.Saturday OrElse gsFFestivo.DayOfWeek = DayOfWeek.Sunday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                gsFFestivo = gsFFestivo.AddDays(1)
            End While
            ' sFechaCorte is parsed with CDate each time, and the comparison includes the time
            ' part of the date.
            If gsFFestivo = CDate(sFechaCorte) Then Return sIdPrestamo
        Next
        Return ""
    End Function

End Class
