' Records a loan and its charges inside one SQL transaction, and updates a loan's balance figures
' in a separate one. addPrestamos works out the loan id, optionally by creating an account first.
' It then picks one of two stored procedures depending on whether sNPagaduria is supplied and
' fills that procedure's parameters from the PRSTSM object and the request XML. After that it adds
' each charge through prestamosCargos_add on the same command before committing.
' prestamos_updSaldos rebuilds a PRSTSM from an XML string and sends only its identifiers and
' balance values. Both answer with a RESPUESTA document carrying ERROR 0 or 10004, and return
' Nothing when no transaction can be opened.
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports wnvpdfmerge
Imports System.Net.Mail
Imports System.Xml
Imports System.Data.OleDb
Imports System.Web.Services
Imports RenveRex.Tools.WSTicketMedico


Partial Public Class FRNKatios

#Region "Prestamos"

    ''' <summary>
    ''' Inserts the loan and its charges, committing only when the insert procedure reports lError =
    ''' 0. On success the result is RESPUESTA with ERROR 0 and TECNICA holding prestamo.IdPrestamo.
    ''' On a database error the result carries ERROR 10004 with the code and text. Any exception
    ''' rolls back, closes the connection and is rethrown, so callers see either an XML answer,
    ''' Nothing, or an exception.
    ''' </summary>
    Public Function addPrestamos(ByRef prestamo As PRSTSM, ByRef lError As Long, ByVal xSolicitud As XmlDocument, Optional ByVal sNPagaduria As String = "") As XmlDocument
        Dim xDoc As New XmlDocument
        Dim xRet As New XmlDocument
        Dim sCmd As SqlCommand
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim osqlParam As New System.Data.SqlClient.SqlParameter
        Dim sError As String
        Dim sNDocCuenta As String = String.Empty
        Dim sCuenta As String = ""
        ' The command comes back already bound to an open transaction, and every later step reuses
        ' it. When it is Nothing the method returns Nothing rather than an error document, so
        ' callers must test for Nothing as well as reading ERROR.
        sCmd = oGsql.crearTransaccion(lError, sError)
        If sCmd Is Nothing Then
            Call oGsql.closeConnection()
            Return Nothing
        End If
        Try
        ' Only the part before the first dash is kept. A result such as "12-ABC" yields "12", and
        ' a result with no dash is used whole. The value is passed to the Cuenta constructor as
        ' its last argument.
        Dim sFondo As String = get_CtivoFondo("0804", True)
        Dim nFondo As String = sFondo.Split("-"c)(0)

        ' The category is computed on both paths but is consumed only when a new account is
        ' created below.
        Dim sCategoria As String = getCategoriaParaCuentaPrestamo(prestamo)
        ' When CrearCuenta is 1, a new account is created and its IdCuenta becomes the loan id.
        ' Any other value keeps the IdPrestamo already on the object. Either way sNDocCuenta ends
        ' up as the id used for the insert and for every charge.
        If prestamo.CrearCuenta = 1 Then
            ' Formatting FechaCreacion to text and converting it back with CDate keeps only the
            ' calendar date and drops the time of day.
            Dim oCuenta As Cuenta = New Cuenta(gsConexion, gsIdKatios, sCuenta, prestamo.Descripcion.TrimEnd, sCategoria, prestamo.CapitalSolicitado, CDate(Format(prestamo.FechaCreacion, "yyyy/MM/dd")), prestamo.CapitalSolicitado, prestamo.IdTipoPrestamo, "", Str(prestamo.IdPrestamo), "COPESO", "", prestamo.IdTipoPrestamo, 1, "", "", "", prestamo.TDoc, prestamo.NDoc, True, "", "", nFondo)
            sNDocCuenta = oCuenta.IdCuenta
            ' Writing the new id back onto prestamo lets the caller read it afterwards, and it is
            ' the value echoed in TECNICA on success.
            prestamo.IdPrestamo = sNDocCuenta
        Else
            sNDocCuenta = prestamo.IdPrestamo
        End If

        ' An empty sNPagaduria selects SP_ADDPRESTAMO, which also receives Impuestos. A non-empty
        ' one selects SP_ADDPRESTAMOP, which receives NombrePagaduria and Conceptos instead. The
        ' common parameters are otherwise built the same way in both branches.
        If sNPagaduria = "" Then
            sCmd.CommandType = CommandType.StoredProcedure
            ' The command object is shared for the whole transaction, so its parameter list is
            ' cleared before a procedure is set up. This keeps parameters from an earlier use from
            ' being sent with this call.
            sCmd.Parameters.Clear()
            sCmd.CommandText = "SP_ADDPRESTAMO"
            osqlParam = sCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            osqlParam.Value = gsIdKatios
            osqlParam = sCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
            osqlParam.Value = prestamo.NDoc
            osqlParam = sCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
            osqlParam.Value = prestamo.TDoc
            ' sNDocCuenta is a string placed in a BigInt parameter. ADO.NET converts it when the
            ' procedure runs, so a non-numeric id fails there and ends in the Catch block's
            ' rollback.
            osqlParam = sCmd.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            osqlParam.Value = sNDocCuenta

            osqlParam = sCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
            osqlParam.Value = prestamo.Descripcion.TrimEnd
            osqlParam = sCmd.Parameters.Add("@IdTipoPrestamo", SqlDbType.VarChar)
            osqlParam.Value = prestamo.IdTipoPrestamo
            osqlParam = sCmd.Parameters.Add("@FechaCreacion", SqlDbType.Date)
            osqlParam.Value = prestamo.FechaCreacion
            osqlParam = sCmd.Parameters.Add("@FechaInicial", SqlDbType.Date)
            osqlParam.Value = prestamo.FechaInicial
            osqlParam = sCmd.Parameters.Add("@FechaDesembolso", SqlDbType.Date)
            osqlParam.Value = prestamo.FechaDesembolso
            osqlParam = sCmd.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal)
            osqlParam.Value = prestamo.CapitalSolicitado
            osqlParam = sCmd.Parameters.Add("@CapitalInicial", SqlDbType.Decimal)
            osqlParam.Value = prestamo.CapitalInicial
            osqlParam = sCmd.Parameters.Add("@Interes", SqlDbType.Decimal)
            osqlParam.Value = prestamo.Interes
            osqlParam = sCmd.Parameters.Add("@Plazo", SqlDbType.Int)
            osqlParam.Value = prestamo.Plazo
            osqlParam = sCmd.Parameters.Add("@IdEstado", SqlDbType.VarChar)
            ' IdEstado is trimmed on both sides here, but the SP_ADDPRESTAMOP branch passes it
            ' untrimmed.
            osqlParam.Value = prestamo.IdEstado.Trim
            osqlParam = sCmd.Parameters.Add("@Solidarios", SqlDbType.Text)
            ' Optional text fields that are Nothing are sent as empty strings rather than being
            ' left without a value. The same substitution repeats for each nullable string field
            ' below.
            If prestamo.Solidarios Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Solidarios
            End If
            osqlParam = sCmd.Parameters.Add("@Producto", SqlDbType.Text)
            osqlParam.Value = prestamo.Producto
            osqlParam = sCmd.Parameters.Add("@Ctivo", SqlDbType.Decimal)
            osqlParam.Value = prestamo.Ctivo       '    0804
            osqlParam = sCmd.Parameters.Add("@Linea", SqlDbType.VarChar)
            osqlParam.Value = ""   ' deprecated
            osqlParam = sCmd.Parameters.Add("@CExtras", SqlDbType.Text)
            ' CExtras always receives an empty RESPUESTA root element rather than data from the
            ' loan.
            osqlParam.Value = "<RESPUESTA />"
            osqlParam = sCmd.Parameters.Add("@Empresa", SqlDbType.VarChar)
            If prestamo.Empresa Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Empresa
            End If
            osqlParam = sCmd.Parameters.Add("@Asociado1", SqlDbType.VarChar)
            If prestamo.Asociado1 Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Asociado1
            End If
            osqlParam = sCmd.Parameters.Add("@Asociado2", SqlDbType.VarChar)
            If prestamo.Asociado2 Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Asociado2
            End If
            osqlParam = sCmd.Parameters.Add("@Asociado3", SqlDbType.VarChar)
            If prestamo.Asociado3 Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Asociado3
            End If
            osqlParam = sCmd.Parameters.Add("@TDocPagaduria", SqlDbType.VarChar)
            If prestamo.TDocPagaduria Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.TDocPagaduria
            End If
            osqlParam = sCmd.Parameters.Add("@NDocPagaduria", SqlDbType.VarChar)
            If prestamo.NDocPagaduria Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.NDocPagaduria
            End If
            osqlParam = sCmd.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
            If prestamo.TDocFondeador Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.TDocFondeador
            End If
            osqlParam = sCmd.Parameters.Add("@NDocForndedador", SqlDbType.VarChar)
            If prestamo.NDocFondeador Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.NDocFondeador
            End If
            osqlParam = sCmd.Parameters.Add("@Solicitud", SqlDbType.VarChar)
            If prestamo.Solicitud Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Solicitud
            End If

            osqlParam = sCmd.Parameters.Add("@SubEstado", SqlDbType.VarChar)
            If prestamo.SubEstado Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.SubEstado
            End If
            osqlParam = sCmd.Parameters.Add("@PGCodigo", SqlDbType.VarChar)
            If prestamo.PGCodigo Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.PGCodigo
            End If

            osqlParam = sCmd.Parameters.Add("@OFCodigo", SqlDbType.Decimal)
            osqlParam.Value = prestamo.OFCodigo
            osqlParam.Value = prestamo.OFCodigo

            osqlParam = sCmd.Parameters.Add("@KAsociada", SqlDbType.VarChar)
            If prestamo.KAsociada Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.KAsociada
            End If
            osqlParam = sCmd.Parameters.Add("@Comercial", SqlDbType.VarChar)
            If prestamo.Comercial Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Comercial
            End If

            osqlParam = sCmd.Parameters.Add("@Parametros", SqlDbType.Text)
            osqlParam.Value = prestamo.Parametros
            If prestamo.Parametros Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Parametros
            End If

            osqlParam = sCmd.Parameters.Add("@Ccausadas", SqlDbType.Int)
            ' When PRSTMSSALDOS is missing, the instalment counters (Ccausadas, Cpagadas,
            ' Cvencidas) fall back to 0. The money and date values taken from it are set to
            ' Nothing instead.
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.Ccausadas
            Else
                osqlParam.Value = 0
            End If

            osqlParam = sCmd.Parameters.Add("@Cpagadas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.Cpagadas
            Else
                osqlParam.Value = 0
            End If

            osqlParam = sCmd.Parameters.Add("@Cvencidas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.Cvencidas
            Else
                osqlParam.Value = 0
            End If

            osqlParam = sCmd.Parameters.Add("@SaldoAFavor", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.SaldoAFavor
            Else
                osqlParam.Value = Nothing
            End If

            osqlParam = sCmd.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal)
            osqlParam.Value = prestamo.ValorCuotaCorriente

            osqlParam = sCmd.Parameters.Add("@ValorCuotaTotal", SqlDbType.Decimal)
            osqlParam.Value = prestamo.ValorCuotaTotal

            osqlParam = sCmd.Parameters.Add("@FechaUltimoPago", SqlDbType.Date)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.FechaUltimoPago
            Else
                osqlParam.Value = Nothing
            End If

            osqlParam = sCmd.Parameters.Add("@CapitalVencido", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.CapitalVencido
            Else
                osqlParam.Value = Nothing
            End If

            osqlParam = sCmd.Parameters.Add("@DiasIncorporacion", SqlDbType.Int)
            osqlParam.Value = prestamo.DiasIncorporacion

            osqlParam = sCmd.Parameters.Add("@MetodoIncorporacion", SqlDbType.Text)
            If Not prestamo.MetodoIncorporacion Is Nothing Then
                osqlParam.Value = prestamo.MetodoIncorporacion
            Else
                osqlParam.Value = ""
            End If

            osqlParam = sCmd.Parameters.Add("@IdProyectoVenta", SqlDbType.VarChar)
            osqlParam.Value = prestamo.IdProyectoVenta

            osqlParam = sCmd.Parameters.Add("@SaldoCapital", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.SaldoCapital
            Else
                osqlParam.Value = Nothing
            End If

            osqlParam = sCmd.Parameters.Add("@Impuestos", SqlDbType.Text)
            ' The tax document is sent as its serialized XML text. This parameter exists only on
            ' the SP_ADDPRESTAMO path.
            If Not prestamo.xImpuestos Is Nothing Then
                osqlParam.Value = prestamo.xImpuestos.OuterXml
            Else
                osqlParam.Value = Nothing
            End If
            osqlParam = sCmd.Parameters.Add("@XSolicitud", SqlDbType.Xml)
            ' The request XML is passed as serialized text. A Nothing xSolicitud raises an
            ' exception here, which the Catch block turns into a rollback and rethrow.
            osqlParam.Value = xSolicitud.OuterXml
        Else

            ' This branch mirrors the one above. The differences are that it omits Impuestos, adds
            ' NombrePagaduria and Conceptos, and does not trim IdEstado.
            sCmd.CommandType = CommandType.StoredProcedure
            sCmd.Parameters.Clear()
            sCmd.CommandText = "SP_ADDPRESTAMOP"
            osqlParam = sCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            osqlParam.Value = gsIdKatios
            osqlParam = sCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
            osqlParam.Value = prestamo.NDoc
            osqlParam = sCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
            osqlParam.Value = prestamo.TDoc
            osqlParam = sCmd.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            osqlParam.Value = sNDocCuenta
            osqlParam = sCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
            osqlParam.Value = prestamo.Descripcion.TrimEnd
            osqlParam = sCmd.Parameters.Add("@IdTipoPrestamo", SqlDbType.VarChar)
            osqlParam.Value = prestamo.IdTipoPrestamo
            osqlParam = sCmd.Parameters.Add("@FechaCreacion", SqlDbType.Date)
            osqlParam.Value = prestamo.FechaCreacion
            osqlParam = sCmd.Parameters.Add("@FechaInicial", SqlDbType.Date)
            osqlParam.Value = prestamo.FechaInicial
            osqlParam = sCmd.Parameters.Add("@FechaDesembolso", SqlDbType.Date)
            osqlParam.Value = prestamo.FechaDesembolso
            osqlParam = sCmd.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal)
            osqlParam.Value = prestamo.CapitalSolicitado
            osqlParam = sCmd.Parameters.Add("@CapitalInicial", SqlDbType.Decimal)
            osqlParam.Value = prestamo.CapitalInicial
            osqlParam = sCmd.Parameters.Add("@Interes", SqlDbType.Decimal)
            osqlParam.Value = prestamo.Interes
            osqlParam = sCmd.Parameters.Add("@Plazo", SqlDbType.Int)
            osqlParam.Value = prestamo.Plazo
            osqlParam = sCmd.Parameters.Add("@IdEstado", SqlDbType.VarChar)
            ' Unlike the other branch, IdEstado is sent exactly as stored, including any trailing
            ' spaces.
            osqlParam.Value = prestamo.IdEstado
            osqlParam = sCmd.Parameters.Add("@Solidarios", SqlDbType.Text)
            If prestamo.Solidarios Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Solidarios
            End If
            osqlParam = sCmd.Parameters.Add("@Producto", SqlDbType.Text)
            osqlParam.Value = prestamo.Producto
            osqlParam = sCmd.Parameters.Add("@Ctivo", SqlDbType.Decimal)
            osqlParam.Value = prestamo.Ctivo       '    0804
            osqlParam = sCmd.Parameters.Add("@Linea", SqlDbType.VarChar)
            osqlParam.Value = ""   ' deprecated
            osqlParam = sCmd.Parameters.Add("@CExtras", SqlDbType.Text)
            osqlParam.Value = "<RESPUESTA />"
            osqlParam = sCmd.Parameters.Add("@Empresa", SqlDbType.VarChar)
            If prestamo.Empresa Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Empresa
            End If
            osqlParam = sCmd.Parameters.Add("@Asociado1", SqlDbType.VarChar)
            If prestamo.Asociado1 Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Asociado1
            End If
            osqlParam = sCmd.Parameters.Add("@Asociado2", SqlDbType.VarChar)
            If prestamo.Asociado2 Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Asociado2
            End If
            osqlParam = sCmd.Parameters.Add("@Asociado3", SqlDbType.VarChar)
            If prestamo.Asociado3 Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Asociado3
            End If
            osqlParam = sCmd.Parameters.Add("@TDocPagaduria", SqlDbType.VarChar)
            If prestamo.TDocPagaduria Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.TDocPagaduria
            End If
            osqlParam = sCmd.Parameters.Add("@NDocPagaduria", SqlDbType.VarChar)
            If prestamo.NDocPagaduria Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.NDocPagaduria
            End If
            osqlParam = sCmd.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
            If prestamo.TDocFondeador Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.TDocFondeador
            End If
            osqlParam = sCmd.Parameters.Add("@NDocForndedador", SqlDbType.VarChar)
            If prestamo.NDocFondeador Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.NDocFondeador
            End If
            osqlParam = sCmd.Parameters.Add("@Solicitud", SqlDbType.VarChar)
            If prestamo.Solicitud Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Solicitud
            End If

            osqlParam = sCmd.Parameters.Add("@SubEstado", SqlDbType.VarChar)
            If prestamo.SubEstado Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.SubEstado
            End If
            osqlParam = sCmd.Parameters.Add("@PGCodigo", SqlDbType.VarChar)
            If prestamo.PGCodigo Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.PGCodigo
            End If

            osqlParam = sCmd.Parameters.Add("@OFCodigo", SqlDbType.Decimal)
            osqlParam.Value = prestamo.OFCodigo
            osqlParam.Value = prestamo.OFCodigo

            osqlParam = sCmd.Parameters.Add("@KAsociada", SqlDbType.VarChar)
            If prestamo.KAsociada Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.KAsociada
            End If
            osqlParam = sCmd.Parameters.Add("@Comercial", SqlDbType.VarChar)
            If prestamo.Comercial Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Comercial
            End If

            osqlParam = sCmd.Parameters.Add("@Parametros", SqlDbType.Text)
            osqlParam.Value = prestamo.Parametros
            If prestamo.Parametros Is Nothing Then
                osqlParam.Value = ""
            Else
                osqlParam.Value = prestamo.Parametros
            End If
            osqlParam = sCmd.Parameters.Add("@Ccausadas", SqlDbType.Int)
            ' Same fallback as the other branch: counters become 0 when PRSTMSSALDOS is absent,
            ' while amounts and the last-payment date are set to Nothing.
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.Ccausadas
            Else
                osqlParam.Value = 0
            End If

            osqlParam = sCmd.Parameters.Add("@Cpagadas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.Cpagadas
            Else
                osqlParam.Value = 0
            End If

            osqlParam = sCmd.Parameters.Add("@Cvencidas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.Cvencidas
            Else
                osqlParam.Value = 0
            End If

            osqlParam = sCmd.Parameters.Add("@SaldoAFavor", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.SaldoAFavor
            Else
                osqlParam.Value = Nothing
            End If

            osqlParam = sCmd.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal)
            osqlParam.Value = prestamo.ValorCuotaCorriente

            osqlParam = sCmd.Parameters.Add("@ValorCuotaTotal", SqlDbType.Decimal)
            osqlParam.Value = prestamo.ValorCuotaTotal

            osqlParam = sCmd.Parameters.Add("@FechaUltimoPago", SqlDbType.Date)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.FechaUltimoPago
            Else
                osqlParam.Value = Nothing
            End If

            osqlParam = sCmd.Parameters.Add("@CapitalVencido", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.CapitalVencido
            Else
                osqlParam.Value = Nothing
            End If

            osqlParam = sCmd.Parameters.Add("@DiasIncorporacion", SqlDbType.Int)
            osqlParam.Value = prestamo.DiasIncorporacion

            osqlParam = sCmd.Parameters.Add("@MetodoIncorporacion", SqlDbType.Text)
            If Not prestamo.MetodoIncorporacion Is Nothing Then
                osqlParam.Value = prestamo.MetodoIncorporacion
            Else
                osqlParam.Value = ""
            End If

            osqlParam = sCmd.Parameters.Add("@IdProyectoVenta", SqlDbType.VarChar)
            osqlParam.Value = prestamo.IdProyectoVenta

            osqlParam = sCmd.Parameters.Add("@SaldoCapital", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                osqlParam.Value = prestamo.PRSTMSSALDOS.SaldoCapital
            Else
                osqlParam.Value = Nothing
            End If

            ' By the branch condition this value is never empty here.
            osqlParam = sCmd.Parameters.Add("@NombrePagaduria", SqlDbType.VarChar)
            osqlParam.Value = sNPagaduria
            osqlParam = sCmd.Parameters.Add("@Conceptos", SqlDbType.Text)
            ' Conceptos is sent only on this path, and an empty string replaces Nothing.
            If Not prestamo.Conceptos Is Nothing Then
                osqlParam.Value = prestamo.Conceptos
            Else
                osqlParam.Value = ""
            End If
            osqlParam = sCmd.Parameters.Add("@XSolicitud", SqlDbType.Xml)
            osqlParam.Value = xSolicitud.OuterXml
        End If

        ' The procedure runs inside the open transaction. lError and sError report its outcome,
        ' and nothing is committed yet.
        Dim sResp As String = oGsql.sql_EjecutarProcedimientoXTransaccion(sCmd, lError, sError)
        If lError = 0 Then
            ' Each charge is inserted through the same sCmd, so the charges join the loan's
            ' transaction and become permanent only with the Commit below. They are keyed by
            ' sNDocCuenta, the id just inserted.
            For Each oPrestamoCargo As PrestamosCargos In prestamo.PrestamosCargos
                Dim xPrstmsConceptosInterv As New XmlDocument
                ' getXMLPrstmsIntervalo supplies a fragment that is wrapped in a RESPUESTA root so
                ' LoadXml gets a single root element. For example, "<A/><B/>" becomes
                ' "<RESPUESTA><A/><B/></RESPUESTA>".
                xPrstmsConceptosInterv.LoadXml("<RESPUESTA>" + prestamo.getXMLPrstmsIntervalo(oPrestamoCargo) + "</RESPUESTA>")
                Call prestamosCargos_add(sNDocCuenta, oPrestamoCargo.TipoCargo, oPrestamoCargo.Nombre, oPrestamoCargo.Valor, oPrestamoCargo.FinIncluido, oPrestamoCargo.Metodo, oPrestamoCargo.Cuenta, oPrestamoCargo.ValorCargo, sCmd, lError, xPrstmsConceptosInterv)
            Next
            ' Commit happens only after all charges have been added. The connection is then
            ' closed, so sCmd must not be reused afterwards.
            sCmd.Transaction.Commit()
            Call oGsql.closeConnection()

            ' TECNICA returns the loan id, which is the account id when CrearCuenta was 1 and the
            ' caller's id otherwise.
            xDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><TECNICA>" & prestamo.IdPrestamo & "</TECNICA></RESPUESTA>")
        Else
            sCmd.Transaction.Rollback()
            Call oGsql.closeConnection()
            ' The numeric code and the escaped message are concatenated with no separator. For
            ' example, lError 547 with sError "a<b" gives "547a&lt;b". Escape keeps characters
            ' such as < and & from breaking LoadXml.
            xDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Catch
            ' The rollback is guarded because the exception may arise before any transaction is
            ' attached to the command. Throw rethrows the original exception with its stack after
            ' the connection is closed.
            If sCmd.Transaction IsNot Nothing Then sCmd.Transaction.Rollback()
            Call oGsql.closeConnection()
            Throw
        End Try
        Return xDoc
    End Function

    ''' <summary>
    ''' Updates the balance figures of an existing loan. The loan is described by the xDoc text and
    ''' built together with the active user's document type and number and the storage URL. The
    ''' method returns RESPUESTA with ERROR 0 after commit, or ERROR 10004 with the code and message
    ''' after rollback, and returns Nothing if no transaction can be opened.
    ''' </summary>
    Public Function prestamos_updSaldos(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As XmlDocument
        Dim xRet As New XmlDocument
        Dim xResp As New XmlDocument
        Dim sCmd As SqlCommand
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim osqlParam As New System.Data.SqlClient.SqlParameter
        Dim rPrestamo As PRSTSM
        Dim lError As Long
        Dim sError As String

        ' As in addPrestamos, a failed transaction start returns Nothing instead of an error
        ' document.
        sCmd = oGsql.crearTransaccion(lError, sError)
        If sCmd Is Nothing Then
            Call oGsql.closeConnection()
            Return Nothing
        End If
        ' The loan is reconstructed from the xDoc string. Only IdPrestamo, Ctivo and the
        ' PRSTMSSALDOS values of the resulting object are sent to the procedure.
        rPrestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, True, True, "", "", "", Nothing, False, "")


        ' Parameters are cleared before use so that only this call's parameters reach
        ' SP_UPDPRESTAMOSSALDOS.
        sCmd.Parameters.Clear()
        sCmd.CommandType = CommandType.StoredProcedure
        sCmd.CommandText = "SP_UPDPRESTAMOSSALDOS"
        osqlParam = sCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        osqlParam.Value = gsIdKatios
        osqlParam = sCmd.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        osqlParam.Value = rPrestamo.IdPrestamo
        osqlParam = sCmd.Parameters.Add("@Ctivo", SqlDbType.Decimal)
        osqlParam.Value = rPrestamo.Ctivo

        osqlParam = sCmd.Parameters.Add("@Ccausadas", SqlDbType.Int)
        ' A missing PRSTMSSALDOS sends 0 for the three counters and Nothing for the dates and
        ' amounts, matching the defaults used when adding a loan.
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.Ccausadas
        Else
            osqlParam.Value = 0
        End If

        osqlParam = sCmd.Parameters.Add("@Cpagadas", SqlDbType.Int)
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.Cpagadas
        Else
            osqlParam.Value = 0
        End If

        osqlParam = sCmd.Parameters.Add("@Cvencidas", SqlDbType.Int)
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.Cvencidas
        Else
            osqlParam.Value = 0
        End If

        osqlParam = sCmd.Parameters.Add("@FechaUltimoPago", SqlDbType.Date)
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.FechaUltimoPago
        Else
            osqlParam.Value = Nothing
        End If

        osqlParam = sCmd.Parameters.Add("@CapitalVencido", SqlDbType.Decimal)
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.CapitalVencido
        Else
            osqlParam.Value = Nothing
        End If

        osqlParam = sCmd.Parameters.Add("@SaldoAFavor", SqlDbType.Decimal)
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.SaldoAFavor
        Else
            osqlParam.Value = Nothing
        End If

        osqlParam = sCmd.Parameters.Add("@SCActual", SqlDbType.Text)
        ' Both checks are needed because SCActual lives inside PRSTMSSALDOS. AndAlso stops before
        ' reading SCActual when PRSTMSSALDOS is Nothing, and an empty string is sent in either
        ' missing case.
        If Not rPrestamo.PRSTMSSALDOS Is Nothing AndAlso Not rPrestamo.PRSTMSSALDOS.SCActual Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.SCActual
        Else
            osqlParam.Value = ""
        End If

        osqlParam = sCmd.Parameters.Add("@InteresesCapital", SqlDbType.Decimal)
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.InteresesCapital
        Else
            osqlParam.Value = Nothing
        End If

        osqlParam = sCmd.Parameters.Add("@SaldoCapital", SqlDbType.Decimal)
        If Not rPrestamo.PRSTMSSALDOS Is Nothing Then
            osqlParam.Value = rPrestamo.PRSTMSSALDOS.SaldoCapital
        Else
            osqlParam.Value = Nothing
        End If

        ' The update runs inside the transaction, and its outcome is read only through lError and
        ' sError.
        Dim sResp As String = oGsql.sql_EjecutarProcedimientoXTransaccion(sCmd, lError, sError)
        ' A zero lError commits and anything else rolls back. In both cases the connection is
        ' closed before the answer is built.
        If lError = 0 Then
            sCmd.Transaction.Commit()
            Call oGsql.closeConnection()
            xRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            sCmd.Transaction.Rollback()
            Call oGsql.closeConnection()
            ' Same error layout as addPrestamos: code 10004, then the numeric error followed
            ' directly by the XML-escaped message.
            xRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")

        End If
        Return xRet
    End Function
#End Region

End Class
