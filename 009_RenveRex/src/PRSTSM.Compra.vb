' Records the purchase of a loan's installments and the related payment to the funder, working on
' state shared across the partial class (IdPrestamo, TDoc, NDoc, IdDiario, oDetalle, the balances
' in PRSTMSSALDOS and the shared command goPRSTMSCmd). procesarCompraPRSTMS and
' procesarCompraPRSTMSV2 build a Cuenta descriptor and parse the purchase flow XML, then hand off
' to CRIngresoCompra. CRIngresoCompra logs field changes in oDetalle, registers the purchase
' through Comprar, updates the loan fields, saves them with SalvarV2 and writes the purchase rows
' through add_Compra. All database work runs on one SqlCommand and its transaction, which is
' committed here only when CRIngresoCompra opened it itself. procesarCompraFondeador separately
' marks funder-held titles as purchased and builds a PAGO document that it posts through procesar.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports PrisaDex
Imports Fachada

Partial Public Class PRSTSM
    ''' <summary>
    ''' Prepares the same purchase as procesarCompraPRSTMS but returns CRIngresoCompra's response as
    ''' is, without running calcularContabilidad. It hands the parsed flow document back through
    ''' ixContabilidad so the caller can do the accounting. Any exception is turned into the generic
    ''' RESPUESTA error 10003.
    ''' </summary>
    Public Function procesarCompraPRSTMSV2(ByVal ioProyectoCompraDetalle As PrisaDex.ProyCompraDetalle, _
                                  ByVal ioProyCompra As PrisaDex.ProyCompra, _
                                  ByVal gsConexion As String, ByVal gsUsuarioActual As String, ByVal gsIPOrigen As String, iidDiario As String, oCmdEjecutar As SqlCommand, ByRef ixContabilidad As XmlDocument) As XmlDocument

        Try
            ' Publishing the caller's command in the shared field makes CRIngresoCompra and
            ' add_Compra reuse its connection and transaction. Because this field is then not
            ' Nothing, CRIngresoCompra leaves the commit to the caller.
            goPRSTMSCmd = oCmdEjecutar
            IdDiario = iidDiario
            Dim oKatios As FRNKatios = New FRNKatios(gsIdKatios)

            Dim FCompra As Date

            Dim dSkFondeador As Double

            Dim IdTrxPCuota As String

            Dim oListaCuentas As New ListaCuentas(gsConexion, gsIdKatios)
            Dim ixXml As New XmlDocument()
            Dim IdTrx As String

            ' The new Cuenta takes its opening balance and date from the purchase and its number,
            ' type and rate from the loan fields already loaded in this instance.
            Dim oNCuenta As New PrisaDex.Cuenta
            Dim oRespuesta As New XmlDocument
            oNCuenta.IdCuenta = String.Empty
            oNCuenta.Categoria = "949505"
            ' The name is "V" plus a timestamp and the loan name. The hh pattern is a 12-hour
            ' clock, so 15:04:05 appears as 030405.
            oNCuenta.Nombre = "V" & DateTime.Now.ToString("yyyy/MM/dd hhmmss") & " " & Nombre
            oNCuenta.Numero = IdPrestamo
            oNCuenta.Moneda = "COPESO"
            oNCuenta.Conversion = ""
            oNCuenta.FechaInicial = ioProyCompra.FCompra
            oNCuenta.Saldoinicial = ioProyectoCompraDetalle.VCompra
            oNCuenta.Tipo = IdTipoPrestamo
            oNCuenta.Tasa = Interes
            oNCuenta.IdUsuario = TDoc & "-" & NDoc
            FCompra = ioProyCompra.FCompra
            Dim sBeneficiario As String = TDoc & "-" & NDoc
            Dim sDescripcion As String = "Proceso de Compra No." & ioProyCompra.CodCtivo
            ' With no resolver, LoadXml cannot fetch external entities. Text in XMLFlujos that is
            ' not well-formed XML throws here and ends in the catch as error 10003.
            ixXml.XmlResolver = Nothing
            ixXml.LoadXml(ioProyectoCompraDetalle.XMLFlujos)
            ' The integer 0 is stored as the string "0". Because the call below passes arguments
            ' by position, this value goes to isCuentaOrigen, and the three empty strings fill
            ' isDato1, isDato2 and isIdTrxPCuota.
            IdTrxPCuota = 0
            ' IdDiario is a string passed to the Decimal parameter IDDARIO, so VB converts it
            ' implicitly. A value that is not numeric throws and ends as error 10003.
            oRespuesta = CRIngresoCompra(FCompra, sBeneficiario, sDescripcion, ixXml, ioProyectoCompraDetalle.VCompra, IdTrxPCuota, String.Empty, String.Empty, String.Empty, oNCuenta, gsConexion, ioProyectoCompraDetalle, ioProyCompra.FCompra, IdDiario, oCmdEjecutar, iidDiario, ioProyectoCompraDetalle.SubEstado, ioProyectoCompraDetalle.Observacion)

            ' Returning the same document that CRIngresoCompra received lets the caller feed it to
            ' the accounting step.
            ixContabilidad = ixXml

            Return oRespuesta
        Catch ex As Exception
            Dim oRespuesta As New XmlDocument
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End Try
    End Function
    ''' <summary>
    ''' Runs the purchase and then the accounting in one call. Accounting runs only when the
    ''' purchase response has an ERROR node whose numeric value is 0; every other outcome returns
    ''' error 10003.
    ''' </summary>
    Public Function procesarCompraPRSTMS(ByVal ioProyectoCompraDetalle As PrisaDex.ProyCompraDetalle, _
                                      ByVal ioProyCompra As PrisaDex.ProyCompra, _
                                      ByVal gsConexion As String, ByVal gsUsuarioActual As String, ByVal gsIPOrigen As String, iidDiario As String, oCmdEjecutar As SqlCommand) As XmlDocument

        Try
            goPRSTMSCmd = oCmdEjecutar
            IdDiario = iidDiario
            Dim oKatios As FRNKatios = New FRNKatios(gsIdKatios)

            Dim FCompra As Date

            Dim dSkFondeador As Double

            Dim IdTrxPCuota As String

            Dim oListaCuentas As New ListaCuentas(gsConexion, gsIdKatios)
            Dim ixXml As New XmlDocument()
            Dim IdTrx As String

            Dim oNCuenta As New PrisaDex.Cuenta
            Dim iRespuesta As XmlDocument = New XmlDocument
            oNCuenta.IdCuenta = String.Empty
            oNCuenta.Categoria = "949505"
            oNCuenta.Nombre = "V" & DateTime.Now.ToString("yyyy/MM/dd hhmmss") & " " & Nombre
            oNCuenta.Numero = IdPrestamo
            oNCuenta.Moneda = "COPESO"
            oNCuenta.Conversion = ""
            oNCuenta.FechaInicial = ioProyCompra.FCompra
            oNCuenta.Saldoinicial = ioProyectoCompraDetalle.VCompra
            oNCuenta.Tipo = IdTipoPrestamo
            oNCuenta.Tasa = Interes
            oNCuenta.IdUsuario = TDoc & "-" & NDoc
            FCompra = ioProyCompra.FCompra
            Dim sBeneficiario As String = TDoc & "-" & NDoc
            Dim sDescripcion As String = "Proceso de Compra No." & ioProyCompra.CodCtivo
            ixXml.XmlResolver = Nothing
            ixXml.LoadXml(ioProyectoCompraDetalle.XMLFlujos)
            IdTrxPCuota = 0
            iRespuesta = CRIngresoCompra(FCompra, sBeneficiario, sDescripcion, ixXml, ioProyectoCompraDetalle.VCompra, IdTrxPCuota, String.Empty, String.Empty, String.Empty, oNCuenta, gsConexion, ioProyectoCompraDetalle, ioProyCompra.FCompra, IdDiario, oCmdEjecutar, iidDiario, ioProyectoCompraDetalle.SubEstado, ioProyectoCompraDetalle.Observacion)
            ' CRIngresoCompra returns Comprar's response on success and an ArmarRtaError document
            ' on failure. The existence check guards the CDbl below against a response that has no
            ' ERROR node.
            If iRespuesta.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing Then


                ' The value is compared as a number, so "00000" and "0" both pass. Text that is
                ' not numeric makes CDbl throw, which the catch turns into 10003.
                If CDbl(iRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText) = 0 Then
                    ' Accounting uses the header's ValorCompra (not the detail's VCompra) with
                    ' code "0504", and its response replaces the purchase response as the result.
                    iRespuesta = calcularContabilidad(FCompra, sBeneficiario, sDescripcion, ixXml, ioProyCompra.ValorCompra, IdTrxPCuota, String.Empty, "0504", oNCuenta, gsConexion, IdDiario)
                    Return iRespuesta
                Else
                    iRespuesta = New XmlDocument
                    iRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
                    Return iRespuesta
                End If
            Else
                iRespuesta = New XmlDocument
                iRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
                Return iRespuesta
            End If
        Catch ex As Exception
            Dim oRespuesta As New XmlDocument
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End Try
    End Function
    ''' <summary>
    ''' Registers one purchase against the current loan and returns Comprar's response, or a 10008
    ''' error document carrying the exception message. The order is fixed: log the changes, call
    ''' Comprar, assign the loan fields, save with SalvarV2, then write the purchase rows with
    ''' add_Compra. A failure at any step throws into the catch, which rolls the transaction back.
    ''' </summary>
    Public Function CRIngresoCompra(ByVal idfecha As Date, _
                                    ByVal isBeneficiario As String, _
                                   ByVal isDescripcion As String, _
                                    ByVal ixCategorias As XmlDocument, _
                                   ByVal idTotal As Double, _
                                   ByVal isCuentaOrigen As String, _
                                   ByVal isDato1 As String, _
                                   ByVal isDato2 As String, _
                                   ByVal isIdTrxPCuota As String, _
                                   ByVal oNCuenta As PrisaDex.Cuenta, _
                                   ByVal gsConexion As String, _
                                   ByVal ioProyectoCompraDetalle As PrisaDex.ProyCompraDetalle, _
                                   ByVal dfecha As Date, _
                                   ByVal IDDARIO As Decimal, oCmdEjecutar As Data.SqlClient.SqlCommand, iIdDiario As String, Optional SEstado As String = "", Optional observacion As String = "") As XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oRespuesta As New XmlDocument
        Dim lError As Long
        Dim dError As String
        Dim oGSQL As New GSQL(gsConexion)
        Dim oKatios As New FRNKatios(gsIdKatios)
        Dim ixXMLTrx As XmlDocument = New XmlDocument
        Dim oListaCuentas As New ListaCuentas(gsConexion, gsIdKatios)
        Dim IdCtaCaja As String = ""
        Dim IdCtaCupo As String = ""
        Dim oRespuestaIdTrx As XmlDocument = New XmlDocument
        Dim dSkFondeadorNVO As Decimal = 0
        Dim dSkFondeadorVC As Decimal = 0
        Dim nResp As XmlDocument = New XmlDocument

        ' Settles which command and transaction to use. A passed command becomes the shared one.
        ' With neither a passed nor a shared command, GSQL opens a new transaction, and only in
        ' that case is the commit done here.
        If oCmdEjecutar IsNot Nothing Then goPRSTMSCmd = oCmdEjecutar
        If goPRSTMSCmd Is Nothing Then
            oCmdEjecutar = oGSQL.crearTransaccion(lError, dError)
            If oCmdEjecutar Is Nothing Then
                oGSQL.closeConnection()
            End If
        Else
            oCmdEjecutar = goPRSTMSCmd
        End If

        ' isIdTrxPCuota is replaced by isDato2 before any use, so the value the caller passed for
        ' it is not read.
        isIdTrxPCuota = isDato2
        Try
            IdCtaCaja = IdPrestamo

            ' Each addValor call records a field name, the new value and the field's current
            ' value. It runs before the assignments below so that the current value is still the
            ' old one. Moving the assignments above these calls would log the new value as the old
            ' one too.
            oDetalle.addValor("IdEstado", "Actualizacion", "ACTIVO", IdEstado, "0", IdPrestamo, NDoc, TDoc, "0", "")
            oDetalle.addValor("SubEstado", "Actualizacion", "Compra", SubEstado, "0", IdPrestamo, NDoc, TDoc, "0", "")
            oDetalle.addValor("CodCtivoCompra", "Actualizacion", ioProyectoCompraDetalle.CodCtivo, CodCtivoCompra, "0", IdPrestamo, NDoc, TDoc, "0", "")
            oDetalle.addValor("CtivoCompra", "Actualizacion", ioProyectoCompraDetalle.Ctivo, CtivoCompra, "0", IdPrestamo, NDoc, TDoc, "0", "")
            oDetalle.addValor("IdCuentaOrden", "Actualizacion", "0", IdCuentaOrden, "0", IdPrestamo, NDoc, TDoc, "0", "")
            oDetalle.addValor("TDocFondeador", "Actualizacion", "", TDocFondeador, "0", IdPrestamo, NDoc, TDoc, "0", "")
            oDetalle.addValor("NDocFondeador", "Actualizacion", "", NDocFondeador, "0", IdPrestamo, NDoc, TDoc, "0", "")
            ' The new value logged for the funder balance is "0", with the current SKFondeador as
            ' the previous value. Of the fields logged here, this method assigns only IdEstado,
            ' SubEstado, CodCtivoCompra and CtivoCompra.
            oDetalle.addValor("SKFondeadorVC", "Actualizacion", "0", PRSTMSSALDOS.SKFondeador, "0", IdPrestamo, NDoc, TDoc, "0", "")

            ' Comprar reports failure through lError rather than an exception. Converting a
            ' non-zero code into an exception sends the flow to the rollback.
            oRespuestaIdTrx = Comprar(ioProyectoCompraDetalle, iIdDiario, oCmdEjecutar, lError)
            If lError <> 0 Then Throw New Exception("Error Registrando Compra")
            IdEstado = "ACTIVO"
            SubEstado = "Compra"
            CodCtivoCompra = ioProyectoCompraDetalle.CodCtivo
            CtivoCompra = ioProyectoCompraDetalle.Ctivo
            ' SalvarV2 saves the updated loan on the same command. Its ERROR child is compared as
            ' text to "00000", so "0" is treated as a failure. A missing node throws and is
            ' caught.
            Dim xRespuestaSv As XmlDocument = SalvarV2(oCmdEjecutar)
            If xRespuestaSv.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                ' add_Compra reports through lError, which it overwrites with the result of its
                ' last stored procedure call.
                add_Compra(nResp, oCmdEjecutar, gsConexion, ioProyectoCompraDetalle, dfecha, lError, dError, SEstado, observacion)
                If lError = 0 Then
                    ' goPRSTMSCmd Is Nothing holds only when this method created the transaction.
                    ' A transaction owned by the caller is left open for the caller to commit.
                    If oCmdEjecutar.Transaction IsNot Nothing AndAlso goPRSTMSCmd Is Nothing Then
                        oCmdEjecutar.Transaction.Commit()
                        oGSQL.closeConnection()
                    End If
                    ' The success result is the Comprar response, not the SalvarV2 response.
                    Return oRespuestaIdTrx
                Else
                    Throw New Exception("Error Registrando Compra")
                End If
            Else
                Throw New Exception("Error Registrando Proceso")
            End If

        Catch ex As Exception
            ' The rollback applies to whatever transaction the command carries. When the caller
            ' owns it, the caller's earlier work in that transaction is undone too.
            If oCmdEjecutar IsNot Nothing AndAlso oCmdEjecutar.Transaction IsNot Nothing Then
                oCmdEjecutar.Transaction.Rollback()
            End If
            oGSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10008", ex.Message)
        End Try
    End Function

    Private Sub add_Compra(ByVal xDocCuenta As XmlDocument, ByRef oCmdEjecutar As SqlClient.SqlCommand, ByVal gsConexion As String, _
                           ByVal ioProyectoCompraDetalle As PrisaDex.ProyCompraDetalle, ByVal dFecha As Date, _
                           Optional ByRef lError As Long = 0, Optional ByRef dError As String = "", _
                           Optional ByVal Subestado As String = "", Optional ByVal Observacion As String = "")

        Dim oGSQL As New GSQL(gsConexion)
        Dim oParam As SqlClient.SqlParameter = New SqlClient.SqlParameter()
        Dim oKatios As New FRNKatios(gsIdKatios)
        Dim oTitulos As List(Of PrisaDex.DPTitulos)
        Dim xmlreader As XmlTextReader
        Dim oReader As StringReader
        Dim xmlSerial As XmlSerializer

        Try
            oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
            ' The command is shared with earlier calls, so its parameters are cleared before each
            ' procedure. Otherwise earlier parameters would be sent along.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = "ADD_CompraEncabezado"
            oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios
            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int)
            oParam.Value = IdPrestamo
            oParam = oCmdEjecutar.Parameters.Add("@ProyectoV", SqlDbType.VarChar)
            ' The sale project comes from ProyVentaAsoc when it is non-blank; otherwise it is
            ' looked up for the loan. It is kept in gdIdProyectoVenta so the title updates and the
            ' second header call use the same value.
            If Not (ioProyectoCompraDetalle.ProyVentaAsoc Is Nothing OrElse ioProyectoCompraDetalle.ProyVentaAsoc.Trim().Equals(String.Empty)) Then
                gdIdProyectoVenta = ioProyectoCompraDetalle.ProyVentaAsoc.Trim()
            Else
                gdIdProyectoVenta = oKatios.get_AllProyectoVenta("", IdPrestamo)
            End If
            oParam.Value = gdIdProyectoVenta
            oParam = oCmdEjecutar.Parameters.Add("@ProyectoC", SqlDbType.VarChar)
            oParam.Value = ioProyectoCompraDetalle.Proyecto
            oParam = oCmdEjecutar.Parameters.Add("@FCompra", SqlDbType.DateTime)
            oParam.Value = dFecha
            oParam = oCmdEjecutar.Parameters.Add("@ValorCompra", SqlDbType.Decimal)
            oParam.Value = ioProyectoCompraDetalle.VCompra
            oParam = oCmdEjecutar.Parameters.Add("@TDocF", SqlDbType.VarChar)
            oParam.Value = TDocFondeador
            oParam = oCmdEjecutar.Parameters.Add("@NDocF", SqlDbType.VarChar)
            oParam.Value = NDocFondeador
            oParam = oCmdEjecutar.Parameters.Add("@Subestado", SqlDbType.VarChar)
            oParam.Value = Subestado
            oParam = oCmdEjecutar.Parameters.Add("@Observacion", SqlDbType.VarChar)
            oParam.Value = Observacion
            oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.BigInt)
            oParam.Value = IdDiario
            oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)

            ' A non-zero code from the first header call skips every later step and returns that
            ' code to CRIngresoCompra, which then rolls back.
            If lError = 0 Then
                oTitulos = New List(Of PrisaDex.DPTitulos)
                xmlSerial = New XmlSerializer(oTitulos.GetType)
                ' XmlSerializer for List(Of DPTitulos) expects the root ArrayOfDPTitulos, so the
                ' TITULOS root tag is renamed before deserializing. Only the exact tags <TITULOS>
                ' and </TITULOS> are matched, so a root with attributes is not renamed.
                oReader = New StringReader(ioProyectoCompraDetalle.XMLTrx.Replace("<TITULOS>", "<?xml version='1.0' ?> <ArrayOfDPTitulos xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema'>'").Replace("</TITULOS>", "</ArrayOfDPTitulos>"))
                xmlreader = New XmlTextReader(oReader)
                ' Prohibiting DTDs makes a document with a DOCTYPE throw instead of being
                ' processed. That exception ends as code 4000.
                xmlreader.DtdProcessing = DtdProcessing.Prohibit
                oTitulos = CType(xmlSerial.Deserialize(xmlreader), List(Of PrisaDex.DPTitulos))

                For Each oTitulo As PrisaDex.DPTitulos In oTitulos
                    ' lError is reset for each title so that each update is judged only by its own
                    ' call.
                    lError = 0
                    oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
                    oCmdEjecutar.Parameters.Clear()
                    oCmdEjecutar.CommandText = "SP_UPDVentaDetallexCompra"
                    oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParam.Value = gsIdKatios
                    oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int)
                    oParam.Value = IdPrestamo
                    oParam = oCmdEjecutar.Parameters.Add("@Cuota", SqlDbType.Int)
                    oParam.Value = oTitulo.Cuota
                    oParam = oCmdEjecutar.Parameters.Add("@DiasCompra", SqlDbType.Int)
                    oParam.Value = oTitulo.DiasCompra
                    oParam = oCmdEjecutar.Parameters.Add("@ValorCompra", SqlDbType.Decimal)
                    oParam.Value = oTitulo.ValorTitulo
                    oParam = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
                    oParam.Value = gdIdProyectoVenta
                    oParam = oCmdEjecutar.Parameters.Add("@ProyectoC", SqlDbType.VarChar)
                    oParam.Value = ioProyectoCompraDetalle.Proyecto
                    oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)

                    ' The first failed update exits at once, skipping the remaining titles and the
                    ' final header call. The updates already run stay in the transaction until the
                    ' caller rolls back.
                    If lError <> 0 Then
                        Exit Sub
                    End If
                Next

                ' The header procedure is called again with the same values plus @compraTotal =
                ' True, after all titles are updated. With an empty title list the loop does
                ' nothing, and this call still runs because lError keeps the first header's 0.
                If lError = 0 Then
                    oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
                    oCmdEjecutar.Parameters.Clear()
                    oCmdEjecutar.CommandText = "ADD_CompraEncabezado"
                    oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParam.Value = gsIdKatios
                    oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int)
                    oParam.Value = IdPrestamo
                    oParam = oCmdEjecutar.Parameters.Add("@ProyectoV", SqlDbType.VarChar)
                    oParam.Value = gdIdProyectoVenta
                    oParam = oCmdEjecutar.Parameters.Add("@ProyectoC", SqlDbType.VarChar)
                    oParam.Value = ioProyectoCompraDetalle.Proyecto
                    oParam = oCmdEjecutar.Parameters.Add("@FCompra", SqlDbType.DateTime)
                    oParam.Value = dFecha
                    oParam = oCmdEjecutar.Parameters.Add("@ValorCompra", SqlDbType.Decimal)
                    oParam.Value = ioProyectoCompraDetalle.VCompra
                    oParam = oCmdEjecutar.Parameters.Add("@TDocF", SqlDbType.VarChar)
                    oParam.Value = TDocFondeador
                    oParam = oCmdEjecutar.Parameters.Add("@NDocF", SqlDbType.VarChar)
                    oParam.Value = NDocFondeador
                    oParam = oCmdEjecutar.Parameters.Add("@Subestado", SqlDbType.VarChar)
                    oParam.Value = Subestado
                    oParam = oCmdEjecutar.Parameters.Add("@Observacion", SqlDbType.VarChar)
                    oParam.Value = Observacion
                    oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.BigInt)
                    oParam.Value = IdDiario
                    oParam = oCmdEjecutar.Parameters.Add("@compraTotal", SqlDbType.Bit)
                    oParam.Value = True
                    oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)
                End If
            End If

        Catch ex As Exception
            ' Any exception, including a malformed XMLTrx, reports the fixed code 4000 with the
            ' exception's message.
            lError = 4000
            dError = ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Handles the titles held by the funder: it updates each title whose TipoF is "F" and posts
    ''' one capital payment to the funder. It returns a PAGO document as a string, or a RESPUESTA
    ''' error string after rolling back the caller's transaction. lError carries the last stored
    ''' procedure code back to the caller.
    ''' </summary>
    Public Function procesarCompraFondeador(ByVal gsConexion As String, xmlTrx As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ixParametros As XmlDocument) As String


        Dim oGSQL As New GSQL(gsConexion)
        Dim dError2 As String


        Try

            Dim dFCC As Double = 0D
            Dim dkFondeador As Double = 0D
            Dim dvalor As Double = 0D
            Dim dDFC As Double = 0D
            Dim oKatios As New FRNKatios(gsIdKatios)
            Dim oParam As SqlClient.SqlParameter = New SqlClient.SqlParameter()
            Dim oTitulos As List(Of PrisaDex.DPTitulos) = New List(Of PrisaDex.DPTitulos)
            Dim xmlSerial As XmlSerializer = New XmlSerializer(oTitulos.GetType)
            ' The payment date comes from the FPG child of ixParametros. A missing node or a value
            ' CDate cannot parse throws and ends in the generic error.
            Dim dFPG As Date = CDate(ixParametros.DocumentElement.SelectSingleNode("FPG").InnerText)
            Dim oReader As StringReader = New StringReader(xmlTrx.Replace("<TITULOS>", "<?xml version='1.0' ?> <ArrayOfDPTitulos xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema'>'").Replace("</TITULOS>", "</ArrayOfDPTitulos>"))
            Dim xmlreader As XmlTextReader = New XmlTextReader(oReader)
            xmlreader.DtdProcessing = DtdProcessing.Prohibit
            oTitulos = CType(xmlSerial.Deserialize(xmlreader), List(Of PrisaDex.DPTitulos))


            For Each oTitulo As PrisaDex.DPTitulos In oTitulos

                ' Only funder titles count. For two such titles with ValorTitulo 1000 and 500,
                ' VCompra 900 and 450 and InteresKI 60 and 30, the totals become dkFondeador 1500,
                ' dvalor 1350 and dDFC 90. dFCC sums CapitalVencimiento in the same way.
                If oTitulo.TipoF = "F" Then

                    dFCC += oTitulo.CapitalVencimiento

                    dkFondeador += oTitulo.ValorTitulo
                    dvalor += oTitulo.VCompra
                    dDFC += oTitulo.InteresKI

                    lError = 0
                    oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
                    oCmdEjecutar.Parameters.Clear()
                    oCmdEjecutar.CommandText = "SP_UPDVentaDetallexCompra"
                    oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParam.Value = gsIdKatios
                    oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int)
                    oParam.Value = IdPrestamo

                    oParam = oCmdEjecutar.Parameters.Add("@Cuota", SqlDbType.Int)
                    oParam.Value = oTitulo.Cuota


                    oParam = oCmdEjecutar.Parameters.Add("@DiasCompra", SqlDbType.Int)
                    oParam.Value = oTitulo.DiasCompra

                    oParam = oCmdEjecutar.Parameters.Add("@ValorCompra", SqlDbType.Decimal)
                    oParam.Value = oTitulo.VCompra

                    ' Each funder title is sent with TipoF "P", and its ValorCompra is the title's
                    ' VCompra rather than ValorTitulo.
                    oParam = oCmdEjecutar.Parameters.Add("@TipoF", SqlDbType.VarChar)
                    oParam.Value = "P"

                    oGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError2)

                    ' A failed update rolls back and closes right away, returning the error as a
                    ' string. The remaining titles are not processed.
                    If lError <> 0 Then

                        Dim oRtaErrorSP As XmlDocument = New XmlDocument()
                        oRtaErrorSP.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error Al actualizar Venta Detalle</DESCRIPCION></RESPUESTA>")
                        oCmdEjecutar.Transaction.Rollback()
                        oGSQL.closeConnection()
                        Return oRtaErrorSP.OuterXml
                    End If

                End If

            Next


            Dim dResp As XmlDocument = New XmlDocument()


            Dim xmlRespuesta As XmlDocument = New XmlDocument()

            Dim xmlPagoFondeador As String = "<PAGO "

            Dim numeroCC As String = ""
            Dim cTrx As XmlNode

            ' The product's transaction configuration comes back as the Trxs attribute of the
            ' first row. That attribute holds XML, which is parsed here with external resources
            ' disabled. A response without a row throws and ends in the generic error.
            dResp = oKatios.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)

            Dim xmlTrxs As XmlDocument = New XmlDocument()
            xmlTrxs.XmlResolver = Nothing
            xmlTrxs.LoadXml(dResp.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

            Dim oGlobales As Globales = Globales.GetInstance()

            ' When no funder title has a purchase value, nothing is posted and the result is the
            ' empty element "<PAGO />".
            If dvalor > 0D Then

                ' A fresh ADetalle means procesar sees only the change logged for this payment.
                oDetalle = New ADetalle


                ' The payment needs the PAGOCAPITALFONDEADOR transaction in the product
                ' configuration. Without it the method throws and rolls back.
                cTrx = xmlTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGOCAPITALFONDEADOR']")


                If cTrx IsNot Nothing Then

                    Dim cCC As String = oKatios.get_CtivoFondo("0806", oCmdEjecutar, lError)

                    ' Only the part before the first dash is kept and converted to a number, so
                    ' "57-A" becomes 57. That number is the Diario attribute and the diary
                    ' argument for procesar.
                    numeroCC = CLng(cCC.Split(New Char() {"-"c})(0))

                    xmlPagoFondeador = xmlPagoFondeador & " Diario='" & numeroCC & "'>"

                    ' The configured TRX node is copied verbatim into the payment so that procesar
                    ' can read it from the same document.
                    xmlPagoFondeador = xmlPagoFondeador & cTrx.OuterXml

                    xmlPagoFondeador = xmlPagoFondeador & "<NDoc>" & NDoc & "</NDoc>"
                    xmlPagoFondeador = xmlPagoFondeador & "<TDoc>" & TDoc & "</TDoc>"
                    xmlPagoFondeador = xmlPagoFondeador & "<IdPrestamo>" & IdPrestamo & "</IdPrestamo>"

                    xmlPagoFondeador = xmlPagoFondeador & "<VALORES>"
                    xmlPagoFondeador = xmlPagoFondeador & "<VALOR ID='VNOMINAL'>" & dkFondeador & "</VALOR>"
                    xmlPagoFondeador = xmlPagoFondeador & "<VALOR ID='INTERES'>" & dDFC & "</VALOR>"
                    ' DIFTASA is nominal value minus (purchase value + interest). With the totals
                    ' above it is 1500 - (1350 + 90) = 60. Doubles are written with the current
                    ' culture's decimal separator.
                    xmlPagoFondeador = xmlPagoFondeador & "<VALOR ID='DIFTASA'>" & dkFondeador - (dvalor + dDFC) & "</VALOR>"
                    xmlPagoFondeador = xmlPagoFondeador & "<VALOR ID='CAPFONDO'>" & dFCC & "</VALOR>"
                    xmlPagoFondeador = xmlPagoFondeador & "</VALORES>"

                    ' The funder balance drops by the matured capital. For example, 5000 with a
                    ' dFCC of 1200 leaves 3800. The same amount is logged as a debit dated FPG.
                    PRSTMSSALDOS.SKFondeador = PRSTMSSALDOS.SKFondeador - dFCC

                    oDetalle.addValor("SKFondeador", "DB", dFCC, "", PRSTMSSALDOS.CPagadasF, dFPG, "", "", "0", "")
                    oDetalle = oDetalle

                    ' The payment is posted with transaction code "0806" on the caller's command,
                    ' so it commits or rolls back together with the title updates.
                    procesar("0806", numeroCC, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                    xmlPagoFondeador = xmlPagoFondeador & "</PAGO>"
                Else

                    Throw New Exception("No se existe configuración para el tipo de pago")

                End If


            Else
                xmlPagoFondeador = xmlPagoFondeador & "/>"
            End If

            ' Loading the assembled text checks that it is well-formed before it is returned as a
            ' string.
            xmlRespuesta.LoadXml(xmlPagoFondeador)

            Return xmlRespuesta.OuterXml

        Catch ex As Exception
            ' Any failure rolls back the caller's transaction, closes the connection and returns
            ' the generic 10003 response as a string.
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            Dim oRtaError As XmlDocument = New XmlDocument
            oRtaError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error no esperado</DESCRIPCION></RESPUESTA>")
            Return oRtaError.OuterXml
        End Try

    End Function


End Class
