' Registers a loan and the data attached to it, using the SqlCommand the caller passes in for
' every database call. It looks up a fund code and keeps its first dash-separated piece. If the
' loan asks for it, it builds an account whose id becomes the loan id. It then inserts the loan
' through one of two stored procedures and adds its charges. When the loan has a Solicitud, it
' also stores each additional captured field and records the obligations found under EST02 and
' EST03. Each stage runs only while lError is 0. A failed main insert comes back as an error
' document, while failures in the later stages leave the method as exceptions.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Math

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns an XML RESPUESTA document: ERROR 0 with the fund id in TECNICA after a successful
    ''' insert, or ERROR 10004 with a description when the main procedure fails. lError is both read
    ''' and written: each database helper sets it, and the later stages test it before running.
    ''' prestamo is updated in place when an account is created, so the caller sees the new
    ''' IdPrestamo. xSolicitud must not be Nothing, because its OuterXml is read in both branches.
    ''' </summary>
    Public Function addPrestamos(ByRef prestamo As PRSTSM, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal xSolicitud As XmlDocument, Optional ByVal sNPagaduria As String = "") As XmlDocument
        Dim sError As String
        Dim sResult As String
        ' xDoc starts empty and is replaced on the success paths; the failure path at the end
        ' loads its error text into this first instance.
        Dim xDoc As New XmlDocument
        Dim oCta As Cuenta
        Dim sNFondeador As String
        Dim oGlb As Globales
        ' oCr runs every procedure call below and is built from gsConexion, while the command
        ' object itself comes from the caller.
        Dim oCr As GSQL = New GSQL(gsConexion)
        oGlb = Globales.GetInstance
        Dim pParametro As New SqlParameter
        Dim IdPrestamos As String
        Dim xRespuesta As New XmlDocument
        IdPrestamos = ""

        ' The lookup uses the shared command and lError before anything else. ctivoFondo is read
        ' only by the split below, and the piece it yields goes to the account constructor and to
        ' the TECNICA element of the success reply.
        Dim ctivoFondo As String = get_CtivoFondo("0804", oCmdEjecutar, lError)

        '-------------------------------------------------------------------------------------
        ' Desempacar el codigo de la cuenta para encontrar el nit del Fondo
        '-------------------------------------------------------------------------------------
        sNFondeador = ctivoFondo.Split("-")(0)

        Dim sCategoria As String
        Dim sCodigoCuenta As String = ""

        'Ejecutar solo si el prestamo se crea con cuenta inicialmente
        Dim CteCuenta As String = getCategoriaParaCuentaPrestamo(prestamo)
        ' When CrearCuenta is 1, an account is built first and its IdCuenta replaces the loan id;
        ' any other value keeps the id already on prestamo. The category from
        ' getCategoriaParaCuentaPrestamo is computed in both cases but used only here.
        If prestamo.CrearCuenta = 1 Then
            sCategoria = CteCuenta
            ' The creation date is formatted as yyyy/MM/dd and parsed back with CDate, which drops
            ' the time of day before it reaches the account. The requested capital and the loan
            ' type are each passed twice, and the fund id from the split above is passed last.
            oCta = New Cuenta(gsConexion, gsIdKatios, _
                       sCodigoCuenta, prestamo.Descripcion.TrimEnd, _
                       sCategoria, prestamo.CapitalSolicitado, _
                       CDate(Format(prestamo.FechaCreacion, "yyyy/MM/dd")), prestamo.CapitalSolicitado, _
                       prestamo.IdTipoPrestamo, "", Str(prestamo.IdPrestamo), "COPESO", _
                       "", prestamo.IdTipoPrestamo, 1, "", "", "", prestamo.TDoc, prestamo.NDoc, True, "", "", sNFondeador)
            IdPrestamos = oCta.IdCuenta
            ' Writing the id back to prestamo matters later. The obligation records read
            ' prestamo.IdPrestamo, while the insert and the charges use IdPrestamos, and both must
            ' name the same loan.
            prestamo.IdPrestamo = IdPrestamos
        Else
            ' Without account creation, the id already on prestamo is used as given and must be
            ' numeric for the BigInt parameter.
            IdPrestamos = prestamo.IdPrestamo
        End If

        ' An empty sNPagaduria, which is the default, selects SP_ADDPRESTAMO; any other value
        ' selects SP_ADDPRESTAMOP. The two parameter lists match except that the first sends
        ' @Impuestos, the second sends @NombrePagaduria and @Conceptos, and only the first trims
        ' IdEstado.
        If sNPagaduria = "" Then

            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            ' The command is shared with the fund lookup and with the later charge, capture and
            ' obligation calls, so parameters left by earlier calls are cleared before this list
            ' is built.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = "SP_ADDPRESTAMO"

            pParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            pParametro.Value = gsIdKatios

            pParametro = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar)
            pParametro.Value = prestamo.NDoc

            pParametro = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar)
            pParametro.Value = prestamo.TDoc

            pParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            ' IdPrestamos is a string bound to a BigInt parameter. The provider converts it when
            ' the command runs, so a non-numeric id fails at execution rather than here.
            pParametro.Value = IdPrestamos

            pParametro = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
            ' Descripcion is dereferenced with TrimEnd, so a description of Nothing throws before
            ' the procedure runs.
            pParametro.Value = prestamo.Descripcion.TrimEnd

            pParametro = oCmdEjecutar.Parameters.Add("@IdTipoPrestamo", SqlDbType.VarChar)
            pParametro.Value = prestamo.IdTipoPrestamo

            pParametro = oCmdEjecutar.Parameters.Add("@FechaCreacion", SqlDbType.Date)
            pParametro.Value = prestamo.FechaCreacion


            pParametro = oCmdEjecutar.Parameters.Add("@FechaInicial", SqlDbType.Date)
            pParametro.Value = prestamo.FechaInicial

            pParametro = oCmdEjecutar.Parameters.Add("@FechaDesembolso", SqlDbType.Date)
            pParametro.Value = prestamo.FechaDesembolso


            pParametro = oCmdEjecutar.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal)
            pParametro.Value = prestamo.CapitalSolicitado

            pParametro = oCmdEjecutar.Parameters.Add("@CapitalInicial", SqlDbType.Decimal)
            pParametro.Value = prestamo.CapitalInicial

            pParametro = oCmdEjecutar.Parameters.Add("@Interes", SqlDbType.Decimal)
            pParametro.Value = prestamo.Interes


            pParametro = oCmdEjecutar.Parameters.Add("@Plazo", SqlDbType.Int)
            pParametro.Value = prestamo.Plazo


            pParametro = oCmdEjecutar.Parameters.Add("@IdEstado", SqlDbType.VarChar)
            pParametro.Value = prestamo.IdEstado.Trim

            pParametro = oCmdEjecutar.Parameters.Add("@Solidarios", SqlDbType.Text)
            ' Optional text fields are sent as empty strings instead of Nothing. A SqlParameter
            ' whose Value is Nothing is not sent at all, so the empty string keeps these fields
            ' explicit.
            If prestamo.Solidarios Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Solidarios
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Producto", SqlDbType.Text)
            ' Producto has no Nothing check, so a missing product leaves this parameter unsent.
            pParametro.Value = prestamo.Producto


            pParametro = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.Decimal)
            pParametro.Value = prestamo.Ctivo

            pParametro = oCmdEjecutar.Parameters.Add("@Linea", SqlDbType.VarChar)
            ' @Linea is sent empty and @CExtras as an empty RESPUESTA element in both branches.
            pParametro.Value = ""

            pParametro = oCmdEjecutar.Parameters.Add("@CExtras", SqlDbType.Text)
            pParametro.Value = "<RESPUESTA />"

            pParametro = oCmdEjecutar.Parameters.Add("@Empresa", SqlDbType.VarChar)
            If prestamo.Empresa Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Empresa
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@Asociado1", SqlDbType.VarChar)
            If prestamo.Asociado1 Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Asociado1
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Asociado2", SqlDbType.VarChar)
            If prestamo.Asociado2 Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Asociado2
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Asociado3", SqlDbType.VarChar)
            If prestamo.Asociado3 Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Asociado3
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@TDocPagaduria", SqlDbType.VarChar)
            If prestamo.TDocPagaduria Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.TDocPagaduria
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@NDocPagaduria", SqlDbType.VarChar)
            If prestamo.NDocPagaduria Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.NDocPagaduria
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
            If prestamo.TDocFondeador Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.TDocFondeador
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@NDocForndedador", SqlDbType.VarChar)
            If prestamo.NDocFondeador Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.NDocFondeador
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@Solicitud", SqlDbType.VarChar)
            If prestamo.Solicitud Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Solicitud
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@SubEstado", SqlDbType.VarChar)
            If prestamo.SubEstado Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.SubEstado
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@PGCodigo", SqlDbType.VarChar)
            If prestamo.PGCodigo Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.PGCodigo
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@OFCodigo", SqlDbType.Decimal)
            pParametro.Value = prestamo.OFCodigo

            pParametro.Value = prestamo.OFCodigo


            pParametro = oCmdEjecutar.Parameters.Add("@KAsociada", SqlDbType.VarChar)
            If prestamo.KAsociada Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.KAsociada
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Comercial", SqlDbType.VarChar)
            If prestamo.Comercial Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Comercial
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Parametros", SqlDbType.Text)
            pParametro.Value = prestamo.Parametros
            If prestamo.Parametros Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Parametros
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Ccausadas", SqlDbType.Int)
            ' The counters fall back to 0 when there is no PRSTMSSALDOS object, whereas the amount
            ' and date saldo fields below fall back to Nothing.
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.Ccausadas
            Else
                pParametro.Value = 0
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Cpagadas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.Cpagadas
            Else
                pParametro.Value = 0
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Cvencidas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.Cvencidas
            Else
                pParametro.Value = 0
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@SaldoAFavor", SqlDbType.Decimal)
            ' Like the saldo fields around it, SaldoAFavor is left to the procedure's default when
            ' there is no saldos object.
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.SaldoAFavor
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal)
            ' The cuota amounts come from prestamo itself, not from the saldos object, so they are
            ' sent whether or not PRSTMSSALDOS exists.
            pParametro.Value = prestamo.ValorCuotaCorriente
            pParametro = oCmdEjecutar.Parameters.Add("@ValorCuotaTotal", SqlDbType.Decimal)
            pParametro.Value = prestamo.ValorCuotaTotal

            pParametro = oCmdEjecutar.Parameters.Add("@FechaUltimoPago", SqlDbType.Date)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.FechaUltimoPago
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@CapitalVencido", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.CapitalVencido
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@DiasIncorporacion", SqlDbType.Int)
            pParametro.Value = prestamo.DiasIncorporacion

            pParametro = oCmdEjecutar.Parameters.Add("@MetodoIncorporacion", SqlDbType.Text)
            If Not prestamo.MetodoIncorporacion Is Nothing Then
                pParametro.Value = prestamo.MetodoIncorporacion
            Else
                pParametro.Value = ""
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@IdProyectoVenta", SqlDbType.VarChar)
            ' IdProyectoVenta is assigned without a check, so a value of Nothing leaves the
            ' parameter unsent.
            pParametro.Value = prestamo.IdProyectoVenta

            pParametro = oCmdEjecutar.Parameters.Add("@SaldoCapital", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.SaldoCapital
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Impuestos", SqlDbType.Text)
            ' Taxes travel as the serialized XML text of xImpuestos, or as an empty string when
            ' there is none.
            If Not prestamo.xImpuestos Is Nothing Then
                pParametro.Value = prestamo.xImpuestos.OuterXml
            Else
                pParametro.Value = ""
            End If

            'se crea el parametro del xml de la solicitud.
            pParametro = oCmdEjecutar.Parameters.Add("@XSolicitud", SqlDbType.Xml)
            ' The request document is sent as XML, so its OuterXml must be well-formed for the Xml
            ' parameter.
            pParametro.Value = xSolicitud.OuterXml

        Else

            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.Parameters.Clear()
            ' This variant adds the name held in sNPagaduria and the Conceptos text, and sends no
            ' @Impuestos parameter.
            oCmdEjecutar.CommandText = "SP_ADDPRESTAMOP"

            pParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            pParametro.Value = gsIdKatios

            pParametro = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar)
            pParametro.Value = prestamo.NDoc

            pParametro = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar)
            pParametro.Value = prestamo.TDoc

            pParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            pParametro.Value = IdPrestamos

            pParametro = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
            pParametro.Value = prestamo.Descripcion.TrimEnd

            pParametro = oCmdEjecutar.Parameters.Add("@IdTipoPrestamo", SqlDbType.VarChar)
            pParametro.Value = prestamo.IdTipoPrestamo

            pParametro = oCmdEjecutar.Parameters.Add("@FechaCreacion", SqlDbType.Date)
            pParametro.Value = prestamo.FechaCreacion


            pParametro = oCmdEjecutar.Parameters.Add("@FechaInicial", SqlDbType.Date)
            pParametro.Value = prestamo.FechaInicial

            pParametro = oCmdEjecutar.Parameters.Add("@FechaDesembolso", SqlDbType.Date)
            pParametro.Value = prestamo.FechaDesembolso


            pParametro = oCmdEjecutar.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal)
            pParametro.Value = prestamo.CapitalSolicitado

            pParametro = oCmdEjecutar.Parameters.Add("@CapitalInicial", SqlDbType.Decimal)
            pParametro.Value = prestamo.CapitalInicial

            pParametro = oCmdEjecutar.Parameters.Add("@Interes", SqlDbType.Decimal)
            pParametro.Value = prestamo.Interes


            pParametro = oCmdEjecutar.Parameters.Add("@Plazo", SqlDbType.Int)
            pParametro.Value = prestamo.Plazo


            pParametro = oCmdEjecutar.Parameters.Add("@IdEstado", SqlDbType.VarChar)
            ' Unlike the SP_ADDPRESTAMO branch, IdEstado is passed here without Trim.
            pParametro.Value = prestamo.IdEstado


            pParametro = oCmdEjecutar.Parameters.Add("@Solidarios", SqlDbType.Text)
            If prestamo.Solidarios Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Solidarios
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Producto", SqlDbType.Text)
            pParametro.Value = prestamo.Producto


            pParametro = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.Decimal)
            pParametro.Value = prestamo.Ctivo

            pParametro = oCmdEjecutar.Parameters.Add("@Linea", SqlDbType.VarChar)
            pParametro.Value = ""

            pParametro = oCmdEjecutar.Parameters.Add("@CExtras", SqlDbType.Text)
            pParametro.Value = "<RESPUESTA />"

            pParametro = oCmdEjecutar.Parameters.Add("@Empresa", SqlDbType.VarChar)
            If prestamo.Empresa Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Empresa
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@Asociado1", SqlDbType.VarChar)
            If prestamo.Asociado1 Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Asociado1
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Asociado2", SqlDbType.VarChar)
            If prestamo.Asociado2 Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Asociado2
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Asociado3", SqlDbType.VarChar)
            If prestamo.Asociado3 Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Asociado3
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@TDocPagaduria", SqlDbType.VarChar)
            If prestamo.TDocPagaduria Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.TDocPagaduria
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@NDocPagaduria", SqlDbType.VarChar)
            If prestamo.NDocPagaduria Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.NDocPagaduria
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
            If prestamo.TDocFondeador Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.TDocFondeador
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@NDocForndedador", SqlDbType.VarChar)
            If prestamo.NDocFondeador Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.NDocFondeador
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@Solicitud", SqlDbType.VarChar)
            If prestamo.Solicitud Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Solicitud
            End If


            pParametro = oCmdEjecutar.Parameters.Add("@SubEstado", SqlDbType.VarChar)
            If prestamo.SubEstado Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.SubEstado
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@PGCodigo", SqlDbType.VarChar)
            If prestamo.PGCodigo Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.PGCodigo
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@OFCodigo", SqlDbType.Decimal)
            pParametro.Value = prestamo.OFCodigo

            pParametro.Value = prestamo.OFCodigo


            pParametro = oCmdEjecutar.Parameters.Add("@KAsociada", SqlDbType.VarChar)
            If prestamo.KAsociada Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.KAsociada
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Comercial", SqlDbType.VarChar)
            If prestamo.Comercial Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Comercial
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Parametros", SqlDbType.Text)
            pParametro.Value = prestamo.Parametros
            If prestamo.Parametros Is Nothing Then
                pParametro.Value = ""
            Else
                pParametro.Value = prestamo.Parametros
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Ccausadas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.Ccausadas
            Else
                pParametro.Value = 0
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Cpagadas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.Cpagadas
            Else
                pParametro.Value = 0
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@Cvencidas", SqlDbType.Int)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.Cvencidas
            Else
                pParametro.Value = 0
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@SaldoAFavor", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.SaldoAFavor
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal)
            pParametro.Value = prestamo.ValorCuotaCorriente
            pParametro = oCmdEjecutar.Parameters.Add("@ValorCuotaTotal", SqlDbType.Decimal)
            pParametro.Value = prestamo.ValorCuotaTotal

            pParametro = oCmdEjecutar.Parameters.Add("@FechaUltimoPago", SqlDbType.Date)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.FechaUltimoPago
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@CapitalVencido", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.CapitalVencido
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@DiasIncorporacion", SqlDbType.Int)
            pParametro.Value = prestamo.DiasIncorporacion

            pParametro = oCmdEjecutar.Parameters.Add("@MetodoIncorporacion", SqlDbType.Text)
            If Not prestamo.MetodoIncorporacion Is Nothing Then
                pParametro.Value = prestamo.MetodoIncorporacion
            Else
                pParametro.Value = ""
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@IdProyectoVenta", SqlDbType.VarChar)
            pParametro.Value = prestamo.IdProyectoVenta

            pParametro = oCmdEjecutar.Parameters.Add("@SaldoCapital", SqlDbType.Decimal)
            If Not prestamo.PRSTMSSALDOS Is Nothing Then
                pParametro.Value = prestamo.PRSTMSSALDOS.SaldoCapital
            Else
                pParametro.Value = Nothing
            End If

            pParametro = oCmdEjecutar.Parameters.Add("@NombrePagaduria", SqlDbType.VarChar)
            ' This value is never empty here, since this branch is chosen only when sNPagaduria is
            ' not empty.
            pParametro.Value = sNPagaduria

            pParametro = oCmdEjecutar.Parameters.Add("@Conceptos", SqlDbType.Text)
            ' Conceptos falls back to an empty string, in the same way as the other optional text
            ' fields.
            If Not prestamo.Conceptos Is Nothing Then
                pParametro.Value = prestamo.Conceptos
            Else
                pParametro.Value = ""
            End If

            'se crea el parametro del xml de la solicitud.

            pParametro = oCmdEjecutar.Parameters.Add("@XSolicitud", SqlDbType.Xml)
            pParametro.Value = xSolicitud.OuterXml

        End If

        ' The outcome of the insert is read from lError after this call. A non-zero value skips
        ' the charges and the adicionales and leads to the 10004 reply at the end.
        sResult = oCr.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        If lError = 0 Then


            '' se adicionan los cargos.
            For Each oCargo As PrisaDex.PrestamosCargos In prestamo.PrestamosCargos
                ' Each charge gets its own RESPUESTA wrapper around the fragment returned by
                ' getXMLPrstmsIntervalo. LoadXml throws if that fragment is not well-formed, which
                ' ends the method with an exception instead of a reply.
                xRespuesta = New XmlDocument
                xRespuesta.LoadXml("<RESPUESTA>" & prestamo.getXMLPrstmsIntervalo(oCargo) & "</RESPUESTA>")

                ' The loop stops at the first charge that leaves lError non-zero, so the test
                ' below sees that value. Charges use IdPrestamos, which is the new account id
                ' when an account was created.
                prestamosCargos_add(IdPrestamos, oCargo.TipoCargo, oCargo.Nombre, CDbl(oCargo.Valor), oCargo.FinIncluido, oCargo.Metodo, oCargo.Cuenta, oCargo.ValorCargo, oCmdEjecutar, lError, xRespuesta)
                If lError <> 0 Then Exit For
            Next

            'guardar adicionales del producto
            If lError = 0 AndAlso prestamo.Solicitud IsNot Nothing Then

                Dim xSol As XmlNode
                Dim xDocs As XmlDocument

                If lError = 0 Then
                    xDocs = New XmlDocument
                    ' The Adicionales XML is copied into a new document through OuterXml, so the
                    ' queries below work on a copy. Adicionales must not be Nothing once Solicitud
                    ' is set.
                    xDocs.LoadXml(prestamo.Adicionales.OuterXml)
                    ' The leading // matches GRUPO elements at any depth. Each child of a GRUPO
                    ' becomes one capture row whose IdCaptura joins TIPO and codigo, so TIPO=A and
                    ' codigo=7 give A_7. Valor and DescripcionV supply the value and the
                    ' description.
                    For Each xSol In xDocs.DocumentElement.SelectNodes("//ADICIONALESGRUPO/ADICIONALES/GRUPO")
                        For Each xAdi As XmlNode In xSol.ChildNodes
                            oCmdEjecutar.Parameters.Clear()
                            oCmdEjecutar.CommandType = CommandType.StoredProcedure
                            oCmdEjecutar.CommandText = "SP_ADDCapturasDProducto"
                            pParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                            pParametro.Value = gsIdKatios
                            pParametro = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                            pParametro.Value = prestamo.Solicitud
                            pParametro = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                            ' Attribute lookup is case-sensitive, and GetNamedItem returns Nothing
                            ' for a missing attribute. A child lacking TIPO, codigo, Valor or
                            ' DescripcionV therefore raises a NullReferenceException.
                            pParametro.Value = xAdi.Attributes.GetNamedItem("TIPO").Value & "_" & xAdi.Attributes.GetNamedItem("codigo").Value
                            pParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
                            pParametro.Value = xAdi.Attributes.GetNamedItem("Valor").Value
                            pParametro = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                            pParametro.Value = xAdi.Attributes.GetNamedItem("DescripcionV").Value
                            ' A failed capture raises an exception carrying sError instead of
                            ' producing an error reply, and the remaining captures are not
                            ' attempted.
                            oCr.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)
                            If lError <> 0 Then
                                'error
                                Throw New Exception(sError)
                            End If


                        Next
                    Next

                    ' Each ESTRUCTURA element names its table through ID. ID=02 makes the code
                    ' read the child element EST02 and prefix its captures with EST_02.
                    For Each xSol In xDocs.DocumentElement.SelectNodes("//ADICIONALESGRUPO/ADICIONALES/ESTRUCTURA")
                        Dim sConsulte, sCodEst As String
                        sConsulte = "EST" & xSol.Attributes.GetNamedItem("ID").Value
                        sCodEst = "EST_" & xSol.Attributes.GetNamedItem("ID").Value
                        ' Each row under the EST element is expanded attribute by attribute. A row
                        ' with Item=1 and Numero_Obligacion=X yields IdCaptura EST_02_1, Valor X
                        ' and Descripcion Numero_Obligacion. If the EST child is absent,
                        ' SelectSingleNode returns Nothing and reading ChildNodes throws.
                        For Each xAdi As XmlNode In xSol.SelectSingleNode(sConsulte).ChildNodes
                            For Each xDta As XmlAttribute In xAdi.Attributes
                                ' Item is the row key built into IdCaptura, so it is not stored as
                                ' a value of its own. Every other attribute of the row needs Item
                                ' to be present.
                                If Not xDta.Name = "Item" Then
                                    oCmdEjecutar.Parameters.Clear()
                                    oCmdEjecutar.CommandType = CommandType.StoredProcedure
                                    oCmdEjecutar.CommandText = "SP_ADDCapturasDProducto"
                                    pParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                                    pParametro.Value = gsIdKatios
                                    pParametro = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                                    pParametro.Value = prestamo.Solicitud
                                    pParametro = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                    pParametro.Value = sCodEst & "_" & xAdi.Attributes.GetNamedItem("Item").Value
                                    pParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
                                    pParametro.Value = xDta.Value
                                    pParametro = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                    pParametro.Value = xDta.Name
                                    oCr.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)
                                    If lError <> 0 Then
                                        'error
                                        Throw New Exception(sError)
                                    End If
                                End If

                            Next
                        Next
                    Next

                    ' Any exception inside this block is passed on to the caller. A failing
                    ' obligation stops the ones after it, and rows already registered stay.
                    Try

                        ' These absolute paths require ADICIONALESGRUPO to be the root element,
                        ' unlike the // searches above. The EST02 rows already stored as captures
                        ' are now also turned into obligation records.
                        If Not xDocs.SelectSingleNode("/ADICIONALESGRUPO/ADICIONALES/ESTRUCTURA/EST02/DATA") Is Nothing Then
                            For Each xDta As XmlNode In xDocs.SelectNodes("/ADICIONALESGRUPO/ADICIONALES/ESTRUCTURA/EST02/DATA")
                                Dim oCdta As PrstmsCC
                                oCdta = New PrstmsCC
                                If Not xDta.Attributes("Tipo_Compra") Is Nothing Then
                                    ' The comparison is exact and case-sensitive: only SANEAMIENTO
                                    ' gives type SN, and any other value, or a missing Tipo_Compra
                                    ' attribute, gives CC.
                                    If xDta.Attributes("Tipo_Compra").Value = "SANEAMIENTO" Then
                                        oCdta.Tipo = "SN"
                                    Else
                                        oCdta.Tipo = "CC"
                                    End If

                                Else
                                    oCdta.Tipo = "CC"

                                End If

                                If Not xDta.Attributes("NIT_Entidad") Is Nothing Then

                                    ' A NIT_Entidad with exactly one dash is split into document
                                    ' type and number, so X-Y gives type X and number Y. No dash,
                                    ' or more than one, keeps the whole text as the number with
                                    ' type 3. Without the attribute, both stay unset.
                                    If xDta.Attributes("NIT_Entidad").Value.Split("-").Count = 2 Then
                                        oCdta.NDocEntidad = xDta.Attributes("NIT_Entidad").Value.Split("-")(1)
                                        oCdta.TDocEntidad = xDta.Attributes("NIT_Entidad").Value.Split("-")(0)
                                    Else
                                        oCdta.NDocEntidad = xDta.Attributes("NIT_Entidad").Value
                                        oCdta.TDocEntidad = "3"
                                    End If

                                End If

                                If Not xDta.Attributes("Fecha_Vencimiento") Is Nothing Then
                                    ' Attribute text is assigned to typed properties by implicit
                                    ' conversion. A value that does not convert throws, and the
                                    ' outer Try passes it on, which ends the loop.
                                    oCdta.FVencimiento = xDta.Attributes("Fecha_Vencimiento").Value
                                End If
                                If Not xDta.Attributes("Numero_Obligacion") Is Nothing Then
                                    oCdta.NoObligacion = xDta.Attributes("Numero_Obligacion").Value
                                End If

                                If Not xDta.Attributes("Valor_Obligacion") Is Nothing Then
                                    oCdta.ValorTotal = xDta.Attributes("Valor_Obligacion").Value
                                End If

                                If Not xDta.Attributes("Valor_Cuota") Is Nothing Then
                                    Try
                                        ' Only the cuota assignment is guarded. If it throws, the
                                        ' cuota becomes 0 and the obligation is still registered.
                                        oCdta.ValorCuota = xDta.Attributes("Valor_Cuota").Value
                                    Catch x_er As Exception
                                        oCdta.ValorCuota = 0
                                    End Try
                                End If

                                ' 00001 is the default main account and is replaced when the row
                                ' has a Cuentas attribute.
                                oCdta.CuentaPrin = "00001"
                                If Not xDta.Attributes("Cuentas") Is Nothing Then
                                    oCdta.CuentaPrin = xDta.Attributes("Cuentas").Value
                                End If

                                ' After account creation, this is the new account id set above,
                                ' matching the id used for the loan insert.
                                oCdta.IdPrestamo = prestamo.IdPrestamo
                                ' Each obligation is registered through the same command object as
                                ' the insert and the captures, with one call per DATA row.
                                registrarPrstmsCCTransaccional(oCdta, oCmdEjecutar, "1")

                            Next
                        End If

                        If Not xDocs.SelectSingleNode("/ADICIONALESGRUPO/ADICIONALES/ESTRUCTURA/EST03/DATA") Is Nothing Then
                            For Each xDta As XmlNode In xDocs.SelectNodes("/ADICIONALESGRUPO/ADICIONALES/ESTRUCTURA/EST03/DATA")
                                Dim oCdta As PrstmsCC
                                oCdta = New PrstmsCC

                                ' EST03 rows set no entity document and no purchase type; they
                                ' take the loan's Producto instead.
                                oCdta.Tipo = "CP" ' CARTERA PROPIA
                                If Not xDta.Attributes("Numero_Obligacion") Is Nothing Then
                                    oCdta.NoObligacion = xDta.Attributes("Numero_Obligacion").Value
                                End If

                                oCdta.Producto = prestamo.Producto

                                If Not xDta.Attributes("Valor_Cuota") Is Nothing Then
                                    Try
                                        oCdta.ValorCuota = xDta.Attributes("Valor_Cuota").Value
                                    Catch x_er As Exception
                                        oCdta.ValorCuota = 0
                                    End Try
                                End If

                                oCdta.CuentaPrin = "00001"
                                If Not xDta.Attributes("Cuentas") Is Nothing Then
                                    oCdta.CuentaPrin = xDta.Attributes("Cuentas").Value
                                End If

                                ' The due date is set to today's date without the time of day, not
                                ' read from the row.
                                oCdta.FVencimiento = Now.Date

                                oCdta.IdPrestamo = prestamo.IdPrestamo

                                If Not xDta.Attributes("Valor_Obligacion") Is Nothing Then
                                    oCdta.ValorTotal = xDta.Attributes("Valor_Obligacion").Value
                                End If

                                ' The obligation is registered the same way as the EST02 rows, on
                                ' the shared command.
                                registrarPrstmsCCTransaccional(oCdta, oCmdEjecutar, "1")

                            Next
                        End If


                    Catch x_Err As Exception
                        ' Throw without an operand rethrows the caught exception with its original
                        ' stack trace.
                        Throw
                    End Try

                    xDoc = New XmlDocument
                    ' The success reply echoes in TECNICA the fund identifier taken from the dash
                    ' split.
                    xDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><TECNICA>" & sNFondeador & "</TECNICA></RESPUESTA>")
                Else
                    'error
                    Throw New Exception(sError)
                End If
            Else
                ' Reached when the guard on lError and Solicitud fails; the reply is the same
                ' ERROR 0 document built after the adicionales.
                xDoc = New XmlDocument
                xDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><TECNICA>" & sNFondeador & "</TECNICA></RESPUESTA>")
            End If
        Else
            ' The error code and message are joined with no separator, so lError 50000 and sError
            ' x<y give the description 50000x&lt;y. The message is escaped so the XML stays
            ' well-formed.
            xDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If


        ' The 10004 reply is built only for a failed main insert; capture and obligation failures
        ' leave the method by exception instead of returning here.
        Return xDoc
    End Function

End Class
