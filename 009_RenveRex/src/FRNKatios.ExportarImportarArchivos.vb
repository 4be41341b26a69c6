Imports System.Data.SqlClient
Imports ElraZo
Imports PrisaDex
Imports Winnovative
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Media
Imports System.Management
Imports System.Net.Mail
Imports System.Xml
Imports System.Xml.XPath


Partial Public Class FRNKatios


#Region "** VARIOS **"

    Public Function exportarArchivos(ByRef oProceso As ProcesosEA) As XmlDocument

        Dim xExportarArchivos As New XmlDocument
        Dim xDatos As XmlDocument
        Dim xValor As String = oProceso.Data1


        xDatos = New XmlDocument
        xDatos.XmlResolver = Nothing

        Dim oCmd As SqlCommand

        Dim sp As SqlParameter = New SqlParameter
        Dim lError As Long
        Dim sError As String
        Dim Ctivo As String
        Dim CodCtivo As String

        Try
            xDatos.LoadXml(xValor)
        Catch ex As Exception
            xExportarArchivos.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION> " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xExportarArchivos
        End Try

        Dim oGSQL As New GSQL(gsConexion)

        oCmd = oGSQL.crearTransaccion(lError, sError)

        If oCmd Is Nothing Then

            oGSQL.closeConnection()

            Return Nothing

        End If

        Try

            Dim IdProceso As String = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='IDPROCESO']").Attributes("VALOR").Value

            Ctivo = CStr(CDec(xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='CTIVO']").Attributes("VALOR").Value))
            CodCtivo = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='CODCTIVO']").Attributes("VALOR").Value
            Dim NombresAT As String = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='NOMBRES']").Attributes("VALOR").Value

            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.CommandText = "SP_GETPlantillaE"
            sp = oCmd.Parameters.Add("@IdPlantilla", SqlDbType.VarChar) : sp.Value = oProceso.IdPlantilla
            sp = oCmd.Parameters.Add("@IdProceso", SqlDbType.VarChar) : sp.Value = IdProceso
            sp = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar) : sp.Value = gsIdKatios

            Dim xReporte As New XmlDocument
            xReporte = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, lError, sError, False)

            Dim xExportarDatos As XmlDocument = Nothing
            Dim sAExportarP As String = Nothing

            If lError = 0 Then
                Dim sTCargue As String = xReporte.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("TCargue").Value

                If sTCargue = "1" Then
                    Dim sAccion As String = xReporte.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("Accion").Value

                    If sAccion = "DNOV" Then
                        xExportarDatos = cargarProyectosNovedadesDetalle(Ctivo, CodCtivo, "NOVEDAD")
                    End If

                ElseIf sTCargue = "2" Then
                    cargardataExport(oCmd, lError, sError, oProceso, xReporte, sAExportarP)
                    If lError <> 0 Then
                        Throw New Exception(sError)
                    End If

                End If

                If Not xExportarDatos Is Nothing Then
                    Dim bT As Integer
                    If (Not xReporte.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("XSL") Is Nothing) AndAlso (Not xReporte.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("XSL").Value.Trim.Equals(String.Empty)) Then
                        bT = 1
                    Else
                        bT = 0
                    End If

                    If bT = 1 Then

                        xExportarDatos.LoadXml("<RESPUESTA>" &
                        "<DETALLE>" & xExportarDatos.DocumentElement.InnerXml & "</DETALLE>" &
                    "<GENERALES>" &
                        "<USUARIO>" &
                            "<NOMBRES>" & System.Security.SecurityElement.Escape(NombresAT) & "</NOMBRES>" &
                      "</USUARIO>" &
                    "</GENERALES>" &
                "</RESPUESTA>")

                        transformarXml2Xsl(xExportarDatos, xReporte.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("XSL").Value.Trim.ToUpper, xReporte, sAExportarP)
                    End If

                End If

                oCmd.Transaction.Commit()
                xExportarArchivos.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION><LISTA>" & sAExportarP & "</LISTA></RESPUESTA>")
                Return xExportarArchivos

            Else
                Throw New Exception(sError)
            End If

        Catch ex As Exception
            oCmd.Transaction.Rollback()
            xExportarArchivos.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION> " & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            Return xExportarArchivos

        End Try

    End Function


    Private Sub transformarXml2Xsl(ByVal xConsulta As XmlDocument, ByVal sXSL As String, ByVal xNodePlantilla As XmlDocument, ByRef sNomArchivo As String)
        Try
            Dim sFile_Name As String
            Dim sArhivoXML_Path As String
            Dim sArhivoXSL_Path As String
            Dim sArchivoSaliba As String
            Dim sImportID As String

            sArhivoXML_Path = aoStorage.PathBase & "\Docs\PlantillaDC\Procesados\" & gsIdKatios & "\" & DateTime.Now.ToString("yyyyMMdd")

            If Not xNodePlantilla.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("NoArchivoSalida") Is Nothing Then

                sArchivoSaliba = xNodePlantilla.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("NoArchivoSalida").Value

                If sArchivoSaliba <> "" Then

                    Dim stars As Array = sArchivoSaliba.Split("+")

                    Dim partes() As String = sArchivoSaliba.Split("+")

                    For Each sP As String In partes
                        If sP.StartsWith("@") Then

                            Select Case sP.Split("_").GetValue(0)

                                Case "@Fecha"
                                    sImportID = sImportID & Now.ToString(sP.Split("_").GetValue(1))

                            End Select

                        Else
                            sImportID = sImportID & sP

                        End If

                    Next
                    sArchivoSaliba = sImportID

                End If

            End If

            If Not System.IO.Directory.Exists(sArhivoXML_Path) Then
                System.IO.Directory.CreateDirectory(sArhivoXML_Path)
            End If

            sFile_Name = sArhivoXML_Path & "\" & sArchivoSaliba

            sArhivoXSL_Path = aoStorage.PathBase & "\Docs\PlantillaDC\" & gsIdKatios & "\PL" & sXSL & ".xsl"

            'Se crea el navegador a partir del XML de la consulta.
            Dim nav As XPath.XPathNavigator = xConsulta.CreateNavigator()

            'Se crea el objeto de transformacion y se carga el archivo XSL correspondiente.
            Dim xt As New System.Xml.Xsl.XslTransform
            xt.Load(sArhivoXSL_Path)

            'Se crea el objeto de manejo de streaming con el que se escribe el informe una vez transformado
            Dim strwReporte As New System.IO.StringWriter()
            xt.Transform(nav, Nothing, strwReporte)

            'SE MUESTRA EL INFORME POR CONSOLA.
            Console.WriteLine(strwReporte.ToString())

            '-- Se crea el archivo con toda la informacion del dataset mas la transformada
            '-- para poder crear el pdf.

            Dim fs As New System.IO.FileStream(sFile_Name & ".html", IO.FileMode.Create)
            Dim writer As New System.IO.StreamWriter(fs)
            writer.Write(strwReporte.ToString())
            writer.Close()

            strwReporte.Close()

            'llamar el archivo creado y leer todo el contenido para crear el PDF
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(sFile_Name & ".html")

            Dim strHTML As String
            Dim htmlToPdfConverter As Winnovative.PdfConverter

            '-- Se lee el archivo html para poder insertarlo en el PDF
            strHTML = sr.ReadToEnd()
            sr.Close()

            '-- Se crea un nuevo objeto PdfConverter

            htmlToPdfConverter = New Winnovative.PdfConverter


            With htmlToPdfConverter
                .PdfDocumentOptions.PdfPageSize = Winnovative.PdfPageSize.A4
                .PdfDocumentOptions.PdfCompressionLevel = PdfCompressionLevel.Normal
                .PdfDocumentOptions.ShowHeader = False
                .PdfDocumentOptions.ShowFooter = False
                .PdfDocumentOptions.ShowFooter = False

                .PdfDocumentOptions.AutoSizePdfPage = True
                .PdfDocumentOptions.JpegCompressionEnabled = False

                .PdfDocumentOptions.EmbedFonts = True
                .LicenseKey = "YOUR_WINNOVATIVE_LICENSE_KEY"

            End With

            htmlToPdfConverter.SavePdfFromHtmlStringToFile(strHTML, sFile_Name & ".pdf", "")

            sNomArchivo = sFile_Name & ".pdf"

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region


    Private Sub cargardataExport(ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByRef sError As String, ByRef oProceso As ProcesosEA, ByVal xPlantilla As XmlDocument, ByRef sNombresAT As String)

        Dim oGSQL As New GSQL(gsConexion)

        Dim bReturn As Boolean

        Dim sp As SqlParameter = New SqlParameter

        Dim CodCtivo As String
        Dim Ctivo As String
        Dim IdProceso As String
        Dim sValor As String
        Dim xMsg As XmlDocument = New Xml.XmlDocument
        Dim sArchivoSaliba As String
        Dim sImportID As String
        Dim sArchivoD As String
        Dim sArchivoDestino As String

        sValor = oProceso.Data1
        Dim xDatos As XmlDocument
        xDatos = New XmlDocument
        xDatos.XmlResolver = Nothing

        xDatos.LoadXml(sValor)

        sArchivoD = aoStorage.PathBase & "\Docs\PlantillaDC"

        sArchivoSaliba = String.Empty
        sImportID = String.Empty


        If Not xPlantilla.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("NoArchivoSalida") Is Nothing Then

            sArchivoSaliba = xPlantilla.DocumentElement.SelectSingleNode("TBLPLANTILLASE").Attributes.GetNamedItem("NoArchivoSalida").Value

            If sArchivoSaliba <> "" Then

                Dim stars As Array = sArchivoSaliba.Split("+")

                Dim partes() As String = sArchivoSaliba.Split("+")

                For Each sParte As String In partes
                    If sParte.StartsWith("@") Then

                        Select Case sParte.Split("_").GetValue(0)

                            Case "@Fecha"
                                sImportID = sImportID & Now.ToString(sParte.Split("_").GetValue(1))

                        End Select

                    Else
                        sImportID = sImportID & sParte

                    End If

                Next

            End If

        End If


        Dim xParametros As XmlDocument = New XmlDocument
        xParametros = get_Parametros("52", True, False)
        sImportID = sImportID & "." & xParametros.DocumentElement.SelectSingleNode("TBLParametros[@Nivel='" & xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='FORMATO']").Attributes("VALOR").Value & "']").Attributes.GetNamedItem("Descripcion").Value


        IdProceso = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='IDPROCESO']").Attributes("VALOR").Value
        Ctivo = CStr(CDec(xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='CTIVO']").Attributes("VALOR").Value))
        CodCtivo = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='CODCTIVO']").Attributes("VALOR").Value

        sArchivoDestino = aoStorage.PathBase & "/Docs/PlantillaDC/" & sImportID

        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ExportarArchivo"

        sp = oCmdEjecutar.Parameters.Add("@IdPlantilla", SqlDbType.VarChar) : sp.Value = oProceso.IdPlantilla
        sp = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar) : sp.Value = gsIdKatios

        sp = oCmdEjecutar.Parameters.Add("@ArchivoD", SqlDbType.VarChar) : sp.Value = sArchivoDestino
        sp = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar) : sp.Value = Ctivo
        sp = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.VarChar) : sp.Value = CodCtivo
        sp = oCmdEjecutar.Parameters.Add("@IdProceso", SqlDbType.VarChar) : sp.Value = IdProceso

        sNombresAT = sArchivoDestino

        bReturn = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        If lError = 0 Then

            oProceso.Avance = 100

        End If


    End Sub


    Private Sub cargardataImport(ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByRef sError As String, ByRef oProceso As ProcesosEA, ByVal xPlantilla As XmlDocument)

        Dim oGSQL As New GSQL(gsConexion)

        Dim bReturn As Boolean

        Dim sp As SqlParameter = New SqlParameter

        Dim CodCtivo As String
        Dim Ctivo As String
        Dim IdProceso As String
        Dim sValor As String
        Dim xMsg As XmlDocument = New Xml.XmlDocument

        sValor = oProceso.Data1
        Dim xDatos As XmlDocument
        xDatos = New XmlDocument
        xDatos.XmlResolver = Nothing

        xDatos.LoadXml(sValor)
        Dim Papth As String

        Papth = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='PATH']").Attributes("VALOR").Value
        IdProceso = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='IDPROCESO']").Attributes("VALOR").Value
        Ctivo = CStr(CDec(xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='CTIVO']").Attributes("VALOR").Value))
        CodCtivo = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='CODCTIVO']").Attributes("VALOR").Value

        Dim sFormato As String

        sFormato = "/Docs/PLANTILLADC/FormatoPlantilla" & IdProceso & oProceso.IdPlantilla & ".xml"

        xMsg.LoadXml(xPlantilla.DocumentElement.SelectSingleNode("TBLPLANTILLASI").Attributes.GetNamedItem("Formato").Value)

        Dim sAP As String
        aoStorage.putXML(xMsg, sFormato, sAP)

        Papth = rutaEnBase(Papth.Split("*")(0))

        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ImportarArchivo"

        sp = oCmdEjecutar.Parameters.Add("@IdPlantilla", SqlDbType.VarChar) : sp.Value = oProceso.IdPlantilla
        sp = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar) : sp.Value = gsIdKatios

        sp = oCmdEjecutar.Parameters.Add("@ArchivoO", SqlDbType.VarChar) : sp.Value = Papth
        sp = oCmdEjecutar.Parameters.Add("@ArchivoFormato", SqlDbType.VarChar) : sp.Value = aoStorage.PathBase & sFormato
        sp = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar) : sp.Value = Ctivo
        sp = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.VarChar) : sp.Value = CodCtivo
        sp = oCmdEjecutar.Parameters.Add("@IdProceso", SqlDbType.VarChar) : sp.Value = IdProceso

        'bReturn es el resultado AFECTADO O NO de la sentencia sql o la tabla que se afecta de la sentencia
        bReturn = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        If lError = 0 Then

            oProceso.Avance = 100

        End If


    End Sub

    Private Function rutaEnBase(ByVal sRelativa As String) As String
        Dim sRuta As String = aoStorage.PathBase & "/" & sRelativa
        Dim sBase As String = Path.GetFullPath(aoStorage.PathBase & "/")
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBase = sBase & Path.DirectorySeparatorChar
        End If
        Dim sCompleta As String = Path.GetFullPath(sRuta)
        If Not sCompleta.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("La ruta del archivo esta fuera de la carpeta base.")
        End If
        Return sRuta
    End Function

