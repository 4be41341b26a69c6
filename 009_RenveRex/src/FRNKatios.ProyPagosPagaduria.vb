' Reads payment-batch records through stored procedures, and registers, pays and imports
' payroll-deduction payment batches. The three getters share one pattern. Each builds a
' stored-procedure command on a new GSQL connection, gets XML from
' sql_SeleccionRegistrosXMLExplicit and deserializes the root's children into one entity.
' CargarPlantillaV6, PagarPagaduria and importarArchivos open a transaction with crearTransaccion
' and read their settings from DATA elements keyed by COD, taking each value from VALOR. Each
' commits and returns a RESPUESTA with ERROR 0, or rolls back in its Catch and returns ERROR 1.
' PagarPagaduria reloads the batch created by CargarPlantillaV6 through get_ProYPagosC before
' moving it to its next state.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.SqlClient


Partial Public Class FRNKatios

    ''' <summary>
    ''' Loads the batch for gsIdKatios and the given Ctivo through SP_GETProYPagosC, then fills
    ''' CodCtivo from RCaja. Returns Nothing when no command can be created. Otherwise it returns an
    ''' entity even when the procedure yields no rows; in that case the freshly constructed
    ''' ProyPagos comes back.
    ''' </summary>
    Public Function get_ProYPagosC(ByVal isCtivo As String) As PrisaDex.ProyPagos
        Dim lrDatos As XmlDocument
        Dim loCustomer As PrisaDex.ProyPagos
        Dim loComando As SqlClient.SqlCommand
        Dim loParmetro As New SqlClient.SqlParameter
        Dim loCon As New GSQL(gsConexion)
        Dim lnNumError As Long
        Dim lsMsgError As String
        Dim lstrrd As XmlTextReader = Nothing
        Dim lsrRead As StringReader = Nothing
        Dim lxmlNode As XmlNode
        Dim xserial As XmlSerializer

        loComando = loCon.crearComando(lnNumError, lsMsgError)

        ' With no command nothing can run, so callers get Nothing instead of an entity and must be
        ' ready for it.
        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_GETProYPagosC"
        loParmetro = loComando.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        loParmetro.Value = gsIdKatios
        loParmetro = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmetro.Value = isCtivo


        lrDatos = New XmlDocument
        lrDatos = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnNumError, lsMsgError, False)

        'CARGA DE DATOS A LA ENTIDAD
        loCustomer = New PrisaDex.ProyPagos

        ' Each child node is deserialized into a new object that replaces the previous one, so
        ' with several rows only the last survives. The serializer is rebuilt per node from
        ' loCustomer's runtime type.
        For Each lxmlNode In lrDatos.DocumentElement.ChildNodes
            xserial = New XmlSerializer(loCustomer.[GetType]())
            lsrRead = New StringReader(lxmlNode.OuterXml)
            lstrrd = New XmlTextReader(lsrRead)
            loCustomer = CType(xserial.Deserialize(lstrrd), PrisaDex.ProyPagos)
        Next

        ' CodCtivo is written through the Proyecto view of the entity. Convert.ToInt32 throws here
        ' if RCaja holds text that is not an integer.
        CType(loCustomer, PrisaDex.Proyecto).CodCtivo = Convert.ToInt32(loCustomer.RCaja)

        Return loCustomer
    End Function

    ''' <summary>
    ''' Same flow as get_ProYPagosC but calls SP_GETProYPagos and does not derive CodCtivo from
    ''' RCaja.
    ''' </summary>
    Public Function get_ProYPagos(ByVal isCtivo As String) As PrisaDex.ProyPagos
        Dim lrDatos As XmlDocument
        Dim loCustomer As PrisaDex.ProyPagos
        Dim loComando As SqlClient.SqlCommand
        Dim loParmetro As New SqlClient.SqlParameter
        Dim loCon As New GSQL(gsConexion)
        Dim lnNumError As Long
        Dim lsMsgError As String
        Dim lstrrd As XmlTextReader = Nothing
        Dim lsrRead As StringReader = Nothing
        Dim lxmlNode As XmlNode
        Dim xserial As XmlSerializer

        loComando = loCon.crearComando(lnNumError, lsMsgError)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_GETProYPagos"
        loParmetro = loComando.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        loParmetro.Value = gsIdKatios
        loParmetro = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmetro.Value = isCtivo


        lrDatos = New XmlDocument
        lrDatos = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnNumError, lsMsgError, False)

        'CARGA DE DATOS A LA ENTIDAD
        loCustomer = New PrisaDex.ProyPagos

        For Each lxmlNode In lrDatos.DocumentElement.ChildNodes
            xserial = New XmlSerializer(loCustomer.[GetType]())
            lsrRead = New StringReader(lxmlNode.OuterXml)
            lstrrd = New XmlTextReader(lsrRead)
            loCustomer = CType(xserial.Deserialize(lstrrd), PrisaDex.ProyPagos)
        Next

        Return loCustomer
    End Function

    ''' <summary>
    ''' Loads the detail of one loan inside a batch, keyed by gsIdKatios, Ctivo and loan id, keeping
    ''' the last row returned.
    ''' </summary>
    Public Function get_ProyPagoDetalle(ByVal isCtivo As String, ByVal isIdPrestamo As String) As PrisaDex.ProYPagoDetalle
        Dim lrDatos As XmlDocument
        Dim loCustomer As PrisaDex.ProYPagoDetalle
        Dim loComando As SqlClient.SqlCommand
        Dim loParmetro As New SqlClient.SqlParameter
        Dim loCon As New GSQL(gsConexion)
        Dim lnNumError As Long
        Dim lsMsgError As String
        Dim lstrrd As XmlTextReader = Nothing
        Dim lsrRead As StringReader = Nothing
        Dim lxmlNode As XmlNode
        Dim xserial As XmlSerializer

        loComando = loCon.crearComando(lnNumError, lsMsgError)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_GETProyPagoDetalle"
        loParmetro = loComando.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        loParmetro.Value = gsIdKatios
        loParmetro = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmetro.Value = isCtivo
        ' The loan id arrives as text but is bound as BigInt. The conversion happens when the
        ' command executes, so a non-numeric id fails at execution rather than here.
        loParmetro = loComando.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        loParmetro.Value = isIdPrestamo


        lrDatos = New XmlDocument
        lrDatos = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnNumError, lsMsgError, False)

        'CARGA DE DATOS A LA ENTIDAD
        loCustomer = New PrisaDex.ProYPagoDetalle

        For Each lxmlNode In lrDatos.DocumentElement.ChildNodes
            xserial = New XmlSerializer(loCustomer.[GetType]())
            lsrRead = New StringReader(lxmlNode.OuterXml)
            lstrrd = New XmlTextReader(lsrRead)
            loCustomer = CType(xserial.Deserialize(lstrrd), PrisaDex.ProYPagoDetalle)
        Next

        Return loCustomer
    End Function

    ''' <summary>
    ''' Creates a batch from a comma-separated file of loan/value pairs in two passes over the same
    ''' file. The first pass totals and counts the values. Then the cash transaction that supplies
    ''' the batch number is created, the initial state is taken from the PAGO flow, the batch is
    ''' registered and its state changed. The second pass loads each loan through loComand. The
    ''' batch row is then inserted through loComand and the transaction committed.
    ''' </summary>
    Public Function CargarPlantillaV6(ByVal Codigo As String, ByVal ixTotales As XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode) As XmlDocument
        Dim ixRta As New XmlDocument
        Dim ixRtaProcesoEstado As XmlDocument
        Dim loProyPagos As PrisaDex.ProyPagos
        Dim lnNumError As Long
        Dim lsMsgError As String
        Dim loConex As New GSQL(gsConexion)
        Dim ixRtaProcess As New XmlDocument
        ' The transaction command is created before the Try. The loans and the batch row both go
        ' through it, so they commit or roll back together.
        Dim loComand As SqlClient.SqlCommand = loConex.crearTransaccion(lnNumError, lsMsgError)
        Dim lsArchivoC As String
        Dim lsPathArchivo As String
        Dim liCantPrestamos As Long
        Dim ldValorPago As Decimal
        Dim ldValorTotal As Decimal
        Dim liCanidadPrestamos As Integer
        Dim lixmlResp As XmlDocument
        Dim lsIdPago As String
        Dim stread_A As System.IO.StreamReader = Nothing
        Dim lsLineA As String
        Dim lsliner() As String
        If loComand Is Nothing Then
            loConex.closeConnection()
            Return Nothing
        End If

        Try
            'CARGAR DATOS DE CUENTA Y VALOR DE PAGOS
            lsPathArchivo = ixTotales.SelectSingleNode("CONFIGURACION/DATA[@COD='PATH']").Attributes("VALOR").Value
            lsArchivoC = ixTotales.SelectSingleNode("CONFIGURACION/DATA[@COD='PAG']").Attributes("VALOR").Value
            ' The VALOR text is converted implicitly to Decimal under the current culture; a
            ' non-numeric value throws into the Catch.
            ldValorPago = ixTotales.SelectSingleNode("CONFIGURACION/DATA[@COD='VPAG']").Attributes("VALOR").Value

            ' The file location combines PATH and PAG with document type "3". The same "3" becomes
            ' TDocPagaduria and prefixes the "3-PAG" lookup further down.
            lsPathArchivo = rutaEnBase(MergePlantillas(lsPathArchivo, lsArchivoC, "3"))
            liCantPrestamos = 0


            'por cada pagaduria
            Dim lsPrestamo As String = ""
            Dim lsCodCtivo As String = ""

            stread_A = New System.IO.StreamReader(lsPathArchivo)
            ldValorTotal = 0
            liCanidadPrestamos = 0
            ' First pass. Each line is split on commas and read as pairs (loan, value), and only
            ' the value half is used. Example: "A1,100,A2,250" visits indexes 0, 2 and 4, adding
            ' 100 and 250 for a total of 350 and a count of 2.
            Do While stread_A.Peek() >= 0
                lsLineA = stread_A.ReadLine
                lsliner = lsLineA.Split(","c)
                ' The loop runs up to Count inclusive, so the last index can pass the end. With 4
                ' fields, index 4 fails the guard, lsCodCtivo stays empty and nothing is added. A
                ' trailing loan with no value is not counted.
                For index = 0 To lsliner.Count Step 2
                    If lsliner.Count > index + 1 Then
                        lsCodCtivo = lsliner.ElementAt(index + 1)
                    End If
                    If Not lsCodCtivo = "" Then
                        ' The text value is added to a Decimal by implicit conversion; a
                        ' non-numeric value throws and the whole batch rolls back.
                        ldValorTotal = ldValorTotal + lsCodCtivo
                        liCanidadPrestamos = liCanidadPrestamos + 1
                    End If
                    ' Reset so a pair missing its value does not reuse the previous pair's value.
                    lsCodCtivo = ""
                Next
            Loop

            stread_A.Close()
            stread_A = Nothing

            'Proceso
            loProyPagos = New PrisaDex.ProyPagos
            loProyPagos.IdKatios = Me.gsIdKatios
            loProyPagos.NDocPagaduria = lsArchivoC
            loProyPagos.TDocPagaduria = "3"
            loProyPagos.ValorPagaduria = ldValorPago
            loProyPagos.ValorPago = ldValorTotal
            loProyPagos.Nombre = "PROYPAGOS "

            'crear proceso
            Dim lsNombreCa = "PAGO Pagaduria " & lsArchivoC

            Dim lsXmlCatVal As XmlDocument = New XmlDocument()
            lsXmlCatVal.LoadXml("<CATEGORIAS></CATEGORIAS>")
            Dim oProDatosPagaduria As New XmlDocument

            ' The payroll entity is found by "3-PAG", and its CODCTIVO is copied only when
            ' present. If the response lacks RESPUESTA/Pagaduria, SelectSingleNode returns Nothing
            ' and the attribute access throws into the Catch.
            oProDatosPagaduria = Me.get_PagaduriaBusqueda("3" & "-" & lsArchivoC, Me.gsIdKatios)
            If Not oProDatosPagaduria.SelectSingleNode("RESPUESTA/Pagaduria").Attributes("CODCTIVO") Is Nothing Then
                loProyPagos.CodCtivo = oProDatosPagaduria.SelectSingleNode("RESPUESTA/Pagaduria").Attributes("CODCTIVO").Value
            End If

            ' Creates the administrative cash transaction whose response carries the Ctivo that
            ' numbers this batch.
            lixmlResp = Me.caja_Administrativo(DateTime.Now,
                             TDocUsuarioActual,
                             gsUsuarioActual, lsNombreCa,
                             lsXmlCatVal, 0,
                             "603868", "0",
                             "", 0, "0703", "", ixRtaProcess, Nothing,
                             "", "", "", "", "", -1)

            Dim oAXml As AdminXml = New AdminXml(lixmlResp)

            loProyPagos.Ctivo = CLng(oAXml.XmlTraerValor("/RESPUESTA/TRANSACCION/@Ctivo"))
            loProyPagos.Ctivo = CLng(oAXml.XmlTraerValor("/RESPUESTA/TRANSACCION/@Ctivo"))
            ' Format pads to at least five digits, so 42 becomes "00042", while numbers above
            ' 99999 keep all their digits.
            loProyPagos.Ctivo = Format(CLng(loProyPagos.Ctivo), "00000")
            loProyPagos.Nombre = lsNombreCa & " " & loProyPagos.Ctivo

            Dim lrConfFlujo As New XmlDocument
            lrConfFlujo = Me.empresa_ProcesosV2("PAGO")
            If lrConfFlujo.InnerXml <> "" Then
                ' The initial state is the DESTINO of the PAGO flow's SUBESTADO whose SubEstadoOri
                ' is empty; the concatenation yields @SubEstadoOri=''. Its SubEstadoDes,
                ' EstDestino and EstadoGeneral fill Estado, EstadoP and EstadoGeneral. An empty
                ' configuration leaves them unset.
                loProyPagos.Estado = lrConfFlujo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri=''" + "]/DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value
                loProyPagos.EstadoP = lrConfFlujo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri=''" + "]/DESTINO").Attributes.GetNamedItem("EstDestino").Value
                loProyPagos.EstadoGeneral = lrConfFlujo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri=''" + "]/DESTINO").Attributes.GetNamedItem("EstadoGeneral").Value
            End If
            ' A new batch has no previous state, so both previous-state fields are blank.
            loProyPagos.EstadoA = String.Empty
            loProyPagos.EstadoPA = String.Empty
            ' Registers the batch with a description built from name, Ctivo and general state; the
            ' response's ERROR decides the branch below.
            ixRtaProcesoEstado = Me.caja_AdminProyPagos(Me.gsIdKatios,
                                                                  Me.TDocUsuarioActual,
                                                                  Me.gsUsuarioActual,
                                                                  Me.IPOrigen,
                                                                  DateTime.Now,
                                                                  Me.TDocUsuarioActual,
                                                                  Me.gsUsuarioActual,
                                                                  lsNombreCa & " " & loProyPagos.Ctivo & " " & loProyPagos.EstadoGeneral, lsXmlCatVal.OuterXml,
                                                                  0, "603868",
                                                                  gsIdKatios, "CRVT", 0, "0703", loProyPagos.Ctivo, loProyPagos, "", "", "")
            Dim rnDatos As RenveRex.RNProceso

            ' On ERROR 0, the IdDiario of the returned TRANSACCION goes to cambiarEstado with the
            ' key "Ctivo-CodCtivo". Any nonzero result throws. When no Estado was configured,
            ' EstadoGeneral becomes "PROCESO" first.
            If ixRtaProcesoEstado.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                If String.IsNullOrEmpty(loProyPagos.Estado) Then
                    loProyPagos.EstadoGeneral = "PROCESO"
                End If

                Dim liIdDiario As String = ixRtaProcesoEstado.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                rnDatos = New RNProceso(Me.gsIdKatios, Me.TDocUsuarioActual, Me.gsUsuarioActual)
                Dim liResultcp As Integer = 0
                liResultcp = rnDatos.cambiarEstado(Me.gsIdKatios, "PAGO", loProyPagos.Ctivo & "-" & loProyPagos.CodCtivo, loProyPagos.EstadoP, loProyPagos.Estado, loProyPagos.EstadoPA, loProyPagos.EstadoA, loProyPagos.EstadoGeneral, loProyPagos.TDocPagaduria, loProyPagos.NDocPagaduria, liIdDiario, False, False, False, "", "", Nothing, "")
                If liResultcp <> 0 Then
                    Throw New Exception("Error no Esperado")
                End If
            Else
                Throw New Exception("Idkatios No Existe")
            End If
            ' Formatting and reparsing strips the time, leaving today's date at midnight; CDate
            ' parses under the current culture.
            loProyPagos.FCreacion = CDate(Format(Date.Now, "yyyy/MM/dd"))
            loProyPagos.FProceso = CDate(Format(Date.Now, "yyyy/MM/dd"))
            ' The operation count comes from the first pass, which counts values even when the
            ' loan field of a pair is empty.
            loProyPagos.NoOperaciones = liCanidadPrestamos
            ' Second pass over the same file. Only pairs with both loan and value non-empty reach
            ' cargarPrestamos, so a pair with an empty loan is counted above but not loaded.
            stread_A = New System.IO.StreamReader(lsPathArchivo)
            Do While stread_A.Peek() >= 0
                lsLineA = stread_A.ReadLine
                lsliner = lsLineA.Split(","c)
                For index = 0 To lsliner.Count Step 2
                    If lsliner.Count > index Then
                        lsPrestamo = lsliner.ElementAt(index)
                    End If
                    If lsliner.Count > index + 1 Then
                        lsCodCtivo = lsliner.ElementAt(index + 1)
                    End If
                    'For each pagador
                    If Not lsPrestamo = "" AndAlso Not lsCodCtivo = "" Then

                        ' Each loan is loaded with the VPAG value, the PAG document and the batch
                        ' entity, on the shared transaction command.
                        Me.cargarPrestamos(lsPrestamo, lsCodCtivo, ldValorPago, lsArchivoC, aoStorage.VirtualURL, "", "", "", "", loProyPagos, loComand, lnNumError, lsMsgError, False, "")
                        ' liCantPrestamos accumulates error numbers, not loans; it stays 0 when
                        ' every call reports 0.
                        liCantPrestamos = liCantPrestamos + lnNumError
                    End If
                    lsPrestamo = ""
                    lsCodCtivo = ""
                Next
            Loop

            stread_A.Close()
            stread_A = Nothing

            ' The batch row is added and the transaction committed only when no loan reported an
            ' error. Otherwise the Catch rolls the transaction back.
            If liCantPrestamos = 0 Then

                ' The batch row is inserted through the same command; a nonzero error throws, so
                ' nothing is committed.
                Me.proyPagos_add(loProyPagos, loComand, lnNumError)
                If lnNumError <> 0 Then
                    Throw New Exception("No es posible agregar pagos de la pagaduria")
                End If
                loComand.Transaction.Commit()
                ixRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & lsIdPago & "</LISTA></RESPUESTA>")
                Return ixRta
            Else
                Throw New Exception("No es posible agregar pagos de la pagaduria")
            End If
        Catch ex As Exception
            ' The reader is closed if either pass was interrupted, then everything done through
            ' loComand is rolled back. The method returns ERROR 1 instead of rethrowing, so
            ' callers must check RESPUESTA/ERROR.
            If Not stread_A Is Nothing Then
                stread_A.Close()
            End If
            loComand.Transaction.Rollback()
            ixRta.LoadXml("<RESPUESTA><ERROR>1</ERROR><LISTA> " & lsIdPago & "</LISTA></RESPUESTA>")
            Return ixRta
        End Try
    End Function
    ''' <summary>
    ''' Pays a registered batch. It takes CTIVO and FPAGO from the XML in oProceso.Data1, reloads
    ''' the batch with get_ProYPagosC and runs procPagosProYPagos for its total ValorPago. When that
    ''' reports ERROR 0, it moves the batch to the next PAGO flow state and posts the accounting
    ''' process. Only then does it commit.
    ''' </summary>
    Public Function PagarPagaduria(ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument
        Dim ixRta As New XmlDocument
        Dim lsMensaje As String
        Dim lsTipoP As String
        Dim lnNumError As Long
        Dim lsMsgError As String
        Dim lxmlDataArchivo As String = oProceso.Data1
        Dim lxmlDataArchivoDoc As XmlDocument = New XmlDocument
        Dim lnVlrLiquidacion As Decimal
        ' Malformed Data1 returns ERROR 1 with the parser message before any connection is opened.
        Try
            lxmlDataArchivoDoc.LoadXml(lxmlDataArchivo)
        Catch ex As Exception
            ixRta.LoadXml("<RESPUESTA><ERROR>1" & "</ERROR><DESCRIPCION> " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return ixRta
        End Try


        Dim lsRC As String

        Dim loConex As New GSQL(gsConexion)
        lnVlrLiquidacion = 0
        Dim loComand As SqlClient.SqlCommand = loConex.crearTransaccion(lnNumError, lsMsgError)
        If loComand Is Nothing Then
            loConex.closeConnection()
            Return Nothing
        End If

        Try
            Dim lsCtivoK As String = lxmlDataArchivoDoc.SelectSingleNode("CONFIGURACION/DATA[@COD='CTIVO']").Attributes("VALOR").Value
            Dim lsFechad As String = lxmlDataArchivoDoc.SelectSingleNode("CONFIGURACION/DATA[@COD='FPAGO']").Attributes("VALOR").Value
            'traer informacion
            Dim loProyPagos As PrisaDex.ProyPagos = Me.get_ProYPagosC(lsCtivoK)
            Dim ixRtaest As XmlDocument
            ' The payment date is passed exactly as read from FPAGO, together with the batch
            ' entity and the process.
            ixRtaest = procPagosProYPagos(loProyPagos.ValorPago, _
                                          loProyPagos.NDocPagaduria, "", "", "", "", "",
                                          loProyPagos, "", oProceso, lsFechad)
            Dim lixmlDoc As AdminXml = New AdminXml(ixRtaest)
            ' Everything below runs only when procPagosProYPagos reports ERROR 0. Otherwise the
            ' Catch rolls the transaction back.
            If CLng(lixmlDoc.XmlTraerValor("/RESPUESTA/ERROR")) = "0" Then
                Dim lrConfFlujo As New XmlDocument
                lrConfFlujo = Me.empresa_ProcesosV2("PAGO")
                Dim lbProceso As Boolean = True
                If lrConfFlujo.InnerXml <> "" Then
                    ' lbProceso becomes False when Estado is Nothing or already equals the
                    ' destination configured for it. Example: Estado "A" with destination "B"
                    ' keeps it True. If no SUBESTADO matches Estado, SelectSingleNode returns
                    ' Nothing and the attribute access throws into the Catch.
                    If Not (loProyPagos.Estado <> lrConfFlujo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + loProyPagos.Estado + "']/DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value AndAlso Not loProyPagos.Estado Is Nothing) Then
                        lbProceso = False
                    End If
                    ' The current state pair is saved before being overwritten so it can become
                    ' the previous state.
                    lsTipoP = loProyPagos.Estado
                    lsRC = loProyPagos.EstadoP
                    ' Order matters. EstadoP and EstadoGeneral are looked up with the old Estado,
                    ' and Estado is replaced last because the XPath is built from it.
                    loProyPagos.EstadoP = lrConfFlujo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + loProyPagos.Estado + "']/DESTINO").Attributes.GetNamedItem("EstDestino").Value
                    loProyPagos.EstadoGeneral = lrConfFlujo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + loProyPagos.Estado + "']/DESTINO").Attributes.GetNamedItem("EstadoGeneral").Value
                    loProyPagos.Estado = lrConfFlujo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + loProyPagos.Estado + "']/DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value
                End If
                ' When no real transition happened, the previous-state fields are cleared instead
                ' of recording the old state.
                If Not lbProceso Then
                    loProyPagos.EstadoA = String.Empty
                    loProyPagos.EstadoPA = String.Empty
                Else
                    loProyPagos.EstadoA = lsTipoP
                    loProyPagos.EstadoPA = lsRC
                End If

                'Generar proceso contable Administrativo
                Dim ixRtaProcess As New XmlDocument
                Dim lsXmlCatVal As XmlDocument
                lsXmlCatVal = New XmlDocument()
                lsXmlCatVal.LoadXml("<CATEGORIAS></CATEGORIAS>")


                ' Posts the accounting entry dated today, handing over the entity with its new
                ' states. Any ERROR other than "0" throws and rolls back.
                ixRtaProcess = Me.caja_AdministrativoProyPagos(Now.Date, "3",
                                                                "10000001", "Pago pagaduria" & loProyPagos.NDocPagaduria,
                                                                lsXmlCatVal, 0,
                                                                "603868", gsIdKatios,
                                                                "CRVT", 0, "0705", loProyPagos.Ctivo,
                                                                loProyPagos, "", "", "")

                If ixRtaProcess.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
                    Throw New Exception("No es posible agregar pagos de la pagaduria")
                End If
                loComand.Transaction.Commit()
                ixRta.LoadXml("<RESPUESTA><ERROR>0" & "</ERROR><DESCRIPCION> " & lsMensaje & "</DESCRIPCION></RESPUESTA>")
                Return ixRta
            Else
                Throw New Exception("No es posible agregar pagos de la pagaduria")
            End If
        Catch ex As Exception
            loComand.Transaction.Rollback()
            ixRta.LoadXml("<RESPUESTA><ERROR>1" & "</ERROR><DESCRIPCION> " & lsMensaje & "</DESCRIPCION></RESPUESTA>")
            Return ixRta
        End Try

    End Function
    ''' <summary>
    ''' Imports data for a process. It reads the settings from oProceso.Data1 and fetches the
    ''' template through SP_GETPlantillaI on the transaction command. When the template's TCargue is
    ''' "2", cargardataImport runs on that same command; any other TCargue commits without
    ''' importing.
    ''' </summary>
    Public Function importarArchivos(ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument
        Dim ixRta As New XmlDocument
        Dim lnNumError As Long
        Dim lsMsgError As String
        Dim lxmlDataArchivo As String = oProceso.Data1
        Dim lxmlDataArchivoDoc As XmlDocument = New XmlDocument
        Dim loParmetro As New SqlClient.SqlParameter
        Try
            lxmlDataArchivoDoc.LoadXml(lxmlDataArchivo)
        Catch ex As Exception
            ixRta.LoadXml("<RESPUESTA><ERROR>1" & "</ERROR><DESCRIPCION> " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return ixRta
        End Try

        Dim loConex As New GSQL(gsConexion)
        Dim loComand As SqlClient.SqlCommand = loConex.crearTransaccion(lnNumError, lsMsgError)
        If loComand Is Nothing Then
            loConex.closeConnection()
            Return Nothing
        End If

        Try

            Dim lsPathArchivo As String = lxmlDataArchivoDoc.SelectSingleNode("CONFIGURACION/DATA[@COD='PATH']").Attributes("VALOR").Value
            Dim spathArray() As Char = {"*"c}
            ' The path is split on "*" and only the first piece is kept: "a.csv*b" gives "a.csv",
            ' and a path without "*" stays whole.
            Dim lpath = lsPathArchivo.Split(spathArray)
            Dim PathSave = lpath(0)

            Dim lsProc As String = lxmlDataArchivoDoc.SelectSingleNode("CONFIGURACION/DATA[@COD='IDPROCESO']").Attributes("VALOR").Value
            ' CDec and back to String normalizes the number, so "00042" becomes "42"; non-numeric
            ' text throws into the Catch.
            Dim lsCtivo As String = CDec(lxmlDataArchivoDoc.SelectSingleNode("CONFIGURACION/DATA[@COD='CTIVO']").Attributes("VALOR").Value)
            Dim lsCodCtivo As String = lxmlDataArchivoDoc.SelectSingleNode("CONFIGURACION/DATA[@COD='CODCTIVO']").Attributes("VALOR").Value


            ' The transaction command itself is set up as the template query. Its parameters stay
            ' on it when it is handed to cargardataImport.
            loComand.CommandType = CommandType.StoredProcedure
            loComand.CommandText = "SP_GETPlantillaI"

            loParmetro = loComand.Parameters.Add("@IdPlantilla", SqlDbType.VarChar)
            loParmetro.Value = oProceso.IdPlantilla

            loParmetro = loComand.Parameters.Add("@IdProceso", SqlDbType.VarChar)
            loParmetro.Value = lsProc

            loParmetro = loComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            loParmetro.Value = gsIdKatios

            Dim lxmlResult As New XmlDocument
            lxmlResult = loConex.sql_SeleccionRegistrosXMLExplicit(loComand, lnNumError, lsMsgError, False)

            ' When the template query reports an error, the Catch rolls the transaction back.
            If lnNumError = 0 Then
                ' A result without a TBLPLANTILLASI node makes SelectSingleNode return Nothing,
                ' and the attribute access throws, rolling back.
                Dim lsTCargue As String = lxmlResult.DocumentElement.SelectSingleNode("TBLPLANTILLASI").Attributes.GetNamedItem("TCargue").Value
                If lsTCargue = "2" Then
                    cargardataImport(loComand, lnNumError, lsMsgError, oProceso, lxmlResult)
                    If lnNumError <> 0 Then
                        Throw New Exception(lsMsgError)
                    End If
                End If

                loComand.Transaction.Commit()
                ixRta.LoadXml("<RESPUESTA><ERROR>0" & "</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
                Return ixRta
            Else
                Throw New Exception(lsMsgError)
            End If

        Catch ex As Exception
            ' The returned description is lsMsgError, not the exception text, so failures that did
            ' not set lsMsgError carry whatever it last held.
            loComand.Transaction.Rollback()
            ixRta.LoadXml("<RESPUESTA><ERROR>1" & "</ERROR><DESCRIPCION> " & lsMsgError & "</DESCRIPCION></RESPUESTA>")
            Return ixRta
        End Try

    End Function

End Class
