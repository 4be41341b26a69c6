' Each public function here records one loan operation (capital increase, disbursement, purchase
' or sale) against the shared loan state, PRSTMSSALDOS and oDetalle, and returns an XML RESPUESTA.
' Every operation follows the same order. It resolves the ledger plan and book for an operation
' code through FRNLorrinix.get_CtivoFondo, adds an accounting entry and value details to oDetalle,
' and updates balance fields. It then serialises oDetalle's accounting header into a DIARIO
' fragment and calls procesar with the operation code. lError is passed by reference to
' get_CtivoFondo and procesar, and its value after procesar decides between the DIARIO response
' and an error response.
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class PRSTSM

    ''' <summary>
    ''' Adds Valor to the loan's capital figures, books it under account code 0104, and keeps the
    ''' journal's stored attributes so the returned DIARIO carries the user's data. The journal is
    ''' then processed as operation 5008.
    ''' </summary>
    Public Function AumentoCapital(ByVal xDoc As XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal lIddiario As Long, ByRef lError As Long, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String) As XmlDocument
        Dim xDocR As New XmlDocument
        Dim sDetalleDiario, datos As String
        Dim SaldosIniciales As Double
        Dim i, lt As Integer
        Dim c As Boolean
        c = True
        Dim FRN As New FRNLorrinix(gsIdLorrinix)

        Dim tx As New XmlDocument
        Try
            ' A missing ATR node makes SelectSingleNode return Nothing, so InnerText throws and
            ' the Catch below builds the error response.
            Dim Valor As Double = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='Valor']").InnerText
            Dim IdCuenta As String = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='IDCUENTA']").InnerText
            If Not PRSTMSSALDOS Is Nothing Then
                'obtengo las cuentas Contables
                Dim lCtivoFondo As String
                Dim idLibros, idPlanU As Long

                'OBTIENE LA CUENTA DE CAPITAL
                lCtivoFondo = FRN.get_CtivoFondo("0104", oCmdEjecutar, lError)

                ' get_CtivoFondo returns "plan-books", for example "12-3" gives idPlanU 12 and
                ' idLibros 3. A value without a dash or with non-numeric parts throws and ends in
                ' the Catch.
                idPlanU = CLng(lCtivoFondo.Split("-")(0))

                idLibros = CLng(lCtivoFondo.Split("-")(1))
                '------------- CREAMOS EL DETALLE DE PRESTAMO -----------------
                oDetalle.addEValor(i, "0104", Valor, 0.0, 0, "AUMENTOK", lIddiario, IdPrestamo, idLibros.ToString, idPlanU.ToString)
                '--------------------------------------------------------------
                With PRSTMSSALDOS
                    ' All four figures grow by the same amount: with Valor 500 and SaldoCapital
                    ' 2000, SaldoCapital becomes 2500 and each of the other three also rises by
                    ' 500.
                    .SaldoCapital = .SaldoCapital + Valor
                    SaldoDesembolsado = SaldoDesembolsado + Valor
                    CapitalInicial = CapitalInicial + Valor
                    CapitalSolicitado = CapitalSolicitado + Valor
                    'Creditos La columnas SaldoCapital miran p (importe)
                    'Podemos decir que SaldoCapital Es igual al IMPORTE
                    oDetalle.addValor("SaldoCapital", "DB", Valor, 0, Valor, IdPrestamo, NDoc, TDoc, "0", "")
                    oDetalle.addValor("SaldoCapital", "CR", Valor, 0, Valor, IdPrestamo, NDoc, TDoc, "0", "")
                End With

                'Recuperar el detalle del diario para pasarselo al frontoffice y conservar los datos del usuario que hace el retanqueo (IDCUENTA, DESCRIPCION)
                Dim xmlDetalleDiario As New XmlDocument
                Dim strCamposDiarioAUX As String
                ' The class-level IdDiario is set so that both get_DetalleDiario and procesar
                ' below work on the journal passed in.
                IdDiario = lIddiario

                xmlDetalleDiario = FRN.get_DetalleDiario(IdDiario, oCmdEjecutar)

                If Not xmlDetalleDiario Is Nothing Then
                    If Not xmlDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes Is Nothing Then
                        For Each att As XmlAttribute In xmlDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                            ' IdDiario is skipped because the DIARIO element writes its own
                            ' IdDiario attribute, and LoadXml rejects an element with a duplicate
                            ' attribute.
                            If Not att.Name.ToUpper.Trim = "IDDIARIO" Then
                                ' Values sit inside single quotes, so Escape turns quotes, angle
                                ' brackets and ampersands into entities before the string is
                                ' parsed by LoadXml.
                                strCamposDiarioAUX += " " & att.Name & "='" & System.Security.SecurityElement.Escape(att.Value) & "'"
                            End If
                        Next att
                    End If
                End If

                'dejamos IDCUENTA con el que viene del FRONT-OFFICE sin mirar la configuracion's
                strCamposDiarioAUX = " IDCUENTADDESEMBOLSO='" & System.Security.SecurityElement.Escape(IdCuenta) & "' " + strCamposDiarioAUX

                ' strCamposDiarioAUX begins with a space, so its attributes follow IdDiario
                ' without further separators. Concatenating onto the unset sDetalleDiario starts
                ' from an empty string.
                sDetalleDiario = sDetalleDiario & "<DIARIO IdDiario=""" & IdDiario & """" + strCamposDiarioAUX + ">"
                sDetalleDiario = sDetalleDiario & "<TIPOTRX MOTOR='PRESTAMOS'>"
                ' Only the inner XML of the header document is inserted, so its children sit
                ' directly inside TIPOTRX without the header's root element.
                sDetalleDiario = sDetalleDiario & oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
                sDetalleDiario = sDetalleDiario & "</TIPOTRX>"
                sDetalleDiario = sDetalleDiario & "</DIARIO>"

                procesar("5008", IdDiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                ' On failure the response uses the same 10006 code and text as the
                ' missing-balances case, so a caller cannot tell the two apart from the XML.
                If lError = 0 Then
                    xDocR.LoadXml("<RESPUESTA>" & sDetalleDiario & "</RESPUESTA>")
                Else
                    xDocR.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>No hay Saldos</DESCRIPCION></RESPUESTA>")
                End If

            Else
                xDocR.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>No hay Saldos</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception
            ' The exception message is escaped because it is placed as element text in the XML
            ' that LoadXml parses.
            xDocR.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
        End Try

        Return xDocR
    End Function
    Public Function Desembolso(ByVal xDoc As XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal lIddiario As Long, ByRef lError As Long) As XmlDocument

        ' Kept as an entry point; the disbursement logic lives in DesembolsoV2.
        Return DesembolsoV2(xDoc, oCmdEjecutar, lIddiario, lError)

    End Function

    ''' <summary>
    ''' Books a loan purchase of oproyCompra.VCompra under code 5010 and processes the journal as
    ''' operation 5010. Unlike AumentoCapital, it does not check PRSTMSSALDOS and does not change
    ''' balances here.
    ''' </summary>
    Public Function Comprar(ByVal oproyCompra As ProyCompraDetalle, ByVal lIddiario As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Dim sDetalleDiario As String
        Dim xDocCompraP As New XmlDocument
        Dim FRN As New FRNLorrinix(gsIdLorrinix)

        Try

            'obtengo las cuentas Contables
            Dim lCtivoFondo As String
            Dim idLibros, idPlanU As Long

            'OBTIENE LA CUENTA DE CAPITAL
            lCtivoFondo = FRN.get_CtivoFondo("5010", oCmdEjecutar, lError)

            ' Same "plan-books" split as in AumentoCapital; a malformed value ends in the Catch.
            idPlanU = CLng(lCtivoFondo.Split("-")(0))
            idLibros = CLng(lCtivoFondo.Split("-")(1))
            '------------- CREAMOS EL DETALLE DE PRESTAMO -----------------
            oDetalle.addEValor(1, "5010", oproyCompra.VCompra, 0.0, 0, "Compra Crédito N° " & IdPrestamo, lIddiario, IdPrestamo, idLibros.ToString, idPlanU.ToString)
            '--------------------------------------------------------------
            oDetalle.addValor("Valor Compra", "Actualizacion", oproyCompra.VCompra, 0, "0", IdPrestamo, NDoc, TDoc, "0", "")

            'Detalle Diario de Prestamo
            sDetalleDiario = sDetalleDiario & "<DIARIO IdDiario=""" & System.Security.SecurityElement.Escape(lIddiario) & """>"
            ' lIddiario is a String in this method, so it is escaped before going into the
            ' double-quoted IdDiario attribute.
            sDetalleDiario = sDetalleDiario & "<TIPOTRX MOTOR='PRESTAMOS'>"
            sDetalleDiario = sDetalleDiario & oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
            sDetalleDiario = sDetalleDiario & "</TIPOTRX>"
            sDetalleDiario = sDetalleDiario & "</DIARIO>"
            ' The sixth argument is False here, while the disbursement and capital-increase calls
            ' pass True.
            procesar("5010", lIddiario, oCmdEjecutar, lError, True, False, "", "", Nothing, False)

            If lError = 0 Then
                ' A successful purchase or sale response carries an explicit ERROR 0 ahead of the
                ' DIARIO, which AumentoCapital's response does not.
                xDocCompraP.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + sDetalleDiario + "</RESPUESTA>")
            Else
                xDocCompraP.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error Actualizando Prestamo Venta</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            xDocCompraP.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & " </DESCRIPCION></RESPUESTA>")
        End Try

        Return xDocCompraP
    End Function

    ''' <summary>
    ''' Books a loan sale under code 5009 for oProyVenta.VNegociadoV, using the sale's Nombre as the
    ''' entry description, and processes it as operation 5009.
    ''' </summary>
    Public Function Vender(ByVal oProyVenta As ProyVentasDetalle, ByVal lIddiario As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Dim sDetalleDiario As String
        Dim xDocVentaP As New XmlDocument
        Dim FRN As New FRNLorrinix(gsIdLorrinix)

        Try

            'obtengo las cuentas Contables
            Dim lCtivoFondo As String
            Dim idLibros, idPlanU As Long

            'OBTIENE LA CUENTA DE CAPITAL
            lCtivoFondo = FRN.get_CtivoFondo("5009", oCmdEjecutar, lError)

            idPlanU = CLng(lCtivoFondo.Split("-")(0))
            idLibros = CLng(lCtivoFondo.Split("-")(1))
            '------------- CREAMOS EL DETALLE DE PRESTAMO -----------------
            oDetalle.addEValor(1, "5009", oProyVenta.VNegociadoV, 0.0, 0, oProyVenta.Nombre, lIddiario, IdPrestamo, idLibros.ToString, idPlanU.ToString)
            '--------------------------------------------------------------
            oDetalle.addValor("Valor Negociado", "Actualizacion", oProyVenta.VNegociadoV, 0, "0", IdPrestamo, NDoc, TDoc, "0", "")
            ' The sale records two update details: the negotiated value and the capital sold.
            oDetalle.addValor("Capital Vendido", "Actualizacion", oProyVenta.CapitalVendido, 0, "0", IdPrestamo, NDoc, TDoc, "0", "")

            'Detalle Diario de Prestamo
            sDetalleDiario = sDetalleDiario & "<DIARIO IdDiario=""" & System.Security.SecurityElement.Escape(lIddiario) & """>"
            sDetalleDiario = sDetalleDiario & "<TIPOTRX MOTOR='PRESTAMOS'>"
            sDetalleDiario = sDetalleDiario & oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
            sDetalleDiario = sDetalleDiario & "</TIPOTRX>"
            sDetalleDiario = sDetalleDiario & "</DIARIO>"
            ' The resulting lError picks between the DIARIO response and error 10006.
            procesar("5009", lIddiario, oCmdEjecutar, lError, True, False, "", "", Nothing, False)

            If lError = 0 Then
                xDocVentaP.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + sDetalleDiario + "</RESPUESTA>")
            Else
                xDocVentaP.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error Actualizando Prestamo Venta</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            xDocVentaP.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & " </DESCRIPCION></RESPUESTA>")
        End Try

        Return xDocVentaP
    End Function

    ''' <summary>
    ''' Books a disbursement under code 0057/5007 and raises SaldoCapital and SaldoDesembolsado. It
    ''' reports PARCIAL or FINAL depending on whether capital now reaches CapitalInicial minus
    ''' capital discounts. The front-office parameters are echoed as DIARIO attributes.
    ''' </summary>
    Public Function DesembolsoV2(ByVal xDoc As XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal lIddiario As Long, ByRef lError As Long) As XmlDocument
        Dim xDocDesembolso As New XmlDocument
        Dim sDetalleDiario As String
        Dim datos As String
        Dim c As Boolean
        c = True
        Dim FRN As New FRNLorrinix(gsIdLorrinix)
        Dim IdCuentaCobrarDestino, tipoNegociacion, IdCuenta, dii As String
        Dim DescripcionCuenta, ndocTercero, TdocTercero, ValorPendiente As String
        Dim ValorSobrante, retanqueos As String

        datos = "PARCIAL"
        Dim nind As Integer = 1
        Dim valorRet = 0.0
        Dim dtosPCap = 0.0

        Try
            ' All nine parameters are required; any missing node throws and ends in the Catch with
            ' error 10006.
            Dim Valor As Double = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='Valor']").InnerText
            IdCuenta = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='IDCUENTA']").InnerText
            ndocTercero = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='NDOCTERCERO']").InnerText
            TdocTercero = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='TDOCTERCERO']").InnerText
            DescripcionCuenta = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='DESCRIPCIONCUENTA']").InnerText
            ValorPendiente = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='VALORPENDIENTE']").InnerText
            retanqueos = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='TOTALRETANQUEOS']").InnerText
            dii = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='DII']").InnerText
            IdCuentaCobrarDestino = xDoc.SelectSingleNode("/PARAMETROS/ATR[@ID='IDCUENTADDESEMBOLSODESTINO']").InnerText

            Dim lCtivoFondo As String
            Dim idLibros, idPlanU As Long

            'OBTIENE LA CUENTA DE CAPITAL
            lCtivoFondo = FRN.get_CtivoFondo("0057", oCmdEjecutar, lError)

            idPlanU = CLng(lCtivoFondo.Split("-")(0))
            idLibros = CLng(lCtivoFondo.Split("-")(1))

            'Calculo total de descuentos
            If SaldoDesembolsado > 0 Then
                ' Discounts join SaldoCapital only while nothing has been disbursed. For example,
                ' with SaldoDesembolsado 0, getDtosNCap 20 and getDtosCap 30, valorRet is 50;
                ' later disbursements use 0.
                valorRet = 0
            Else
                valorRet = getDtosNCap() + getDtosCap()
            End If


            'obtengo la fecha del primer desembolso
            Dim tx As New XmlDocument
            Dim tipoTrxDesembolso As Integer

            tx = FRN.getPrimDesembolso(IdPrestamo)

            If Not tx Is Nothing Then
                ' The case is 0 only when a DIA node exists and no DIA has Existe='0'; no DIA
                ' node, or one marked Existe='0', gives 1.
                If Not tx.SelectSingleNode("//DIA") Is Nothing AndAlso tx.SelectSingleNode("//DIA [@Existe='0']") Is Nothing Then
                    tipoTrxDesembolso = 0
                Else
                    tipoTrxDesembolso = 1
                End If

                ' The integer is used as a Boolean, so 1 adds the capital discounts to the
                ' disbursed amount; if getPrimDesembolso returned Nothing, dtosPCap stays 0.
                If tipoTrxDesembolso Then
                    dtosPCap = getDtosCap()
                End If
            End If
            '------------- CREAMOS EL DETALLE DE PRESTAMO -----------------
            oDetalle.addEValor(nind, "5007", Valor + dtosPCap, 0.0, 0, "DESEMBOLSO", lIddiario, IdPrestamo, idLibros.ToString, idPlanU.ToString)
            '--------------------------------------------------------------


            If Not PRSTMSSALDOS Is Nothing Then

                With PRSTMSSALDOS
                    ''descuentos Capital
                    If System.Math.Round(CapitalInicial - System.Math.Round(PRSTMSSALDOS.SaldoCapital + Valor + getDtosCap(), oloParametros.Decimales), oloParametros.Decimales) = 0 Then
                        ' With Valor 1000, valorRet 50 and dtosPCap 30, SaldoCapital rises by
                        ' 1050, SaldoDesembolsado by 1030, and the debit details record those same
                        ' amounts.
                        .SaldoCapital += (Valor + valorRet)
                        SaldoDesembolsado += Valor + dtosPCap
                        'Podemos decir que CapitalSolicitado Es igual al IMPORTE la columnas SaldoCapital miran p
                        oDetalle.addValor("SaldoDesembolsado", "DB", Valor + dtosPCap, "", Valor + dtosPCap, IdPrestamo, NDoc, TDoc, "0", "")
                        oDetalle.addValor("SaldoCapital", "DB", Valor + valorRet, "", Valor + valorRet, IdPrestamo, NDoc, TDoc, "0", "")

                    Else
                        .SaldoCapital += (Valor + valorRet)
                        SaldoDesembolsado += Valor + dtosPCap
                        oDetalle.addValor("SaldoDesembolsado", "DB", Valor + dtosPCap, "", Valor + dtosPCap, IdPrestamo, NDoc, TDoc, "0", "")
                        oDetalle.addValor("SaldoCapital", "DB", Valor + valorRet, "", Valor + valorRet, IdPrestamo, NDoc, TDoc, "0", "")

                    End If
                    'Creamos el detalle de cambio de estado
                    oDetalle.addValor("IdEstado", "Actualizacion", "ACTIVO", IdEstado, "0", IdPrestamo, NDoc, TDoc, "0", "")
                    ' The state-change detail above is added before this assignment, so it records
                    ' the previous IdEstado as the prior value.
                    IdEstado = "ACTIVO"
                    ' With CapitalInicial 10000 and getDtosCap 30, a SaldoCapital of 9970 or more
                    ' reports FINAL; anything lower leaves PARCIAL.
                    If .SaldoCapital >= CapitalInicial - getDtosCap() Then
                        c = False
                        datos = "FINAL"
                    End If
                End With

                ' lIddiario is a Long here, so it is written unescaped, while every front-office
                ' value below is escaped for its single-quoted attribute.
                sDetalleDiario = sDetalleDiario & "<DIARIO IdDiario=""" & lIddiario & """ "
                sDetalleDiario = sDetalleDiario & " IDCUENTADDESEMBOLSO='" & System.Security.SecurityElement.Escape(IdCuenta) & "'  TOTALRETANQUEOS='" & System.Security.SecurityElement.Escape(retanqueos) & "' DII='" & System.Security.SecurityElement.Escape(dii) & "' IDCUENTADDESEMBOLSODESTINO='" & System.Security.SecurityElement.Escape(IdCuentaCobrarDestino) & "' "
                sDetalleDiario = sDetalleDiario & " NDOCTERCERO='" + System.Security.SecurityElement.Escape(ndocTercero) + "' TDOCTERCERO='" + System.Security.SecurityElement.Escape(TdocTercero) + "' DESCRIPCIONCUENTA='" + System.Security.SecurityElement.Escape(DescripcionCuenta) + "' ValorNeto='" + System.Security.SecurityElement.Escape(ValorPendiente) + "' > """

                sDetalleDiario = sDetalleDiario & "<TIPOTRX MOTOR='PRESTAMOS'>"
                sDetalleDiario = sDetalleDiario & oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
                sDetalleDiario = sDetalleDiario & "</TIPOTRX>"
                sDetalleDiario = sDetalleDiario & "</DIARIO>"

                ' TPROCESOS is added after the header was serialised, so it is in oDetalle when
                ' procesar runs but not in the returned DIARIO.
                oDetalle.addValor("TPROCESOS", "Actualizacion", "", "", 0, IdPrestamo, NDoc, TDoc, "0", "")

                procesar("5007", lIddiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                If lError = 0 Then
                    ' DESEMBOLSO comes first in the response and tells the caller PARCIAL or
                    ' FINAL.
                    xDocDesembolso.LoadXml("<RESPUESTA><DESEMBOLSO>" & datos & "</DESEMBOLSO>" & sDetalleDiario & "</RESPUESTA>")
                Else
                    xDocDesembolso.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>No hay Saldos</DESCRIPCION></RESPUESTA>")
                End If

            Else
                xDocDesembolso.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>No hay Saldos</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception
            xDocDesembolso.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
        End Try

        Return xDocDesembolso
    End Function

    ''' <summary>
    ''' Forwards to oDetalle.addValor with noCuota and fechaPago in the fifth and sixth positions
    ''' and empty strings in the seventh and eighth, where the other calls in this file pass
    ''' IdPrestamo, NDoc and TDoc.
    ''' </summary>
    Public Sub addValor(ByVal Nombre As String, ByVal accion As String, ByVal valor As String, ByVal valorA As String, Optional ByVal noCuota As Integer = 0, Optional ByVal fechaPago As Date = Nothing)
        oDetalle.addValor(Nombre, accion, valor, valorA, noCuota, fechaPago, "", "", "0", "")
    End Sub
End Class
