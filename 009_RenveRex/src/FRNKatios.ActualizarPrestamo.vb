' Updates a loan and then its charges. A PRSTSM object is built from the incoming XML, and its
' values are bound to the SP_UPDPRESTAMO stored procedure on the caller's command. The procedure
' runs through oSQL. Only if that succeeds is each of the loan's charges added through
' prestamosCargos_add on the same command, stopping at the first error. The reply is a RESPUESTA
' document whose ERROR is 0 or 10004. A private helper looks up the SIGLA of a named payment
' component in a product's PagoCuota configuration, giving "-1" when it can't.
Imports PrisaDex
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class FRNKatios


    ''' <summary>
    ''' Returns a RESPUESTA XML document and also reports the numeric error code through lError. The
    ''' command is shared with prestamosCargos_add, and its parameter list is replaced here.
    ''' bIncorporacion is passed only to the PRSTSM constructor.
    ''' </summary>
    Public Function prestamos_upd(ByVal sTDocUsuarioActivo As String, _
                                  ByVal sNDocUsuarioActivo As String, _
                                  ByVal sUrlStorage As String, _
                                  ByVal xDoc As String, _
                                  ByVal oCmdEjecutar As SqlClient.SqlCommand,
                                  ByRef lError As Int64,
                                  Optional ByVal bIncorporacion As Boolean = True) As Xml.XmlDocument
        Dim xDocRta As New Xml.XmlDocument
        Dim xDocResultado As New Xml.XmlDocument
        Dim oSQL = New GSQL(gsConexion)
        Dim sMsjError As String
        Dim o As Globales
        Dim xDocCargos As New Xml.XmlDocument
        o = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        Dim sMsg As String

        Dim SS As New Xml.XmlDocument
        ' Every value bound below comes from L, which is built from xDoc, the Katios id and the
        ' active user's document type and number.
        Dim L = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, True, oCmdEjecutar, lError, bIncorporacion, "", "", "", Nothing)

        ' The command comes from the caller and may still hold parameters from an earlier call, so
        ' they are cleared before the procedure's parameters are added by name.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_UPDPRESTAMO"
        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParam.Value = L.NDoc
        oParam = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParam.Value = L.TDoc
        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        oParam.Value = L.IdPrestamo
        oParam = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
        ' Trailing spaces are removed from the description before it is stored.
        oParam.Value = L.Descripcion.TrimEnd
        oParam = oCmdEjecutar.Parameters.Add("@IdTipoPrestamo", SqlDbType.VarChar)
        oParam.Value = L.IdTipoPrestamo
        oParam = oCmdEjecutar.Parameters.Add("@PIncoporacion", SqlDbType.Decimal)
        oParam.Value = L.PIncorporacion
        oParam = oCmdEjecutar.Parameters.Add("@FechaCreacion", SqlDbType.Date)
        oParam.Value = L.FechaCreacion
        oParam = oCmdEjecutar.Parameters.Add("@FechaInicial", SqlDbType.Date)
        oParam.Value = L.FechaInicial
        oParam = oCmdEjecutar.Parameters.Add("@FechaDesembolso", SqlDbType.Date)
        oParam.Value = L.FechaDesembolso
        oParam = oCmdEjecutar.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal)
        oParam.Value = L.CapitalSolicitado
        oParam = oCmdEjecutar.Parameters.Add("@CapitalInicial", SqlDbType.Decimal)
        oParam.Value = L.CapitalInicial
        oParam = oCmdEjecutar.Parameters.Add("@Interes", SqlDbType.Decimal)
        oParam.Value = L.Interes
        oParam = oCmdEjecutar.Parameters.Add("@Plazo", SqlDbType.Int)
        oParam.Value = L.Plazo
        oParam = oCmdEjecutar.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal)
        oParam.Value = L.ValorCuotaCorriente
        oParam = oCmdEjecutar.Parameters.Add("@ValorCuotaTotal", SqlDbType.Decimal)
        oParam.Value = L.ValorCuotaTotal
        oParam = oCmdEjecutar.Parameters.Add("@IdEstado", SqlDbType.VarChar)
        oParam.Value = L.IdEstado
        ' A parameter whose Value is Nothing is sent to SQL Server without a value, which a
        ' procedure can reject as not supplied. So this and the later optional text fields are
        ' sent as an empty string when L leaves them Nothing.
        oParam = oCmdEjecutar.Parameters.Add("@Solidarios", SqlDbType.Text)
        If L.Solidarios Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Solidarios
        End If
        oParam = oCmdEjecutar.Parameters.Add("@Producto", SqlDbType.Text)
        oParam.Value = L.Producto
        oParam = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.Decimal)
        oParam.Value = L.Ctivo
        oParam = oCmdEjecutar.Parameters.Add("@Linea", SqlDbType.VarChar)
        ' Linea and CExtras are not taken from L: they always get an empty string and an empty
        ' RESPUESTA element.
        oParam.Value = ""
        oParam = oCmdEjecutar.Parameters.Add("@CExtras", SqlDbType.Text)
        oParam.Value = "<RESPUESTA />"
        oParam = oCmdEjecutar.Parameters.Add("@Empresa", SqlDbType.VarChar)
        If L.Empresa Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Empresa
        End If
        oParam = oCmdEjecutar.Parameters.Add("@Asociado1", SqlDbType.VarChar)
        If L.Asociado1 Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Asociado1
        End If
        oParam = oCmdEjecutar.Parameters.Add("@Asociado2", SqlDbType.VarChar)
        If L.Asociado2 Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Asociado2
        End If
        oParam = oCmdEjecutar.Parameters.Add("@Asociado3", SqlDbType.VarChar)
        If L.Asociado3 Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Asociado3
        End If
        oParam = oCmdEjecutar.Parameters.Add("@TDocPagaduria", SqlDbType.VarChar)
        If L.TDocPagaduria Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.TDocPagaduria
        End If
        oParam = oCmdEjecutar.Parameters.Add("@NDocPagaduria", SqlDbType.VarChar)
        If L.NDocPagaduria Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.NDocPagaduria
        End If
        oParam = oCmdEjecutar.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
        If L.TDocFondeador Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.TDocFondeador
        End If
        oParam = oCmdEjecutar.Parameters.Add("@NDocForndedador", SqlDbType.VarChar)
        If L.NDocFondeador Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.NDocFondeador
        End If
        oParam = oCmdEjecutar.Parameters.Add("@Solicitud", SqlDbType.VarChar)
        If L.Solicitud Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Solicitud
        End If
        oParam = oCmdEjecutar.Parameters.Add("@SubEstado", SqlDbType.VarChar)
        If L.SubEstadoPR Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.SubEstadoPR
        End If
        oParam = oCmdEjecutar.Parameters.Add("@PGCodigo", SqlDbType.VarChar)
        If L.PGCodigo Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.PGCodigo
        End If
        ' OFCodigo is bound without a Nothing check.
        oParam = oCmdEjecutar.Parameters.Add("@OFCodigo", SqlDbType.Decimal)
        oParam.Value = L.OFCodigo
        oParam.Value = L.OFCodigo
        oParam = oCmdEjecutar.Parameters.Add("@KAsociada", SqlDbType.VarChar)
        If L.KAsociada Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.KAsociada
        End If
        oParam = oCmdEjecutar.Parameters.Add("@Comercial", SqlDbType.VarChar)
        If L.Comercial Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Comercial
        End If
        oParam = oCmdEjecutar.Parameters.Add("@Parametros", SqlDbType.Text)
        oParam.Value = L.Parametros
        ' The value set on the line above is replaced by this check, so a Nothing Parametros is
        ' sent as an empty string.
        If L.Parametros Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.Parametros
        End If
        oParam = oCmdEjecutar.Parameters.Add("@DiasIncorporacion", SqlDbType.Int)
        oParam.Value = L.DiasIncorporacion
        oParam = oCmdEjecutar.Parameters.Add("@MetodoIncorporacion", SqlDbType.Text)
        If L.MetodoIncorporacion Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.MetodoIncorporacion
        End If

        oParam = oCmdEjecutar.Parameters.Add("@IdProyectoVenta", SqlDbType.VarChar)
        If L.IdProyectoVenta Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.IdProyectoVenta
        End If

        ' For the decimal ids, 0 rather than an empty string stands in for a missing value,
        ' because the parameter is numeric.
        oParam = oCmdEjecutar.Parameters.Add("@CodCtivoCompra", SqlDbType.Decimal)
        If L.CodCtivoCompra Is Nothing Then
            oParam.Value = 0
        Else
            oParam.Value = L.CodCtivoCompra
        End If
        oParam = oCmdEjecutar.Parameters.Add("@CtivoCompra", SqlDbType.VarChar)
        If L.CtivoCompra Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.CtivoCompra
        End If
        oParam = oCmdEjecutar.Parameters.Add("@IdCuentaOrden", SqlDbType.Decimal)
        If L.IdCuentaOrden Is Nothing Then
            oParam.Value = 0
        Else
            oParam.Value = L.IdCuentaOrden
        End If

        oParam = oCmdEjecutar.Parameters.Add("@TDocEmpresa", SqlDbType.VarChar)
        If L.TDocEmpresa Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.TDocEmpresa
        End If
        oParam = oCmdEjecutar.Parameters.Add("@NDocEmpresa", SqlDbType.VarChar)
        If L.NDocEmpresa Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = L.NDocEmpresa
        End If


        ' The procedure's outcome comes back through lError and sMsg. Only lError decides which
        ' branch follows.
        sMsjError = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsg)

        If lError = 0 Then
            ' Charges are added only after the loan update succeeded. The loop exits on the first
            ' non-zero lError, so later charges are not attempted.
            For Each cargos_v As PrisaDex.PrestamosCargos In L.PrestamosCargos
                SS = New Xml.XmlDocument
                ' The interval XML is wrapped in a single RESPUESTA root so LoadXml accepts it.
                ' For example, a fragment "<A/><B/>" alone has two roots and would fail to load,
                ' while "<RESPUESTA><A/><B/></RESPUESTA>" loads.
                SS.LoadXml("<RESPUESTA>" & L.getXMLPrstmsIntervalo(cargos_v) & "</RESPUESTA>")
                ' Each charge goes through the same command and lError, so a failure in one charge
                ' ends up in this method's reply.
                prestamosCargos_add(cargos_v.IdPrestamo, cargos_v.TipoCargo, cargos_v.Nombre, CDbl(cargos_v.Valor), cargos_v.FinIncluido, cargos_v.Metodo, cargos_v.Cuenta, cargos_v.ValorCargo, oCmdEjecutar, lError, SS)
                If lError <> 0 Then Exit For
            Next
            ' The connection is closed on both outcomes of the charge loop before the reply is
            ' built.
            oSQL.closeConnection()
            If lError = 0 Then
                xDocRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                ' When a charge fails, the description carries only the numeric code.
                xDocRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & "</DESCRIPCION></RESPUESTA>")
            End If
        Else
            oSQL.closeConnection()
            ' The message is escaped so characters such as < or & can't break the reply XML. The
            ' code and message are joined with no separator: code 50000 and message "a<b" give
            ' "50000a&lt;b".
            xDocRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sMsg) & "</DESCRIPCION></RESPUESTA>")

        End If

        Return xDocRta
    End Function


    ''' <summary>
    ''' Returns the SIGLA attribute of the PCUOTA element whose NOMBRE equals Nombre, or "-1".
    ''' Product data comes from XProductoO when it is set; otherwise it is loaded for Producto
    ''' through empresa_DProductosxFondo.
    ''' </summary>
    Private Function getSigla(ByVal Producto As String, ByVal Nombre As String) As String
        Try
            Dim XDocDatos As New Xml.XmlDocument
            Dim XDocConfig As New Xml.XmlDocument
            Dim XDocSel As Xml.XmlNode
            ' "-1" is the result whenever the element or its attribute is absent.
            Dim Sigla As String = "-1"
            If XProductoO Is Nothing Then
                XDocDatos = empresa_DProductosxFondo(Producto)
            Else
                XDocDatos = XProductoO
            End If
            ' Only the first row of the product data is read. If there is no row, XDocSel is
            ' Nothing, the next line throws, and the catch returns "-1".
            XDocSel = XDocDatos.SelectSingleNode("/RESPUESTA/row")
            ' The PagoCuota attribute holds an XML document of its own with a PGCUOTA root. That
            ' document is parsed here, and a malformed value also ends in the catch.
            XDocConfig.LoadXml(XDocSel.Attributes("PagoCuota").InnerText)
            ' Nombre is placed inside quotes in the XPath as it is. A name containing an
            ' apostrophe makes the expression invalid, which throws and yields "-1". The empty
            ' Then branch keeps "-1" when either the element or its SIGLA attribute is missing.
            If XDocConfig.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='" & Nombre & "']") Is Nothing OrElse _
                        XDocConfig.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='" & Nombre & "']/@SIGLA") Is Nothing Then
            Else
                Sigla = XDocConfig.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='" & Nombre & "']/@SIGLA").InnerText
            End If
            Return Sigla
        Catch ex As Exception
            ' Any failure while loading or querying, including from empresa_DProductosxFondo, is
            ' returned as "-1" rather than rethrown.
            Return "-1"
        End Try
    End Function

End Class
