' Registers a loan inside the SQL transaction carried by the caller's command, and provides
' helpers for variable amortization rows and for choosing the loan account's category.
' prestamos_add drives the flow: it optionally creates the main account, reads the product's
' transaction configuration, creates a journal entry, saves the loan, applies accounting, then
' commits or rolls back the command's transaction and updates cash boxes. The amortization helpers
' reuse the same command, replacing its parameters with a stored-procedure call, and report the
' outcome as a RESPUESTA XML with an ERROR code. getCategoriaParaCuentaPrestamo supplies the
' account category that prestamos_add needs before the account is created.
Imports System.Xml
Imports ElraZo
Imports ElraZo.ClasesNegocio

Imports PrisaDex
Imports System.Drawing
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Management
Imports System.Security.Cryptography
Imports System.Data.Common
Imports System.Runtime.CompilerServices

Partial Public Class FRNKatios

#Region "Variables"

#End Region

#Region "Funciones"
    '@P Registra un prestamo con su cuenta, su transaccion de diario y su contabilidad
    Public Function prestamos_add(ByRef prestamo As PRSTSM, oCmdEjecutar As SqlCommand, ByRef lError As Long, Optional ByVal sNPagaduria As String = "", Optional tHerencia As String = "P", Optional ByVal idSeguimiento As String = "0") As XmlDocument
        ' expediente receives the XML returned by addPrestamo; its DIARIO node is later merged
        ' into the account plan for accounting.
        Dim expediente As New XmlDocument
        Dim oCon As New GSQL(gsConexion)

        Dim oGlobal As Globales = Globales.GetInstance()
        Dim parametro As New SqlParameter

        Dim xmlLibreDistribucionCuenta, idDiario, idCtivo, Ctivo As String
        Dim xmlCatergorias As XmlDocument
        Dim resTransaccion As New XmlDocument
        Dim xSolicitud As XmlDocument

        'Variables prestamo
        Dim xmlTrxsPorProducto, xmlTrxsPrincipales, xmlTrxDiario As XmlDocument
        Dim xmlTrxs, xmlDatosTransaccion As XmlDocument
        Dim nAux As XmlNode
        Dim lcomprobantePrestamo As Long
        Dim sCtaPPal As String = String.Empty
        Dim myPlanCuentaSolicitudCuenta As New XmlDocument
        Dim IdTransPrinc As String = ""
        Dim parametros As String

        'Xml para crear categorias y tags prestamos
        xmlCatergorias = New XmlDocument
        ' xmlCatergorias stays an empty CATEGORIAS root; it is only passed as OuterXml to
        ' caja_Admin.
        xmlCatergorias.LoadXml("<CATEGORIAS></CATEGORIAS>")

        'Xml para crear un tag SOLICITUD para generacion de PDF Solicitud
        xSolicitud = New XmlDocument
        xSolicitud.LoadXml("<SOLICITUD />")

        xmlLibreDistribucionCuenta = ""
        Dim sCodigoSubSistGnral As String = get_CtivoFondo("0804", True)

        ' Only the part before the first dash is kept, so "A-B" gives "A", and a value with no
        ' dash is used whole.
        Dim sCodGnrO As String = sCodigoSubSistGnral.Split("-"c)(0)

        sCtaPPal = getCategoriaParaCuentaPrestamo(prestamo)
        ' When CrearCuenta is 1, the new account's IdCuenta replaces IdPrestamo and the flag is
        ' reset, so the ByRef loan object does not create a second account if it is passed in
        ' again.
        If (prestamo.CrearCuenta = 1) Then
            Dim oCuenta As New Cuenta(gsConexion, gsIdKatios, xmlLibreDistribucionCuenta, prestamo.Descripcion.TrimEnd(), sCtaPPal, prestamo.CapitalSolicitado, Format(prestamo.FechaCreacion, "yyyy/MM/dd"), prestamo.CapitalSolicitado,
                       prestamo.IdTipoPrestamo, "", Str(prestamo.IdPrestamo), "COPESO", "", prestamo.IdTipoPrestamo, 1, "", "", "", prestamo.TDoc, prestamo.NDoc, True, sCtaPPal, "", sCodGnrO)                'Generando Cuenta Principal
            prestamo.IdPrestamo = oCuenta.IdCuenta
            prestamo.CrearCuenta = 0
        End If

        ' nAux is the product's first row; its TrxsPPal child and Trxs attribute are both read
        ' later, and a missing row makes the next line throw a NullReferenceException.
        xmlTrxsPorProducto = empresa_DProductosxFondo(prestamo.Producto)

        nAux = xmlTrxsPorProducto.SelectSingleNode("/RESPUESTA/row")

        'Obteniendo la transaccion principal
        xmlTrxsPrincipales = New XmlDocument
        xmlTrxsPrincipales.LoadXml(nAux.SelectSingleNode("//TrxsPPal").InnerXml)

        'Validaciones transacciones principales
        If xmlTrxsPrincipales.SelectSingleNode("//TRX[@TRX='" & "CREARPRESTAMO".Trim.ToUpper & "']") Is Nothing Then
            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
        End If

        If xmlTrxsPrincipales.SelectSingleNode("//TRX[@TRX='" & "CREARPRESTAMO".Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
        End If

        IdTransPrinc = xmlTrxsPrincipales.SelectSingleNode("//TRX[@TRX='" & "CREARPRESTAMO".Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim

        If (IdTransPrinc.Trim.Equals(String.Empty)) Then
            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
        End If

        ' The document key is TDoc and NDoc trimmed and joined by a dash, so "CC" and " 123 " give
        ' "CC-123"; IdPrestamo may already hold the account id set above.
        xmlTrxDiario = crearTransaccionDiario(IdTransPrinc, 0, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim, prestamo.Descripcion, prestamo.IdPrestamo, String.Empty, String.Empty, oCmdEjecutar, tHerencia, idSeguimiento, "0", "", "", "", "", "", "")

        ' Any ERROR text other than "0" aborts; a response with no ERROR node throws a
        ' NullReferenceException here instead.
        If (xmlTrxDiario.SelectSingleNode("//ERROR").InnerText <> "0") Then
            Throw New Exception("Error creando transaccion en el diario")
        End If

        If (xmlTrxDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing) Then Throw New Exception("Error al crear la transaccion")
        If (xmlTrxDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing) Then Throw New Exception("Error al crear la transaccion")
        If (xmlTrxDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing) Then Throw New Exception("Error al crear la transaccion")

        ' IdDiario links the loan, its accounting and the cash-box update to this journal entry.
        idDiario = xmlTrxDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
        idCtivo = xmlTrxDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
        Ctivo = xmlTrxDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

        Dim xmlParamet As New XmlDocument

        parametros = "<PARAMETROS>"
        ' sNPagaduria is escaped as XML text before it is inserted.
        parametros += "<PARAMETRO ID='NPAGADURIA'>" & System.Security.SecurityElement.Escape(sNPagaduria)
        parametros += "</PARAMETRO>"

        parametros += "</PARAMETROS>"

        ' With the default empty sNPagaduria the NPAGADURIA element is simply empty.
        xmlParamet.LoadXml(parametros)


        'Finalmente creando el prestamo.
        prestamo.loParametros = Me.loParametros

        ' loParametros is copied onto the loan before saving; idDiario must be numeric or CLng
        ' throws.
        expediente = prestamo.addPrestamo(CLng(idDiario), oCmdEjecutar, xSolicitud, xmlParamet)

        myPlanCuentaSolicitudCuenta.LoadXml(prestamo.TraerPlanXML(False).OuterXml)

        'Cargar XML para contabilidad
        xmlDatosTransaccion = New XmlDocument
        Try
            ' If expediente has no DIARIO root node, ImportNode fails and the error is swallowed,
            ' so accounting runs on the plan alone.
            myPlanCuentaSolicitudCuenta.DocumentElement.AppendChild(myPlanCuentaSolicitudCuenta.ImportNode(expediente.SelectSingleNode("DIARIO"), True))
        Catch ex As Exception

        End Try

        'Verificando Transacciones de contabilidad
        xmlTrxs = New XmlDocument
        ' The Trxs attribute holds TRXS markup as text, which is parsed into its own document.
        xmlTrxs.LoadXml(nAux.Attributes("Trxs").InnerText)

        If Not xmlTrxs.SelectSingleNode("/TRXS/TRX[@TRX='" & "CREARPRESTAMO".Trim.ToUpper & "']") Is Nothing Then
            ' The document is reduced to the single CREARPRESTAMO TRX element, which becomes the
            ' root passed to AplicarContabilidadTotal.
            xmlTrxs.LoadXml(xmlTrxs.SelectSingleNode("/TRXS/TRX[@TRX='" & "CREARPRESTAMO".Trim.ToUpper & "']").OuterXml)

            xmlDatosTransaccion = AplicarContabilidadTotal(xmlTrxs, "CREARPRESTAMO", myPlanCuentaSolicitudCuenta, oCmdEjecutar, lError, 0, prestamo.Descripcion.Trim, "0", String.Empty, String.Empty, idDiario, prestamo.IdPrestamo, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim)

            ' ERROR and LACUM go through CDec and are narrowed to Long; LACUM is the accounting
            ' result used in the commit check below.
            lError = CDec(xmlDatosTransaccion.SelectSingleNode("RESPUESTA/ERROR").InnerText)
            lcomprobantePrestamo = CDec(xmlDatosTransaccion.SelectSingleNode("RESPUESTA/LACUM").InnerText)

            resTransaccion.LoadXml(xmlDatosTransaccion.OuterXml)
        Else
            ' Products with no CREARPRESTAMO accounting entry get a success response; lError then
            ' keeps the caller's value and lcomprobantePrestamo stays 0.
            resTransaccion.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
        End If

        ' The commit needs both values to be zero, so a non-zero LACUM rolls back even when ERROR
        ' is 0.
        If (lError = 0 And lcomprobantePrestamo = 0) Then
            oCmdEjecutar.Transaction.Commit()
            'Actualizar cajas 
            Dim _xmlCaja As New XmlDocument
            ' The cash-box update runs after the commit, so a failure here does not undo the loan;
            ' its TRX, EstDestino and SubEstadoDes come from the TRAMITE DESTINO whose SORIGEN is
            ' empty.
            _xmlCaja = empresa_ProcesosV2("TRAMITE")
            Me.caja_Admin(Me.Idkatios, "", "", "", Now.Date, "", "", "", xmlCatergorias.OuterXml, prestamo.CapitalSolicitado, prestamo.IdPrestamo, Me.Idkatios, "AEPR", 0, _xmlCaja.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes.GetNamedItem("TRX").Value, "", xmlParamet, Nothing, prestamo.IdPrestamo, _xmlCaja.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes.GetNamedItem("EstDestino").Value, _xmlCaja.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes.GetNamedItem("SubEstadoDes").Value, idDiario)

        Else
            oCmdEjecutar.Transaction.Rollback()
        End If
        ' The caller gets the accounting response, not the loan XML in expediente.
        Return resTransaccion
    End Function

    '@P Actualizar amortización variable para solicitud
    Public Function updateAmortizacionVarSol(ByRef prestamo As PRSTSM, oCmdEjecutar As SqlCommand, ByRef lError As Long, idCuenta As String, xDoc As String) As XmlDocument
        Dim sError As String
        Dim oCon As New GSQL(gsConexion)
        Dim parametro As New SqlParameter
        Dim oRta As New XmlDocument
        'Ejecutamos el procedimiento
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        ' Parameters are cleared because the same command is shared with other calls in the
        ' transaction.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandText = "SP_UPDATEAMORTIZACIONVARSOL"
        parametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parametro.Value = gsIdKatios
        parametro = oCmdEjecutar.Parameters.Add("@IdSolicitud", SqlDbType.BigInt)
        ' idCuenta is a string bound to a BigInt parameter, so it must hold a whole number when
        ' the procedure runs.
        parametro.Value = idCuenta
        parametro = oCmdEjecutar.Parameters.Add("@TAmortizacion", SqlDbType.VarChar)
        parametro.Value = xDoc

        Dim sDescError As String
        ' The helper sets lError through ByRef, and the success or failure branch below is chosen
        ' from it.
        sError = oCon.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sDescError)

        If (lError = 0) Then
            oRta = New XmlDocument
            oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><TECNICA>" & idCuenta & "</TECNICA></RESPUESTA>")
        Else
            ' lError is written directly in front of the escaped description, so code 547 and text
            ' "X" give "547X".
            oRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sDescError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRta
    End Function

    '@P Agrega una fila a la tabla AMORTIZACIONVAR
    Public Function addAmortizacionVar(ByRef prestamo As PRSTSM, oCmdEjecutar As SqlCommand, ByRef lError As Long, idCuenta As String, iNoCuota As Integer, sFechaVen As String, sConcepto As String, dValor As Double) As XmlDocument
        Dim sError As String
        Dim oCon As New GSQL(gsConexion)
        Dim parametro As New SqlParameter
        Dim oRta As New XmlDocument
        'Ejecutamos el procedimiento
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.Parameters.Clear()
        ' Each call stores one row: a quota number, its due date and a concept with its value.
        oCmdEjecutar.CommandText = "SP_ADDAMORTIZACIONVARPRSTMS"
        parametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parametro.Value = gsIdKatios
        parametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        parametro.Value = idCuenta
        parametro = oCmdEjecutar.Parameters.Add("@Cuota", SqlDbType.Int)
        parametro.Value = iNoCuota
        parametro = oCmdEjecutar.Parameters.Add("@FechaVencimiento", SqlDbType.Date)
        ' The due date arrives as a string and is converted when bound to the Date parameter.
        parametro.Value = sFechaVen
        parametro = oCmdEjecutar.Parameters.Add("@Concepto", SqlDbType.VarChar)
        parametro.Value = sConcepto
        parametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        ' The Double value is bound to a Decimal parameter.
        parametro.Value = dValor

        Dim sDescError As String
        sError = oCon.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sDescError)

        If (lError = 0) Then
            oRta = New XmlDocument
            oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><TECNICA>" & idCuenta & "</TECNICA></RESPUESTA>")
        Else
            ' Failures use the same 10004 response as the amortization update, with the code and
            ' the escaped description joined.
            oRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sDescError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRta
    End Function

    '@P Retorna la categoria de la cuenta del prestamo segun la configuracion del producto
    Public Function getCategoriaParaCuentaPrestamo(ByRef prestamo As PRSTSM) As String
        Dim categoria As String = ""
        Try
            Dim xmlProducto As New XmlDocument
            Dim xmlTrxs As New XmlDocument



            ' The product configuration is read again here, separately from the read in
            ' prestamos_add.
            xmlProducto = empresa_DProductosxFondo(prestamo.Producto)
            Dim nProducto As XmlNode = xmlProducto.SelectSingleNode("/RESPUESTA/row")

            xmlTrxs.LoadXml(nProducto.Attributes("Trxs").InnerText)

            ' The VALOR of the CATEGORIAPRESTAMO entry takes precedence over the product's
            ' Clasificacion attribute.
            If Not xmlTrxs.SelectSingleNode("/TRXS/TRX[@TRX='" & "CATEGORIAPRESTAMO" & "']/@VALOR") Is Nothing Then
                categoria = xmlTrxs.SelectSingleNode("/TRXS/TRX[@TRX='" & "CATEGORIAPRESTAMO" & "']/@VALOR").Value
            End If
            ' A VALOR made only of spaces falls back to Clasificacion, but is returned unchanged
            ' when that attribute is absent.
            If categoria.Trim = "" AndAlso Not nProducto.Attributes("Clasificacion") Is Nothing Then
                categoria = nProducto.Attributes("Clasificacion").Value
            End If
            Return categoria
        Catch ex As Exception
            ' Any failure, such as a missing product row or unparsable Trxs, returns the category
            ' found so far, which may be empty.
            Return categoria
        End Try
    End Function
#End Region

End Class