#Region "CARGUE PAGOS PAGADURIAS"
    Public Function cargarPagosPagaduria(ByRef oProceso As ProcesosEA) As XmlDocument

        Dim xExportarArchivos As New XmlDocument
        Dim xValor As String = oProceso.Data1
        Dim xDatos As XmlDocument

        'Antes de proceder se debe verificar que el archivo del proceso tenga un formato valido.
        xDatos = New XmlDocument
        xDatos.XmlResolver = Nothing
        Try
            xDatos.LoadXml(xValor)
        Catch ex As Exception
            xExportarArchivos.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION> " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xExportarArchivos
        End Try

        'En este punto se crea transaccion.
        Dim lError As Long
        Dim sError As String
        Dim sMensaje As String
        Dim oGSQL As New GSQL(gsConexion)
        Dim dAvance As Decimal = 0
        Dim oCmd As SqlCommand = oGSQL.crearTransaccion(lError, sError)
        If oCmd Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        'En este punto se cargan los datos del archivo XML del proceso.
        Try

            Dim Papth As String = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='PATH']").Attributes("VALOR").Value
            Dim sHasMore As String = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='PAG']").Attributes("VALOR").Value
            Dim ValorPagaduria As Decimal = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='VPAG']").Attributes("VALOR").Value
            Dim sCodigo As String = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='CODIGO']").Attributes("VALOR").Value
            Dim sRCaja As String = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='RCAJA']").Attributes("VALOR").Value
            Dim sProyectoP As String = xDatos.SelectSingleNode("CONFIGURACION/DATA[@COD='PROYP']").Attributes("VALOR").Value

            '---- VERIFICAR SI LOS PAGOS VAN PARA PAGO AL CORTE, AL INTERES, A LA UNICA CUOTA FIRMA O AL CASTIGO
            Select Case sCodigo.ToUpper

                Case "1"
                    '-- Pagos al corte
                    Papth = rutaEnBase(Papth.Split("*")(0))

                Case "2"
                    'Pagos al interes
                    Papth = rutaEnBase(Papth.Split("*")(0))

                Case "3"
                    '-- Pagos a unica cuota
                    Papth = rutaEnBase(MergePlantillas(Papth, sHasMore, sCodigo))

                Case "4"
                    Papth = rutaEnBase(Papth.Split("*")(0))

                Case Else
                    Papth = rutaEnBase(Papth.Split("*")(0))

            End Select

            '---- resguardar las variables de programacion
            Dim lAcum As Long = 0
            Dim CampoConk As String = ""
            Dim PosArCon As String = ""
            Dim Hoja As StreamReader
            Dim texto As String

            Dim dAcum As Decimal
            Dim Indi As Integer

            Dim iNumeroLinea As Integer
            Dim ValorPR As Decimal

            '----- se cuentan los registros de la pagaduria
            Hoja = New StreamReader(Papth)
            ValorPR = 0
            iNumeroLinea = 0

            Try
            While Hoja.Peek >= 0
                texto = Hoja.ReadLine()
                Dim Linea = texto.Split(",")
                For dbPR As Integer = 0 To Linea.Count Step 2
                    If Linea.Count > dbPR + 1 Then
                        PosArCon = Linea.ElementAt(dbPR + 1)
                    End If
                    If PosArCon <> "" Then
                        ValorPR = ValorPR + PosArCon
                        iNumeroLinea = iNumeroLinea + 1
                    End If
                    PosArCon = ""
                Next
            End While
            Finally
            Hoja.Close()
            End Try
            Hoja = Nothing

            Indi = iNumeroLinea + 1

            ' Obtener campos de cruce de la tabla ProyectoCampos que son los que se van a poder validar.
            Dim oProyPagos As New ProyPagos
            oProyPagos = get_ProYPagosC(sProyectoP)

            If Not oProceso Is Nothing Then
                dAvance = dAvance + 1
                dAcum = (dAvance * 100) / Indi
                If dAcum > oProceso.Avance Then
                    oProceso.Avance = dAcum
                    updateProceso(oProceso)
                End If
            End If

            '---- Dependiendo si es un pago a CORTE, INTERES, UNICA CUOTA FIRMA O CASTIGO, se realiza todo el procedimiento de carga
            ValorPR = 0

            Select Case sCodigo.ToUpper

                Case "1"
                    ' pagos al corte
                    cargarPlantillaLib(Papth, False, ValorPagaduria, sHasMore, lError, sError, lAcum, oProyPagos, oCmd, oProceso, dAvance, dAcum, Indi, ValorPR)
                Case "2"
                    'pagos al interes
                    cargarPlantillaDoc(Papth, False, ValorPagaduria, sHasMore, lError, sError, lAcum, oProyPagos, oCmd, oProceso, dAvance, dAcum, Indi, ValorPR)
                Case "3"
                    '-- Pagos a unica cuota
                    cargarPlantillaDoc(Papth, False, ValorPagaduria, sHasMore, lError, sError, lAcum, oProyPagos, oCmd, oProceso, dAvance, dAcum, Indi, ValorPR)
                Case "4"
                    '-- Pagos al castigo
                    cargarPlantillaLibDoc(Papth, False, ValorPagaduria, sHasMore, lError, sError, lAcum, oProyPagos, oCmd, oProceso, dAvance, dAcum, Indi, ValorPR)

            End Select

            If lAcum = 0 Then
                oProyPagos.ValorPago = ValorPR

                proyPagos_add(oProyPagos, oCmd, lError)

                If lError = 0 Then

                    oCmd.Transaction.Commit()
                    xExportarArchivos.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION> " & sMensaje & "</DESCRIPCION></RESPUESTA>")
                    Return xExportarArchivos

                Else
                    Throw New Exception("No es posible agregar pagos de la pagaduria")
                End If

            Else
                Throw New Exception(sError)
            End If


        Catch ex As Exception
            oCmd.Transaction.Rollback()
            xExportarArchivos.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION> " & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            Return xExportarArchivos
        End Try
        Return Nothing
    End Function

    Public Function cargarPlantillaLib(ByVal sPath As String, ByVal bPagar As Boolean, ByRef dValorPagaduria As Decimal, ByVal sPagaduria As String, ByRef lError As Long, ByRef sError As String, ByRef lAcum As Long, ByRef oProyPagos As ProyPagos, ByVal oCmdEjecutar As SqlCommand, ByRef oProceso As ProcesosEA, ByVal avance As Decimal, ByVal pAvance As Decimal, ByVal total As Decimal, ByRef dValorPR As Decimal)
        Dim campo As String
        Dim pos As String
        Dim sLinea As StreamReader = New StreamReader(sPath)
        Try
        While sLinea.Peek >= 0
            Dim sTexto As String = sLinea.ReadLine()
            Dim tParts = sTexto.Split(",")
            For i As Integer = 0 To tParts.Count() Step 2
                If tParts.Count > i Then
                    campo = tParts.ElementAt(i)
                End If
                If tParts.Count > i + 1 Then
                    pos = tParts.ElementAt(i + 1)
                End If
                If campo <> "" AndAlso pos <> "" Then
                    dValorPR = dValorPR + CDec(pos)
                    cargarPrestamosLib(campo, CDec(pos), dValorPagaduria, sPagaduria, aoStorage.VirtualURL, "", "", "", "", oProyPagos, oCmdEjecutar, lError, sError, bPagar, False)
                    lAcum = lAcum + lError
                    If Not oProceso Is Nothing Then
                        avance += 1
                        pAvance = (avance * 100) / total
                        If pAvance > oProceso.Avance Then
                            oProceso.Avance = pAvance
                            updateProceso(oProceso)
                        End If
                    End If
                End If
                campo = "" : pos = ""
            Next
        End While
        Finally
        sLinea.Close()
        End Try
    End Function

#End Region

    End Class
