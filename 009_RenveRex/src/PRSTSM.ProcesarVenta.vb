' Sells a loan within a project sale. It fills in the loan's account record, can record the
' disbursement, posts the sale income through CRIngresoVentaV2 and then posts a balanced journal
' through calcularContabilidad, all on one SQL command. The class field goPRSTMSCmd holds the
' shared state: the sale methods set it, and calcularContabilidad joins its transaction when it is
' set and only commits or rolls back a transaction it opened itself. procesarVentaPRSTMS runs the
' whole commit-or-rollback cycle, while procesarVentaPRSTMSV2 only builds the income movement and
' hands the flows document back. Failures come back as a RESPUESTA document with ERROR 10003
' instead of exceptions, except that Nothing is returned when no transaction can be opened.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports PrisaDex
Imports Microsoft.VisualBasic
Imports System.Data.SqlDbType


Partial Public Class PRSTSM

    ''' <summary>
    ''' Fills in the loan account, calls CRIngresoVentaV2 and returns its movement. The flows
    ''' document built from XMLFlujos goes back through ixContabilidad. No commit or rollback
    ''' happens in this method. The command stays in goPRSTMSCmd, and CRIngresoVentaV2 receives
    ''' oCmdEjecutar itself rather than that field.
    ''' </summary>
    Public Function procesarVentaPRSTMSV2(ByVal ioProyectoVentaDetalle As PrisaDex.ProyVentasDetalle, ByVal ioProyVenta As PrisaDex.ProyVentas, ByVal gsConexion As String, ByVal gsUsuarioActual As String _
, ByVal gsIPOrigen As String, ByVal oCmdEjecutar As SqlCommand, ByVal iIdDiario As String, ByRef ixContabilidad As XmlDocument _
, Optional ByVal tHerencia As String = "P", Optional ByVal idSeguimiento As String = "0") As XmlDocument
        Dim lsTDoc, lsNDoc, lsNDocDestino As String
        Dim lRollBackNivel As Long
        Dim lRollBackId As String
        Dim goDatos As New GSQL(gsConexion)
        Try
            Dim goFRNK As New FRNLorrinix(gsIdLorrinix)
            Dim goXMLTemp As XmlDocument
            Dim goCuentas As New ListaCuentas(gsConexion, gsIdLorrinix)
            Dim goXMLCotraPartes As New XmlDocument
            Dim goCuentaPrestamo As New PrisaDex.Cuenta
            Dim goXmlRta As New XmlDocument

            ''Iniciar TRaza
            Trace.we7Trace.GetInstance.escribir(TipoTrace.INFO, "Ingreso ProcesarVentaPrstms =" & Me.Ctivo, "Entro")

            ' A caller's command means the caller's transaction is reused. Without one, a new
            ' transaction is opened and kept in goPRSTMSCmd, and Nothing is returned if it cannot
            ' be opened.
            If Not oCmdEjecutar Is Nothing Then
                goPRSTMSCmd = oCmdEjecutar
            Else
                goPRSTMSCmd = goDatos.crearTransaccion(lRollBackNivel, lRollBackId)
                If goPRSTMSCmd Is Nothing Then
                    goDatos.closeConnection()
                    Return Nothing
                End If
            End If

            goFRNK.FRNCmd = goPRSTMSCmd


            ''Crear cuenta del prestamo
            goCuentaPrestamo.IdCuenta = String.Empty
            goCuentaPrestamo.Categoria = "949505"
            ' The account name is "V", the current time down to milliseconds and the loan's name.
            ' This makes it differ from the seconds-only name built by procesarVentaPRSTMS.
            goCuentaPrestamo.Nombre = "V" & Date.Now.ToString("yyyy/MM/dd hhmmss.fff") + " " + Me.Nombre
            goCuentaPrestamo.Numero = Me.IdPrestamo
            goCuentaPrestamo.Moneda = "COPESO"
            goCuentaPrestamo.Conversion = ""
            goCuentaPrestamo.FechaInicial = ioProyVenta.FCompra
            ' The opening balance is the negotiated value of the sale line, not the sale total
            ' ValorNegociado that is passed on to CRIngresoVentaV2.
            goCuentaPrestamo.Saldoinicial = ioProyectoVentaDetalle.VNegociadoV
            goCuentaPrestamo.Tipo = Me.IdTipoPrestamo
            goCuentaPrestamo.Tasa = Me.Interes
            ' The owner id is TDoc-NDoc of this loan after trimming, the same string used as the
            ' beneficiary below.
            goCuentaPrestamo.IdUsuario = Me.TDoc.Trim() + "-" + Me.NDoc.Trim()

            ''Crear Contabilidad
            Dim ldFecha As Date = ioProyVenta.FCompra
            Dim lsBeneficiario As String = Me.TDoc.Trim() + "-" + Me.NDoc.Trim()
            Dim lsDescripcion As String = "Proceso de  Venta No." + ioProyVenta.Ctivo
            Dim lxCategorias As New XmlDocument

            ' XMLFlujos must be well-formed XML. A parse error falls into the catch and produces
            ' the 10003 response.
            lxCategorias.LoadXml(ioProyectoVentaDetalle.XMLFlujos)

            ' The sold interest is copied from the line's rate before the line object is handed to
            ' CRIngresoVentaV2.
            ioProyectoVentaDetalle.VendidoInteres = ioProyectoVentaDetalle.Tasa
            Dim gxMovimiento As XmlDocument = CRIngresoVentaV2(ldFecha, lsBeneficiario, lsDescripcion, lxCategorias, ioProyVenta.ValorNegociado, lsNDoc, lsNDocDestino, lsTDoc, goCuentaPrestamo,
                  gsConexion, ioProyectoVentaDetalle, ioProyVenta, oCmdEjecutar, iIdDiario)

            ' ixContabilidad receives the same XmlDocument object that was passed to
            ' CRIngresoVentaV2, not a copy.
            ixContabilidad = lxCategorias
            Return gxMovimiento

        Catch exc2 As Exception
            Dim gdXML As New XmlDocument
            ' The handler only logs and converts the exception. Nothing is rolled back here, even
            ' when this method opened the transaction.
            Trace.we7Trace.GetInstance.escribir(TipoTrace.INFO, "Ingreso ProcesarVentaPrstms =" & Me.Ctivo & " Exc:" & exc2.Message, "Salio")
            gdXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
            Return gdXML
        End Try
    End Function
    ''' <summary>
    ''' Realiza el proceso de venta de prestamos a titulo de catalogo
    '''</summary>
    Public Function procesarVentaPRSTMS(ByVal ioProyectoVentaDetalle As PrisaDex.ProyVentasDetalle, ByVal ioProyVenta As PrisaDex.ProyVentas, ByVal gsConexion As String _
            , ByVal gsUsuarioActual As String, ByVal gsIPOrigen As String, ByVal oCmdEjecutar As SqlCommand, ByVal iIdDiario As String _
            , Optional ByVal tHerencia As String = "P", Optional ByVal idSeguimiento As String = "0") As XmlDocument

        ' Runs the full sale in one transaction, in this order: open the transaction, disburse if
        ' needed, build the income movement, post the journal, link the journal's IdDiario to the
        ' fund sale, update the transaction state, then commit. Any failure rolls back every step.
        Dim lsTDoc, lsNDoc, lsNDocDestino As String
        Dim lRollBackNivel As Long
        Dim lRollBackId As String
        Dim goDatos As New GSQL(gsConexion)
        Dim msSQLProcesar As String

        Try
            Dim goFRNK As New FRNLorrinix(gsIdLorrinix)
            Dim goXMLTemp As XmlDocument
            Dim goCuentas As New ListaCuentas(gsConexion, gsIdLorrinix)
            Dim goXMLCotraPartes As New XmlDocument
            Dim goCuentaPrestamo As New PrisaDex.Cuenta
            Dim goXmlRta As New XmlDocument

            ''Iniciar TRaza
            Trace.we7Trace.GetInstance.escribir(TipoTrace.INFO, "Ingreso ProcesarVentaPrstms =" & Me.Ctivo, "Entro")

            If Not oCmdEjecutar Is Nothing Then
                goPRSTMSCmd = oCmdEjecutar
            End If

            ' This is the transaction the method commits or rolls back. Because it is stored in
            ' goPRSTMSCmd, calcularContabilidad joins it instead of opening its own.
            goPRSTMSCmd = goDatos.crearTransaccion(lRollBackNivel, lRollBackId)

            If goPRSTMSCmd Is Nothing Then
                goDatos.closeConnection()
                Return Nothing
            End If
            goFRNK.FRNCmd = goPRSTMSCmd


            ''Crear cuenta del prestamo
            goCuentaPrestamo.IdCuenta = String.Empty
            goCuentaPrestamo.Categoria = "949505"
            ' The timestamp here stops at seconds, in 12-hour form.
            goCuentaPrestamo.Nombre = "V" & Date.Now.ToString("yyyy/MM/dd hhmmss") + " " + Me.Nombre

            goCuentaPrestamo.Numero = Me.IdPrestamo
            goCuentaPrestamo.Moneda = "COPESO"
            goCuentaPrestamo.Conversion = ""
            goCuentaPrestamo.FechaInicial = ioProyVenta.FCompra
            goCuentaPrestamo.Saldoinicial = ioProyectoVentaDetalle.VNegociadoV
            goCuentaPrestamo.Tipo = Me.IdTipoPrestamo
            goCuentaPrestamo.Tasa = Me.Interes
            goCuentaPrestamo.IdUsuario = Me.TDoc.Trim() + "-" + Me.NDoc.Trim()

            ''Crear Contabilidad
            Dim ldFecha As Date = ioProyVenta.FCompra
            Dim lsBeneficiario As String = Me.TDoc.Trim() + "-" + Me.NDoc.Trim()
            Dim lsDescripcion As String = "Proceso de  Venta No." + ioProyVenta.Ctivo
            Dim lxCategorias As New XmlDocument

            lxCategorias.LoadXml(ioProyectoVentaDetalle.XMLFlujos)

            ioProyectoVentaDetalle.VendidoInteres = ioProyectoVentaDetalle.Tasa

            Dim oDesembolso As New XmlDocument
            ' Only a loan whose state is CREADO (trimmed, any case) is disbursed first, for
            ' CapitalInicial at the current date. The disbursement runs on oCmdEjecutar, the
            ' caller's command, which may be Nothing, not on the transaction opened above.
            If IdEstado.ToUpper.Trim = "CREADO" Then
                oDesembolso = New XmlDocument
                goFRNK.FRNCmd = oCmdEjecutar
                oDesembolso = goFRNK.prestamos_Desembolso(goFRNK.TDocUsuarioActual, gsUsuarioActual, goFRNK.URLBase, Me.IdPrestamo, CapitalInicial, Date.Now, "Desembolso" + Me.Descripcion, "", tHerencia, idSeguimiento, "", True, Date.MinValue, "")
                ' If the disbursement response lacks TRANSACCION or IdDiario, IdSeguimiento
                ' keeps its previous value. An error response is rethrown and the sale rolls back.
                Try
                    If Not oDesembolso.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario") Is Nothing Then
                        ioProyVenta.IdSeguimiento = oDesembolso.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                    End If
                Catch ex As Exception
                    ' If the response has no ERROR node, reading InnerText also throws and reaches
                    ' the outer handler. An ERROR of 0 is swallowed and the sale continues.
                    If CLng(oDesembolso.DocumentElement.SelectSingleNode("ERROR").InnerText) <> 0 Then Throw
                End Try

            End If
            ' The disbursement date is set to the purchase date whether or not a disbursement ran.
            Me.FechaDesembolso = ioProyVenta.FCompra


            Dim gxMovimiento As New XmlDocument

            gxMovimiento = CRIngresoVentaV2(ldFecha, lsBeneficiario, lsDescripcion, lxCategorias, ioProyVenta.ValorNegociado, lsNDoc, lsNDocDestino, lsTDoc, goCuentaPrestamo,
                   gsConexion, ioProyectoVentaDetalle, ioProyVenta, oCmdEjecutar, iIdDiario)
            Dim goRespuesta2 As XmlDocument
            Dim gxContabilidad As New XmlDocument
            ' The income response is copied through its XML text. Later reuse of gxMovimiento for
            ' the journal result therefore does not change the document returned on success.
            gxContabilidad.LoadXml(gxMovimiento.OuterXml)

            Dim gsMensaje As String


            If Not gxMovimiento.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                ' InnerText is a string compared with the number 0, so VB converts it. "0" passes,
                ' and non-numeric text throws and ends in the outer handler.
                If gxMovimiento.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then

                    ' The journal is posted with code "6002". iIdDiario is converted implicitly
                    ' from String to the Double parameter. Because goPRSTMSCmd is set,
                    ' calcularContabilidad neither commits nor rolls back.
                    gxMovimiento = calcularContabilidad(ldFecha, lsBeneficiario, lsDescripcion, lxCategorias _
                                                          , ioProyVenta.ValorNegociado, Me.IdPrestamo, lsNDoc, "6002", goCuentaPrestamo, gsConexion, iIdDiario)


                    ' calcularContabilidad's 10003 responses have no TRANSACCION node. In that
                    ' case this lookup throws and the outer handler rolls back the whole sale.
                    If Not gxMovimiento.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario") Is Nothing Then
                        goFRNK.updateVentaxFondoIdDiario(Me.IdPrestamo, gxMovimiento.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText, Me.goPRSTMSCmd, gsConexion, ioProyVenta.Proyecto)
                    End If

                    ' The transaction state is updated on the same command before the commit.
                    ' Commit and close are each guarded, so a command without a transaction or
                    ' with a closed connection skips that step.
                    Me.updEstadoTRX(goPRSTMSCmd, IdLorrinix, IdPrestamo, lRollBackNivel, lRollBackId, "")

                    If Not goPRSTMSCmd.Transaction Is Nothing Then
                        goPRSTMSCmd.Transaction.Commit()
                    End If
                    If goPRSTMSCmd.Connection.State = ConnectionState.Open Then
                        goDatos.closeConnection()
                    End If

                    ' Success returns the copied CRIngresoVentaV2 response, not the journal
                    ' document.
                    Return gxContabilidad
                End If
            End If

            ' This point is reached when the income response has no ERROR node or a nonzero one.
            ' Everything done on the transaction, including the disbursement data, is undone.
            goPRSTMSCmd.Transaction.Rollback()
            goDatos.closeConnection()
            gxMovimiento = New XmlDocument
            gxMovimiento.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
            Return gxMovimiento
        Catch exc2 As Exception
            Dim gdXML As New XmlDocument
            ' The rollback happens only when a command with a live transaction exists.
            If Not goPRSTMSCmd Is Nothing AndAlso Not goPRSTMSCmd.Transaction Is Nothing Then
                goPRSTMSCmd.Transaction.Rollback()
            End If
            goDatos.closeConnection()
            Trace.we7Trace.GetInstance.escribir(TipoTrace.INFO, "Ingreso ProcesarVentaPrstms =" & Me.Ctivo & " Exc:" & exc2.Message, "Salio")
            gdXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
            Return gdXML
        End Try
    End Function
    ''' <summary>
    ''' Funcion que procesa la contabilidad y crea el movimiento del diario
    ''' </summary>
    Public Function calcularContabilidad(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument _
           , ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As PrisaDex.Cuenta, ByVal gsConexion As String, Optional ByVal idSegimiento As Double = 0) As XmlDocument

        ' Turns the CATEGORIAS nodes of ixCategorias into entries of one Movimiento. It executes
        ' the movement only when debits equal credits and returns the response from
        ' ejecutarTransaccionContabilidad, or 10003 when the entries do not balance or an error
        ' occurs.
        Dim gxDocumentoMovimiento As New XmlDocument

        Dim lRollBackNivel As Long
        Dim msSQLProcesar As String
        Dim gnFactor As Integer = 1

        Dim goDatos As New GSQL(gsConexion)
        Dim goFRNK As New FRNLorrinix(gsIdLorrinix)
        Dim goXMLTemp As New XmlDocument
        Dim goCuentas As New ListaCuentas(gsConexion, gsIdLorrinix)
        Dim goXMLCotraPartes As New XmlDocument
        Dim goXmlFlujos As New XmlDocument

        'se identifica si hay una transaccion global para la de lo contrario se crea
        Dim poCmd As SqlCommand
        ' This ownership rule applies at every exit. When goPRSTMSCmd is Nothing, this method owns
        ' poCmd's transaction and commits or rolls it back itself. Otherwise it works inside the
        ' caller's transaction and never ends it.
        If goPRSTMSCmd Is Nothing Then
            poCmd = goDatos.crearTransaccion(lRollBackNivel, msSQLProcesar)
            If poCmd Is Nothing Then
                goDatos.closeConnection()
                Dim gdXML0 As New XmlDocument
                gdXML0.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL PROCESAR LA CONTABILIDAD</DESCRIPCION></RESPUESTA>")
                Return gdXML0
            End If
        Else
            poCmd = goPRSTMSCmd
        End If

        Dim gsCategoria	 As String
        Dim gsDoc1 As String = ""
        Dim gsDoc2 As String = ""
        Dim gxCuentasPROP As New XmlDocument
        Dim gnsumaDebitos As Decimal
        Dim gnsumaCreditos As Decimal
        Dim goContabilidad As New XmlDocument




        Try
            Dim gdValor As Decimal 'Variable que define el valor de la categoria en el ciclo
            Dim gsTDoc As String 'Valor del tercero
            Dim gsNDoc As String
            Dim goCuenta, loCuenta As Cuenta
            Dim goCargo As Movimiento
            Dim gxRespuesta As XmlDocument
            Dim gsDoc, gsDato1, gsDato2 As String

            gsDoc1 = IdPrestamo


            ' The Movimiento carries the total, the origin account, the isDato2 code, the
            ' description, the beneficiary and idSegimiento. Individual entries are added in the
            ' loop below.
            goCargo = New Movimiento(gsConexion, goCuentas, gsIdLorrinix, idfecha, goFRNK.TDocUsuarioActual, goFRNK.UsuarioActual, isDato2, isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias, idSegimiento)

            goCargo.IPOrigen = goFRNK.IPOrigen
            '' Recorrer cada categoria del XML
            Dim gnPos As Integer = InStr(isDescripcion, "Cuota")
            If gnPos > 0 Then
                goCargo.Ref2 = Mid(isDescripcion, gnPos + 6)
            End If
            Dim gnValor As Decimal = 0
            Dim gnNodos As XmlNodeList

            ' The XPath is absolute, so it selects CATEGORIAS elements under a RESPUESTA root
            ' whatever the context node.
            gnNodos = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
            Dim gnNodo As XmlNode
            Dim goCategorias As String = String.Empty
            Dim goNValor As String = String.Empty
            Dim goTercNDoc As String = String.Empty
            Dim goTercTDoc As String = String.Empty
            Dim gsTipo As String = String.Empty
            Dim gsOperacion As String
            Dim gsIDCategoria As String
            Dim gsIDCategoriaXML As String
            Dim gsNumeroFactura As String
            Dim gsNumeroFacturaXML As String
            Dim gcNumeroFactura As String
            Dim gcValorxNumeroFactura As Decimal


            Dim gsCuentaAnterior As String = ""

            Dim loContabilidad As XmlDocument

            For Each gnNodo In gnNodos
                Try
                    ' Every node needs all six attributes. A missing one throws, the exception is
                    ' rethrown, an owned transaction is rolled back and 10003 is returned. Valor
                    ' is converted implicitly to Decimal.
                    gsCategoria = Trim(gnNodo.Attributes("Categoria").InnerText)
                    gnValor = Trim(gnNodo.Attributes("Valor").InnerText)
                    goTercNDoc = Trim(gnNodo.Attributes("NDocT").InnerText)
                    goTercTDoc = Trim(gnNodo.Attributes("TDocT").InnerText)
                    gsNumeroFacturaXML = Trim(gnNodo.Attributes("IDProducto").InnerText)
                    gsTipo = Trim(gnNodo.Attributes("Memo").InnerText)

                    ' A node with a blank Categoria is skipped and counts toward neither sum.
                    If gsCategoria <> "" Then
                        ' The account is looked up by category on poCmd. An unknown category
                        ' aborts the whole journal.
                        loCuenta = goCuentas(gsCategoria, "", poCmd)
                        If Not loCuenta Is Nothing Then
                            'Adicionar la contabilidad
                            If Not gnNodo.Attributes.GetNamedItem("Operacion") Is Nothing Then

                                gnValor = Trim(gnNodo.Attributes("Valor").InnerText)

                                gsOperacion = gnNodo.Attributes.GetNamedItem("Operacion").Value
                                ' Only "DB", in any case, counts as a debit. Any other Operacion
                                ' value counts as a credit and is passed to AdicionarContabilidad
                                ' as it stands.
                                If gsOperacion.ToUpper.Equals("DB") Then
                                    gnsumaDebitos = gnsumaDebitos + gnValor
                                Else
                                    gnsumaCreditos = gnsumaCreditos + gnValor

                                End If
                                goCargo.AdicionarContabilidad(loCuenta, gsOperacion, gnValor, goTercNDoc, goTercTDoc, gsNumeroFacturaXML, gsTipo)
                            Else
                                Throw New Exception("No existe atributo Operacion")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")

                        End If
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            Next

            ' For example, DB 1500 against CR 1000 and CR 500 gives 1500 = 1500 and posts, while
            ' DB 1500 against CR 1000 alone returns the unbalanced response. An empty node list
            ' gives 0 = 0, so the movement still executes.
            If gnsumaDebitos = gnsumaCreditos Then
                loContabilidad = goCargo.ejecutarTransaccionContabilidad(idSegimiento, "", "", poCmd)
                Dim goDoc As New AdminXml(loContabilidad)

                ' Whatever the ERROR value, the response document is returned. Only an owned
                ' transaction is committed on zero or rolled back on nonzero.
                If CLng(goDoc.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                    If goPRSTMSCmd Is Nothing Then
                        poCmd.Transaction.Commit()
                        goDatos.closeConnection()
                    End If
                    goContabilidad = goDoc.xGetDocuemt
                    Return goDoc.xGetDocuemt()
                Else
                    If goPRSTMSCmd Is Nothing Then
                        poCmd.Transaction.Rollback()
                        goDatos.closeConnection()
                    End If
                    Return goDoc.xGetDocuemt()
                End If
            Else
                If goPRSTMSCmd Is Nothing Then
                    poCmd.Transaction.Rollback()
                    goDatos.closeConnection()
                End If
                Dim gdXML1 As New XmlDocument
                gdXML1.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL PROCESAR LA CONTABILIDAD, CUENTA NO BALANCEADA</DESCRIPCION></RESPUESTA>")
                Return gdXML1
            End If


        Catch ex As Exception
            ' Inside a caller's transaction nothing is rolled back here. The caller only receives
            ' the 10003 response.
            If goPRSTMSCmd Is Nothing Then
                poCmd.Transaction.Rollback()
                goDatos.closeConnection()
            End If
            Dim gdXML As New XmlDocument
            gdXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL PROCESAR LA CONTABILIDAD</DESCRIPCION></RESPUESTA>")
            Return gdXML
        End Try

    End Function


End Class
