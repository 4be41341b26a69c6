' Records the sale of a loan to a funder as one unit of database work. CRIngresoVentaV2 makes sure
' an order account exists, either by looking up IdCuentaOrden or by inserting a new Cuenta built
' from oNCuenta. It then logs and overwrites the loan's funder, project and balance fields, and
' calls Vender, SalvarV2, add_Venta and updEstadoTRX in that order on one SqlCommand. The
' transaction is opened, committed and rolled back here only when goPRSTMSCmd is Nothing;
' otherwise the caller's command and transaction are used and left to the caller. add_Venta writes
' the sale header, one detail row per title and any retained spread rows, and it reports failure
' through lError and dError instead of throwing.
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

    ''' <summary>
    ''' Returns the XML produced by Vender on success. Any failure, at any step, returns a RESPUESTA
    ''' document with ERROR 10003, and the specific cause appears only in the trace output.
    ''' </summary>
    Public Function CRIngresoVentaV2(ByVal idfechaCompra As Date, _
       ByVal isBeneficiario As String, _
       ByVal isDescripcion As String, _
       ByVal ixCategorias As System.Xml.XmlDocument,
       ByVal idTotal As Double, _
       ByVal isDato1 As String, _
       ByVal isDato2 As String, ByVal isIdTrxPCuota As String, ByVal oNCuenta As PrisaDex.Cuenta, ByVal gsConexion As String, ByVal ioProyectoVentaDetalle As ProyVentasDetalle, ByVal ioProyectoVenta As ProyVentas, ByVal oCmdEjecutar As SqlCommand, ByVal iIdDiario As String) As System.Xml.XmlDocument


        Dim oXMLD As New Xml.XmlDocument
        Dim glError As Long
        Dim gsError As String
        Dim SqlQuery2 As String
        ' oSql is built from the connection string passed in. It opens the transaction when this
        ' method owns it, and it closes that connection after commit or rollback.
        Dim oSql As New GSQL(gsConexion)

        Dim oSqlCommand As SqlClient.SqlCommand
        Dim oSqlTransaction As SqlClient.SqlTransaction

        Dim ofrnFondo As New FRNKatios(gsIdKatios)
        Dim oXmlAju As New Xml.XmlDocument
        Dim XmlEntrada As New Xml.XmlDocument
        Dim XmlSalida As New Xml.XmlDocument
        Dim XmlCP As New Xml.XmlDocument
        Dim olCuentas As New ListaCuentas(gsConexion, gsIdKatios)
        Dim osCuenta As Cuenta
        Dim oCRA As Movimiento
        Dim gsIdCuenta As String = ""
        Dim Descripcion As String = ""
        Dim xTrxC As New Xml.XmlDocument
        Dim TotalI As Decimal = 0
        Dim Total As Decimal = 0
        Dim xrSalida As New Xml.XmlDocument
        Dim gcError As String
        Dim osIdCtaOrden As String

        Dim xPrestamosDetCargos As Xml.XmlDocument

        Dim XMLCargos As String
        Dim Cuota As Decimal

        Dim xError As Xml.XmlDocument = New Xml.XmlDocument

        isIdTrxPCuota = isDato2


        ' A supplied command is assigned to goPRSTMSCmd, which is not local to this method, so it
        ' also governs the commit and rollback checks below. A new transaction is opened through
        ' GSQL only when both are Nothing.
        If Not oCmdEjecutar Is Nothing Then goPRSTMSCmd = oCmdEjecutar
        If goPRSTMSCmd Is Nothing Then

            ' crearTransaccion returns a command whose Transaction is later committed or rolled
            ' back. Nothing means it could not be opened, so the method returns 10003 before
            ' touching any data.
            oSqlCommand = oSql.crearTransaccion(glError, gsError)
            If oSqlCommand Is Nothing Then
                oSql.closeConnection()
                xError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL INSERTAR LOS DETALLER DE LA VENTA</DESCRIPCION></RESPUESTA>")
                Return xError
            End If

        Else
            ' With an external command, every read and write below joins the caller's transaction.
            ' This method then neither commits nor rolls back.
            oSqlCommand = goPRSTMSCmd
        End If

        Try

            gsIdCuenta = IdPrestamo

            Dim sIdCuentaOrden As String

            ' IdCuentaOrden is text holding a number, and zero means there is no order account
            ' yet. For example, "0" becomes empty and leads to creating an account, while "125"
            ' leads to a lookup. A non-numeric or empty value makes CDbl throw, which ends in the
            ' Catch and returns 10003.
            If CDbl(IdCuentaOrden) = 0 Then
                sIdCuentaOrden = String.Empty
            Else
                sIdCuentaOrden = IdCuentaOrden
            End If
            If sIdCuentaOrden <> String.Empty Then

                Trace.we7Trace.GetInstance.escribir(1, "Cuenta=" & sIdCuentaOrden & " CREDITO: " & Ctivo, "Salio")
                ' The lookup runs on the same command, so it sees rows written earlier in the open
                ' transaction.
                osCuenta = olCuentas(sIdCuentaOrden, "", oSqlCommand)
                If Not osCuenta Is Nothing Then
                    Trace.we7Trace.GetInstance.escribir(1, "EXISTE Cuenta=" & sIdCuentaOrden & " CREDITO: " & Ctivo, "Salio")
                    ' The CATEGORIAS entry with Categoria='0' is a placeholder that is rewritten
                    ' to the real account id. xrSalida is built by hand with code 00000, so the
                    ' error check after these branches passes and add_Venta can read the id from
                    ' DESCRIPCION.
                    If Not ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']") Is Nothing Then
                        ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']").Attributes("Categoria").Value = osCuenta.IdCuenta
                    End If
                    xrSalida.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & osCuenta.IdCuenta & "</DESCRIPCION></RESPUESTA>")
                Else
                    Trace.we7Trace.GetInstance.escribir(1, "no EXISTE Cuenta=" & sIdCuentaOrden & " CREDITO: " & Ctivo, "Salio")
                    ' The new order account id is the text before the first '-' of what
                    ' get_CtivoFondo returns.
                    sIdCuentaOrden = ofrnFondo.get_CtivoFondo("0804", True).Split("-")(0)
                    ' The new Cuenta copies the fields of oNCuenta, passing 0 in the fourth
                    ' position, and splits IdUsuario on '-' into two values. An IdUsuario with no
                    ' '-' makes GetValue(1) throw, which the Catch turns into 10003.
                    osCuenta = New Cuenta(gsConexion, gsIdKatios, oNCuenta.IdCuenta, oNCuenta.Nombre,
                                                       oNCuenta.Categoria,
                                                       0,
                                                       oNCuenta.FechaInicial,
                                                       oNCuenta.Saldoinicial,
                                                       oNCuenta.Ref2,
                                                       oNCuenta.Ref1,
                                                       oNCuenta.Numero,
                                                       oNCuenta.Moneda,
                                                       oNCuenta.Conversion,
                                                       oNCuenta.Tipo,
                                                       oNCuenta.Tasa,
                                                       oNCuenta.Ref3,
                                                       oNCuenta.Ref4,
                                                       oNCuenta.Ref5,
                                                       oNCuenta.IdUsuario.Split("-").GetValue(0),
                                                       oNCuenta.IdUsuario.Split("-").GetValue(1), False, "", "", sIdCuentaOrden)
                    ' Insertar returns the RESPUESTA document that is checked below and passed to
                    ' add_Venta. add_Venta reads its DESCRIPCION as the account id.
                    xrSalida = osCuenta.Insertar(oSqlCommand)
                    ' In this branch the placeholder node must exist. Without it this line raises,
                    ' and the sale aborts with 10003.
                    ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']").Attributes("Categoria").Value = osCuenta.IdCuenta

                    'Actualizacion IdCuentaOrden
                    oDetalle.addValor("IdCuentaOrden", "Actualizacion", sIdCuentaOrden, IdCuentaOrden,
                        "0", IdPrestamo, NDoc, TDoc,
                        "0", "")
                    IdCuentaOrden = sIdCuentaOrden
                End If
            Else
                ' With no order account, one is created only when the categories contain the
                ' placeholder node.
                If Not ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']") Is Nothing Then
                    sIdCuentaOrden = ofrnFondo.get_CtivoFondo("0804", True).Split("-")(0)
                    osCuenta = New Cuenta(gsConexion, gsIdKatios, oNCuenta.IdCuenta, oNCuenta.Nombre,
                                                       oNCuenta.Categoria,
                                                       0,
                                                       oNCuenta.FechaInicial,
                                                       oNCuenta.Saldoinicial,
                                                       oNCuenta.Ref2,
                                                       oNCuenta.Ref1,
                                                       oNCuenta.Numero,
                                                       oNCuenta.Moneda,
                                                       oNCuenta.Conversion,
                                                       oNCuenta.Tipo,
                                                       oNCuenta.Tasa,
                                                       oNCuenta.Ref3,
                                                       oNCuenta.Ref4,
                                                       oNCuenta.Ref5,
                                                       oNCuenta.IdUsuario.Split("-").GetValue(0),
                                                       oNCuenta.IdUsuario.Split("-").GetValue(1), False, "", "", sIdCuentaOrden)
                    xrSalida = osCuenta.Insertar(oSqlCommand)
                    ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']").Attributes("Categoria").Value = osCuenta.IdCuenta

                    If Not ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']") Is Nothing Then
                        ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']").Attributes("Categoria").Value = osCuenta.IdCuenta
                    End If
                    oDetalle.addValor("IdCuentaOrden", "Actualizacion", sIdCuentaOrden, IdCuentaOrden,
                        "0", IdPrestamo, NDoc, TDoc,
                        "0", "")
                    IdCuentaOrden = sIdCuentaOrden
                Else
                    ' In this case xrSalida stays an empty document with no DocumentElement. The
                    ' ERROR check below then raises, and the sale aborts with 10003.
                    Trace.we7Trace.GetInstance.escribir(1, "No entra a crear Cuenta Cuenta=" & sIdCuentaOrden & " CREDITO: " & Ctivo, "Salio")
                End If
            End If
            ' Every branch above must leave xrSalida reporting 00000 before any loan field is
            ' changed.
            If Not xrSalida.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                Trace.we7Trace.GetInstance.escribir(1, "Error al insertar la cuenta=" & Ctivo, "Salio")
                Throw New Exception("Error al insertar la cuenta")
            End If

            'Actualizacion FondeadorResp
            oDetalle.addValor("TDocFondeador", "Actualizacion", ioProyectoVentaDetalle.TDocF, TDocFondeador,
                              "0", IdPrestamo, NDoc, TDoc,
                              "0", "")
            TDocFondeador = ioProyectoVentaDetalle.TDocF

            oDetalle.addValor("NDocFondeador", "Actualizacion", ioProyectoVentaDetalle.NDocF, NDocFondeador,
                  "0", IdPrestamo, NDoc, TDoc,
                  "0", "")
            NDocFondeador = ioProyectoVentaDetalle.NDocF

            ' The loan type is taken from gsIdTipoPrestamo, which this method does not set.
            IdTipoPrestamo = gsIdTipoPrestamo
            IdPrestamo = IdPrestamo

            oDetalle.addValor("IdProyectoVenta", "Actualizacion", ioProyectoVentaDetalle.Proyecto, IdProyectoVenta,
                              "0", IdPrestamo, NDoc, TDoc,
                              "0", "")

            IdProyectoVenta = ioProyectoVentaDetalle.Proyecto
            ' Reloads the balances from get_OPrestamoObj, replacing the in-memory PRSTMSSALDOS.
            ' The logging and resets below therefore act on the stored values.
            PRSTMSSALDOS = ofrnFondo.get_OPrestamoObj(IdPrestamo, "").PRSTMSSALDOS

            'tomamos el valor de la cuota pagada de fondeador para mandar en la tabla de diferidas
            oDetalle.addValor("CPagadasFVC", "Actualizacion", "0", PRSTMSSALDOS.CPagadasF,
                  "0", IdPrestamo, NDoc, TDoc,
                  "0", "")
            oDetalle.addValor("SKFondeadorVC", "Actualizacion", ioProyectoVentaDetalle.VNegociadoV, PRSTMSSALDOS.SKFondeador,
                  "0", IdPrestamo, NDoc, TDoc,
                  "0", "")

            ' Example: CPagadasF 7 and SKFondeador 1,000,000 with VNegociadoV 950,000 leave 0 and
            ' 950,000 here. The detail log keeps the pairs 0/7 and 950,000/1,000,000.
            PRSTMSSALDOS.CPagadasF = 0
            PRSTMSSALDOS.SKFondeador = ioProyectoVentaDetalle.VNegociadoV

            ' Vender runs on the same command, and its XML is what the method returns on success.
            ' A nonzero glError aborts before anything is saved.
            xTrxC = Me.Vender(ioProyectoVentaDetalle, iIdDiario, oSqlCommand, glError)
            If glError <> 0 Then
                Trace.we7Trace.GetInstance.escribir(1, "ERROR vender prstms ctivo=" & Ctivo, "Entro")
                Throw New System.Exception("Error Registrando Proceso")
            End If

            ' MetodologiaPagoFond is set to -1 before SalvarV2 persists the loan, so the saved
            ' record carries that value.
            MetodologiaPagoFond = CInt("-1")
            ' SalvarV2 saves the loan fields changed above, and its ERROR node must read 00000
            ' before the sale rows are written.
            XmlSalida = Me.SalvarV2(oSqlCommand)

            ' The steps run in a fixed chain: saving the loan, then add_Venta, then updEstadoTRX.
            ' Each failure writes its own trace line and throws a generic exception, so all of
            ' them reach the Catch and become 10003.
            If XmlSalida.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then

                ' xrSalida is passed so add_Venta can take the account id from its DESCRIPCION.
                ' glError and gsError come back through its ByRef parameters.
                Me.add_Venta(idfechaCompra, xrSalida, oSqlCommand, gsConexion, ioProyectoVentaDetalle, ioProyectoVenta, glError, gsError)

                If glError = 0 Then
                    ' The transaction state is updated only after the header, detail and spread
                    ' rows have been written without error.
                    Me.updEstadoTRX(oSqlCommand, gsIdKatios, IdPrestamo, gsConexion, glError, gsError)
                    If glError = 0 Then

                        ' The transaction is committed and the connection closed only when this
                        ' method opened them. A caller's transaction is left open for the caller
                        ' to finish.
                        If goPRSTMSCmd Is Nothing Then
                            oSqlCommand.Transaction.Commit()
                            oSql.closeConnection()
                        End If

                        ' The result is Vender's document, not the one returned by SalvarV2 or
                        ' add_Venta.
                        Return xTrxC
                    Else
                        Trace.we7Trace.GetInstance.escribir(1, "ERROR upd estado trx venta prstms ctivo=" & Ctivo, "Entro")
                        Throw New System.Exception("Error Registrando Proceso")
                    End If
                Else
                    Trace.we7Trace.GetInstance.escribir(1, "ERROR agrego venta prstms ctivo=" & Ctivo, "Entro")
                    Throw New System.Exception("Error Registrando Proceso")
                End If
            Else
                Trace.we7Trace.GetInstance.escribir(1, "ERROR Actualizo prstms ctivo=" & Ctivo, "Entro")
                Throw New System.Exception("Error Registrando Proceso")
            End If
        Catch ex As Exception
            ' The exception message and Ctivo go to the trace, which is the only place the
            ' specific cause is kept.
            Trace.we7Trace.GetInstance.escribir(1, "ERROR " & ex.Message & " " & Ctivo, "Entro")
            ' Rollback happens only for a transaction opened here. With goPRSTMSCmd set, the
            ' writes already made stay in the caller's transaction until the caller commits or
            ' rolls back.
            If goPRSTMSCmd Is Nothing Then
                oSqlCommand.Transaction.Rollback()
                oSql.closeConnection()
            End If

            Dim DocDeError As New System.Xml.XmlDocument
            ' Every failure path returns the same code and text, so callers cannot tell the steps
            ' apart from the result.
            DocDeError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL INSERTAR LOS DETALLER DE LA VENTA</DESCRIPCION></RESPUESTA>")
            Return DocDeError
        End Try
    End Function

    ''' <summary>
    ''' Writes the sale rows on the caller's command, inside its transaction, and overwrites that
    ''' command's CommandType, CommandText and Parameters. Errors come back through lError and
    ''' dError, and any exception becomes lError 4000 with the exception message. Callers must check
    ''' lError after the call.
    ''' </summary>
    Public Sub add_Venta(ByVal idfechaCompra As Date, ByVal xDocCuenta As System.Xml.XmlDocument, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByVal gsConexion As String, ByVal ioProyectoVenta As PrisaDex.ProyVentasDetalle, ByVal oProyectoVentaP As PrisaDex.ProyVentas, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "")

        Dim oSql As New GSQL(gsConexion)
        Dim oParameter As New SqlClient.SqlParameter
        Dim IdCuenta As String
        Dim OtrosCargos As Double


        '########Grabamos el capital de la compras################
        Try

            ' The account id is taken from DESCRIPCION and later converted with CInt. A
            ' non-numeric value, or one above the Int32 range, throws and yields 4000, even though
            ' the parameter is declared BigInt.
            IdCuenta = xDocCuenta.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText
            OtrosCargos = 0

            ' The header goes first through ADD_VentaEncabezado. The detail and spread rows are
            ' written only if it succeeds.
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = "ADD_VentaEncabezado"
            'Add Parameter
            oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParameter.Value = gsIdKatios
            oParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            oParameter.Value = IdPrestamo
            oParameter = oCmdEjecutar.Parameters.Add("@IdCuenta", SqlDbType.BigInt)
            oParameter.Value = CInt(IdCuenta)
            oParameter = oCmdEjecutar.Parameters.Add("@FCompra", SqlDbType.DateTime)
            oParameter.Value = idfechaCompra
            oParameter = oCmdEjecutar.Parameters.Add("@FPPago", SqlDbType.DateTime)
            oParameter.Value = ioProyectoVenta.FPPago
            oParameter = oCmdEjecutar.Parameters.Add("@Tasa", SqlDbType.Float)
            oParameter.Value = ioProyectoVenta.Tasa
            oParameter = oCmdEjecutar.Parameters.Add("@XMil", SqlDbType.Bit)
            oParameter.Value = ioProyectoVenta.XMil
            oParameter = oCmdEjecutar.Parameters.Add("@FondoR", SqlDbType.Float)
            oParameter.Value = ioProyectoVenta.PFReserva
            oParameter = oCmdEjecutar.Parameters.Add("@TDocF", SqlDbType.VarChar)
            oParameter.Value = ioProyectoVenta.TDocF
            oParameter = oCmdEjecutar.Parameters.Add("@NDocF", SqlDbType.VarChar)
            oParameter.Value = ioProyectoVenta.NDocF
            oParameter = oCmdEjecutar.Parameters.Add("@ValorNegociacion", SqlDbType.Float)
            oParameter.Value = ioProyectoVenta.VNegociadoV
            oParameter = oCmdEjecutar.Parameters.Add("@ValorFondoR", SqlDbType.Float)
            oParameter.Value = ioProyectoVenta.FReserva
            oParameter = oCmdEjecutar.Parameters.Add("@ValorCostos", SqlDbType.Float)
            oParameter.Value = 0
            oParameter = oCmdEjecutar.Parameters.Add("@ValorIngreso", SqlDbType.Float)
            oParameter.Value = ioProyectoVenta.ValorCuota
            oParameter = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.BigInt)
            ' IdDiario is read from the instance, not from the iIdDiario argument that
            ' CRIngresoVentaV2 receives.
            oParameter.Value = IdDiario

            oParameter = oCmdEjecutar.Parameters.Add("@PuntosDTF", SqlDbType.Decimal)
            oParameter.Value = ioProyectoVenta.PuntosDTF
            oParameter = oCmdEjecutar.Parameters.Add("@DTF", SqlDbType.Decimal)
            oParameter.Value = ioProyectoVenta.DTF
            oParameter = oCmdEjecutar.Parameters.Add("@AplicaAjuste", SqlDbType.Bit)
            ' AplicaAjuste is the inverse of tasaFija: a fixed rate sends False, and any other
            ' rate sends True.
            If ioProyectoVenta.tasaFija Then
                oParameter.Value = "False"
            Else
                oParameter.Value = "True"
            End If
            oParameter = oCmdEjecutar.Parameters.Add("@CVendidas", SqlDbType.Decimal)
            oParameter.Value = ioProyectoVenta.CantidadVendidos
            oParameter = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
            oParameter.Value = ioProyectoVenta.Proyecto
            oParameter = oCmdEjecutar.Parameters.Add("@VPRetenida", SqlDbType.Decimal)
            oParameter.Value = ioProyectoVenta.PRetenida
            oParameter = oCmdEjecutar.Parameters.Add("@CapitalVendido", SqlDbType.Decimal)
            oParameter.Value = ioProyectoVenta.CapitalVendido
            oParameter = oCmdEjecutar.Parameters.Add("@Spread", SqlDbType.Decimal)
            oParameter.Value = ioProyectoVenta.Spread

            oParameter = oCmdEjecutar.Parameters.Add("@CapitalInicial", SqlDbType.Decimal)
            ' The capital, term, installment and interest values come from this loan instance, as
            ' left by the steps before this call.
            oParameter.Value = Me.CapitalInicial

            oParameter = oCmdEjecutar.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal)
            oParameter.Value = Me.CapitalSolicitado

            oParameter = oCmdEjecutar.Parameters.Add("@Plazo", SqlDbType.Int)
            oParameter.Value = Me.Plazo

            oParameter = oCmdEjecutar.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal)
            oParameter.Value = Me.ValorCuotaCorriente

            oParameter = oCmdEjecutar.Parameters.Add("@ReferenciaF", SqlDbType.VarChar)
            oParameter.Value = Me.Ctivo

            oParameter = oCmdEjecutar.Parameters.Add("@OtrosCargos", SqlDbType.Decimal)
            ' OtrosCargos sums Valor only for charges whose TipoCargo is "CUOTA", ignoring case.
            ' For example, CUOTA 1500, cuota 500 and SEGURO 300 give 2000, and an empty list gives
            ' 0. A TipoCargo of Nothing throws and yields 4000.
            For Each Item As PrisaDex.PrestamosCargos In Me.PrestamosCargosA
                If Item.TipoCargo.ToUpper.Equals("CUOTA") Then OtrosCargos += CDbl(Item.Valor)
            Next
            oParameter.Value = OtrosCargos

            oParameter = oCmdEjecutar.Parameters.Add("@Interes", SqlDbType.Decimal)
            oParameter.Value = Me.Interes

            oParameter = oCmdEjecutar.Parameters.Add("@Metodologia", SqlDbType.VarChar)
            oParameter.Value = oProyectoVentaP.Metodologia

            oParameter = oCmdEjecutar.Parameters.Add("@MetodologiaCont", SqlDbType.VarChar)
            ' Blank or Nothing methodology fields default to "0". The default is written back into
            ' oProyectoVentaP, so the caller's object keeps it after this call.
            If oProyectoVentaP.MetodologiaCont Is Nothing OrElse oProyectoVentaP.MetodologiaCont.Trim.Equals(String.Empty) Then
                oProyectoVentaP.MetodologiaCont = "0"
            End If
            oParameter.Value = oProyectoVentaP.MetodologiaCont

            oParameter = oCmdEjecutar.Parameters.Add("@MetodologiaPago", SqlDbType.VarChar)
            If oProyectoVentaP.MetodologiaPago Is Nothing OrElse oProyectoVentaP.MetodologiaPago.Trim.Equals(String.Empty) Then
                oProyectoVentaP.MetodologiaPago = "0"
            End If
            oParameter.Value = oProyectoVentaP.MetodologiaPago

            oParameter = oCmdEjecutar.Parameters.Add("@CuentaIndemn", SqlDbType.VarChar)
            If oProyectoVentaP.CuentaIndemn Is Nothing OrElse oProyectoVentaP.CuentaIndemn.Trim.Equals(String.Empty) Then
                oProyectoVentaP.CuentaIndemn = "0"
            End If
            oParameter.Value = oProyectoVentaP.CuentaIndemn

            oParameter = oCmdEjecutar.Parameters.Add("@CuotaTotal", SqlDbType.VarChar)
            ' A blank CuotaTotal becomes the four-character text "NULL", sent as a VarChar and not
            ' as a database null.
            If oProyectoVentaP.CuotaTotal Is Nothing OrElse oProyectoVentaP.CuotaTotal.Trim.Equals(String.Empty) Then
                oProyectoVentaP.CuotaTotal = "NULL"
            End If
            oParameter.Value = oProyectoVentaP.CuotaTotal

            ' A nonzero lError from the header skips the detail and spread steps and is returned
            ' to the caller as is.
            oSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)

            If lError = 0 Then

                Dim ListaTitulos = New List(Of DPTitulos)
                Dim xmlATS As New Xml.Serialization.XmlSerializer(ListaTitulos.GetType)
                ' The TITULOS root is renamed to ArrayOfDPTitulos, with an XML declaration in
                ' front, so that XmlSerializer reads it as List(Of DPTitulos). The declaration
                ' takes the place of <TITULOS>, so that tag must come first in XMLTrx, and the
                ' child elements must match the DPTitulos members.
                Dim readerCargosF = New System.IO.StringReader(ioProyectoVenta.XMLTrx.Replace("<TITULOS>", "<?xml version='1.0' ?> <ArrayOfDPTitulos xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema'>'").Replace("</TITULOS>", "</ArrayOfDPTitulos>"))
                Dim Reader2 As Xml.XmlTextReader = New Xml.XmlTextReader(readerCargosF)
                ListaTitulos = CType(xmlATS.Deserialize(Reader2), List(Of DPTitulos))

                ' One ADD_VentaDetalle call is made per title. The first failure returns with
                ' lError set, and the rows already added stay in the transaction until the owner
                ' of that transaction commits or rolls it back.
                For Each oDPT As DPTitulos In ListaTitulos

                    ' lError is cleared before each row, so a nonzero value after the call belongs
                    ' to this title alone.
                    lError = 0
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure
                    oCmdEjecutar.Parameters.Clear()
                    oCmdEjecutar.CommandText = "ADD_VentaDetalle"
                    'Add Parameter
                    oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParameter.Value = gsIdKatios
                    oParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
                    oParameter.Value = IdPrestamo
                    oParameter = oCmdEjecutar.Parameters.Add("@IdCuenta", SqlDbType.BigInt)
                    ' Every detail row uses the same loan and account id as the header, which ties
                    ' the titles to it.
                    oParameter.Value = CInt(IdCuenta)
                    oParameter = oCmdEjecutar.Parameters.Add("@TipoDocumento", SqlDbType.VarChar)
                    oParameter.Value = oDPT.TDocumento
                    oParameter = oCmdEjecutar.Parameters.Add("@FechaVencimiento", SqlDbType.DateTime)
                    oParameter.Value = oDPT.FVencimiento
                    oParameter = oCmdEjecutar.Parameters.Add("@NoDocumento", SqlDbType.VarChar)
                    oParameter.Value = oDPT.NoCheque
                    oParameter = oCmdEjecutar.Parameters.Add("@Banco", SqlDbType.VarChar)
                    oParameter.Value = oDPT.Banco
                    oParameter = oCmdEjecutar.Parameters.Add("@CuentaBancaria", SqlDbType.VarChar)
                    oParameter.Value = oDPT.CuentaB
                    oParameter = oCmdEjecutar.Parameters.Add("@Dias", SqlDbType.Float)
                    oParameter.Value = oDPT.DiasVenta
                    oParameter = oCmdEjecutar.Parameters.Add("@ValorNegociacion", SqlDbType.Float)
                    oParameter.Value = oDPT.VDesembolso
                    oParameter = oCmdEjecutar.Parameters.Add("@ValorFondoR", SqlDbType.Float)
                    oParameter.Value = oDPT.FReserva
                    oParameter = oCmdEjecutar.Parameters.Add("@Cuota", SqlDbType.Int)
                    oParameter.Value = oDPT.Cuota
                    oParameter = oCmdEjecutar.Parameters.Add("@CapitalAlVencimiento", SqlDbType.Float)
                    oParameter.Value = oDPT.CapitalVencimiento
                    oParameter = oCmdEjecutar.Parameters.Add("@TipoF", SqlDbType.VarChar)
                    oParameter.Value = oDPT.TipoF
                    oParameter = oCmdEjecutar.Parameters.Add("@Tasa", SqlDbType.Decimal)
                    ' Every title row gets the same rate, the sale's VendidoInteres, rather than a
                    ' value taken from the title.
                    oParameter.Value = ioProyectoVenta.VendidoInteres
                    oParameter = oCmdEjecutar.Parameters.Add("@ValorTitulo", SqlDbType.Decimal)
                    oParameter.Value = oDPT.ValorTitulo
                    oParameter = oCmdEjecutar.Parameters.Add("@ValorFondoR2", SqlDbType.Float)
                    oParameter.Value = oDPT.FReserva2
                    oParameter = oCmdEjecutar.Parameters.Add("@CodBanco", SqlDbType.VarChar)
                    oParameter.Value = oDPT.CodBanco
                    oParameter = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
                    oParameter.Value = ioProyectoVenta.Proyecto

                    oSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)

                    If Not lError = 0 Then
                        Return
                    End If
                Next

                Dim xSR As New Xml.XmlDocument

                ' SpreadRet is optional. An empty or Nothing value loads an empty RESPUESTA, and
                ' the loop below then runs zero times.
                If Not ioProyectoVenta.SpreadRet = "" Then
                    xSR.LoadXml(ioProyectoVenta.SpreadRet)
                Else
                    xSR.LoadXml("<RESPUESTA/>")
                End If

                ' One SP_addSpreadRetenido call is made per SRETENIDO child of RESPUESTA, with
                ' FECHA and VALOR passed as text. A missing attribute throws and yields 4000.
                For Each oitem As Xml.XmlNode In xSR.SelectNodes("RESPUESTA/SRETENIDO")

                    oCmdEjecutar.CommandType = CommandType.StoredProcedure
                    oCmdEjecutar.Parameters.Clear()
                    oCmdEjecutar.CommandText = "SP_addSpreadRetenido"
                    oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParameter.Value = gsIdKatios
                    oParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
                    oParameter.Value = ioProyectoVenta.IdPrestamo
                    oParameter = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
                    oParameter.Value = ioProyectoVenta.Proyecto
                    oParameter = oCmdEjecutar.Parameters.Add("@Fecha", SqlDbType.VarChar)
                    oParameter.Value = oitem.Attributes("FECHA").Value
                    oParameter = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
                    oParameter.Value = oitem.Attributes("VALOR").Value

                    ' This call leaves its result in lError and dError, which the caller reads
                    ' after add_Venta returns.
                    oSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)

                Next

            End If

        Catch ex As Exception
            ' Any exception, whether from casting, XML parsing or execution, is reported as 4000.
            ' CRIngresoVentaV2 treats any nonzero value as failure and aborts the sale.
            lError = 4000
            dError = ex.Message
        End Try

    End Sub
End Class
