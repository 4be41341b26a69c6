' Applies three operations to a loan held as a PRSTSM object, all through one SQL command that
' carries a transaction: a CAMBIOESTADO state change, a REINTEGRO, and a CXC/CXP generation. Each
' helper follows the same steps. It reads the product's configuration row from
' empresa_DProductosxFondo and resolves the IDTRX for its operation code from the TrxsPPal XML. It
' then reads the date, value and optional attributes from the request XML, opens a journal entry
' with crearTransaccionDiario, and passes the new journal id to a method on the loan. The helpers
' throw on configuration or journal errors and never commit or roll back themselves.
' cambioEstadoPresentacion is the entry point that owns the transaction, commits or rolls it back,
' and turns the outcome into a RESPUESTA XML.
Imports System.Web
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Math
Imports PrisaDex
Imports ElraZo
Imports System.Management
Imports Fachada.Fachada
Imports RenveRex.Globales


Partial Public Class FRNKatios
#Region "Variables Globales"
#End Region

    ''' <summary>
    ''' Runs a state change for the loan described in sXMLPrestamo in its own transaction and always
    ''' answers with XML, never an exception. ERROR 0 with the DIARIO journal id on success, ERROR
    ''' 999 otherwise.
    ''' </summary>
    Public Function cambioEstadoPresentacion(ByVal sXMLPrestamo As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal isCuentaOrigen As String) As XmlDocument
        Dim oXMLRespuesta As XmlDocument = New XmlDocument()
        Dim oXMLSolicitud As XmlDocument
        Dim oGSQL As GSQL
        Dim oCmdGrabar As SqlClient.SqlCommand
        Dim Prestamo As PRSTSM
        Dim lError As Long, lIdDiario As Long, strError As String
        Dim TRXProduccion As String

        Try
            oCmdGrabar = New SqlClient.SqlCommand
            oGSQL = New GSQL(gsConexion)
            ' crearTransaccion replaces the command created just above. The command it returns
            ' carries the transaction that the journal entry and the loan's state change are both
            ' written through, so one commit or rollback below covers both.
            oCmdGrabar = oGSQL.crearTransaccion(lError, strError)
            Prestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXMLPrestamo, True, False, "", "", "", Nothing, False, "")
            ' lIdDiario is a Long passed to the ByRef String parameter brsIddiario. Visual Basic
            ' converts the value back on return, so lIdDiario holds the journal id once the helper
            ' has set it. The helper's returned object is not used, because the response is
            ' rebuilt below.
            oXMLRespuesta = procesarCambioEstadoTRX(Prestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros, oCmdGrabar, lError, "", "", isCuentaOrigen, lIdDiario)

            ' Success depends only on lError, which the loan's cambioEstado sets. Configuration
            ' and journal failures arrive as exceptions and go to the Catch block instead.
            If lError = 0 Then
                oCmdGrabar.Transaction.Commit()
                oGSQL.closeConnection()
                oXMLRespuesta = New XmlDocument
                ' For example, journal id 4521 produces <RESPUESTA> <ERROR>0</ERROR>
                ' <DIARIO>4521</DIARIO> </RESPUESTA>.
                oXMLRespuesta.LoadXml("<RESPUESTA> <ERROR>0</ERROR> <DIARIO>" & lIdDiario & "</DIARIO> </RESPUESTA>")
                Return oXMLRespuesta
            Else
                ' A nonzero lError also undoes the journal entry created by the helper, because
                ' that entry was written through the same transaction.
                oCmdGrabar.Transaction.Rollback()
                oGSQL.closeConnection()
                oXMLRespuesta = New XmlDocument
                oXMLRespuesta.LoadXml("<RESPUESTA> <ERROR>999</ERROR> <DESCRIPCION> ERROR AL PROCESAR EL CAMBIO DE CONDICIONES. </DESCRIPCION> </RESPUESTA>")
                Return oXMLRespuesta
            End If
        Catch ex As Exception
            ' Rollback and close each run in their own Try block. This way a failure in one does
            ' not skip the other or replace the error response. Transaction can be Nothing when
            ' crearTransaccion itself failed, since oCmdGrabar then still holds the plain command
            ' created first.
            Try
                If Not oCmdGrabar Is Nothing AndAlso Not oCmdGrabar.Transaction Is Nothing Then
                    oCmdGrabar.Transaction.Rollback()
                End If
            Catch exRollback As Exception
            End Try
            Try
                If Not oGSQL Is Nothing Then
                    oGSQL.closeConnection()
                End If
            Catch exCierre As Exception
            End Try
            ' Both failure paths return ERROR 999. Only the DESCRIPCION text tells a reported
            ' error apart from an unexpected exception.
            oXMLRespuesta = New XmlDocument
            oXMLRespuesta.LoadXml("<RESPUESTA> <ERROR>999</ERROR> <DESCRIPCION>ERROR NO CONTROLADO AL CAMBIAR ESTADO</DESCRIPCION> </RESPUESTA>")
            Return oXMLRespuesta
        End Try

    End Function

#Region "Metodos Auxiliares Transacciones"


    ''' <summary>
    ''' Performs the CAMBIOESTADO operation inside the caller's command. It creates a zero-amount
    ''' journal entry, then calls prestamo.cambioEstado with that journal id. The outcome reaches
    ''' the caller through lError, set by cambioEstado, and through brsIddiario. Configuration or
    ''' journal problems are raised as exceptions.
    ''' </summary>
    Public Function procesarCambioEstadoTRX(ByRef prestamo As PRSTSM, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, Optional ByRef brsIddiario As String = "") As Object
        Dim ocXMLDoc As XmlDocument = New XmlDocument 'Cambio estado PRESTAMO
        Dim okXMLDoc As XmlDocument = New XmlDocument 'InformacionPrestamo
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim oG As Globales = Globales.GetInstance()

        Dim parError As New SqlClient.SqlParameter()
        Dim lError2 As Long, lIdDiario, strError, _intentos As String
        Dim sError, sDescError As String
        Dim sIDTRXSaldos, sCtivo, sCodCtivo, scValorA, scValorE, strXMLCobroLocal As String
        Dim oXMLResultadoTRX, oXMLResultadoPPal, oXMLdProductos, oXMLTRXPPal, oXmlRptaTRX, oXMLDescuentos As XmlDocument
        Dim oNode As XmlNode
        Dim oXMLResultadoTRXAux As XmlDocument
        Dim xPlanPrestamo As New XmlDocument
        Dim odgCuotasPagadas

        Dim sTRXPPal, sIDTRXPPal, sTRXSaldos, sIDTRXCOntColoc, sCtivoColoc, sCodCtivoColoc, sNUsProductos As String
        Dim docParametros As XmlDocument

        Dim proxBases As New Integer
        Dim dValorNoCalculado As Decimal
        Dim _fechaPago As Date
        Dim lIdTrx, iPerIniGracia As Integer
        Dim iPerFinGracia As Integer
        Dim _refSiguiente, _refAnterior, _cuotaAcobrar, _cuotaVigente, Accion, scPlanViejo, scPlanNuevo, _Descripcion, wCU As String
        Dim lIdDiarioModificacion As Long

        sTRXPPal = "CAMBIOESTADO"
        oXMLTRXPPal = New XmlDocument
        oXMLResultadoTRXAux = New XmlDocument
        oXMLdProductos = New XmlDocument
        oXMLResultadoPPal = New XmlDocument
        oXMLResultadoTRX = New XmlDocument
        oXMLDescuentos = New XmlDocument
        _intentos = "0"

        Dim _Flags As String
        Dim _NotasDB As String = String.Empty

        Dim RSTRXPPal As XmlNode

        'Obtener informacion del producto segun la operacion
        oXMLdProductos = empresa_DProductosxFondo(prestamo.Producto)

        ' Only the first row of the product configuration is used. If the product has no row,
        ' RSTRXPPal is Nothing and the next line throws a NullReferenceException.
        RSTRXPPal = oXMLdProductos.SelectSingleNode("/RESPUESTA/row")
        ' The inner XML of TrxsPPal is loaded as a document of its own, so it must contain exactly
        ' one root element.
        oXMLTRXPPal.LoadXml(RSTRXPPal.SelectSingleNode("//TrxsPPal").InnerXml)

        ' Two separate checks tell a missing CAMBIOESTADO entry apart from one without an IDTRX
        ' attribute. Both match the trimmed, uppercased operation code.
        If oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "']") Is Nothing Then
            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
        End If

        If oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
        End If


        ' For example, <TRX TRX="CAMBIOESTADO" IDTRX=" 17 "/> gives sIDTRXPPal = "17". An IDTRX of
        ' only spaces trims to empty and is rejected next.
        sIDTRXPPal = oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

        If sIDTRXPPal.Trim.Equals(String.Empty) Then
            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
        End If

        'Obtener datos de la solicitud
        docParametros = New XmlDocument
        docParametros.LoadXml(sParametros)

        ' FPG and REF are required, and a missing one throws a NullReferenceException. The FPG
        ' text is converted to Date by Visual Basic's implicit conversion, which follows the
        ' current culture.
        Dim _Fecha As Date = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim _Ref As String = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        ' CONSECUTIVO is optional. It defaults to "0" and is passed as the _intentos argument of
        ' crearTransaccionDiario.
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONSECUTIVO']") Is Nothing Then
            _intentos = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONSECUTIVO']").InnerText
        End If
        ' When MEMO is present it replaces the loan's own description as the journal text.
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MEMO']") Is Nothing Then
            _Descripcion = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MEMO']").InnerText
        Else
            _Descripcion = prestamo.Descripcion
        End If
        'Crear transaccion principal Diario - Retorna = Estado Transaccion, Numero Diario,Codigo Cta,Nombre Cta
        oXMLResultadoPPal = crearTransaccionDiario(sIDTRXPPal, 0.0, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim, _Descripcion, prestamo.IdPrestamo, _Ref, _Fecha, oCmdEjecutar, "P", 0, _intentos, "", "", "", "", "", "")

        ' The entry is created with amount 0.0 and REF as its reference. A nonzero ERROR, or a
        ' missing IdDiario, CodCtivo or Ctivo attribute, aborts with an exception, and the caller
        ' then rolls back.
        If oXMLResultadoPPal.SelectSingleNode("//ERROR").InnerText <> "0" Then
            Throw New Exception("Error creando transaccion en el diario")
        Else
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            ' Informacion de la transaccion principal en el diario
            lIdDiario = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            sCodCtivo = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sCtivo = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

            ' The journal id goes back to the caller as text through the optional ByRef parameter.
            brsIddiario = lIdDiario
        End If

        ' cambioEstado receives the same command, so its writes join the journal entry's
        ' transaction. It also sets lError, which decides commit or rollback in
        ' cambioEstadoPresentacion.
        ocXMLDoc = prestamo.cambioEstado(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros, oCmdEjecutar, lError, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, lIdDiario)

        ' Reloads the loan's plan as XML after the state change.
        okXMLDoc.LoadXml(prestamo.TraerPlanXML(False).OuterXml)
        ' The returned document is the one created empty at the start. Callers take the result
        ' from lError and brsIddiario.
        Return oXMLResultadoTRX
    End Function


    ''' <summary>
    ''' Performs the REINTEGRO operation for the amount in VLR. It creates a journal entry and then
    ''' resolves an account name (_Flags) from the product's PagoCuota configuration, looking it up
    ''' by subtype, by reference or by target account. When a name is found, it applies
    ''' ReintegrarCXPCXC through the caller's command.
    ''' </summary>
    Public Function procesarReintegroTRX(ByRef prestamo As PRSTSM, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal lIdDiario As Long, Optional ByVal isAnticipado As Boolean = False) As Object

        Dim ocXMLDoc As XmlDocument = New XmlDocument 'Llamado para cargar la transaccion en este objeto  
        Dim okXMLDoc As XmlDocument = New XmlDocument 'Llamado para utilizar la transaccion aqui
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim oG As Globales = Globales.GetInstance()

        Dim parError As New SqlClient.SqlParameter()
        Dim lError2 As Long, sIdDiario, strError, TRXProduccion, _intentos As String
        Dim sError, sDescError As String
        Dim sIDTRXSaldos, sCtivo, sCodCtivo, scValorA, scValorE, strXMLCobroLocal As String
        Dim oXMLResultadoTRX, oXMLResultadoPPal, oXMLdProductos, oXMLTRXPPal, oXmlRptaTRX, oXMLDescuentos As XmlDocument
        Dim oNode As XmlNode
        Dim oXMLResultadoTRXAux As XmlDocument
        Dim xPlanPrestamo As New XmlDocument
        Dim odgCuotasPagadas

        Dim sTRXPPal, sIDTRXPPal, sTRXSaldos, sIDTRXCOntColoc, sCtivoColoc, sCodCtivoColoc, sNUsProductos As String
        Dim docParametros As XmlDocument

        Dim proxBases As New Integer
        Dim dValorNoCalculado As Decimal
        Dim _fechaPago As Date
        Dim lIdTrx, iPerIniGracia, iCupagadas As Integer
        Dim iPerFinGracia As Integer
        Dim _refSiguiente, _refAnterior, _cuotaAcobrar, _cuotaVigente, Accion, scPlanViejo, scPlanNuevo, _Descripcion, wCU As String
        Dim lIdDiarioModificacion As Long
        Dim _Reintegro As Decimal

        sTRXPPal = "REINTEGRO"
        oXMLTRXPPal = New XmlDocument
        oXMLResultadoTRXAux = New XmlDocument
        oXMLdProductos = New XmlDocument
        oXMLResultadoPPal = New XmlDocument
        oXMLResultadoTRX = New XmlDocument
        oXMLDescuentos = New XmlDocument
        _intentos = "0"

        Dim oXMLPagos As New XmlDocument
        docParametros = New XmlDocument
        Dim _refPago As String = ""
        Dim _Flags As String = ""
        Dim _refSubtipoPago As String = ""
        Dim _cuentaAplicar As String = ""
        Dim _caenTesoreria As Boolean = False
        Dim _isSF As Boolean = True

        'Obtener informacion del producto segun la operacion (COBRO) segun concepto de recaudo
        ' Permite validar los conceptos a pagar (Pago Cuota) en cada producto
        oXMLdProductos = empresa_DProductosxFondo(prestamo.Producto)

        Dim RSTRXPPal As XmlNode
        RSTRXPPal = oXMLdProductos.SelectSingleNode("/RESPUESTA/row")
        oXMLTRXPPal.LoadXml(RSTRXPPal.SelectSingleNode("//TrxsPPal").InnerXml)
        ' PagoCuota holds XML as attribute text. When it is absent or blank, oXMLPagos stays an
        ' empty document, every lookup below finds nothing, and only the journal entry is created.
        If Not RSTRXPPal.Attributes("PagoCuota") Is Nothing AndAlso RSTRXPPal.Attributes("PagoCuota").InnerText.Trim <> "" Then
            oXMLPagos.LoadXml(RSTRXPPal.Attributes("PagoCuota").InnerText)
        End If

        'Verificar que la transacion principal exista segun configuracion (Tabla empresa_DProductosxFondo)
        If oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "']") Is Nothing Then
            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
        End If

        If oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
        End If

        'Obtener el id de la transacción principal configurada 
        sIDTRXPPal = oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

        If sIDTRXPPal.Trim.Equals(String.Empty) Then
            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
        End If

        'Obtener datos de la solicitud
        docParametros.LoadXml(sParametros)

        ' FPG and VLR are required, and both are converted from text under the current culture.
        ' CONSECUTIVO, REF, SUBTIPO and CUENTA are optional: _intentos defaults to "0" and the
        ' others default to "".
        Dim _Fecha As Date = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim _Valor As Decimal = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONSECUTIVO']") Is Nothing Then
            _intentos = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONSECUTIVO']").InnerText
        End If
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            _refPago = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        End If
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBTIPO']") Is Nothing Then
            _refSubtipoPago = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBTIPO']").InnerText
        End If
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CUENTA']") Is Nothing Then
            _cuentaAplicar = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CUENTA']").InnerText
        End If
        'Crear transaccion principal Diario - Retorna = Estado Transaccion, Numero Diario,Codigo Cta,Nombre Cta
        If _cuentaAplicar.Trim <> "" Then
            ' The journal reference is CUENTA when one is given, otherwise SUBTIPO, which is blank
            ' when neither is sent. REF does not take part in the journal entry.
            oXMLResultadoPPal = crearTransaccionDiario(sIDTRXPPal, _Valor, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim, _
                                                       prestamo.Descripcion, prestamo.IdPrestamo, _cuentaAplicar, _
                                                       _Fecha, oCmdEjecutar, "P", 0, _intentos, "", "", "", "", "", "")
        Else
            oXMLResultadoPPal = crearTransaccionDiario(sIDTRXPPal, _Valor, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim, _
                                                       prestamo.Descripcion, prestamo.IdPrestamo, _refSubtipoPago, _
                                                       _Fecha, oCmdEjecutar, "P", 0, _intentos, "", "", "", "", "", "")
        End If


        ' Any journal error or missing IdDiario, CodCtivo or Ctivo attribute throws an exception,
        ' leaving the rollback to the owner of oCmdEjecutar.
        If oXMLResultadoPPal.SelectSingleNode("//ERROR").InnerText <> "0" Then
            Throw New Exception("Error creando transaccion en el diario")
        Else
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            ' Informacion de la transaccion principal en el diario
            sIdDiario = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            sCodCtivo = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sCtivo = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
        End If

        ' For an early payment, _Flags is preset to ANTICIPADAS only when the configuration
        ' defines a CUENTA with that name. A preset skips both reference lookups below, and the
        ' paid-installment count is taken as 0.
        If isAnticipado Then
            ' Pago anticipado: se toma la cuenta de anticipadas y la cuota 0
            If Not oXMLPagos.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='ANTICIPADAS']") Is Nothing Then
                _Flags = "ANTICIPADAS"
            End If

            iCupagadas = 0

        Else

            ' Otherwise the loan's current paid-installment count is passed on to getFlagsCXPCXC.
            iCupagadas = prestamo.PRSTMSSALDOS.Cpagadas

        End If

        ' oXMLPagos is always an instance, so this branch depends on SUBTIPO being set and _Flags
        ' still being blank. SUBTIPO takes precedence over REF, and its uppercased value replaces
        ' both the REF attribute in docParametros and _refPago.
        If Not oXMLPagos Is Nothing AndAlso Not _refSubtipoPago.Trim = "" AndAlso _Flags = "" Then ' Por Subtipo - Nombre Cuenta
            If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
                docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText = _refSubtipoPago.Trim.ToUpper
            End If
            _refPago = _refSubtipoPago.Trim.ToUpper

            'Informacion inicial del flag de acuerdo a los datos de la cuenta por pagar / cobrar
            For Each NodoFLP As XmlNode In oXMLPagos.SelectNodes("PGCUOTA/CXCXCP/CUENTA/REFERENCIA")

                ' REFERENCIA text is compared with SUBTIPO after trimming and uppercasing. The
                ' loop does not stop at a match, so the last matching CUENTA wins. For example,
                ' <CUENTA NOMBRE="X"><REFERENCIA MODIFICASF="true">ABC</REFERENCIA></CUENTA> with
                ' SUBTIPO "abc" gives _Flags "X" and _caenTesoreria True.
                If NodoFLP.InnerText.Trim.ToUpper = _refSubtipoPago.Trim.ToUpper AndAlso _
                NodoFLP.ParentNode.Attributes("NOMBRE") IsNot Nothing Then
                    _Flags = NodoFLP.ParentNode.Attributes("NOMBRE").Value

                    If Not NodoFLP.Attributes("MODIFICASF") Is Nothing Then
                        ' CType accepts "True", "False" or a numeric string. Any other text throws
                        ' an InvalidCastException, which aborts the whole operation.
                        _caenTesoreria = CType(NodoFLP.Attributes("MODIFICASF").Value, Boolean)
                    End If
                    If Not NodoFLP.Attributes("AFECTASF") Is Nothing Then
                        _isSF = CType(NodoFLP.Attributes("AFECTASF").Value, Boolean)
                    End If
                End If
            Next

        ElseIf Not oXMLPagos Is Nothing AndAlso Not _refPago.Trim = "" AndAlso _Flags = "" Then
            ' Por referencia - Nombre Cuenta 

            'Informacion inicial del flag de acuerdo a los datos de la cuenta por pagar / cobrar
            For Each NodoFLP As XmlNode In oXMLPagos.SelectNodes("PGCUOTA/CXCXCP/CUENTA/REFERENCIA")

                ' This is the same lookup by REF, used only when no SUBTIPO was sent and no
                ' account was preset. Here REF itself is kept as the reference.
                If NodoFLP.InnerText.Trim.ToUpper = _refPago.Trim.ToUpper AndAlso _
                NodoFLP.ParentNode.Attributes("NOMBRE") IsNot Nothing Then
                    _Flags = NodoFLP.ParentNode.Attributes("NOMBRE").Value

                    If Not NodoFLP.Attributes("MODIFICASF") Is Nothing Then
                        _caenTesoreria = CType(NodoFLP.Attributes("MODIFICASF").Value, Boolean)
                    End If
                    If Not NodoFLP.Attributes("AFECTASF") Is Nothing Then
                        _isSF = CType(NodoFLP.Attributes("AFECTASF").Value, Boolean)
                    End If
                End If
            Next

        End If


        ' This step runs after the lookups above and regardless of _Flags. It overrides any
        ' earlier account name, including ANTICIPADAS, when some CUENTA has a TIPO whose NOMBRE
        ' equals CUENTA and that TIPO has a REFERENCIA child whose NOMBRE attribute equals the
        ' uppercased SUBTIPO.
        If _cuentaAplicar.Trim <> "" AndAlso Not _refSubtipoPago.Trim.ToUpper = "" Then
            For Each NodoFLP As XmlNode In oXMLPagos.SelectNodes("PGCUOTA/CXCXCP/CUENTA/TIPO")
                ' Every TIPO element examined must carry a NOMBRE attribute. The subtype
                ' comparison happens inside the XPath on the uppercased value, so the REFERENCIA
                ' NOMBRE in the configuration must be stored in uppercase to match.
                If NodoFLP.Attributes("NOMBRE").Value.Trim.ToUpper = _cuentaAplicar.Trim.ToUpper AndAlso _
                NodoFLP.ParentNode.Attributes("NOMBRE") IsNot Nothing AndAlso _
                Not NodoFLP.SelectSingleNode("REFERENCIA[@NOMBRE='" & _refSubtipoPago.Trim.ToUpper & "']") Is Nothing Then

                    ' On a match, CUENTA becomes the reference, while _caenTesoreria keeps
                    ' whatever the earlier subtype lookup set. For example, CUENTA "caja" with
                    ' SUBTIPO "abc" matches <TIPO NOMBRE="CAJA"><REFERENCIA NOMBRE="ABC"/></TIPO>
                    ' and sets _refPago to "CAJA".
                    _Flags = NodoFLP.ParentNode.Attributes("NOMBRE").Value

                    If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
                        docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText = _cuentaAplicar.Trim.ToUpper
                    End If
                    _refPago = _cuentaAplicar.Trim.ToUpper
                End If
            Next

        End If

        ' The reintegro is applied only when an account name was resolved. getFlagsCXPCXC receives
        ' the name, the amount, the new journal id, the chosen reference, the paid-installment
        ' count and _caenTesoreria. ReintegrarCXPCXC then writes through the caller's command and
        ' sets lError. With a blank name, lError keeps the value the caller passed in.
        If Not _Flags.Trim = "" Then
            okXMLDoc = prestamo.ReintegrarCXPCXC(prestamo.getFlagsCXPCXC(_Flags, _Valor, sIdDiario, Nothing, _refPago, iCupagadas, False, False, _caenTesoreria, False), oCmdEjecutar, lError, Nothing, False, False)
            'Se re-carga la informacion para validaciones futuras
            xPlanPrestamo.LoadXml(prestamo.TraerPlanXML(False).OuterXml)
            Try

            Catch ex As Exception

            End Try
        End If
        ' The returned document is the one created empty at the start. The outcome travels through
        ' lError.
        Return oXMLResultadoTRX
    End Function

    ''' <summary>
    ''' Generates CXC/CXP entries for the amount in VLR. It uses the operation code GENCXPCXC, or
    ''' sOperacionH when that is given, and resolves an account name from PagoCuota by subtype or by
    ''' reference. When nothing matches, it falls back to "SF".
    ''' </summary>
    Public Function procesarGenCXCCXPTRX(ByRef prestamo As PRSTSM, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal lIdDiario As Long, Optional ByVal sOperacionH As String = Nothing, Optional ByVal isAnticipado As Boolean = False) As Object

        Dim ocXMLDoc As XmlDocument = New XmlDocument 'Llamado para cargar la transaccion en este objeto  
        Dim okXMLDoc As XmlDocument = New XmlDocument 'Llamado para utilizar la transaccion aqui
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim oG As Globales = Globales.GetInstance()

        Dim parError As New SqlClient.SqlParameter()
        Dim lError2, sIdDiario, _Intentos As String, strError, TRXProduccion As Long
        Dim sError, sDescError As String
        Dim sIDTRXSaldos, sCtivo, sCodCtivo, scValorA, scValorE, strXMLCobroLocal As String
        Dim oXMLResultadoTRX, oXMLResultadoPPal, oXMLdProductos, oXMLTRXPPal, oXmlRptaTRX, oXMLDescuentos As XmlDocument
        Dim oNode As XmlNode
        Dim oXMLResultadoTRXAux As XmlDocument
        Dim xPlanPrestamo As New XmlDocument
        Dim odgCuotasPagadas

        Dim sTRXPPal, sIDTRXPPal, sTRXSaldos, sIDTRXCOntColoc, sCtivoColoc, sCodCtivoColoc, sNUsProductos As String
        Dim docParametros As XmlDocument

        Dim proxBases As New Integer
        Dim dValorNoCalculado As Decimal
        Dim _fechaPago As Date
        Dim lIdTrx, iPerIniGracia, iCuPagadas As Integer
        Dim iPerFinGracia As Integer
        Dim _refSiguiente, _refAnterior, _cuotaAcobrar, _cuotaVigente, Accion, scPlanViejo, scPlanNuevo, _Descripcion, wCU, _subTipoPago As String
        Dim lIdDiarioModificacion As Long
        Dim dValor As Decimal

        sTRXPPal = "GENCXPCXC"
        oXMLTRXPPal = New XmlDocument
        oXMLResultadoTRXAux = New XmlDocument
        oXMLdProductos = New XmlDocument
        oXMLResultadoPPal = New XmlDocument
        oXMLResultadoTRX = New XmlDocument
        oXMLDescuentos = New XmlDocument
        _Intentos = "0"

        Dim _Flags As String
        Dim _conRef As Boolean
        Dim _cuentaAplicar As String
        Dim _conRefSubtipo As Boolean
        Dim docCobros As XmlDocument

        docParametros = New XmlDocument
        _refSiguiente = ""
        _Flags = "SF"
        _subTipoPago = ""

        ' sOperacionH replaces the code both for the TrxsPPal lookup and as the journal reference,
        ' so it must be configured in TrxsPPal or the call throws.
        If Not sOperacionH Is Nothing Then
            sTRXPPal = sOperacionH
        End If

        'Obtener informacion del producto segun la operacion (COBRO) segun concepto de recaudo
        ' Permite validar los conceptos a pagar (Pago Cuota) en cada producto
        oXMLdProductos = empresa_DProductosxFondo(prestamo.Producto)

        Dim RSTRXPPal As XmlNode
        RSTRXPPal = oXMLdProductos.SelectSingleNode("/RESPUESTA/row")
        oXMLTRXPPal.LoadXml(RSTRXPPal.SelectSingleNode("//TrxsPPal").InnerXml)
        ' Here the PagoCuota configuration is loaded into oXMLDescuentos. When it is absent, the
        ' document stays empty and the account name remains "SF".
        If Not RSTRXPPal.Attributes("PagoCuota") Is Nothing AndAlso RSTRXPPal.Attributes("PagoCuota").InnerText.Trim <> "" Then
            oXMLDescuentos.LoadXml(RSTRXPPal.Attributes("PagoCuota").InnerText)
        End If
        'Verificar que la transacion principal exista segun configuracion (Tabla empresa_DProductosxFondo)
        If oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "']") Is Nothing Then
            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
        End If

        If oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
        End If

        'Obtener el id de la transacción principal configurada 
        sIDTRXPPal = oXMLTRXPPal.SelectSingleNode("//TRX[@TRX='" & sTRXPPal.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

        If sIDTRXPPal.Trim.Equals(String.Empty) Then
            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
        End If

        'Obtener datos de la solicitud
        docParametros.LoadXml(sParametros)

        ' FPG and VLR are required and are converted from text under the current culture.
        ' CONSECUTIVO defaults to "0".
        Dim _Fecha As Date = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim _Valor As Decimal = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONSECUTIVO']") Is Nothing Then
            _Intentos = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONSECUTIVO']").InnerText
        End If
        'Crear transaccion principal Diario - Retorna = Estado Transaccion, Numero Diario,Codigo Cta,Nombre Cta
        oXMLResultadoPPal = crearTransaccionDiario(sIDTRXPPal, _Valor, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim, prestamo.Descripcion, prestamo.IdPrestamo, sTRXPPal, _Fecha, oCmdEjecutar, "P", 0, _Intentos, "", "", "", "", "", "")

        ' The journal entry uses the operation code as its reference. Any journal error or missing
        ' IdDiario, CodCtivo or Ctivo attribute throws before the loan is touched.
        If oXMLResultadoPPal.SelectSingleNode("//ERROR").InnerText <> "0" Then
            Throw New Exception("Error creando transaccion en el diario")
        Else
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            ' Informacion de la transaccion principal en el diario
            sIdDiario = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            sCodCtivo = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sCtivo = oXMLResultadoPPal.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

        End If

        ' REF and SUBTIPO are read only after the journal entry exists, and they serve only the
        ' account lookup and the reference passed to getFlagsCXPCXC.
        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            _refSiguiente = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        End If

        If Not docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBTIPO']") Is Nothing Then
            _subTipoPago = docParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBTIPO']").InnerText
        End If

        ' An early payment passes 0 paid installments. Otherwise the loan's current count is
        ' passed.
        If isAnticipado Then
            iCuPagadas = 0
        Else
            iCuPagadas = prestamo.PRSTMSSALDOS.Cpagadas
        End If

        ' SUBTIPO is matched first and REF only when no SUBTIPO was sent. The comparison is
        ' trimmed and case-insensitive against REFERENCIA text, and the last match wins. Unlike
        ' the reintegro, no MODIFICASF or AFECTASF attribute is read here.
        If Not oXMLDescuentos Is Nothing AndAlso Not _subTipoPago.Trim = "" Then ' Por Subtipo - Nombre Cuenta
            For Each NodoFLP As XmlNode In oXMLDescuentos.SelectNodes("PGCUOTA/CXCXCP/CUENTA/REFERENCIA")
                If NodoFLP.InnerText.Trim.ToUpper = _subTipoPago.Trim.ToUpper AndAlso _
                NodoFLP.ParentNode.Attributes("NOMBRE") IsNot Nothing Then
                    _Flags = NodoFLP.ParentNode.Attributes("NOMBRE").Value
                End If
            Next

        ElseIf Not oXMLDescuentos Is Nothing AndAlso Not _refSiguiente.Trim = "" Then
            ' Por referencia - Nombre Cuenta 
            For Each NodoFLP As XmlNode In oXMLDescuentos.SelectNodes("PGCUOTA/CXCXCP/CUENTA/REFERENCIA")
                If NodoFLP.InnerText.Trim.ToUpper = _refSiguiente.Trim.ToUpper AndAlso _
                NodoFLP.ParentNode.Attributes("NOMBRE") IsNot Nothing Then
                    ' For example, REF "abc" with no REFERENCIA reading "ABC" leaves _Flags as
                    ' "SF", while a match under <CUENTA NOMBRE="X"> makes it "X".
                    _Flags = NodoFLP.ParentNode.Attributes("NOMBRE").Value
                End If
            Next
        End If

        ' Because _Flags starts as "SF", GenCXPCXC runs unless the matched CUENTA has a blank
        ' NOMBRE. The reference passed is REF even when the match came from SUBTIPO, and the ninth
        ' argument is fixed at True where the reintegro passes _caenTesoreria. GenCXPCXC writes
        ' through the caller's command and sets lError.
        If Not _Flags.Trim = "" Then
            okXMLDoc = prestamo.GenCXPCXC(prestamo.getFlagsCXPCXC(_Flags, _Valor, sIdDiario, Nothing, _refSiguiente, iCuPagadas, False, False, True, False), oCmdEjecutar, lError, Nothing, False, False)


            ' Reloads the loan's plan after the entries are generated.
            xPlanPrestamo.LoadXml(prestamo.TraerPlanXML(False).OuterXml)
            Try

            Catch ex As Exception

            End Try
        End If
        ' The returned document is the one created empty at the start. Callers read the outcome
        ' from lError.
        Return oXMLResultadoTRX
    End Function

#End Region

End Class
