' Copies one loan's data from a PRESTAMO XML document into the members of this partial PRSTSM
' class. Header values, debtor, charges and balances are read from fixed XPath locations under
' /PRESTAMO/ENCABEZADO, with a few at /PRESTAMO and /PRESTAMO/PRODUCTO. Balance figures go into a
' new PrestamosSdos object. The co-signer rows are rebuilt as a new XML string, with names looked
' up through an FRNLorrinix created from the folder id. The order of the reads matters: the folder
' id and the initial capital must be set before the code that depends on them runs.
Imports PrisaDex

Partial Public Class PRSTSM
    ''' <summary>
    ''' Needs a non-null document whose root is PRESTAMO. A node that is absent normally leaves its
    ''' member untouched, so values from an earlier load or from the constructor survive. Where the
    ''' target is not a String, the InnerText assignments rely on VB implicit conversion, and text
    ''' that cannot be converted throws.
    ''' </summary>
    Private Sub CompletarDatos(xmlDoc As System.Xml.XmlDocument)
        ' Records whether the XML supplied a status at all, even an empty one. The default applied
        ' further down depends on this flag, not on the status value.
        Dim bTieneIdEstado As Boolean = False
        ' CVALORCUOTA and CAMBIOCONDICIONES sit directly under PRESTAMO, not under ENCABEZADO like
        ' the rest of the header.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/CVALORCUOTA") IsNot Nothing) Then Me.CambiaValorCuota = xmlDoc.SelectSingleNode("/PRESTAMO/CVALORCUOTA").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/CAMBIOCONDICIONES") IsNot Nothing) Then Me.CambioCondiciones = xmlDoc.SelectSingleNode("/PRESTAMO/CAMBIOCONDICIONES").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SaldoDesembolsado") IsNot Nothing) Then Me.SaldoDesembolsado = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SaldoDesembolsado").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Producto") IsNot Nothing) Then Me.Producto = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Producto").InnerText
        ' Nombre fills Descripcion here. The Descripcion element read later writes the same
        ' member, so when both are present the Descripcion element wins.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Nombre") IsNot Nothing) Then Me.Descripcion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Nombre").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Ctivo") IsNot Nothing) Then Me.Ctivo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Ctivo").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo") IsNot Nothing) Then Me.IdPrestamo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdProyectoVenta") IsNot Nothing) Then Me.IdProyectoVenta = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdProyectoVenta").InnerText
        ' The flag is set only inside this branch, so an IdEstado element with empty text still
        ' counts as present and blocks the ACTIVO default.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdEstado") IsNot Nothing) Then
            Me.IdEstado = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdEstado").InnerText
            bTieneIdEstado = True
        End If
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Empresa") IsNot Nothing) Then Me.Empresa = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Empresa").InnerText
        ' Carpeta fills gsIdLorrinix. The FRNLorrinix built further down and every co-signer
        ' lookup use this value, so this read must come before them.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Carpeta") IsNot Nothing) Then Me.gsIdLorrinix = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Carpeta").InnerText
        ' Asociado1 to Asociado3 are independent optional elements; each one missing simply leaves
        ' its member as it was.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado1") IsNot Nothing) Then Me.Asociado1 = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado1").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado2") IsNot Nothing) Then Me.Asociado2 = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado2").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado3") IsNot Nothing) Then Me.Asociado3 = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado3").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocPagaduria") IsNot Nothing) Then Me.TDocPagaduria = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocPagaduria").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocPagaduria") IsNot Nothing) Then Me.NDocPagaduria = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocPagaduria").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocFondeador") IsNot Nothing) Then Me.TDocFondeador = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocFondeador").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Solicitud") IsNot Nothing) Then Me.Solicitud = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Solicitud").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SubEstado") IsNot Nothing) Then Me.SubEstado = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SubEstado").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SubEstadoPR") IsNot Nothing) Then Me.SubEstadoPR = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SubEstadoPR").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/PGCodigo") IsNot Nothing) Then Me.PGCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/PGCodigo").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo") IsNot Nothing) Then Me.OFCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros") IsNot Nothing) Then Me.Parametros = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/KAsociada") IsNot Nothing) Then Me.KAsociada = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/KAsociada").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Comercial") IsNot Nothing) Then Me.Comercial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Comercial").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros") IsNot Nothing) Then Me.Parametros = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Comercial") IsNot Nothing) Then Me.Comercial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Comercial").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaCreacion") IsNot Nothing) Then Me.FechaCreacion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaCreacion").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaDesembolso") IsNot Nothing) Then Me.FechaDesembolso = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaDesembolso").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/CapitalSolicitado") IsNot Nothing) Then Me.CapitalSolicitado = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/CapitalSolicitado").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Descripcion") IsNot Nothing) Then Me.Descripcion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Descripcion").InnerText

        ' The debtor's document type and number come from the nested DEUDOR element, not from
        ' ENCABEZADO itself.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc") IsNot Nothing) Then Me.TDoc = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/NDoc") IsNot Nothing) Then Me.NDoc = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/NDoc").InnerText
        ' The XML element name differs from the member here and in the next few reads: Tipo feeds
        ' IdTipoPrestamo, Intereses feeds Interes and Valor feeds CapitalInicial.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Tipo") IsNot Nothing) Then Me.IdTipoPrestamo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Tipo").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Plazo") IsNot Nothing) Then Me.Plazo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Plazo").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses") IsNot Nothing) Then Me.Interes = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses").InnerText
        ' Fecha and FechaInicial both write FechaInicial. Because FechaInicial is read second, it
        ' overrides Fecha when both appear.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Fecha") IsNot Nothing) Then Me.FechaInicial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Fecha").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaInicial") IsNot Nothing) Then Me.FechaInicial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaInicial").InnerText
        ' CapitalInicial must be loaded before the status default just below, which tests it.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Valor") IsNot Nothing) Then Me.CapitalInicial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Valor").InnerText
        ' The late-payment value comes from the PRODUCTO section, not from the header.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/PRODUCTO/Mora") IsNot Nothing) Then Me.IMora = xmlDoc.SelectSingleNode("/PRESTAMO/PRODUCTO/Mora").InnerText
        ' Sets the default status only when the capital is positive and no IdEstado element
        ' existed. For example, with Valor 500000 and no IdEstado, gsIdEstado becomes ACTIVO. With
        ' Valor 0, or with any IdEstado element present, gsIdEstado keeps its previous value. And
        ' evaluates both sides.
        If (Me.CapitalInicial > 0 And bTieneIdEstado = False) Then Me.gsIdEstado = "ACTIVO"
        ' The element name estadopago is lower-case. XPath matching is case-sensitive, so
        ' EstadoPago would not be found.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/estadopago") IsNot Nothing) Then Me.gsEstadoPago = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/estadopago").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TAmortizacion") IsNot Nothing) Then Me.gsTipoAmortizacion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TAmortizacion").InnerText
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasVencidos") IsNot Nothing) Then Me.glDiasVencidos = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasVencidos").InnerText

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo") IsNot Nothing) Then Me.OFCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText


        ' Resetting to empty first means a document without TDocEmpresa leaves an empty string,
        ' not a value from an earlier load. The text is trimmed when present.
        Me.gsTDocEmpresa = String.Empty
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocEmpresa") IsNot Nothing) Then Me.gsTDocEmpresa = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocEmpresa").InnerText.Trim()

        ' Same reset-then-read rule as the company document type: a missing NDocEmpresa yields an
        ' empty string, and the text is trimmed when present.
        Me.gsNDocEmpresa = String.Empty
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocEmpresa") IsNot Nothing) Then Me.gsNDocEmpresa = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocEmpresa").InnerText.Trim()

        ' The payment methodology is replaced only by non-empty text. An empty or missing element
        ' keeps whatever the member held before.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/MetodologiaPagoFond") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/MetodologiaPagoFond").InnerText <> "") Then
                Me.MetodologiaPagoFond = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/MetodologiaPagoFond").InnerText
            End If

        End If
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/CuentaRecaudoFond") IsNot Nothing) Then Me.CuentaRecaudoFond = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/CuentaRecaudoFond").InnerText

        ' A fresh balances object is created on every call, so balances from a previous load are
        ' dropped. Every SALDOS read below writes into this instance and must come after this
        ' line.
        Me.goPSaldos = New PrestamosSdos()

        ' Three outcomes: a missing element leaves ValorCuotaCorriente unchanged, empty text sets
        ' it to 0, and any other text is assigned as is.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText <> "") Then
                Me.ValorCuotaCorriente = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText
            Else
                Me.ValorCuotaCorriente = 0
            End If
        End If

        ' Same three-way rule as the current installment: missing leaves the value unchanged,
        ' empty gives 0, otherwise the text is assigned.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal").InnerText <> "") Then
                Me.ValorCuotaTotal = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal").InnerText
            Else
                Me.ValorCuotaTotal = 0
            End If
        End If


        '*SALDO POR FONDEADOR
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadas") IsNot Nothing) Then
            ' Each SALDOS figure follows one pattern. A missing element leaves the new object's
            ' default, empty text gives 0, and other text goes through CDec, which throws on text
            ' it cannot parse as a number.
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadas").InnerText <> "") Then
                Me.goPSaldos.Cpagadas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadas").InnerText)
            Else
                Me.goPSaldos.Cpagadas = 0
            End If
        End If

        ' SCAA, SCAAV, SCAS, SCAI and SCAK are separate elements, each written to the property of
        ' the same name using the same missing/empty/number rule.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAA") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAA").InnerText <> "") Then
                Me.goPSaldos.SCAA = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAA").InnerText)
            Else
                Me.goPSaldos.SCAA = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAAV") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAAV").InnerText <> "") Then
                Me.goPSaldos.SCAAV = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAAV").InnerText)
            Else
                Me.goPSaldos.SCAAV = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAS") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAS").InnerText <> "") Then
                Me.goPSaldos.SCAS = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAS").InnerText)
            Else
                Me.goPSaldos.SCAS = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAI") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAI").InnerText <> "") Then
                Me.goPSaldos.SCAI = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAI").InnerText)
            Else
                Me.goPSaldos.SCAI = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAK") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAK").InnerText <> "") Then
                Me.goPSaldos.SCAK = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAK").InnerText)
            Else
                Me.goPSaldos.SCAK = 0
            End If
        End If


        ' SaldoAFavor follows the same decimal rule. For example, empty text gives 0 and "1500.50"
        ' gives the decimal 1500.50 under the current culture's number format.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoAFavor") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoAFavor").InnerText <> "") Then
                Me.goPSaldos.SaldoAFavor = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoAFavor").InnerText)
            Else
                Me.goPSaldos.SaldoAFavor = 0
            End If
        End If

        ' Unlike the numeric balances, the last payment date is assigned without an empty-text
        ' check, so an empty element stores empty text.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/FechaUltimoPago") IsNot Nothing) Then
            Me.goPSaldos.FechaUltimoPago = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/FechaUltimoPago").InnerText
        End If

        ' Capital balance, read with the same missing/empty/CDec rule as the other figures.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoCapital") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoCapital").InnerText <> "") Then
                Me.goPSaldos.SaldoCapital = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoCapital").InnerText)
            Else
                Me.goPSaldos.SaldoCapital = 0
            End If
        End If

        ' Overdue installment count, converted with CDec like the amounts.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cvencidas") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cvencidas").InnerText <> "") Then
                Me.goPSaldos.Cvencidas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cvencidas").InnerText)
            Else
                Me.goPSaldos.Cvencidas = 0
            End If
        End If

        ' XPath is case-sensitive, so this Cpagadas is a different element from the CPagadas read
        ' earlier. Both write goPSaldos.Cpagadas, and this later read wins when both exist.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cpagadas") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cpagadas").InnerText <> "") Then
                Me.goPSaldos.Cpagadas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cpagadas").InnerText)
            Else
                Me.goPSaldos.Cpagadas = 0
            End If
        End If

        ' Accrued installments, same missing/empty/number rule.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Ccausadas") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Ccausadas").InnerText <> "") Then
                Me.goPSaldos.Ccausadas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Ccausadas").InnerText)
            Else
                Me.goPSaldos.Ccausadas = 0
            End If
        End If

        ' Overdue capital, same rule as the other figures.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CapitalVencido") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CapitalVencido").InnerText <> "") Then
                Me.goPSaldos.CapitalVencido = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CapitalVencido").InnerText)
            Else
                Me.goPSaldos.CapitalVencido = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCActual") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCActual").InnerText <> "") Then
                Me.goPSaldos.SCActual = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCActual").InnerText)
            Else
                Me.goPSaldos.SCActual = 0
            End If
        End If

        ' AVPAGADO, KPAGADO, IPAGADO, SPAGADO and APAGADO are each converted with CDec, and empty
        ' text becomes 0.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/AVPAGADO") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/AVPAGADO").InnerText <> "") Then
                Me.goPSaldos.AVPAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/AVPAGADO").InnerText)
            Else
                Me.goPSaldos.AVPAGADO = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/KPAGADO") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/KPAGADO").InnerText <> "") Then
                Me.goPSaldos.KPAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/KPAGADO").InnerText)
            Else
                Me.goPSaldos.KPAGADO = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IPAGADO") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IPAGADO").InnerText <> "") Then
                Me.goPSaldos.IPAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IPAGADO").InnerText)
            Else
                Me.goPSaldos.IPAGADO = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SPAGADO") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SPAGADO").InnerText <> "") Then
                Me.goPSaldos.SPAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SPAGADO").InnerText)
            Else
                Me.goPSaldos.SPAGADO = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/APAGADO") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/APAGADO").InnerText <> "") Then
                Me.goPSaldos.APAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/APAGADO").InnerText)
            Else
                Me.goPSaldos.APAGADO = 0
            End If
        End If

        ' IMTOTAL and ISTOTAL close the balance block with the same rule.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IMTOTAL") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IMTOTAL").InnerText <> "") Then
                Me.goPSaldos.IMTOTAL = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IMTOTAL").InnerText)
            Else
                Me.goPSaldos.IMTOTAL = 0
            End If
        End If

        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/ISTOTAL") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/ISTOTAL").InnerText <> "") Then
                Me.goPSaldos.ISTOTAL = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/ISTOTAL").InnerText)
            Else
                Me.goPSaldos.ISTOTAL = 0
            End If
        End If

        ' gsOFCodigo differs from the OFCodigo member read above: empty text stores Nothing here
        ' instead of an empty string, and a missing element leaves it unchanged.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo") IsNot Nothing) Then
            If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText <> "") Then
                Me.gsOFCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText
            Else
                Me.gsOFCodigo = Nothing
            End If
        End If

        ' Built even when the document has no SOLIDARIOS rows. Each co-signer name lookup below
        ' goes through this instance.
        Dim oFRNLorrinix As FRNLorrinix = New FRNLorrinix(Me.gsIdLorrinix)

        ' Co-signers are rewritten as a new XML string with different element names. With no rows
        ' the result is just the empty SOLIDARIOS wrapper.
        Dim lsResultado As String = "<SOLIDARIOS>"

        ' When no Row matches, the loop runs zero times and only the wrapper is produced.
        If (xmlDoc.SelectNodes("/PRESTAMO/ENCABEZADO/SOLIDARIOS/Row") IsNot Nothing) Then
            Dim lxmlNodeList As System.Xml.XmlNodeList = xmlDoc.SelectNodes("/PRESTAMO/ENCABEZADO/SOLIDARIOS/Row")
            Dim node As System.Xml.XmlNode
            For Each node In lxmlNodeList
                ' Each value is passed through SecurityElement.Escape, which turns characters such
                ' as <, & and quotes into entities so the concatenated string stays well-formed
                ' XML.
                lsResultado = lsResultado & "<Row>"
                If (node.SelectSingleNode("TDoc") IsNot Nothing) Then
                    lsResultado = lsResultado & "<TipoDoc>" & System.Security.SecurityElement.Escape(node.SelectSingleNode("TDoc").InnerText) & "</TipoDoc>"
                End If

                ' Starts empty so that a Nombre element is written for every row, even when no
                ' name can be found.
                Dim lsNombre As String = String.Empty
                'aqi buscar el nombre 
                Try
                    ' A lookup is attempted only when both TDoc and NDoc exist. Any exception in
                    ' the block, including reading Nombre from a lookup that returned Nothing, is
                    ' caught, and the row is still written with an empty name.
                    If (node.SelectSingleNode("TDoc") IsNot Nothing AndAlso node.SelectSingleNode("NDoc") IsNot Nothing) Then
                        'busca nombre
                        If (node.SelectSingleNode("TDoc").InnerText.Equals("1")) Then
                            ' The key is trimmed TDoc, a dash, then trimmed NDoc, e.g. TDoc 1 and
                            ' NDoc 80123 give 1-80123. Only TDoc text exactly equal to 1 uses this
                            ' lookup; the comparison uses the untrimmed text.
                            Dim lPersona As Persona = CType(oFRNLorrinix.empresa_get_PersonaxIDN(node.SelectSingleNode("TDoc").InnerText.Trim + "-" + node.SelectSingleNode("NDoc").InnerText.Trim, Me.gsIdLorrinix), Persona)
                            lsNombre = lPersona.Nombre
                        Else
                            ' Every other document type, e.g. TDoc 3 with NDoc 900, sends key
                            ' 3-900 to the general lookup instead.
                            Dim lPersona As Persona = CType(oFRNLorrinix.empresa_getPersonaJGeneral(node.SelectSingleNode("TDoc").InnerText.Trim + "-" + node.SelectSingleNode("NDoc").InnerText.Trim, Me.gsIdLorrinix), Persona)
                            lsNombre = lPersona.Nombre
                        End If


                    End If


                Catch ex As Exception

                End Try
                ' Output order inside a Row is fixed: TipoDoc, Nombre, Documento, IdUsuario, Tipo,
                ' CiuDocumento, Edad.
                lsResultado = lsResultado & "<Nombre>" & System.Security.SecurityElement.Escape(lsNombre) & "</Nombre>"
                ' NDoc is written twice, as Documento and as IdUsuario, with the same escaped
                ' value.
                If (node.SelectSingleNode("NDoc") IsNot Nothing) Then
                    lsResultado = lsResultado & "<Documento>" & System.Security.SecurityElement.Escape(node.SelectSingleNode("NDoc").InnerText) & "</Documento>"
                    lsResultado = lsResultado & "<IdUsuario>" & System.Security.SecurityElement.Escape(node.SelectSingleNode("NDoc").InnerText) & "</IdUsuario>"
                End If

                ' Tipo, CiuDocumento and Edad are copied only when present; a missing element
                ' produces no empty tag.
                If (node.SelectSingleNode("Tipo") IsNot Nothing) Then
                    lsResultado = lsResultado & "<Tipo>" & System.Security.SecurityElement.Escape(node.SelectSingleNode("Tipo").InnerText) & "</Tipo>"
                End If
                If (node.SelectSingleNode("CiuDocumento") IsNot Nothing) Then
                    lsResultado = lsResultado & "<CiuDocumento>" & System.Security.SecurityElement.Escape(node.SelectSingleNode("CiuDocumento").InnerText) & "</CiuDocumento>"
                End If

                If (node.SelectSingleNode("Edad") IsNot Nothing) Then
                    lsResultado = lsResultado & "<Edad>" & System.Security.SecurityElement.Escape(node.SelectSingleNode("Edad").InnerText) & "</Edad>"
                End If
                ' For example, a row with TDoc 1 and NDoc 80123 and nothing else becomes Row,
                ' TipoDoc 1, Nombre (looked-up or empty), Documento 80123, IdUsuario 80123, closed
                ' by /Row.
                lsResultado = lsResultado & "</Row>"
            Next
        End If

        ' Closes the wrapper after all rows, so the string is complete before it is stored.
        lsResultado = lsResultado & "</SOLIDARIOS>"

        ' The whole co-signer block is kept as one string. No XML object is stored.
        Me.gsSolidarios = lsResultado
        '###########ADICION POR LA RELACION FONDEADOR RECAUDO
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/TDoc") IsNot Nothing) Then Me.gsTDocFondeador = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/TDoc").InnerText
        ' The funder's document type replaces the member, but the document number is appended to
        ' whatever gsNDocFondeador already holds.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/NDoc") IsNot Nothing) Then Me.gsNDocFondeador = Me.gsNDocFondeador + xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/NDoc").InnerText

        ' gsComercial is set only when both COMERCIAL parts exist, as TDoc, a dash, then NDoc
        ' without trimming, e.g. 1-5566. With only one part present the member keeps its previous
        ' value.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/TDoc") IsNot Nothing AndAlso xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/NDoc") IsNot Nothing) Then
            Me.gsComercial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/TDoc").InnerText
            Me.gsComercial = Me.gsComercial + "-"
            Me.gsComercial = Me.gsComercial + xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/NDoc").InnerText
        End If
        ' Assigns the member of this class directly; Me is implied.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasIncorporacion") IsNot Nothing) Then
            DiasIncorporacion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasIncorporacion").InnerText
        End If
        ' The text is appended to the current MetodoIncorporacion, not assigned over it.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/MetodoIncorporacion") IsNot Nothing) Then
            MetodoIncorporacion = MetodoIncorporacion + xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/MetodoIncorporacion").InnerText
        End If

        ' OuterXml keeps the CONDICIONES element's own tags and children. That markup is appended
        ' to gsCondiciones.
        If (xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Condiciones/CONDICIONES") IsNot Nothing) Then
            Me.gsCondiciones = Me.gsCondiciones + xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Condiciones/CONDICIONES").OuterXml
        End If
        ' The path is relative to the document element, so it finds ENCABEZADO under whatever the
        ' root is named. The absolute paths above require the root to be PRESTAMO.
        If (xmlDoc.DocumentElement.SelectSingleNode("ENCABEZADO/PRESTAMOSCARGOS") IsNot Nothing) Then
            Dim prestamocargos As PrestamosCargos
            Dim node As System.Xml.XmlNode
            ' Every child node is treated as one charge. Each must carry attributes, because the
            ' reads below index them directly.
            For Each node In xmlDoc.DocumentElement.SelectSingleNode("ENCABEZADO/PRESTAMOSCARGOS").ChildNodes
                prestamocargos = New PrestamosCargos()
                ' GetNamedItem returns Nothing for a missing attribute, so a charge lacking
                ' NOMBRE, TIPOCARGO, FININCLUIDO, VALORCARGO or VALOR throws when .Value is read.
                prestamocargos.Nombre = node.Attributes.GetNamedItem("NOMBRE").Value
                prestamocargos.TipoCargo = node.Attributes.GetNamedItem("TIPOCARGO").Value
                prestamocargos.FinIncluido = node.Attributes.GetNamedItem("FININCLUIDO").Value
                prestamocargos.ValorCargo = node.Attributes.GetNamedItem("VALORCARGO").Value
                ' Only VALOR is converted explicitly, with CDbl, which throws on non-numeric text.
                ' The other attributes are assigned as their raw strings.
                prestamocargos.Valor = CDbl(node.Attributes.GetNamedItem("VALOR").Value)
                ' Charges are appended to oPrestamosCargos as it stands. This method does not
                ' clear the collection first.
                oPrestamosCargos.Add(prestamocargos)
            Next
        End If

    End Sub


End Class
