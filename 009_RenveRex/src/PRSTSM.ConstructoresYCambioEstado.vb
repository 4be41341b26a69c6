' Builds and changes the state of a loan object. The constructors share the same setup. Each one
' sets the parameter object, with zero decimals unless the caller supplies one, and calls
' culture(). After that, a constructor either does nothing more, fills the loan through
' completarDatos, or reads a request document for the loan's fields, charges and taxes.
' cambioEstado works out a new state and substate from a parameter XML and records the changes in
' a new detail object. It then calls AcutalizarExcepcion and procesar, and returns a DIARIO
' document. Both cambioEstado and AcutalizarExcepcion use the cached product document XProductoO,
' and AcutalizarExcepcion fills it when it is empty.
Imports System.Xml
Imports System.Xml.Serialization
Partial Public Class PRSTSM

#Region "Propiedades"

#End Region

#Region "Constructores"
    'Constructor por defecto de la clase PRSTM
    Public Sub New()
        ' The default constructor creates its own parameter object with Decimales 0, so any amount
        ' rounded with it becomes a whole number.
        oloParametros = New PrisaDex.Parametros
        oloParametros.Decimales = 0
        culture()
    End Sub
    ''' <summary>
    ''' Uses the caller's parameter object as given, keeping its Decimales setting, and still calls
    ''' culture().
    ''' </summary>
    Public Sub New(ByVal ioloParametros As PrisaDex.Parametros)
        oloParametros = ioloParametros
        culture()
    End Sub
    'Overloads Parrametizado el nuevo constructor de la clase PRSTM
    ''' <summary>
    ''' Nuevo Constructor de la clase PRSTM que recibe los datos de un préstamo en un XML
    ''' </summary>
    ''' <param name="xmlDoc">XMLDocument con los datos del préstamo</param>
    ''' <remarks>En este nuevo constructor se usa el método completarDatos() para setear los datos del préstamo</remarks>
    Public Sub New(ByVal xmlDoc As XmlDocument)
        oloParametros = New PrisaDex.Parametros
        oloParametros.Decimales = 0
        culture()
        ' completarDatos runs last, after the parameters and culture() are in place.
        completarDatos(xmlDoc)
    End Sub
    ''' <summary>
    ''' Builds a loan from a request document. Each SolicitudesxFondo attribute is copied only when
    ''' it is present, so a missing attribute leaves its property unchanged.
    ''' </summary>
    Public Sub New(xmlDocSol As XmlDocument, ByVal bisSolicitud As Boolean)
        Dim xmlDocTemp As New XmlDocument()
        oloParametros = New PrisaDex.Parametros
        oloParametros.Decimales = 0
        culture()

        ' The "//" XPath searches the whole document, so the first SolicitudesxFondo element at
        ' any depth is used.
        If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo") IsNot Nothing Then
            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("IdLorrinix") IsNot Nothing Then
                IdLorrinix = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("IdLorrinix").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("IdSolicitud") IsNot Nothing Then
                Solicitud = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("IdSolicitud").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Valor") IsNot Nothing Then
                CapitalSolicitado = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Valor").Value
            End If
            ' When both Valor and ValorAdmin are present, Valor is copied into CapitalInicial as
            ' well. The text of ValorAdmin itself is not read.
            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Valor") IsNot Nothing AndAlso xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("ValorAdmin") IsNot Nothing Then
                CapitalInicial = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Valor").Value
                CapitalSolicitado = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Valor").Value

            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Plazo") IsNot Nothing Then
                ' CInt throws on text that is not numeric, so a malformed Plazo stops
                ' construction.
                Plazo = CInt(xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Plazo").Value)
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Interes") IsNot Nothing Then
                Interes = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Interes").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Producto") IsNot Nothing Then
                Producto = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Producto").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("NDoc") IsNot Nothing Then
                NDoc = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("NDoc").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("TDoc") IsNot Nothing Then
                TDoc = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("TDoc").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Descripcion") IsNot Nothing Then
                Descripcion = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Descripcion").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("KAsociada") IsNot Nothing Then
                KAsociada = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("KAsociada").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Comercial") IsNot Nothing Then
                Comercial = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Comercial").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Fecha") IsNot Nothing Then
                FechaInicial = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("Fecha").Value
            End If


            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("PGCodigo") IsNot Nothing Then
                PGCodigo = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("PGCodigo").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("OFCodigo") IsNot Nothing Then
                OFCodigo = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("OFCodigo").Value
            End If

            If xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("IDTipoAmortizacion") IsNot Nothing Then
                IdTipoPrestamo = xmlDocSol.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes("IDTipoAmortizacion").Value
            End If
        End If


        ' The loan is marked ACTIVO only when CapitalInicial ended up positive, which takes both
        ' Valor and ValorAdmin. Otherwise gsIdEstado keeps its earlier value.
        If CapitalInicial > 0 Then
            gsIdEstado = "ACTIVO"
        End If
        ' Starts with a new balance object that has zero paid installments.
        goPSaldos = New PrestamosSdos()
        goPSaldos.Cpagadas = 0
        ' XCARGOS is found with an absolute path, so here SolicitudesxFondo must be the root
        ' element, unlike the "//" lookups above. Its text is a separate XML document, which is
        ' parsed into xmlDocTemp.
        If xmlDocSol.SelectSingleNode("/SolicitudesxFondo/@XCARGOS") IsNot Nothing AndAlso Not xmlDocSol.SelectSingleNode("/SolicitudesxFondo/@XCARGOS").InnerText.Equals(String.Empty) Then
            xmlDocTemp.LoadXml(xmlDocSol.SelectSingleNode("/SolicitudesxFondo/@XCARGOS").InnerText)
            If xmlDocTemp.SelectSingleNode("/RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas") IsNot Nothing Then
                ' Each child of Cuotas becomes a CUOTA charge. If Nombre, IncluidoC or
                ' ValorCalculado is missing, GetNamedItem returns Nothing and reading .Value
                ' throws. With Decimales 0, a ValorCalculado of "1234.56" is stored as 1235.
                For Each lxmlNode As Xml.XmlNode In xmlDocTemp.SelectSingleNode("/RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas").ChildNodes
                    Dim loPrestamosCargos As New PrisaDex.PrestamosCargos
                    loPrestamosCargos.Nombre = lxmlNode.Attributes.GetNamedItem("Nombre").Value
                    loPrestamosCargos.TipoCargo = "CUOTA"
                    loPrestamosCargos.FinIncluido = lxmlNode.Attributes.GetNamedItem("IncluidoC").Value
                    loPrestamosCargos.Valor = Math.Round(CDbl(lxmlNode.Attributes.GetNamedItem("ValorCalculado").Value), loParametros.Decimales)
                    PrestamosCargos.Add(loPrestamosCargos)
                Next
            End If

            If xmlDocTemp.SelectSingleNode("/RESPUESTA/ROW[@CARGO='ADMIN']/Adms") IsNot Nothing Then
                For Each lxmlNode As Xml.XmlNode In xmlDocTemp.SelectSingleNode("/RESPUESTA/ROW[@CARGO='ADMIN']/Adms").ChildNodes
                    Dim loPrestamosCargos As New PrisaDex.PrestamosCargos
                    loPrestamosCargos.Nombre = lxmlNode.Attributes.GetNamedItem("Nombre").Value
                    loPrestamosCargos.TipoCargo = "ADMIN"
                    loPrestamosCargos.FinIncluido = lxmlNode.Attributes.GetNamedItem("IncluidoC").Value
                    ' ADMIN charges are not rounded, so "1234.56" stays 1234.56.
                    loPrestamosCargos.Valor = CDbl(lxmlNode.Attributes.GetNamedItem("ValorCalculado").Value)
                    PrestamosCargos.Add(loPrestamosCargos)
                Next
            End If
        End If
        ' Taxes are added after all charges have been loaded.
        cargarImpuestosAlPrestamo()
    End Sub

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Applies a state or substate change given in sParametros and posts it through procesar under
    ''' concept "5020". Returns a DIARIO document that joins the journal header attributes with the
    ''' accounting header built from the detail. lError is passed by reference to get_CtivoFondo and
    ''' procesar.
    ''' </summary>
    Public Function cambioEstado(sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String, sParametros As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, IUEmpresa As String, TDocIUEmpresa As String, isCuentaOrigen As String, lIdDiario As Long) As XmlDocument
        Dim lIdTrxNuevo As Long = 0
        Dim strXMLEncDiario As String
        Dim xmlCuerpoDiario As String


        Dim xDoc As New System.Xml.XmlDocument
        Dim xmlDocumentCambioEstado As New System.Xml.XmlDocument


        Dim xmlMovimientosNovedad As New Xml.XmlDocument
        Dim oFRNLorrinix As FRNLorrinix = New FRNLorrinix(gsIdLorrinix)

        Dim idDiario As String = lIdDiario
        Dim xmlNoveDetalle As New Xml.XmlDocument
        Dim oFRNLorrinixLocal As New FRNLorrinix(gsIdLorrinix)
        Dim oDetalleLocal As New ADetalle()
        Dim xdocDetallediario As New Xml.XmlDocument
        Dim xMRCuenta As New Xml.XmlDocument
        Dim inovedad As Boolean = True

        Dim oSqlParameter As New SqlClient.SqlParameter

        Dim xmlMovimientos As New System.Xml.XmlDocument
        Dim xmlRespuesta As New System.Xml.XmlDocument

        ' Uses the cached product document when it exists; otherwise it queries the product
        ' through oCmdEjecutar.
        If XProductoO Is Nothing Then
            xmlRespuesta = oFRNLorrinix.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xmlRespuesta = XProductoO
        End If

        Dim xmlParametros As New System.Xml.XmlDocument
        xmlParametros.LoadXml(sParametros)

        ' sParametros must contain ATRIBUTO[@ID='REF'], or reading .InnerText on Nothing throws.
        Dim sMotivoEstado As String = xmlParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        Dim sEstadoPR As String = IdEstado
        Dim sSubEstadoPR As String = SubEstadoPR

        ' An ESTADO attribute replaces the motive with RETOMADO. A SUBESTADO attribute then
        ' replaces the motive again with its own text. For example, ESTADO=MORA with SUBESTADO=X
        ' gives the motive "X", which later goes to Case Else with state MORA.
        If (Not xmlParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ESTADO']") Is Nothing) Then
            sEstadoPR = xmlParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ESTADO']").InnerText.Trim
            sMotivoEstado = "RETOMADO"
        End If


        If (Not xmlParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBESTADO']") Is Nothing) Then
            sSubEstadoPR = xmlParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBESTADO']").InnerText.Trim
            sMotivoEstado = xmlParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBESTADO']").InnerText.Trim
        End If


        ' Throws when the product response has no RESPUESTA/row or no Trxs attribute.
        xMRCuenta.LoadXml(xmlRespuesta.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

        Dim RSAplicarReversos As Globales = Globales.GetInstance()

        Dim sSubEstado As String = SubEstadoPR
        Dim sEstado As String = IdEstado

        ' The motive is trimmed and uppercased, so a REF of "siniestro fallecido " matches the
        ' second case. The three named motives force ACTIVO and use the motive as the substate.
        ' Any other motive, RETOMADO included, keeps the ESTADO and SUBESTADO values taken from
        ' the parameters or from the current loan.
        Select Case sMotivoEstado.Trim.ToUpper
            Case "RETANQUEOENPROCESO"
                sSubEstado = "RETANQUEOENPROCESO"
                sEstado = "ACTIVO"
            Case "SINIESTRO FALLECIDO"
                sSubEstado = "SINIESTRO FALLECIDO"
                sEstado = "ACTIVO"
            Case "RECLAMACION FIANZA"
                sSubEstado = "RECLAMACION FIANZA"
                sEstado = "ACTIVO"
            Case "RETOMADO"
                sSubEstado = sSubEstadoPR
                sEstado = sEstadoPR
            Case Else
                sSubEstado = sSubEstadoPR
                sEstado = sEstadoPR

        End Select


        'Prestamo -GENERAR TRX CAMBIO ESTADO-
        oDetalleLocal = New ADetalle()
        Dim sDescripcion As String = Me.Descripcion & " CAMBIO ESTADO"

        ' Only fields that actually change are recorded, with the new value before the old one.
        ' The property is overwritten after addValor, so the old value is read first.
        If (sSubEstado <> SubEstadoPR) Then
            oDetalleLocal.addValor("SubEstado", "Actualizacion", sSubEstado, SubEstadoPR, "0", IdPrestamo, NDoc, TDoc, "0", "")
            SubEstadoPR = sSubEstado
        End If

        If (sEstado <> IdEstado) Then
            oDetalleLocal.addValor("IdEstado", "Actualizacion", sEstado, IdEstado, "0", IdPrestamo, NDoc, TDoc, "0", "")
            IdEstado = sEstado
        End If


        ' Replaces Me.oDetalle, so addEValor, procesar and getXMLEncabezadoContabilidad below all
        ' work on this state change's detail.
        Me.oDetalle = oDetalleLocal
        lIdTrxNuevo += 1

        ' The account comes back as "cuenta-subcuenta". For example, "1105-3" gives lCuenta 1105
        ' and lSubcuenta 3. A value with no hyphen makes index 1 throw.
        Dim sPCuentaPUC As String = oFRNLorrinixLocal.get_CtivoFondo("5020", oCmdEjecutar, lError)

        Dim lCuenta As Long = sPCuentaPUC.Split("-")(0)
        Dim lSubcuenta As Long = sPCuentaPUC.Split("-")(1)

        ' lIdTrxNuevo is 1 here. The motive is passed as the movement's description, along with
        ' the paid installments.
        oDetalle.addEValor(lIdTrxNuevo, "5020", 0, 0, PRSTMSSALDOS.CPagadas, sMotivoEstado, idDiario, IdPrestamo, lSubcuenta, lCuenta)

        ' The exception concepts for the new state are updated before procesar posts the
        ' transaction.
        AcutalizarExcepcion(oFRNLorrinixLocal, sEstado, sSubEstado, oCmdEjecutar)
        Me.procesar("5020", lIdDiario, oCmdEjecutar, lError, True, True, String.Empty, String.Empty, Nothing, False)
        ' The journal header is read back after procesar, so its attributes reflect the posting.
        xdocDetallediario = oFRNLorrinixLocal.get_DetalleDiario(idDiario, oCmdEjecutar)

        If Not xdocDetallediario Is Nothing Then
            If xdocDetallediario.SelectSingleNode("RESPUESTA/DIARIO").Attributes IsNot Nothing Then

                ' Copies every journal attribute except IdDiario, compared without regard to case.
                ' Values are placed in single quotes, so &, <, > and ' are escaped first.
                For Each lxmlAttribute As Xml.XmlAttribute In xdocDetallediario.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                    If Not lxmlAttribute.Name.ToUpper.Trim = "IDDIARIO" Then
                        strXMLEncDiario += " " + lxmlAttribute.Name + "='" + lxmlAttribute.Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;") + "'"
                    End If
                Next
            End If

        End If

        ' IdDiario always comes from the argument. For example, idDiario "77" with a journal
        ' attribute Fecha='x' gives <DIARIO IdDiario="77" Fecha='x'>…</DIARIO>.
        xmlCuerpoDiario += "<DIARIO IdDiario=""" + idDiario + """" + strXMLEncDiario + ">"
        ' The children of the accounting header's root become the children of DIARIO.
        xmlCuerpoDiario += oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
        xmlCuerpoDiario += "</DIARIO>"
        xmlMovimientos.LoadXml(xmlCuerpoDiario)

        Return xmlMovimientos


    End Function


#End Region

    ''' <summary>
    ''' Finds the EXCEPCION attribute that the product defines for the given state and substate and,
    ''' when there is one, updates the loan's concepts through loRnLorrinix. Any exception raised
    ''' inside is caught and discarded, so a failure here does not stop cambioEstado.
    ''' </summary>
    Public Sub AcutalizarExcepcion(ByVal loRnLorrinix As FRNKatios, sEstado As String, sSubEstado As String, ByVal oCmdEjecutar As SqlClient.SqlCommand)
        Try
            Dim oDataSet As New XmlDocument
            Dim oDataSetXmlEstados As New XmlDocument

            Dim sExepcion As String = String.Empty
            Dim sXMLConcxExcp As String = String.Empty


            ' The first call caches the product document in XProductoO, and later calls reuse it
            ' without querying again.
            If XProductoO Is Nothing Then
                oDataSet = loRnLorrinix.empresa_DProductosxFondo(Producto)
                XProductoO = oDataSet
            Else
                oDataSet = XProductoO
            End If

            Dim NProducto As XmlNode = oDataSet.SelectSingleNode("/RESPUESTA/row")
            ' The XMLEstados attribute of the first product row holds a separate XML document with
            ' the states.
            oDataSetXmlEstados.LoadXml(NProducto.Attributes("XMLEstados").InnerText)

            ' sEstado and sSubEstado are inserted into the XPath inside single quotes. For
            ' example, ACTIVO and RECLAMACION FIANZA select
            ' /ESTADOS/ESTADO[@ID='ACTIVO']/SUBESTADO[@ID='RECLAMACION FIANZA']/@EXCEPCION.
            If oDataSetXmlEstados.SelectSingleNode("/ESTADOS/ESTADO[@ID='" + sEstado + "']/SUBESTADO[@ID='" + sSubEstado + "']/@EXCEPCION") IsNot Nothing Then
                sExepcion = oDataSetXmlEstados.SelectSingleNode("/ESTADOS/ESTADO[@ID='" + sEstado + "']/SUBESTADO[@ID='" + sSubEstado + "']/@EXCEPCION").Value
            End If

            ' The concept update runs only when both the exception value and the concept XML built
            ' from it are non-empty.
            If Not sExepcion = String.Empty Then
                sXMLConcxExcp = loRnLorrinix.armarXMLConcXExcp(sExepcion)


                If Not sXMLConcxExcp = String.Empty Then
                    loRnLorrinix.ActualizarConceptoPRSTMS(IdPrestamo, oCmdEjecutar, sXMLConcxExcp)
                End If
            End If


        Catch ex As Exception

        End Try
    End Sub


End Class
