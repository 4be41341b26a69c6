' Builds the accounting entries of one transaction as an XML document. getXMLFlujos walks each
' child of the transaction node and resolves its account, memo and third party from the
' definitions document and the instance fields. It computes each amount from the SALDOS balances
' or from getDtos, and appends one addContabilidad fragment per entry to a RESPUESTA string that
' is parsed only at the end. One counter numbers entries across all children, so the order of the
' children sets the order and numbering of the output entries.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web.UI
Imports PrisaDex
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Data
Imports System.Web
Imports mxparser.libs
Imports Fachada
Imports WE7EncCLV
Imports System.Security.Cryptography
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization

Imports IDAutomation.Windows.Forms.LinearBarCode

Partial Public Class PRSTSM
#Region "FLUJOS"
    ''' <summary>
    ''' Each child of ioNodoTrxProducto is a template row. xDefCuentas supplies the CUENTAS, MEMOS,
    ''' TERCEROS, SALDOS and CPROPIAS sections that the row placeholders point to, and
    ''' ioListaCuentas supplies name, category and ledger account. A SALDO that a row needs but
    ''' xDefCuentas lacks makes SelectSingleNode return Nothing, and reading its Value throws, so
    ''' the definitions must hold every balance the template's IDREFs use.
    ''' </summary>
    Public Function getXMLFlujos(ByVal ioNodoTrxProducto As XmlNode, ByVal xDefCuentas As XmlDocument, ByVal ioListaCuentas As ListaCuentas) As XmlDocument
        Dim lsXMLRespuesta As String
        Dim olcta As Cuenta
        Dim lsError As String = String.Empty
        Dim liSQLERror As Integer = 0
        ' Entry counter shared by the @CUOTASPROPIAS loop and the regular entries, so both draw
        ' numbers from the same sequence starting at 1.
        Dim jiConta As Integer = 1
        Dim lsIDTransaccion As String = "6002"
        ' A missing or blank IDTRX attribute keeps the default "6002". A present value is trimmed
        ' before use.
        If Not ioNodoTrxProducto.Attributes.GetNamedItem("IDTRX") Is Nothing AndAlso Not ioNodoTrxProducto.Attributes.GetNamedItem("IDTRX").Value.Trim.Equals(String.Empty) Then
            lsIDTransaccion = ioNodoTrxProducto.Attributes.GetNamedItem("IDTRX").Value.Trim
        End If
        lsXMLRespuesta += "<RESPUESTA IDTRX='" & lsIDTransaccion & "'>"
        Dim lsMEMO As String = String.Empty
        Dim lsDocumento As String = String.Empty
        Dim lsTipoDocumento As String = String.Empty
        Dim lsNombreCuenta As String = String.Empty
        Dim lsCategoriaCta As String = String.Empty
        Dim lsCtaContable As String = String.Empty
        Dim loDocRespuesta As New XmlDocument

        Dim ldValor As Double
        Dim ldDeudor As Decimal = 0
        Dim ldCartera As Decimal = 0
        Dim ldComision As Decimal = 0
        Dim ldAcreedor As Decimal = 0
        Dim ldFondo As Decimal = 0

        Dim ldOrden As Decimal = 0
        ' Every child is read as an element with these attributes. A node without IDREF, TERCERO,
        ' OP or IDCTA throws on the matching read below.
        For Each jxCta As XmlNode In ioNodoTrxProducto.ChildNodes
            ' Per-row fields are cleared so a row that resolves no account cannot inherit the
            ' previous row's name, category or ledger account.
            lsMEMO = String.Empty
            lsNombreCuenta = String.Empty
            lsCategoriaCta = String.Empty
            lsCtaContable = String.Empty
            Dim lsID As String = jxCta.Attributes.GetNamedItem("IDREF").Value
            Dim lsTERCERO As String = jxCta.Attributes.GetNamedItem("TERCERO").Value
            Dim lsOP As String = jxCta.Attributes.GetNamedItem("OP").Value
            Dim lsIDCta As String = jxCta.Attributes.GetNamedItem("IDCTA").Value

            If Not jxCta.Attributes.GetNamedItem("MEMO") Is Nothing Then
                lsMEMO = jxCta.Attributes.GetNamedItem("MEMO").Value
            End If

            ' Reset so an IDREF with no matching case below leaves 0, and the row writes no entry.
            ldValor = 0

            ' Placeholders starting with "@" are swapped for real account ids. Any other IDCTA is
            ' used as written.
            Select Case lsIDCta
                Case "@IdPrestamo"
                    lsIDCta = IdPrestamo
                Case "@IdDestino"
                    ' A missing IdDestino definition aborts the whole document with a message,
                    ' rather than writing an entry without a destination.
                    If xDefCuentas.DocumentElement.SelectSingleNode("CUENTAS/CUENTA[@TIPO='IdDestino']") Is Nothing Then
                        lsError = "Debe Seleccionar una Cuenta Destino y actualizar la transacción"
                        Throw New Exception(lsError)
                    End If
                    lsIDCta = xDefCuentas.DocumentElement.SelectSingleNode("CUENTAS/CUENTA[@TIPO='IdDestino']/@VALOR").Value
                Case "@IdPrtOrden"
                    ' Integer 0 is converted to the string "0". That skips the account lookup
                    ' below, yet it still passes the non-empty check before the entry is written.
                    lsIDCta = 0
                Case "@IdCtaOrden"
                    If Not IdCuentaOrden Is Nothing Then
                        lsIDCta = IdCuentaOrden
                    Else
                        lsIDCta = 0
                    End If
                Case "@IdCuentaFR"
                    If xDefCuentas.DocumentElement.SelectSingleNode("CUENTAS/CUENTA[@TIPO='IdCuentaFR']") Is Nothing Then
                        lsError = "Cuenta no configurada"
                        Throw New Exception(lsError)
                    End If
                    lsIDCta = xDefCuentas.DocumentElement.SelectSingleNode("CUENTAS/CUENTA[@TIPO='IdCuentaFR']/@VALOR").Value
                    ' A configured value of "0" becomes empty, and the final check then writes no
                    ' entry for this row.
                    If lsIDCta = "0" Then
                        lsIDCta = String.Empty
                    End If
                Case "@IdCuentaFR2"
                    If xDefCuentas.DocumentElement.SelectSingleNode("CUENTAS/CUENTA[@TIPO='IdCuentaFR2']") Is Nothing Then
                        lsError = "Cuenta no configurada"
                        Throw New Exception(lsError)
                    End If
                    lsIDCta = xDefCuentas.DocumentElement.SelectSingleNode("CUENTAS/CUENTA[@TIPO='IdCuentaFR2']/@VALOR").Value
                    If lsIDCta = "0" Then
                        lsIDCta = String.Empty
                    End If
                Case Else
            End Select

            ' Empty and "0" ids skip the lookup, leaving name, category and ledger account empty.
            If Not lsIDCta = "" AndAlso Not lsIDCta = "0" Then
                olcta = ioListaCuentas(lsIDCta)
                lsNombreCuenta = olcta.Nombre
                lsCategoriaCta = olcta.Categoria
                lsCtaContable = olcta.CtaContable
            End If


            ' A "@FIJO/text" memo keeps only the second slash-separated segment:
            ' "@FIJO/Pago/extra" gives "Pago". A "@FIJO" with no slash throws on GetValue(1).
            If lsMEMO.StartsWith("@FIJO") Then
                lsMEMO = lsMEMO.Split("/").GetValue(1)
            Else
                Select Case lsMEMO
                    Case "@CuentaCNC"
                        If xDefCuentas.DocumentElement.SelectSingleNode("MEMOS/MEMO[@TIPO='CuentaCNC']") Is Nothing Then
                            lsMEMO = String.Empty
                        Else
                            lsMEMO = xDefCuentas.DocumentElement.SelectSingleNode("MEMOS/MEMO[@TIPO='CuentaCNC']/@VALOR").Value
                        End If
                    Case "@Cuenta"
                        ' olcta is read only when the same id condition that filled it on this row
                        ' holds, so it always belongs to the current row.
                        If Not lsIDCta Is Nothing AndAlso Not lsIDCta = String.Empty AndAlso Not lsIDCta = "0" Then
                            lsMEMO = olcta.Ref3 & "/" & olcta.Ref1 & "/" & olcta.Ref2 & "/" & olcta.Ref4
                        Else
                            lsMEMO = String.Empty
                        End If
                    ' Any other memo, including an absent or plain-text MEMO, is replaced by
                    ' Me.Descripcion.
                    Case Else
                        lsMEMO = Me.Descripcion
                End Select
            End If

            ' Each branch sets both document fields, so nothing carries over between rows. An
            ' IDEmpresa entry missing from TERCEROS yields empty strings rather than an error.
            Select Case lsTERCERO
                Case "@Fondeador"
                    lsDocumento = Me.NDocFondeador
                    lsTipoDocumento = Me.TDocFondeador
                Case "@IDEmpresa"
                    If xDefCuentas.DocumentElement.SelectSingleNode("TERCEROS/TERCERO[@TIPO='IUEmpresa']") Is Nothing Then
                        lsDocumento = String.Empty
                    Else
                        lsDocumento = xDefCuentas.DocumentElement.SelectSingleNode("TERCEROS/TERCERO[@TIPO='IUEmpresa']/@VALOR").Value
                    End If
                    If xDefCuentas.DocumentElement.SelectSingleNode("TERCEROS/TERCERO[@TIPO='TDocIUEmpresa']") Is Nothing Then
                        lsTipoDocumento = String.Empty
                    Else
                        lsTipoDocumento = xDefCuentas.DocumentElement.SelectSingleNode("TERCEROS/TERCERO[@TIPO='TDocIUEmpresa']/@VALOR").Value
                    End If
                Case Else
                    lsDocumento = Me.NDoc
                    lsTipoDocumento = Me.TDoc
            End Select

            Select Case lsID
                Case "INGSOBRESEGUROV"
                    ' CInt rounds CVendidas to a whole count. With getDtos("SEGURO") = 5 and
                    ' CVendidas = 3, the amount is 15.
                    ldValor = getDtos("SEGURO") * CInt(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='CVendidas']/@VALOR").Value)
                Case "INGSOBREVTASINSEGUROV"
                    ' Sale income minus the SEGURO part. With VNegociadoV 1000, VendidoKPropio
                    ' 800, getDtos("SEGURO") 5 and CVendidas 3, the result is round(200) - 15 =
                    ' 185.
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VNegociadoV']/@VALOR").Value) - CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VendidoKPropio']/@VALOR").Value), oloParametros.Decimales) - getDtos("SEGURO") * CInt(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='CVendidas']/@VALOR").Value)
                Case "VNOMINAL"
                    ldValor = Math.Round(Me.ValorCuotaTotal * CInt(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='CVendidas']/@VALOR").Value), oloParametros.Decimales)
                Case "INTEREST"
                    ' INTEREST adds the rounded AVAL and CAPITALT subtracts it, so their sum
                    ' always equals InteresK + AbonoK. With InteresK 50, AbonoK 300 and AVAL 10,
                    ' the results are 60 and 290.
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='InteresK']/@VALOR").Value) + Math.Round(getDtos("AVAL"), oloParametros.Decimales)
                Case "CAPITALT"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='AbonoK']/@VALOR").Value) - Math.Round(getDtos("AVAL"), oloParametros.Decimales)
                Case "AVAL"
                    ldValor = Math.Round(getDtos("AVAL"), oloParametros.Decimales)
                Case "AVALGLOBAL"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='FReservaGlobal']/@VALOR").Value)
                Case "AVALKI"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='FReservaKI']/@VALOR").Value)
                Case "INGSOBRETOTALAVAL"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VNegociadoV']/@VALOR").Value) - CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='AbonoK']/@VALOR").Value), oloParametros.Decimales)
                Case "INGSOBRETOTALKI"
                    ' Equals INGSOBRETOTALAVAL less FReservaKI and FReservaGlobal, the AVALKI and
                    ' AVALGLOBAL amounts, before rounding.
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VNegociadoV']/@VALOR").Value) - CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='AbonoK']/@VALOR").Value) - CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='FReservaKI']/@VALOR").Value) - CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='FReservaGlobal']/@VALOR").Value), oloParametros.Decimales)
                Case "VSOLICITADO"
                    ' With CapitalInicial 1000 and getDtos values INTINICIALES 20, ESTUDIO 5 and
                    ' AVAL 10, the result is 965.
                    ldValor = Math.Round(Me.CapitalInicial - (Me.getDtos("INTINICIALES") + Me.getDtos("ESTUDIO") + Me.getDtos("AVAL")), oloParametros.Decimales)
                Case "VCOMPRA"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VCompra']/@VALOR").Value), oloParametros.Decimales)
                Case "VNOMINALC"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VNominalC']/@VALOR").Value), oloParametros.Decimales)
                Case "INTERESTC"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='InteresTC']/@VALOR").Value), oloParametros.Decimales)
                Case "DFTCOMPRA"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VDTFCompra']/@VALOR").Value), oloParametros.Decimales)
                Case "INGSOBRETOTAL"
                    ' With VTotalNegociado 1200, CapitalInicial 1000 and NoVendidoXMil 4, the
                    ' result is 196.
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VTotalNegociado']/@VALOR").Value) - Me.CapitalInicial - CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='NoVendidoXMil']/@VALOR").Value), oloParametros.Decimales)
                Case "INGSOBREVENTA"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VNegociadoV']/@VALOR").Value) - CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VendidoKPropio']/@VALOR").Value), oloParametros.Decimales)
                Case "4XMILVENDIDO"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VendidoXMil']/@VALOR").Value), oloParametros.Decimales)
                Case "4XMILTOTAL"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='TotalXMilV']/@VALOR").Value)
                Case "4XMILNOVENDIDO"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='NoVendidoXMil']/@VALOR").Value)
                Case "INTERESVENDIDO"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VendidoInteres']/@VALOR").Value)
                Case "INTERESTOTAL"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='TotalINV']/@VALOR").Value)
                Case "INTERESNOVENDIDO"
                    ' Adds the NoVendidoXMil balance on top of NoVendidoInteres.
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='NoVendidoInteres']/@VALOR").Value) + CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='NoVendidoXMil']/@VALOR").Value)
                Case "INTERESNOVENDIDOKI"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='NoInteresKI']/@VALOR").Value)
                Case "FR"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='FReserva']/@VALOR").Value)
                Case "VCONSIGNAR"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VCONSIGNAR']/@VALOR").Value)
                Case "VCONSIGNARRV"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VCONSIGNARRV']/@VALOR").Value)
                Case "VCONCECIONARIO"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VConcesionario']/@VALOR").Value)
                Case "FR2"
                    ldValor = Math.Round(CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='FReserva2']/@VALOR").Value), oloParametros.Decimales)
                ' Writes one entry per CPROPIAS child straight away, against IdPrestamo instead of
                ' the resolved IDCTA, with memo "VCTO " plus the short due date. These amounts are
                ' neither rounded, sign-flipped nor filtered for zero, and ldValor stays 0. If
                ' CPROPIAS is absent, the row writes nothing.
                Case "@CUOTASPROPIAS"
                    If Not xDefCuentas.DocumentElement.SelectSingleNode("CPROPIAS") Is Nothing Then
                        For Each lnPran As XmlNode In xDefCuentas.DocumentElement.SelectSingleNode("CPROPIAS").ChildNodes
                            lsXMLRespuesta += addContabilidad(jiConta, lsOP, Me.IdPrestamo, CDec(lnPran.Attributes.GetNamedItem("VALOR").Value), lsTipoDocumento, lsDocumento, Me.IdPrestamo, lsCtaContable, lsCategoriaCta, lsNombreCuenta, "VCTO " & CDate(lnPran.Attributes.GetNamedItem("FVENCIMIENTO").Value).ToShortDateString)
                            jiConta += 1
                        Next
                    End If
                Case "VNEGTOTAL"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VTotalNegociado']/@VALOR").Value)
                Case "VNEGVENDIDO"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VNegociadoV']/@VALOR").Value)
                Case "VNEGNOVENDIDO"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VNegociadoNV']/@VALOR").Value)
                Case "VPROPIOKVENDIDO"
                    ldValor = CDbl(xDefCuentas.DocumentElement.SelectSingleNode("SALDOS/SALDO[@TIPO='VendidoKPropio']/@VALOR").Value)
            End Select

            ' A negative amount is written as positive on the opposite side: -150 with OP "DB"
            ' becomes 150 "CR". Any OP other than "DB", in any case, becomes "DB".
            If ldValor < 0 Then
                ldValor = ldValor * (-1)
                If lsOP.ToUpper().Equals("DB") Then
                    lsOP = "CR"
                Else
                    lsOP = "DB"
                End If
            End If

            ' Zero amounts and lines without an account produce no entry. jiConta advances only on
            ' a write, so entries are numbered 1, 2, 3… with no gaps.
            ' Also rounds amounts that were read from SALDOS without rounding.
            ldValor = Math.Round(ldValor, oloParametros.Decimales)
            ' @CUOTASPROPIAS is excluded explicitly because its entries were already written
            ' inside its own case.
            If Not lsID = "@CUOTASPROPIAS" AndAlso Not ldValor = 0 AndAlso Not lsIDCta Is Nothing AndAlso Not lsIDCta = String.Empty Then
                lsXMLRespuesta += addContabilidad(jiConta, lsOP, lsIDCta, CDec(ldValor), lsTipoDocumento, lsDocumento, Me.IdPrestamo, lsCtaContable, lsCategoriaCta, lsNombreCuenta, lsMEMO)
                jiConta += 1
            End If
        Next
        ' Rows that wrote nothing still leave a valid document: with no entries, the result is an
        ' empty RESPUESTA element.
        lsXMLRespuesta += "</RESPUESTA>"

        ' The fragments are parsed only here, so an IDTRX, memo or document value containing
        ' XML-significant characters surfaces as an XmlException from LoadXml rather than where it
        ' was appended.
        loDocRespuesta.LoadXml(lsXMLRespuesta)
        Return loDocRespuesta
    End Function
#End Region
End Class
