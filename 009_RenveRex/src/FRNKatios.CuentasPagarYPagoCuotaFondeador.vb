' Registers fondeador (funder) installment payments and reversals in SQL Server through GSQL
' commands, and reports every outcome as a RESPUESTA XML document with ERROR and DESCRIPCION
' nodes. Trx_PagoCuotaFondeador is the main path. It reads ATRIBUTO values and the first Pago
' account from the parameters, loads the loan, chooses the accounting type with
' getTipoContabilidad and picks the matching PAGOCUOTAFONDEADOR entry from the product's Trxs
' configuration. It then makes sure a diary id exists, runs the loan's own payment, raises
' VentaXFondo.CPagadas with updateCuotaVentaXFondo, applies accounting, and commits or rolls back.
' procesarVencimientoTrxServicio follows a similar maturity path but never commits. The helpers
' share gsConexion and gsIdKatios, and they reuse the SqlCommand they receive by clearing its
' parameters, so the caller must reconfigure that command after each helper.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports PrisaDex
Imports Fachada.FFachada
Imports System.IO


Partial Public Class FRNKatios

#Region "Transacciones Contables"

#Region "Cuentas por pagar"

    ''' <summary>
    ''' Adds one CD element per dictionary entry, with the key in Codigo and the value in Valor,
    ''' under the root of the passed document. The document must already have a root element,
    ''' because DocumentElement is Nothing otherwise and AppendChild fails. For example, the entry
    ''' ("TASA", "5") becomes &lt;CD Codigo="TASA" Valor="5"/&gt;. Elements are added in the
    ''' dictionary's enumeration order.
    ''' </summary>
    Public Sub captDinamicas(ByVal aCapturasDinamicas As Dictionary(Of String, String), ByRef oxDInamicasg As XmlDocument)
        Dim loNodo As XmlNode
        Dim loAtributo As XmlAttribute

        For Each loPar As KeyValuePair(Of String, String) In aCapturasDinamicas
            loNodo = oxDInamicasg.CreateElement("CD")
            loAtributo = oxDInamicasg.CreateAttribute("Codigo")
            loAtributo.Value = loPar.Key
            loNodo.Attributes.Append(loAtributo)
            loAtributo = oxDInamicasg.CreateAttribute("Valor")
            loAtributo.Value = loPar.Value
            loNodo.Attributes.Append(loAtributo)
            oxDInamicasg.DocumentElement.AppendChild(loNodo)
        Next
    End Sub

    ''' <summary>
    ''' Runs SP_TCFondeador for the current Idkatios, the funder document number and a date range,
    ''' and returns the XML that sql_SeleccionRegistrosXMLExplicit builds from the result. The dates
    ''' travel as VarChar text, so their format must be one the procedure accepts.
    ''' </summary>
    Public Function consultarTCFondeador(ByVal isNDocFondeador As String, ByVal isFechaInicial As String, ByVal isFechaFinal As String) As XmlDocument
        Dim lsFnTrx As String

        Dim loGsql As GSQL = New GSQL(gsConexion)
        Dim liRes As Long
        Dim loCmd As SqlClient.SqlCommand
        Dim loParam As New SqlParameter
        Dim loDoc As Xml.XmlDocument

        'Creamos el comando...
        loCmd = loGsql.crearComando(liRes, lsFnTrx)
        ' When no command can be created, the connection is closed and Nothing is returned, so
        ' callers must test the result for Nothing before reading it.
        If loCmd Is Nothing Then
            loGsql.closeConnection()
            Return Nothing
        End If
        loCmd.CommandType = CommandType.StoredProcedure
        loCmd.CommandText = "SP_TCFondeador"

        'Agregamos los parámetros
        loParam = loCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        loParam.Value = Idkatios
        loParam = loCmd.Parameters.Add("@NDocF", SqlDbType.VarChar)
        ' Trim is called on each argument, so a Nothing argument raises NullReferenceException
        ' before the procedure is executed.
        loParam.Value = isNDocFondeador.Trim
        loParam = loCmd.Parameters.Add("@FecIni", SqlDbType.VarChar)
        loParam.Value = isFechaInicial.Trim
        loParam = loCmd.Parameters.Add("@FecFin", SqlDbType.VarChar)
        loParam.Value = isFechaFinal.Trim

        loDoc = New XmlDocument
        loDoc = loGsql.sql_SeleccionRegistrosXMLExplicit(loCmd, liRes, lsFnTrx, False)

        Return loDoc
    End Function

    ''' <summary>
    ''' Runs SP_GETPRESTAMO for one loan id and type (default "1"), deserializes the returned rows
    ''' into a PRSTSM object, and lets that object build the result from ixParametros through its
    ''' own get_cuentasPagar. Nothing is returned when the command cannot be created, when the
    ''' result has no root element, or when the root has no rows.
    ''' </summary>
    Public Function get_cuentasPagar(ByVal isCtivo As String, ByVal ixParametros As Xml.XmlElement, Optional ByVal tipo As String = "1") As Xml.XmlElement
        Dim loGsql As GSQL = New GSQL(gsConexion)
        Dim liSQLError As Long
        Dim lsSQLErrorDesc As String
        Dim loExcepGen As Exception
        Dim loSQLCmd As SqlCommand
        Dim loParameter As New SqlParameter
        Dim loDocxml As New XmlDocument
        Dim loXmlDoc As New Xml.XmlDocument


        loSQLCmd = loGsql.crearComando(liSQLError, lsSQLErrorDesc)
        If loSQLCmd Is Nothing Then
            loGsql.closeConnection()
            Return Nothing
        End If

        'Configuramos comando con tipo procedimiento almacenado
        loSQLCmd.CommandType = CommandType.StoredProcedure
        loSQLCmd.CommandText = "SP_GETPRESTAMO"

        'Cargamos los parámetros del SQL
        loParameter = loSQLCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        loParameter.Value = gsIdKatios
        loParameter = loSQLCmd.Parameters.Add("@IdPrestamo ", SqlDbType.Int)
        ' isCtivo is a string bound to an Int parameter, so it must hold integer text for the
        ' command to execute.
        loParameter.Value = isCtivo
        loParameter = loSQLCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        loParameter.Value = tipo


        loXmlDoc = New XmlDocument

        loXmlDoc = loGsql.sql_SeleccionRegistrosXMLExplicit(loSQLCmd, liSQLError, lsSQLErrorDesc, False)
        If Not loXmlDoc.DocumentElement Is Nothing Then

            Dim prestamo As New PRSTSM
            ' Each child row is deserialized into a new object that replaces the previous one, so
            ' the object used after the loop is the one built from the last row.
            For Each xnl As Xml.XmlNode In loXmlDoc.DocumentElement.ChildNodes
                Dim xs As XmlSerializer
                xs = New XmlSerializer(prestamo.GetType())
                Dim stream As New StringReader(xnl.OuterXml)
                Dim reader As New XmlTextReader(stream)
                prestamo = xs.Deserialize(reader)
            Next
            ' With an empty root the loop never runs, and Nothing is returned instead of calling
            ' get_cuentasPagar on a default object.
            If loXmlDoc.DocumentElement.ChildNodes.Count > 0 Then
                Return (prestamo.get_cuentasPagar(ixParametros))
            Else
                Return Nothing

            End If

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads the loan's sale data and the loan itself (type "1"), then asks the loan for the
    ''' installment due on dFechaV, with the sale data passed in so it can be matched against the
    ''' sold installments.
    ''' </summary>
    Public Function getCuotaVencimiento(ByVal sIdPrestamo As String, ByVal dFechaV As Date) As Xml.XmlDocument
        Dim lodocVenta As New XmlDocument
        lodocVenta = prestamo_getVentas(sIdPrestamo)
        Dim loPrestamo As PRSTSM = get_OPrestamo(sIdPrestamo, "1")
        Return loPrestamo.getCuotaVencimiento(dFechaV, lodocVenta)
    End Function

    ''' <summary>
    ''' Processes a matured installment on the caller's command and transaction, and never commits
    ''' or rolls back. It reads IDPRES and FPG from the parameters, and confirms that a sold
    ''' installment exists for FPG in the sale document. It then runs the loan payment, attaches the
    ''' Pagos node and the CPGO attribute, and applies accounting with the PAGOCUOTAFONDEADOR entry
    ''' whose METODO equals the sale group's FDMetodologiaPago. Every failure, including exceptions,
    ''' is reported as error 10004 with a description.
    ''' </summary>
    Public Function procesarVencimientoTrxServicio(ByVal xParametros As XmlElement, ByVal ioCmdEjecutar As SqlCommand) As Xml.XmlDocument
        Dim loRes As New Xml.XmlDocument
        Dim loResConta As New Xml.XmlDocument
        Dim lsAtributos As String
        Dim liSQLError As Long
        Dim loExcepGen As Exception
        Dim loCmd As SqlCommand
        Dim loGsql As GSQL = New GSQL(gsConexion)
        Dim loGlob As Globales = Globales.GetInstance


        Dim liNCuot As Integer
        Dim lcIdPres As String
        Dim loFechaGen As Date
        Dim lbAmora As Boolean
        Dim lcTrx As String = "VENCIMIENTO"
        Dim liMetodoPago As Integer = 0

        Try
            liNCuot = 0
            lbAmora = False
            lcIdPres = String.Empty

            loCmd = ioCmdEjecutar

            ' Each ATRIBUTO is optional, and a missing one keeps its default: 0 for NCUOT, an
            ' empty id for IDPRES, the default Date for FPG and False for AMORA. Text that CInt,
            ' CDate or CBool cannot convert throws, and the Catch below turns that into error
            ' 10004.
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='NCUOT']") Is Nothing Then
                liNCuot = CInt(xParametros.SelectSingleNode("//ATRIBUTO [@ID='NCUOT']").InnerText)
            End If
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPRES']") Is Nothing Then
                lcIdPres = xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPRES']").InnerText
            End If
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='FPG']") Is Nothing Then
                loFechaGen = CDate(xParametros.SelectSingleNode("//ATRIBUTO [@ID='FPG']").InnerText)
            End If
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='AMORA']") Is Nothing Then
                lbAmora = CBool(xParametros.SelectSingleNode("//ATRIBUTO [@ID='AMORA']").InnerText)
            End If


            Dim lodocVenta As New XmlDocument
            Dim loPres As PRSTSM
            Dim lcModelo As String
            Dim loFechaVencimiento As Date
            Dim lodoc As New XmlDocument


            lodocVenta = prestamo_getVentas(lcIdPres)
            loPres = get_OPrestamo(lcIdPres, loCmd, liSQLError, "1")

            lcModelo = String.Empty

            ' When the loan has no PRSTMSSALDOS, no branch assigns loRes, so the returned document
            ' has no root element.
            If Not loPres.PRSTMSSALDOS Is Nothing Then


                Dim loCuota As Xml.XmlNode

                ' The installment is located by its Cuota attribute, which must equal FPG
                ' formatted as yyyy/MM/dd. Format treats "/" as the culture's date separator, so
                ' the stored attribute has to use the same separator.
                loCuota = lodocVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & Format(loFechaGen, "yyyy/MM/dd") & "']") 'Buscamos que exista el nodo

                If Not loCuota Is Nothing Then

                    ' liSQLError is passed into the loan's payment, and the check below reads it
                    ' afterwards to decide whether accounting goes ahead.
                    Dim loresTrxfondeador As Xml.XmlDocument = loPres.Trx_PagoCuotaFondeador(loCmd, liSQLError, xParametros)

                    ' The caller's Pagos node is copied into the payment result so the accounting
                    ' step can see the payments. If there is no Pagos node, ImportNode receives
                    ' Nothing and throws, which ends in the Catch.
                    loresTrxfondeador.DocumentElement.AppendChild(loresTrxfondeador.ImportNode(xParametros.SelectSingleNode("//Pagos"), True))

                    Dim lodocParams As New Xml.XmlDocument
                    Dim lcAtributos As String

                    lcAtributos = String.Empty

                    ' Wraps a copy of the CPGO attribute, when present, in an ATRIBUTOS element
                    ' and appends it to the result. Without CPGO an empty ATRIBUTOS element is
                    ' still appended.
                    lcAtributos &= "<ATRIBUTOS>"
                    If Not xParametros.SelectSingleNode("//ATRIBUTO[@ID='CPGO']") Is Nothing Then
                        lcAtributos &= xParametros.SelectSingleNode("//ATRIBUTO[@ID='CPGO']").OuterXml
                    End If

                    lcAtributos &= "</ATRIBUTOS>"


                    lodocParams.LoadXml(lcAtributos)
                    loresTrxfondeador.DocumentElement.AppendChild(loresTrxfondeador.ImportNode(lodocParams.DocumentElement, True))


                    If liSQLError = 0 Then

                        ' The payment method defaults to 0 and is replaced by FDMetodologiaPago on
                        ' the parent FD group of the matched installment. That value must be
                        ' numeric to fit the Integer variable, and it is then compared as text in
                        ' the METODO filter.
                        liMetodoPago = "0"

                        If Not loCuota.ParentNode.Attributes.GetNamedItem("FDMetodologiaPago") Is Nothing Then
                            liMetodoPago = loCuota.ParentNode.Attributes.GetNamedItem("FDMetodologiaPago").Value
                        End If

                        Dim lodocPlan As New Xml.XmlDocument
                        lodocPlan.LoadXml(loPres.TraerPlanXML(False).OuterXml)

                        Dim lodocGeneralingreso As New Xml.XmlDocument
                        Dim loXmlDocRes As New Xml.XmlDocument

                        Dim loODocRes As New XmlDocument
                        Dim loOTrx As New XmlDocument
                        Dim loTrx As Xml.XmlNode


                        ' The product's first row carries a Trxs attribute whose text is a whole
                        ' TRXS XML document. If there is no row, loTrx is Nothing and reading its
                        ' attributes throws into the Catch.
                        loODocRes = empresa_DProductosxFondo(loPres.Producto)
                        loTrx = loODocRes.SelectSingleNode("/RESPUESTA/row")
                        loOTrx.LoadXml(loTrx.Attributes("Trxs").InnerText)

                        ' Chooses the PAGOCUOTAFONDEADOR entry for the payment method. For
                        ' example, FDMetodologiaPago "2" selects TRX[@METODO='2']. loOTrx is then
                        ' reloaded with that single TRX as its root, which is the shape passed to
                        ' AplicarContabilidadTotal.
                        If Not loOTrx.SelectSingleNode("/TRXS/TRX[@TRX='PAGOCUOTAFONDEADOR' and  @METODO='" & liMetodoPago & "']") Is Nothing Then
                            loOTrx.LoadXml(loOTrx.SelectSingleNode("/TRXS/TRX[@TRX='PAGOCUOTAFONDEADOR' and  @METODO='" & liMetodoPago & "']").OuterXml)

                            ' The accounting amount is the installment's CapitalAlVencimiento, the
                            ' transaction name is VENCIMIENTO and the diary id is "0". The
                            ' reference is TDoc-NDoc, so TDoc "FV" and NDoc "123" give "FV-123".
                            loresTrxfondeador = AplicarContabilidadTotal(loOTrx, lcTrx, loresTrxfondeador, loCmd, liSQLError, loCuota.Attributes.GetNamedItem("CapitalAlVencimiento").Value, loPres.Descripcion.Trim, 0, String.Empty, String.Empty, "0", loPres.IdPrestamo, loPres.TDoc.Trim & "-" & loPres.NDoc.Trim)
                            ' The accounting result reports its own status in RESPUESTA/ERROR, and
                            ' that status replaces liSQLError. Non-numeric text there makes CDec
                            ' throw into the Catch.
                            liSQLError = CDec(loresTrxfondeador.SelectSingleNode("RESPUESTA/ERROR").InnerText)
                            loXmlDocRes.LoadXml(loresTrxfondeador.OuterXml)
                            If liSQLError = 0 Then
                                loRes.LoadXml(loXmlDocRes.OuterXml)
                            Else
                                ' On an accounting error the numeric code is carried in
                                ' DESCRIPCION, and ERROR is fixed at 10004.
                                loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & liSQLError & "</DESCRIPCION></RESPUESTA>")
                            End If
                        Else
                            loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>El tipo de pago de cuota no aplica vencimiento</DESCRIPCION></RESPUESTA>")
                        End If
                    Else
                        loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & liSQLError & "</DESCRIPCION></RESPUESTA>")
                    End If

                Else
                    loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>La cuota no esta vendida</DESCRIPCION></RESPUESTA>")
                End If

            End If

            Return loRes
        Catch ex As Exception
            ' Any exception, such as a bad conversion, a missing node or a failed lookup, is
            ' returned as error 10004 with the exception message as the description.
            loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return loRes
        End Try

    End Function

    ''' <summary>
    ''' Subtracts one from CPagadas in the VentaXFondo row that matches the project, the loan and
    ''' gsIdKatios, running on the caller's command so it stays inside the caller's transaction. The
    ''' command's parameters and type are replaced, so the caller must set them again before reusing
    ''' the command. A NULL counter counts as 0, so the first reversal leaves -1, while 3 becomes 2.
    ''' Nothing arguments are sent as empty strings. The result is ERROR 0 on success or ERROR 1 on
    ''' failure or exception.
    ''' </summary>
    Public Function updateReversoCuotaVentaXFondo(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal oCmdEjecutar As SqlCommand) As Xml.XmlDocument
        Dim loGsql As GSQL
        Dim liSQLError As Long
        Dim lsSQLErrorDesc As String


        Try
            loGsql = New GSQL(gsConexion)

            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.Text


            oCmdEjecutar.CommandText = "UPDATE VentaXFondo SET CPagadas = ISNULL(CPagadas,0) - 1 WHERE Proyecto = @Proyecto AND IdPrestamo= @IdPrestamo AND IdKatios = @IdKatios"
            oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar, 50).Value = If(isProyecto, String.Empty)
            oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar, 50).Value = If(isIdPrestamo, String.Empty)
            oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar, 50).Value = If(gsIdKatios, String.Empty)
            If Not loGsql.SQL_EjecutaSentencia(oCmdEjecutar, liSQLError, lsSQLErrorDesc) = True Then
                Dim loXmlDocRes As New Xml.XmlDocument
                loXmlDocRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR MODIFICANDO REGISTROS</DESCRIPCION></RESPUESTA>")
                Return loXmlDocRes
            Else
                Dim loXmlDocRes As New Xml.XmlDocument
                loXmlDocRes.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return loXmlDocRes
            End If


        Catch ex As Exception
            Dim loXmlDocErr As New Xml.XmlDocument
            loXmlDocErr.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR MODIFICANDO REGISTROS</DESCRIPCION></RESPUESTA>")
            Return loXmlDocErr
        End Try
    End Function

#End Region

#Region "Cuentas por Cobrar"

    ''' <summary>
    ''' Adds one to CPagadas in the VentaXFondo row that matches the project, the loan and
    ''' gsIdKatios. A NULL counter becomes 1 and 4 becomes 5. Trx_PagoCuotaFondeador calls it inside
    ''' its transaction after a successful loan payment, and updateReversoCuotaVentaXFondo is its
    ''' counterpart. The command is cleared and switched to text, exactly as in the reversal.
    ''' </summary>
    Private Function updateCuotaVentaXFondo(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal oCmdEjecutar As SqlCommand) As Xml.XmlDocument
        Dim loGsql As GSQL
        Dim liSQLError As Long
        Dim lsSQLErrorDesc As String


        Try
            loGsql = New GSQL(gsConexion)

            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.Text


            oCmdEjecutar.CommandText = "UPDATE VentaXFondo SET CPagadas = ISNULL(CPagadas,0) + 1 WHERE Proyecto = @Proyecto AND IdPrestamo= @IdPrestamo AND IdKatios = @IdKatios"
            oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar, 50).Value = If(isProyecto, String.Empty)
            oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar, 50).Value = If(isIdPrestamo, String.Empty)
            oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar, 50).Value = If(gsIdKatios, String.Empty)
            If Not loGsql.SQL_EjecutaSentencia(oCmdEjecutar, liSQLError, lsSQLErrorDesc) = True Then
                Dim loXmlDocRes As New Xml.XmlDocument
                loXmlDocRes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR MODIFICANDO REGISTROS</DESCRIPCION></RESPUESTA>")
                Return loXmlDocRes
            Else
                Dim loXmlDocRes As New Xml.XmlDocument
                loXmlDocRes.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return loXmlDocRes
            End If


        Catch ex As Exception
            Dim loXmlDocErr As New Xml.XmlDocument
            loXmlDocErr.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR MODIFICANDO REGISTROS</DESCRIPCION></RESPUESTA>")
            Return loXmlDocErr
        End Try
    End Function

    ''' <summary>
    ''' Finds the accounting type for a payment account. The account's Categoria comes from
    ''' get_CuentaId, and the product's xAPLPago attribute holds a PAGOS/CUENTAS/CUENTA map from
    ''' category to TIPO. For example, category "CAJA" with &lt;CUENTA CATEGORIA='CAJA'
    ''' TIPO='TERCERO'/&gt; returns "TERCERO". A missing category, map or entry, or any exception,
    ''' returns "PROPIO".
    ''' </summary>
    Private Function getTipoContabilidad(ByVal sCuentaOrigen As String, ByVal xProducto As Xml.XmlDocument, ByVal oCmdEjecutar As SqlCommand) As String
        Dim lsCategoria As String
        Dim lsTipoCont As String

        Dim loModulo As New XmlDocument
        Dim loxCuenta As New XmlDocument

        lsCategoria = ""
        lsTipoCont = "PROPIO"

        Try
            loxCuenta = get_CuentaId(sCuentaOrigen)
            If Not loxCuenta.SelectSingleNode("RESPUESTA/Cuentas") Is Nothing Then
                If Not loxCuenta.SelectSingleNode("RESPUESTA/Cuentas").Attributes("Categoria") Is Nothing Then
                    lsCategoria = loxCuenta.SelectSingleNode("RESPUESTA/Cuentas").Attributes("Categoria").Value
                End If
            End If

            If Not xProducto.SelectSingleNode("/RESPUESTA/row/@xAPLPago") Is Nothing Then
                loModulo.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row/@xAPLPago").InnerText)
            Else
                loModulo = Nothing
            End If

            ' A blank category skips the lookup, so accounts without a Categoria always fall back
            ' to PROPIO.
            If Not loModulo Is Nothing AndAlso lsCategoria.Trim <> "" Then
                If Not loModulo.SelectSingleNode("PAGOS/CUENTAS/CUENTA[@CATEGORIA='" & lsCategoria.Trim & "']") Is Nothing Then
                    lsTipoCont = loModulo.SelectSingleNode("PAGOS/CUENTAS/CUENTA[@CATEGORIA='" & lsCategoria.Trim & "']").Attributes("TIPO").Value
                End If
            End If
        Catch ex As Exception
            lsTipoCont = "PROPIO"
        End Try

        Return lsTipoCont

    End Function

    ''' <summary>
    ''' Records a funder installment payment as a single transaction. When no command is passed, it
    ''' opens its own transaction and closes the connection at the end. Every path commits or rolls
    ''' back loCmd.Transaction, so a caller that passes its own command has its transaction ended
    ''' here. It requires a payment account and a configured PAGOCUOTAFONDEADOR entry. On success
    ''' the accounting result is returned, and otherwise a RESPUESTA with the error.
    ''' </summary>
    Public Function Trx_PagoCuotaFondeador(ByVal xParametros As Xml.XmlElement, Optional ByVal oCmdEjecutarIn As SqlCommand = Nothing) As Xml.XmlDocument

        Dim lsFnTrx As String
        Dim liSQLError As Long
        Dim loRes As New Xml.XmlDocument
        Dim loResConta As New Xml.XmlDocument
        Dim loCmd As SqlCommand
        Dim loGsql As GSQL = New GSQL(gsConexion)
        Dim loGlob As Globales = Globales.GetInstance
        Dim loPres As PRSTSM
        Dim lsTrxVencimiento As String = "VENCIMIENTO"
        Dim liMetodoPago As Integer = 0


        'LOCALES--------------------------
        Dim lcCuenta As String
        Dim lcTipoContabilidad As String
        Dim lsIdProyecto As String
        Dim lsIdPrestamo As String
        Dim lcAtributos As String
        Dim lsMetodoContabilidad As String
        Dim lsTIpoDoc As String
        Dim lsTipoContabilidad As String
        Dim lsNdoc As String
        Dim loResDesembolso As Xml.XmlDocument
        Dim lsError As String
        Dim loModulo As Xml.XmlNode
        Dim lsIdTrx As String
        Dim lsOpc As String
        Dim lsPagos As String
        Dim loCuota As Xml.XmlDocument
        Dim lcIdDiario, lcCodCtivo, lcCtivo As String
        '---------------------------

        If Not oCmdEjecutarIn Is Nothing Then
            loCmd = oCmdEjecutarIn
        Else
            loCmd = loGsql.crearTransaccion(liSQLError, lsFnTrx)
        End If

        Dim loDocxml As New Xml.XmlDocument

        lsOpc = ""

        Dim loxRes As New Xml.XmlDocument
        Dim lodocParams As New Xml.XmlDocument

        'Atributos que se crean en el procedimiento
        lcAtributos = String.Empty

        Dim loXmlDocRes As New Xml.XmlDocument
        Dim loResVentaFondeador As New Xml.XmlDocument
        Dim loxProducto As New Xml.XmlDocument
        Dim loOTrx As New Xml.XmlDocument

        ' If crearTransaccion fails, the connection is closed and Nothing is returned with no
        ' RESPUESTA document.
        If loCmd Is Nothing Then
            loGsql.closeConnection()
            Return Nothing
        End If
        Try

            lsTipoDoc = String.Empty
            lsNdoc = String.Empty
            lsIdProyecto = String.Empty
            lcCuenta = String.Empty
            lsIdPrestamo = String.Empty

            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPRES']") Is Nothing Then
                lsIdPrestamo = xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPRES']").InnerText
            End If
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='TDOCUA']") Is Nothing Then
                lsTipoDoc = xParametros.SelectSingleNode("//ATRIBUTO [@ID='TDOCUA']").InnerText
            End If
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='NDOCUA']") Is Nothing Then
                lsNdoc = xParametros.SelectSingleNode("//ATRIBUTO [@ID='NDOCUA']").InnerText
            End If
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']") Is Nothing Then
                lsIdProyecto = xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']").InnerText
            End If
            ' Only the first Pago's Cuenta is read, and that account alone decides the accounting
            ' type.
            If Not xParametros.SelectSingleNode("//Pagos/Pago/@Cuenta") Is Nothing Then
                lcCuenta = xParametros.SelectSingleNode("//Pagos/Pago/@Cuenta").Value.Trim
            End If

            ' A payment without an account throws, which rolls back the transaction and returns
            ' error 10004 with this message.
            If lcCuenta.Trim.Equals(String.Empty) Then
                Throw New Exception("No hay cuenta configurada en el pago")
            End If

            loPres = get_OPrestamo(lsIdPrestamo, loCmd, liSQLError, "1")

            lsMetodoContabilidad = String.Empty
            lcTipoContabilidad = String.Empty

            ' The accounting method comes from the sale's VXF MetodologiaCont, and is read only
            ' when both a project and a loan id are given. Otherwise it stays empty, and the
            ' configuration must then contain a TRX with METODO=''.
            If Not lsIdProyecto.Trim.Equals(String.Empty) AndAlso
                Not lsIdPrestamo.Trim.Equals(String.Empty) Then
                Dim loVentaNcta As New XmlDocument
                loVentaNcta = get_VentaPrestamo(lsIdPrestamo.Trim, lsIdProyecto)

                If Not loVentaNcta.SelectSingleNode("//VXF") Is Nothing Then
                    If Not loVentaNcta.SelectSingleNode("//VXF").Attributes.GetNamedItem("MetodologiaCont") Is Nothing Then
                        lsMetodoContabilidad = loVentaNcta.SelectSingleNode("//VXF").Attributes.GetNamedItem("MetodologiaCont").Value.Trim
                    End If
                End If

            End If

            loxProducto = empresa_DProductosxFondo(loPres.Producto)
            loModulo = loxProducto.SelectSingleNode("/RESPUESTA/row")
            loOTrx.LoadXml(loModulo.Attributes("Trxs").InnerText)

            lcTipoContabilidad = getTipoContabilidad(lcCuenta, loxProducto, loCmd).Trim

            ' The configuration must have a TRX that matches all three keys. For example, TIPO
            ' PROPIO with an empty method requires TRX[@TRX='PAGOCUOTAFONDEADOR' and
            ' @TIPO='PROPIO' and @METODO='']. loOTrx is then reduced to that element.
            If Not loOTrx.SelectSingleNode("/TRXS/TRX[@TRX='PAGOCUOTAFONDEADOR' and @TIPO='" & lcTipoContabilidad & "' and  @METODO='" & lsMetodoContabilidad & "']") Is Nothing Then
                loOTrx.LoadXml(loOTrx.SelectSingleNode("/TRXS/TRX[@TRX='PAGOCUOTAFONDEADOR' and @TIPO='" & lcTipoContabilidad & "' and  @METODO='" & lsMetodoContabilidad & "']").OuterXml)
            Else
                Throw New Exception("Error no existe transaccion configurada para CUENTA: " + lcCuenta + " TIPO: " + lcTipoContabilidad + " METODO: " + lsMetodoContabilidad + "")
            End If

            'Obtenemos el idDiario y el codCtivo
            If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDDIARIO']") Is Nothing Then
                loPres.glIdDiario = CLng(xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDDIARIO']").InnerText)
            Else
                Dim loDocxRes As New Xml.XmlDocument
                Dim loxtransCPTipo As New Xml.XmlDocument
                Dim loxEstado As New Xml.XmlDocument


                loxProducto = empresa_DProductosxFondo(loPres.Producto)
                lomodulo = loxProducto.SelectSingleNode("/RESPUESTA/row")
                ' The product row's TrxsPPal content is parsed as its own document. It must
                ' contain a PAGOFONDEADOR TRX with a non-empty IDTRX, and each missing part throws
                ' with its own message.
                loxEstado.LoadXml(loModulo.SelectSingleNode("//TrxsPPal").InnerXml)
                If loxEstado.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR']") Is Nothing Then
                    Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                Else
                    If loxEstado.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR' and @IDTRX]") Is Nothing Then
                        Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                    End If
                End If
                lsIdTrx = loxEstado.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR']").Attributes.GetNamedItem("IDTRX").Value.Trim
                If lsIdTrx.Trim.Equals(String.Empty) Then
                    Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                End If
                ' Creates the diary entry for the loan's ValorCuotaTotal. It uses the reference
                ' TDoc-NDoc and the description "PAGO FONDEADOR " followed by the loan
                ' description, and passes the payer's document type and number from TDOCUA and
                ' NDOCUA.
                loxtransCPTipo = crearTransaccionDiario(lsIdTrx, loPres.ValorCuotaTotal, loPres.TDoc.Trim & "-" & loPres.NDoc.Trim, "PAGO FONDEADOR " & loPres.Descripcion, loPres.IdPrestamo, String.Empty, String.Empty, loCmd, "P", "0", "0", "", lsTipoDoc, lsNdoc, "", "", "")

                ' The entry is accepted only when ERROR is "0" and the TRANSACCION node carries
                ' IdDiario, CodCtivo and Ctivo. Only IdDiario is kept, on loPres.glIdDiario.
                If loxtransCPTipo.SelectSingleNode("//ERROR").InnerText <> "0" Then
                    Throw New Exception("Error creando transaccion en el diario")
                Else
                    If loxtransCPTipo.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    If loxtransCPTipo.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    If loxtransCPTipo.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    lcIdDiario = loxtransCPTipo.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                    lcCodCtivo = loxtransCPTipo.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                    lcCtivo = loxtransCPTipo.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
                    loPres.glIdDiario = CLng(lcIdDiario)

                End If
            End If

            If Not loPres.PRSTMSSALDOS Is Nothing Then

                ' loxRes keeps a copy of the loan payment result taken before Pagos and ATRIBUTOS
                ' are appended. The SCAPITAL amount used for accounting is read later from that
                ' copy under its PAGO root.
                loResDesembolso = loPres.Trx_PagoCuotaFondeador(loCmd, liSQLError, xParametros)
                loxRes.LoadXml(loResDesembolso.OuterXml)

                loResDesembolso.DocumentElement.AppendChild(loResDesembolso.ImportNode(xParametros.SelectSingleNode("//Pagos"), True))

                If liSQLError = 0 Then
                    loResVentaFondeador = New Xml.XmlDocument
                    ' The funder counter is raised only when a project is given. A missing or
                    ' non-zero ERROR from the update throws, so the payment is rolled back. The
                    ' order-account entries are then written from the same payment result.
                    If Not lsIdProyecto.Trim.Equals(String.Empty) Then
                        'Actualizar fondeador 
                        loResVentaFondeador = updateCuotaVentaXFondo(lsIdProyecto, lsIdPrestamo, loCmd)
                        If loResVentaFondeador Is Nothing OrElse loResVentaFondeador.SelectSingleNode("RESPUESTA/ERROR") Is Nothing OrElse loResVentaFondeador.SelectSingleNode("RESPUESTA/ERROR").InnerText.Trim <> "0" Then
                            Throw New Exception("Error actualizando cuotas pagadas del fondeador")
                        End If
                        insertarCuentaOrden(lsIdProyecto, lsIdPrestamo, loCmd, loResDesembolso)
                    End If
                End If

                ' Copies CPGO, when present, into an ATRIBUTOS element that is appended to the
                ' payment result before accounting, matching the maturity path.
                lcAtributos &= "<ATRIBUTOS>"
                If Not xParametros.SelectSingleNode("//ATRIBUTO[@ID='CPGO']") Is Nothing Then
                    lcAtributos &= xParametros.SelectSingleNode("//ATRIBUTO[@ID='CPGO']").OuterXml
                End If

                lcAtributos &= "</ATRIBUTOS>"

                lodocParams.LoadXml(lcAtributos)
                loResDesembolso.DocumentElement.AppendChild(loResDesembolso.ImportNode(lodocParams.DocumentElement, True))

                If liSQLError = 0 Then

                    If Not loOTrx Is Nothing Then

                        'Aplicamos contabilidad... 
                        loResDesembolso = AplicarContabilidadTotal(loOTrx, lsTrxVencimiento, loResDesembolso, loCmd, liSQLError, loxRes.SelectSingleNode("PAGO/TRXIngreso/Ingreso[@ID='SCAPITAL']").InnerText, loPres.Descripcion.Trim, 0, String.Empty, String.Empty, loPres.glIdDiario, loPres.IdPrestamo, loPres.TDoc.Trim & "-" & loPres.NDoc.Trim)
                        liSQLError = CDec(loResDesembolso.SelectSingleNode("RESPUESTA/ERROR").InnerText)

                        loResVentaFondeador = New Xml.XmlDocument
                        loResVentaFondeador.LoadXml(loResDesembolso.OuterXml)

                        If liSQLError = 0 Then
                            ' The transaction is committed only after the loan payment, the
                            ' counter update and the accounting have all reported 0. The commit is
                            ' traced as OK for the loan.
                            loCmd.Transaction.Commit()
                            loRes.LoadXml(loResVentaFondeador.OuterXml)
                            Trace.we7Trace.GetInstance.escribir(1, "Pago Fondeador factura Idprestamo:" & loPres.IdPrestamo, "OK")

                        Else
                            loCmd.Transaction.Rollback()
                            ' The accounting error code goes in ERROR here, unlike the maturity
                            ' path, which puts it in DESCRIPCION.
                            loRes.LoadXml("<RESPUESTA><ERROR>" & liSQLError & " </ERROR><DESCRIPCION>ERROR EN APLICAR CONTABILIDAD</DESCRIPCION></RESPUESTA>")
                            Trace.we7Trace.GetInstance.escribir(1, "Pago Fondeador factura Idprestamo:" & loPres.IdPrestamo, "Error")


                        End If
                    Else
                        loCmd.Transaction.Rollback()
                        loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>El tipo de pago de cuota no aplica vencimiento</DESCRIPCION></RESPUESTA>")
                        Trace.we7Trace.GetInstance.escribir(1, "Pago Fondeador factura Idprestamo:" & loPres.IdPrestamo, "Error")

                    End If
                Else
                    ' The loan payment failed, so the transaction is rolled back and the payment
                    ' result is returned unchanged as the response.
                    loCmd.Transaction.Rollback()
                    loRes.LoadXml(loResDesembolso.OuterXml)
                    Trace.we7Trace.GetInstance.escribir(1, "Pago Fondeador factura Idprestamo:" & loPres.IdPrestamo, "Error")


                End If
            Else
                ' Without PRSTMSSALDOS no payment is attempted, and the transaction is still
                ' rolled back so the diary entry created above is undone.
                loCmd.Transaction.Rollback()
                loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>La cuota no esta vendida</DESCRIPCION></RESPUESTA>")
                Trace.we7Trace.GetInstance.escribir(1, "Pago Fondeador factura Idprestamo:" & loPres.IdPrestamo, "Error")

            End If


        Catch ex As Exception
            ' loPres may still be Nothing when the exception happens before the loan is loaded, so
            ' the trace falls back to an empty id.
            Trace.we7Trace.GetInstance.escribir(1, "Pago Fondeador factura Idprestamo:" & If(loPres Is Nothing, String.Empty, loPres.IdPrestamo), "Excepcion")
            loCmd.Transaction.Rollback()
            ' The message is escaped before being placed in XML, so "a<b" becomes "a&lt;b" and
            ' LoadXml does not fail on it.
            loRes.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
        End Try

        ' The connection is closed only when this method opened it. A connection that came with
        ' the caller's command is left for the caller to close.
        If oCmdEjecutarIn Is Nothing Then
            loGsql.closeConnection()
        End If

        Return loRes
    End Function

#End Region

#End Region

End Class
