' This code registers and applies loan endorsements for the PRSTSM class. endosarPRSMTS works
' within one SQL transaction. It reads a fund account and period, adds an accounting detail line
' and builds a journal XML fragment. It then processes the account, checks whether the custodial
' document already has an open endorsement and calls add_EndosoPrestamo, committing or rolling
' back at the end. registrarProYEndosos attaches a detail for this loan to a project, registers
' the project and logs the change only when the response reports error 0. It then returns the
' project serialized as XML.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization

Imports PrisaDex
Imports ElraZo
''GLOSARIO:
'TD= Tipo de Documento
'ND Numero Documento
'ISIN: Identificador de instrumento
Partial Public Class PRSTSM
    Public Function endosarPRSMTS(ByVal oProyEndoso As ProyEndoso, ByVal gsConexion As String, ByVal lIddiario As String)
        ''Inicializaciones...
        Dim outDoc As New XmlDocument()
        Dim loGsql, loGsqlF As GSQL
        Dim loGlobales As Globales = Globales.GetInstance
        Dim loParametro As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim MsgError, cAnexo As String
        Dim oCommand As System.Data.SqlClient.SqlCommand
        Dim oKatios As FRNKatios
        Dim lErrores As Long = 0
        Dim lId_Numerador As Double
        Dim lPeriodo As Long
        Dim lNudoc As String
        Dim lCtaFondo As Long
        Dim sError As String
        Dim lxmlSTranfer, lXmlConta As String
        Dim lId_diario As Double
        Dim resultado As Boolean = True
        Dim lCtaProceso As String = ""
        Dim lxmlPEN, lxmlResultado As System.Xml.XmlDocument
        Dim cError, cIdDiario, cDatDiarioDTL, cDescripcion, svctiposcsf, sLoginUsuario, lsCuentaCliente, lsNitFondo, lsCuentaEnDeposito, lsdbcr, svctipotrx, sNudocT, sFechaT, sCuentafondoT, sSubcuentaFT, sNitfondoT, sISINT, sCADT, sNumtitulosT, sTipotituloT, sValornominalT, lsTestSubCuenta As String
        Dim oRS As String
        Dim i, contC As Integer
        Dim cLineaNueva As String
        Dim MsgError1 As System.Exception
        ''.. Inicializar.
        cError = ""
        cAnexo = ""
        lErrores = 0
        cIdDiario = ""
        loGsql = New GSQL(gsConexion)
        contC = 0
        ' The command returned here is passed to every later FRNKatios and procesar call, and its
        ' Transaction is the one committed or rolled back at the end, so it must be created before
        ' the Try.
        oCommand = loGsql.crearTransaccion(lErrores, MsgError)
        oKatios = New FRNKatios(gsIdKatios)
        lsCuentaCliente = "5019"
        lxmlPEN = New XmlDocument()
        Try
            oRS = oKatios.get_CtivoFondo(lsCuentaCliente, oCommand, lErrores)
            ' oRS is split on hyphens into account and period, so "12-3" gives lCtaFondo 12 and
            ' lPeriodo 3. A value with no hyphen makes index 1 fail, and the Catch then returns
            ' error 10006.
            lCtaFondo = CLng(oRS.Split("-"c)(0))
            lPeriodo = CLng(oRS.Split("-"c)(1))
            oDetalle.addEValor(1, lsCuentaCliente, 0, 0, 0, oProyEndoso.Descripcion, lIddiario, Me.IdPrestamo, lPeriodo, lCtaFondo)
            ' The fragment wraps the accounting header's inner XML in DIARIO and TIPOTRX elements.
            ' It is built before procesar runs and is returned to the caller only on a successful
            ' commit.
            cIdDiario = "<DIARIO IdDiario=""" & lIddiario & """>"
            cIdDiario &= "<TIPOTRX MOTOR='PRESTAMOS'>"
            cIdDiario &= oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
            cIdDiario &= "</TIPOTRX>"
            cIdDiario &= "</DIARIO>"
            Me.procesar(lsCuentaCliente, lIddiario, oCommand, lErrores, True, False, "", "", Nothing, False)
            ''Indica si puedo reversar el endoso.
            Dim bPuedoEndosar As Boolean = True
            lxmlPEN = oKatios.get_ProyendososxCredito(Me.IdPrestamo)
            ' bPuedoEndosar becomes False only when a PEN node matches both NDOCCUSTODIO and
            ' TDOCCUSTODIO and lacks a FECHASALIDA attribute. When no node matches, it stays True.
            If Not lxmlPEN.SelectSingleNode("RESPUESTA/PEN[@NDOCCUSTODIO='" & oProyEndoso.NDoc & "' and @TDOCCUSTODIO='" & oProyEndoso.TDoc & "']") Is Nothing Then
                If lxmlPEN.SelectSingleNode("RESPUESTA/PEN[@NDOCCUSTODIO='" & oProyEndoso.NDoc & "' and @TDOCCUSTODIO='" & oProyEndoso.TDoc & "']/@FECHASALIDA") Is Nothing Then
                    bPuedoEndosar = False
                End If
            End If
            ' Each step runs only while lErrores is still 0, so a failure in an earlier call skips
            ' add_EndosoPrestamo.
            If lErrores = 0 Then
                outDoc = oKatios.add_EndosoPrestamo(oProyEndoso, bPuedoEndosar, Me.IdPrestamo, oCommand, lErrores)
            End If
            If lErrores = 0 Then
                ' When lErrores is not 0 the transaction is rolled back, and the caller gets the
                ' document from add_EndosoPrestamo, or an empty one if that call was skipped.
                oCommand.Transaction.Commit()
                loGsql.closeConnection()
                ' After a commit, the document returned by add_EndosoPrestamo is replaced by ERROR
                ' 0 plus the journal fragment.
                outDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & cIdDiario & "</RESPUESTA>")
            Else
                If Not oCommand Is Nothing Then oCommand.Transaction.Rollback()
                loGsql.closeConnection()
            End If

        Catch MsgError1
            ' The exception message goes into DESCRIPCION with a trailing space. The rollback is
            ' attempted only when both the command and its transaction exist.
            outDoc.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & MsgError1.Message & " </DESCRIPCION></RESPUESTA>")
            If Not oCommand Is Nothing AndAlso Not oCommand.Transaction Is Nothing Then oCommand.Transaction.Rollback()
            loGsql.closeConnection()
        End Try
        Return outDoc
    End Function


    Public Function registrarProYEndosos(ByRef ioProyecto As ProyEndoso, ByVal loListaCuentas As ListaCuentas, ByVal xNodeProducto As Xml.XmlNode, ByVal isCuentaDestino As String, ByVal sParametros As String, ByVal sConexion As String)

        Dim loProyecto As Globales = Globales.GetInstance
        Dim outDoc As New XmlDocument()
        Dim oKatios As FRNKatios = New FRNKatios(gsIdKatios)
        Dim oFResp As New XmlDocument
        Dim loDetalle As New List(Of DPTitulos)
        Dim loProyEndosoDetalle As ProyEndosoDetalle
        Dim lcFecha As DateTime
        Dim osTemp As String
        Dim loSerial As System.Xml.Serialization.XmlSerializer
        Dim lSdbcr As String
        Dim lMonto As Decimal
        Dim xmlSalida2 As New XmlDocument
        Dim xmlProyEndoso As New XmlDocument
        Dim lCADDestino, lTipotituloDestino, sField As String
        Dim cTrxLog, cDescripcion As String
        Dim lValorUnit As Decimal
        Dim iItem As Integer = 1
        Dim xmlKatiosOUT, xmlOUT As New XmlDocument
        Dim outTemp As System.IO.MemoryStream
        Dim loConver As Globales = Globales.GetInstance
        Dim nPrecio As Decimal = 0D

        ''Inicializaciones..
        loProyEndosoDetalle = New ProyEndosoDetalle

        ''creando el objeto ProyendosoDetalle, parametros de entrada.
        loProyEndosoDetalle.CtivoPrestamo = Me.Ctivo
        loProyEndosoDetalle.IdPrestamo = Me.IdPrestamo
        loProyEndosoDetalle.NombrePrestamo = Me.Descripcion
        loProyEndosoDetalle.Ctivo = ioProyecto.Ctivo

        ' ioProyecto is passed ByRef and the detail is added before registration, so the detail
        ' appears in the registered project, in the serialized result and for the caller.
        ioProyecto.Detalle.Add(loProyEndosoDetalle)
        ''Registrando el proyecto
        xmlProyEndoso = New XmlDocument
        xmlProyEndoso = oKatios.addProyEndoso(ioProyecto)
        ''Annadir a historico si no hay error
        If CDbl(xmlProyEndoso.SelectSingleNode("RESPUESTA/ERROR").InnerText) = 0 Then
            oKatios.registrar_CambioProYEndoso(loProyEndosoDetalle, oKatios.UsuarioActual, oKatios.TDocUsuarioActual)
        End If

        '' Proyecto Endoso Serializado 
        Dim oRTa As New Xml.XmlDocument

        ' The returned document is the serialized ioProyecto, not the addProyEndoso response, so a
        ' registration error is not visible in it.
        loSerial = New System.Xml.Serialization.XmlSerializer(GetType(ProyEndoso))
        outTemp = New System.IO.MemoryStream
        Try
            loSerial.Serialize(outTemp, ioProyecto)
            outTemp.Flush()
            ' The stream is rewound before loading, because after Serialize the position is at the
            ' end and Load would find no content.
            outTemp.Seek(0, System.IO.SeekOrigin.Begin)
            oRTa.Load(outTemp)
        Finally
            ' The Finally block disposes the stream even when serialization or loading throws.
            If Not outTemp Is Nothing Then
                CType(outTemp, IDisposable).Dispose()
            End If
        End Try

        Return oRTa
    End Function

End Class
