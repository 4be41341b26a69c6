' Wraps cash postings, loan queries, file listings, portfolio reports and funder maintenance as
' methods that build a helper object or SQL text from the shared gsConexion and gsIdKatios
' settings, then return that helper's XML or scalar result. The main flow is caja_CRCFPagoCuotaV1.
' It reads category account codes and a PAGO/PROPIO transaction template from an installment XML.
' For each installment with a positive total, it builds a small XML document and hands it to a
' Caja object as a payment or a collection. It then merges each returned TRANSACCION node into one
' RESPUESTA reply and stops at the first error. The report and funder methods compose
' stored-procedure calls or SELECT statements and run them through GSQL.
Imports System.Xml
Imports PrisaDex
Imports ElraZo
Imports System.Security.Cryptography
Imports KTSSIPAP

Partial Public Class FRNKatios

#Region "Caja"

#Region "Listado"
    ''' <summary>
    ''' Posts every /CUOTAAPAGAR/Cuota whose Total is above zero through a new Caja object, using
    ''' CREgresoPagoCuota when isTipo is PAGO and CRIngresoPagoCuota when it is RECAUDO. The idTotal
    ''' and isDescripcion arguments are overwritten for each installment. Installments are posted in
    ''' document order, and the first failing reply is returned at once, so installments posted
    ''' before it remain posted.
    ''' </summary>
    Public Function caja_CRCFPagoCuotaV1(idfecha As Date, isBeneficiario As String, isDescripcion As String, ixCategoria As XmlDocument, idTotal As Double, isCuentaOrigen As String, isDato1 As String, isDato2 As String, isTipo As String) As XmlDocument

        Dim ox As XmlDocument
        Dim CajaX As XmlDocument

        Dim ListaCuentas_ As ListaCuentas
        Dim sCuentaCapital As String
        Dim sCuentaInteres As String
        Dim sCuentaMora As String
        Dim sCuentaSeguro As String
        Dim sCuentaOtros As String
        Dim CajaAuto As Caja
        Dim sXMLCajaGrande As String
        Dim xnodes As XmlNodeList
        Dim xnode As XmlNode
        Dim xsubnode As XmlNode
        Dim Doc As XmlDocument

        ox = New XmlDocument
        Doc = New XmlDocument

        ' One account list is shared by every Caja object created in the loop below.
        ListaCuentas_ = New ListaCuentas(gsConexion, gsIdKatios)

        '<!-- Las categorias deberian estar en configuracion -->

        sCuentaCapital = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Capital']").Attributes("Codigo").InnerText
        ' All five categories (Capital, Interes, Mora, Seguro, Otros) must exist under
        ' /CUOTAAPAGAR/Categorias with both Codigo and Memo attributes. A missing node makes
        ' SelectSingleNode return Nothing, and the attribute read then throws before anything is
        ' posted. Codigo is the account used for that component and Memo is its description.
        Dim sCuentaCapitalDescripcion = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Capital']").Attributes("Memo").InnerText

        sCuentaInteres = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Interes']").Attributes("Codigo").InnerText
        Dim sCuentaInteresDescripcion = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Interes']").Attributes("Memo").InnerText

        sCuentaMora = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Mora']").Attributes("Codigo").InnerText
        Dim sCuentaMoraDescripcion = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Mora']").Attributes("Memo").InnerText

        sCuentaSeguro = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Seguro']").Attributes("Codigo").InnerText
        Dim sCuentaSeguroDescripcion = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Seguro']").Attributes("Memo").InnerText

        sCuentaOtros = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Otros']").Attributes("Codigo").InnerText
        Dim sCuentaOtrosDescripcion = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Otros']").Attributes("Memo").InnerText


        '<!-- Las categorias deberian estar en configuracion -->
        Dim NTRX As XmlNode = ixCategoria.DocumentElement.SelectSingleNode("TRXS/TRX[@IDTRX='PAGO' and @TIPO='PROPIO']")
        ' IdPrestamo is read from the root element unconditionally. If it is absent, GetNamedItem
        ' returns Nothing and .Value throws.
        Dim idPrestamo As String = ixCategoria.DocumentElement.Attributes.GetNamedItem("IdPrestamo").Value
        ' If there is no PAGO transaction of TIPO PROPIO under TRXS, error 10003 is returned
        ' without posting anything. The same code is returned when that node has no TRX attribute.
        If Not NTRX Is Nothing Then
            If Not NTRX.Attributes.GetNamedItem("TRX") Is Nothing Then
                ' This transaction identifier is only forwarded in the RECAUDO branch.
                Dim TRX = NTRX.Attributes.GetNamedItem("TRX").Value

                xnodes = ixCategoria.SelectNodes("/CUOTAAPAGAR/Cuota")

                ' The reply starts as a success and changes only when a Caja call reports an
                ' error.
                ox.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TRANSACCION EXITOSA</DESCRIPCION></RESPUESTA>")
                For Each xnode In xnodes
                    ' Total goes through Decimal using the current culture's number format. For
                    ' example, "150000.50" becomes 150000.5 under a culture whose decimal
                    ' separator is a dot. Installments with a zero or negative total are skipped
                    ' entirely and add no node to the reply.
                    idTotal = CDbl(CDec(xnode.Attributes("Total").InnerText))
                    If idTotal > 0 Then
                        '<!-- Captura los valores que se requieran para el proceso en arreglos de tres campos . Descripcion | Valor | Naturaleza -->
                        sXMLCajaGrande = "<RESPUESTA>"
                        Dim idValor As Decimal
                        ' Each child of the TRX template carries an OP attribute, a component
                        ' reference IDREF and, for VCUOTA, an account placeholder IDCTA. The
                        ' attributes OP and IDREF must be present, otherwise .Value throws.
                        For Each xsubnode In NTRX.ChildNodes


                            ' The value is reset for every template child, so an IDREF that
                            ' matches no case yields zero rather than the previous component's
                            ' amount.
                            idValor = 0
                            Dim Tipo As String = xsubnode.Attributes.GetNamedItem("OP").Value

                            Dim sNaturaleza As String = String.Empty
                            Dim sCuenta As String = String.Empty
                            Dim sDescripcion1 As String = xnode.Attributes.Item("Descripcion").InnerText
                            ' Maps the component to an account, an amount and a description. For a
                            ' Cuota with Interes="12000", an INTERES child gives the Interes
                            ' category Codigo, 12000 and that category's Memo. VCUOTA takes the
                            ' installment Total and resolves IDCTA, where @IdPrestamo means the
                            ' loan id and @IdDestino means isCuentaOrigen. Any other IDCTA, or any
                            ' other IDREF, leaves the account empty.
                            Select Case xsubnode.Attributes.GetNamedItem("IDREF").Value
                                Case "VCUOTA"
                                    Select Case xsubnode.Attributes.GetNamedItem("IDCTA").Value
                                        Case "@IdPrestamo"
                                            sCuenta = idPrestamo
                                        Case "@IdDestino"
                                            sCuenta = isCuentaOrigen
                                    End Select
                                    idValor = CDec(xnode.Attributes.Item("Total").InnerText)
                                Case "CAPITAL"
                                    sCuenta = sCuentaCapital
                                    idValor = CDec(xnode.Attributes.Item("Capital").InnerText)
                                    sDescripcion1 = sCuentaCapitalDescripcion
                                Case "INTERES"
                                    sCuenta = sCuentaInteres
                                    idValor = CDec(xnode.Attributes.Item("Interes").InnerText)
                                    sDescripcion1 = sCuentaInteresDescripcion
                                Case "MORA"
                                    sCuenta = sCuentaMora
                                    idValor = CDec(xnode.Attributes.Item("ValorMora").InnerText)
                                    sDescripcion1 = sCuentaMoraDescripcion
                                Case "SEGURO"
                                    sCuenta = sCuentaSeguro
                                    idValor = CDec(xnode.Attributes.Item("Seguro").InnerText)
                                    sDescripcion1 = sCuentaSeguroDescripcion

                            End Select
                            ' Runs one database lookup per template child to get the account's D
                            ' or C nature.
                            sNaturaleza = getNaturalezaCuenta(sCuenta)
                            If Tipo.Equals("CR") Then
                            Else
                            End If
                        Next
                        sXMLCajaGrande += "</RESPUESTA>"

                        ' Doc is reloaded on every pass, so the attributes appended below belong
                        ' only to the current installment.
                        Doc.LoadXml(sXMLCajaGrande)
                        ' ModeloVenta is copied from the root of the input XML onto the document
                        ' sent to Caja. If that attribute is missing, .Value throws.
                        Dim attr As XmlAttribute = Doc.CreateAttribute("ModeloVenta")
                        attr.Value = ixCategoria.DocumentElement.Attributes.GetNamedItem("ModeloVenta").Value
                        Doc.DocumentElement.Attributes.Append(attr)

                        attr = Doc.CreateAttribute("Tipo")
                        ' The installment's TIPO attribute is trimmed and sent as Tipo. This
                        ' attribute is required on every Cuota.
                        attr.Value = Trim(xnode.Attributes.Item("TIPO").InnerText)
                        Doc.DocumentElement.Attributes.Append(attr)

                        ' The caller's description is replaced by the installment's own trimmed
                        ' Descripcion.
                        isDescripcion = Trim(xnode.Attributes.Item("Descripcion").InnerText)
                        Dim Opt As String = isTipo
                        Select Case Opt
                            Case "PAGO"
                                ' A new Caja is created for each installment, but all of them
                                ' share ListaCuentas_. PAGO passes the caller's origin account.
                                ' RECAUDO instead passes the loan id and the template's TRX.
                                CajaAuto = New Caja(ListaCuentas_, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
                                CajaX = CajaAuto.CREgresoPagoCuota(idfecha, isBeneficiario, isDescripcion, Doc, idTotal, isCuentaOrigen, isDato1, isDato2)
                            Case "RECAUDO"
                                CajaAuto = New Caja(ListaCuentas_, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
                                CajaX = CajaAuto.CRIngresoPagoCuota(idfecha, isBeneficiario, isDescripcion, Doc, idTotal, idPrestamo, isDato1, isDato2, TRX)
                        End Select

                        ' Success is recognised only when the ERROR text is exactly "0".
                        If CajaX.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                            Dim xnewnode As XmlNode
                            xsubnode = CajaX.SelectSingleNode("/RESPUESTA/TRANSACCION")
                            ' The TRANSACCION node belongs to CajaX's document, so it must be
                            ' imported into ox before it can be appended. Cloning deeply keeps all
                            ' of its child nodes.
                            xnewnode = ox.ImportNode(xsubnode.CloneNode(True), True)
                            ox.DocumentElement.AppendChild(xnewnode)
                        Else
                            ox.SelectSingleNode("/RESPUESTA/ERROR").InnerText = CajaX.SelectSingleNode("/RESPUESTA/ERROR").InnerText
                            ' When the failing reply has no DESCRIPCION, the fixed text "No hay
                            ' Mensaje" is used instead.
                            If CajaX.SelectSingleNode("/RESPUESTA/DESCRIPCION") Is Nothing Then
                                ox.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = "No hay Mensaje"
                            Else
                                ox.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = CajaX.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText
                            End If
                            Return ox
                        End If

                    End If

                Next

            Else
                ox.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>DOC sin referenciar</DESCRIPCION></RESPUESTA>")
                Return ox
            End If
        Else
            ox.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>No existe pagos propios configurados</DESCRIPCION></RESPUESTA>")
            Return ox
        End If

        ' Reached after all installments are processed. The reply then holds one TRANSACCION per
        ' posted installment, or none if every Total was zero or less.
        Return ox

    End Function

    ''' <summary>
    ''' Returns D or C based on the first character of the account's Categoria in CUENTAS for the
    ''' current gsIdKatios. Leading digits 1, 5, 6, 7 and 8 give D, and 2, 4 and 9 give C. For
    ''' example, Categoria "410505" gives C. Single quotes in the account id are doubled before it
    ''' is embedded in the query.
    ''' </summary>
    Public Function getNaturalezaCuenta(ByVal isCuenta As String) As String
        Dim regs As Long
        Dim sError As String
        Dim sql As GSQL
        sql = New GSQL(gsConexion)

        getNaturalezaCuenta = sql.sql_SeleccionValor("Select  CASE WHEN SUBSTRING(Categoria, 1,1)='1' THEN 'D' " & _
                                     "WHEN SUBSTRING(Categoria, 1,1)='2' THEN 'C' " & _
                                     "WHEN SUBSTRING(Categoria, 1,1)='4' THEN 'C' " & _
                                     "WHEN SUBSTRING(Categoria, 1,1)='5' THEN 'D' " & _
                                     "WHEN SUBSTRING(Categoria, 1,1)='6' THEN 'D' " & _
                                     "WHEN SUBSTRING(Categoria, 1,1)='7' THEN 'D' " & _
                                     "WHEN SUBSTRING(Categoria, 1,1)='8' THEN 'D' " & _
                                     "WHEN SUBSTRING(Categoria, 1,1)='9' THEN 'C' " & _
                                     "      End FROM CUENTAS WHERE IDCUENTA='" & Replace(isCuenta, "'", "''") & "'  and IDKATIOS='" & gsIdKatios & "'", regs, sError)

    End Function

    ''' <summary>
    ''' Delegates a disbursement outflow to a new Caja built from the shared settings and returns
    ''' its XML reply unchanged.
    ''' </summary>
    Public Function caja_CREgresoDesembolso(ByVal idfecha As Date, ByVal isCuentaOrigen As String, ByVal isCuentaCredito As String, ByVal isDato1 As String, ByVal isDato2 As String) As XmlDocument

        Dim CajaGeneral As Caja
        Dim ListaCuentas_ As ListaCuentas
        ListaCuentas_ = New ListaCuentas(gsConexion, gsIdKatios)

        CajaGeneral = New Caja(ListaCuentas_, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        caja_CREgresoDesembolso = CajaGeneral.CREgresoDesembolso(idfecha, isCuentaOrigen, isCuentaCredito)

    End Function

    ''' <summary>
    ''' idValorAdicional is converted with CDec under the current culture, so a non-numeric string
    ''' throws before Caja is called.
    ''' </summary>
    Public Function caja_CRIngresoDesembolso(ByVal idfecha As Date, ByVal isCuentaCredito As String, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idValorAdicional As String) As XmlDocument

        Dim CajaGeneral As Caja
        Dim ListaCuentas_ As ListaCuentas
        ListaCuentas_ = New ListaCuentas(gsConexion, gsIdKatios)

        CajaGeneral = New Caja(ListaCuentas_, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        caja_CRIngresoDesembolso = CajaGeneral.CRIngresoDesembolso(idfecha, isCuentaCredito, isCuentaDestino, CDec(idValorAdicional))

    End Function

    ''' <summary>
    ''' Posts one installment payment with the caller's own category XML and total, without the
    ''' per-installment splitting done in caja_CRCFPagoCuotaV1.
    ''' </summary>
    Public Function caja_CREgresoPagoCuota(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As XmlDocument

        Dim CajaGeneral As Caja
        Dim ListaCuentas_ As ListaCuentas
        ListaCuentas_ = New ListaCuentas(gsConexion, gsIdKatios)

        CajaGeneral = New Caja(ListaCuentas_, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        caja_CREgresoPagoCuota = CajaGeneral.CREgresoPagoCuota(idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2)

    End Function

    ''' <summary>
    ''' Uses gsIdTrxCuota as the transaction identifier and passes isCuentaOrigen in the position
    ''' where caja_CRCFPagoCuotaV1 passes the loan id.
    ''' </summary>
    Public Function caja_CRIngresoPagoCuota(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As XmlDocument

        Dim CajaGeneral As Caja
        Dim ListaCuentas_ As ListaCuentas
        ListaCuentas_ = New ListaCuentas(gsConexion, gsIdKatios)

        CajaGeneral = New Caja(ListaCuentas_, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        caja_CRIngresoPagoCuota = CajaGeneral.CRIngresoPagoCuota(idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, gsIdTrxCuota)

    End Function

#End Region

#End Region

#Region "Credito"

	''' <summary>
	''' Loads the loan's XML through get_OPrestamoXML and builds a PRSTSM from its OuterXml. It sets
	''' the current user's document type and number, then returns that object's initial amortization
	''' schedule.
	''' </summary>
	Public Function prestamo_getAmortizacion(ByVal isIdPrestamo As String) As XmlDocument

		Dim oPresamo As PRSTSM
		Dim oXML As New XmlDocument
		Dim xPrestamo As New XmlDocument


		xPrestamo = Me.get_OPrestamoXML(isIdPrestamo, "", "1", False, "", True)

		oPresamo = New PRSTSM(gsIdKatios, "", "", "", xPrestamo.OuterXml, False, True, "", "", "", Nothing, False, "")
		oPresamo.TDoc = gsTDocUsuarioActual
		oPresamo.NDoc = gsUsuarioActual
		prestamo_getAmortizacion = oPresamo.getAmortizacionInicial()

	End Function

	''' <summary>
	''' Sets the user's document type, number and application before listing, because the listing
	''' runs with that context.
	''' </summary>
	Public Function prestamo_listado() As XmlDocument

		Dim oPrestamos As Prestamo
		Dim oXML As New XmlDocument

		oPrestamos = New Prestamo(gsConexion, gsIdKatios)
		oPrestamos.TDoc = gsTDocUsuarioActual
		oPrestamos.NDoc = gsUsuarioActual
		oPrestamos.Aplicacion = gsAplicacion

		prestamo_listado = oPrestamos.Listado

	End Function

	''' <summary>
	''' Unlike prestamo_listado, no user or application context is set before calling
	''' Listado_Clasificado.
	''' </summary>
	Public Function prestamo_listado_Clasificado() As XmlDocument

		Dim oPrestamos As Prestamo
		Dim oXML As New XmlDocument

		oPrestamos = New Prestamo(gsConexion, gsIdKatios)

		prestamo_listado_Clasificado = oPrestamos.Listado_Clasificado

	End Function


#End Region

#Region "Filesystem"
	''' <summary>
	''' The identifier is passed to the helper through its XPath property, together with type and
	''' product, before Lista runs.
	''' </summary>
	Public Function FileSystem_lista(ByVal isIdentificador As String, ByVal isTipo As String, ByVal isProducto As String) As XmlDocument

		Dim oFS As FileSystem
		Dim oXML As New XmlDocument

		oFS = New FileSystem(gsConexion, gsIdKatios)
		oFS.Tipo = isTipo
		oFS.Producto = isProducto
		oFS.XPath = isIdentificador
		FileSystem_lista = oFS.Lista()

	End Function
#End Region

#Region "Informes"
	''' <summary>
	''' iTipo is appended unquoted as an integer. For example, iIdKatios "A'B" with iTipo 2 produces
	''' SP_ResumenCarteraEdades 'A''B',2. This report reads its result through the explicit-XML
	''' variant, while the other reports use sql_SeleccionRegistrosXML.
	''' </summary>
	Public Function informes_ResumenCarteraEdades(ByVal iIdKatios As String, ByVal iTipo As Integer) As XmlDocument

		Dim regs As Long
		Dim sError As String
		Dim oXML As New XmlDocument
		Dim oSQL As GSQL
		Dim Globales_ As Globales
		oSQL = New GSQL(gsConexion)
		Globales_ = Globales.GetInstance

		Dim sSQL As String = "SP_ResumenCarteraEdades '" & Replace(iIdKatios, "'", "''") & "'," & CStr(iTipo)
		oXML = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, regs, sError)

		Return oXML

	End Function

	''' <summary>
	''' Runs the status summary procedure for the given iIdKatios rather than the session's
	''' gsIdKatios.
	''' </summary>
	Public Function informes_ResumenCarteraXEstados(ByVal iIdKatios As String) As XmlDocument

		Dim regs As Long
		Dim sError As String
		Dim oXML As New XmlDocument
		Dim oSQL As GSQL
		Dim Globales_ As Globales
		oSQL = New GSQL(gsConexion)
		Globales_ = Globales.GetInstance

		Dim sSQL As String = "SP_ResumenCarteraXEstados '" & Replace(iIdKatios, "'", "''") & "'"
		oXML = oSQL.sql_SeleccionRegistrosXML(sSQL, regs, sError)

		Return oXML

	End Function

	''' <summary>
	''' Runs the installment summary procedure for the given iIdKatios.
	''' </summary>
	Public Function informes_ResumenCarteraXCuotas(ByVal iIdKatios As String) As XmlDocument

		Dim regs As Long
		Dim sError As String
		Dim oXML As New XmlDocument
		Dim oSQL As GSQL
		Dim Globales_ As Globales
		oSQL = New GSQL(gsConexion)
		Globales_ = Globales.GetInstance

		Dim sSQL As String = "SP_ResumenCarteraXCuotas '" & Replace(iIdKatios, "'", "''") & "'"
		oXML = oSQL.sql_SeleccionRegistrosXML(sSQL, regs, sError)

		Return oXML

	End Function

	''' <summary>
	''' Runs the in-process credit summary procedure for the given iIdKatios.
	''' </summary>
	Public Function informes_ResumenCreditosEnTramite(ByVal iIdKatios As String) As XmlDocument

		Dim regs As Long
		Dim sError As String
		Dim oXML As New XmlDocument
		Dim oSQL As GSQL
		Dim Globales_ As Globales
		oSQL = New GSQL(gsConexion)
		Globales_ = Globales.GetInstance

		Dim sSQL As String = "SP_ResumenCreditosEnTramite '" & Replace(iIdKatios, "'", "''") & "'"
		oXML = oSQL.sql_SeleccionRegistrosXML(sSQL, regs, sError)

		Return oXML

	End Function

#End Region

#Region "Fondeadores"

	''' <summary>
	''' Queries through the connection returned by getEmpresaBDat, not gsConexion. The first row is
	''' a placeholder with an empty Valor and the text SELECCIONE, produced once per Katios row
	''' matching gsIdKatios. Each custodian with a Personas record follows as "TDoc-NDoc" plus the
	''' person's Nombres, returned as typed FOR XML AUTO output.
	''' </summary>
	Public Function get_Custodios() As XmlDocument
		Dim regs As Long
		Dim oSql As GSQL
		Dim sSQL As String
		Dim xXML As XmlDocument
		Dim sError As String
        Dim empresaBDat As String = getEmpresaBDat()

        oSql = New GSQL(empresaBDat)
        xXML = New XmlDocument

        sSQL = "SELECT '' AS Valor, 'SELECCIONE' AS Descripcion FROM Katios WHERE IdKatios = '" & gsIdKatios & "' UNION ALL "
        sSQL += "SELECT CUS.TDoc + '-' + CUS.NDoc AS Valor, PER.Nombres AS Descripcion" &
                " FROM Custodios CUS WITH(NOLOCK)" &
                " INNER JOIN Personas per WITH(NOLOCK) ON CUS.IdKatios = PER.IdKatios AND CUS.TDoc = PER.TDoc AND Cus.NDoc = PER.NDoc" &
                " WHERE CUS.IdKatios = '" & gsIdKatios & "'" &
                " FOR XML AUTO, TYPE"

        xXML = oSql.sql_SeleccionRegistrosXML(sSQL, regs, sError)

        Return xXML
	End Function

	''' <summary>
	''' Builds the same placeholder-plus-list shape as get_Custodios, but over SubFondeadores.
	''' Descriptions come from SF.Nombre, and the join to Personas keeps only sub-funders that have
	''' a person record.
	''' </summary>
	Public Function get_subfodeadores() As XmlDocument
		Dim regs As Long
		Dim oSql As GSQL
		Dim sSQL As String
		Dim xXML As XmlDocument
		Dim sError As String
        Dim empresaBDat As String = getEmpresaBDat()

        oSql = New GSQL(empresaBDat)
        xXML = New XmlDocument

        sSQL = "SELECT '' AS Valor, 'SELECCIONE' AS Descripcion FROM Katios WHERE IdKatios = '" & gsIdKatios & "' UNION ALL "
        sSQL += "SELECT SF.TDoc + '-' + SF.NDoc AS Valor, SF.Nombre AS Descripcion" &
                " FROM SubFondeadores SF WITH(NOLOCK)" &
                " INNER JOIN Personas per WITH(NOLOCK) ON SF.IdKatios = PER.IdKatios AND SF.TDoc = PER.TDoc AND SF.NDoc = PER.NDoc" &
                " WHERE SF.IdKatios = '" & gsIdKatios & "'" &
                " FOR XML AUTO, TYPE"

        xXML = oSql.sql_SeleccionRegistrosXML(sSQL, regs, sError)

        Return xXML
	End Function


	''' <summary>
	''' Returns one more than the number of ProyVentas rows with a non-null CTIVO for this funder
	''' created today. Today is compared as a yyyy-mm-dd string (style 120), so three such rows
	''' today give 4.
	''' </summary>
	Public Function getRemesaFondeador(ByVal nDocFond As String, ByVal tDocF As String) As String
		Dim regs As Long
		Dim oSql As GSQL
		Dim sSQL As String
		Dim sError As String = ""
		oSql = New GSQL(gsConexion)

		sSQL = "SELECT COUNT(CTIVO)+1 FROM ProyVentas WHERE NDocF='" & Replace(nDocFond, "'", "''") & "' AND TDOCF='" & Replace(tDocF, "'", "''") & "' AND FCreacion=convert(varchar(10), GETDATE(), 120)"
		getRemesaFondeador = oSql.sql_SeleccionValor(sSQL, regs, sError)

	End Function

	''' <summary>
	''' Builds one SP_UPDFondeador call and returns the executor's result as a string. Empty
	''' fdSaldo, idcuentafr and idCuentaFR2 become "0". Commas are stripped from fdSaldo, so
	''' "1,250,000" is sent as 1250000. habiles, aplicaiva and iseguro are embedded unquoted, and
	''' fecha is converted to text by implicit conversion. The class field Idkatios is used as the
	''' first argument.
	''' </summary>
	Public Function fondeador_upd(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As Byte, ByVal idcuentafr As String, ByVal aplicaiva As Byte, ByVal iseguro As Byte, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal xParametros As XmlDocument) As String

		Dim regs As Long
		Dim oGlobales As Globales
		Dim sRet As String
		Dim xResp As New XmlDocument
		Dim xPick As New XmlDocument
		Dim oSql As GSQL
		Dim sError As String

		oSql = New GSQL(gsConexion)
		oGlobales = Globales.GetInstance

		If fdSaldo = "" Then
			fdSaldo = "0"
		End If

		If idcuentafr = "" Then
			idcuentafr = "0"
		End If

		If idCuentaFR2 = "" Then
			idCuentaFR2 = "0"
		End If

		sRet = "SP_UPDFondeador '" & Replace(Trim(Idkatios), "'", "''") & "','" & Replace(Trim(tdoc), "'", "''") & "','" & Replace(Trim(Ndoc), "'", "''") & "','" & _
		Replace(anualidad, "'", "''") & "','" & Replace(tasa, "'", "''") & "','" & Replace(freserva, "'", "''") & "'," & CStr(habiles) & "," & CStr(aplicaiva) & "," & _
		CStr(iseguro) & ",'" & Replace(Trim(nombre), "'", "''") & "','" & Replace(Trim(cargo), "'", "''") & "','" & Replace(Trim(mail), "'", "''") & "','" & Replace(FRAval, "'", "''") & "','" & Replace(metodologia, "'", "''") & "','" & Replace(cuenta, "'", "''") & "','" & fecha & "','" & Replace(freserva2, "'", "''") & "','" & Replace(idcuentafr, "'", "''") & "','" & Replace(idCuentaFR2, "'", "''") & "','" & Replace(fdSaldo.Replace(",", ""), "'", "''") & "','" & Replace(aplicaXMilContable, "'", "''") & "','" & Replace(FDPlantillas, "'", "''") & "', '" & Replace(FDPlantillasN1, "'", "''") & "', '" & Replace(idtf, "'", "''") & "', '" & Replace(DFechaLimite, "'", "''") & "', '" & Replace(sTipoCtivo, "'", "''") & "', '" & Replace(sValidaciones, "'", "''") & "','" & Replace(sCondOperaciones, "'", "''") & "','" & CStr(sARecompraParcial) & "'"

		' The four optional values come from xParametros and are appended in a fixed order:
		' ESTADO, METOCON, TIPOFON, CUOTOT. Missing ones default to 0, 1, 1 and 0 respectively.
		' The procedure's argument order depends on this sequence.
		If Not xParametros.SelectSingleNode("/RESPUESTA/ESTADO") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/ESTADO").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'" + CStr(0) + "'"
		End If

		If Not xParametros.SelectSingleNode("/RESPUESTA/METOCON") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/METOCON").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'" + CStr(1) + "'"
		End If

		If Not xParametros.SelectSingleNode("/RESPUESTA/TIPOFON") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/TIPOFON").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'" + CStr(1) + "'"
		End If

		If Not xParametros.SelectSingleNode("/RESPUESTA/CUOTOT") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/CUOTOT").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'0'"
		End If


		fondeador_upd = CStr(oSql.SQL_EjecutaSentencia(sRet, regs, sError))

	End Function

	''' <summary>
	''' Builds one SP_ADDFondeador call with the same argument layout as fondeador_upd. However,
	''' this signature takes mail before cargo and fecha before metodologia, while the procedure
	''' still receives nombre, cargo, mail and metodologia, cuenta, fecha in that order. Here
	''' fdSaldo keeps its value when empty, with only commas stripped.
	''' </summary>
	Public Function fondeador_add(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As Byte, ByVal idcuentafr As String, ByVal aplicaiva As Byte, ByVal iseguro As Byte, ByVal nombre As String, ByVal mail As String, ByVal cargo As String, ByVal FRAval As String, ByVal cuenta As String, ByVal fecha As Date, ByVal metodologia As String, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal xParametros As XmlDocument) As String

		Dim regs As Long
		Dim oGlobales As Globales
		Dim sRet As String
		Dim xResp As New XmlDocument
		Dim xPick As New XmlDocument
		Dim oSql As GSQL
		Dim sError As String

		oSql = New GSQL(gsConexion)
		oGlobales = Globales.GetInstance

		If idcuentafr = "" Then
			idcuentafr = CStr(0)
		End If

		If idCuentaFR2 = "" Then
			idCuentaFR2 = CStr(0)
		End If

		' A DFechaLimite that does not parse as a date is replaced by Date.MinValue as text, so
		' the CDate conversion inside the statement below does not throw.
		If Not IsDate(DFechaLimite) Then
			DFechaLimite = CStr(Date.MinValue)
		End If

		If Not IsDate(fecha) Then
			fecha = Date.MinValue
		End If

		sRet = "SP_ADDFondeador '" & Replace(Trim(Idkatios), "'", "''") & "','" & Replace(Trim(tdoc), "'", "''") & "','" & Replace(Trim(Ndoc), "'", "''") & "','" & _
		Replace(anualidad, "'", "''") & "','" & Replace(tasa, "'", "''") & "','" & Replace(freserva, "'", "''") & "'," & CStr(habiles) & "," & CStr(aplicaiva) & "," & _
		CStr(iseguro) & ",'" & Replace(Trim(nombre), "'", "''") & "','" & Replace(Trim(cargo), "'", "''") & "','" & Replace(Trim(mail), "'", "''") & "','" & Replace(FRAval, "'", "''") & "','" & Replace(metodologia, "'", "''") & "','" & Replace(cuenta, "'", "''") & "','" & fecha & "','" & Replace(freserva2, "'", "''") & "','" & Replace(idcuentafr, "'", "''") & "','" & Replace(idCuentaFR2, "'", "''") & "','" & Replace(fdSaldo.Replace(",", ""), "'", "''") & "','" & Replace(aplicaXMilContable, "'", "''") & "','" & Replace(FDPlantillas, "'", "''") & "', '" & Replace(FDPlantillasN1, "'", "''") & "', '" & Replace(idtf, "'", "''") & "', '" & CStr(CDate(DFechaLimite)) & "', '" & Replace(sTipoCtivo, "'", "''") & "','" & Replace(sValidaciones, "'", "''") & "','" & Replace(sCondOperaciones, "'", "''") & "','" & CStr(sARecompraParcial) & "'"

		' The same optional ESTADO, METOCON, TIPOFON and CUOTOT tail as fondeador_upd is appended
		' here, with the same defaults and order.
		If Not xParametros.SelectSingleNode("/RESPUESTA/ESTADO") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/ESTADO").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'" + CStr(0) + "'"
		End If

		If Not xParametros.SelectSingleNode("/RESPUESTA/METOCON") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/METOCON").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'" + CStr(1) + "'"
		End If

		If Not xParametros.SelectSingleNode("/RESPUESTA/TIPOFON") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/TIPOFON").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'" + CStr(1) + "'"
		End If

		If Not xParametros.SelectSingleNode("/RESPUESTA/CUOTOT") Is Nothing Then
			sRet = sRet + ",'" + Replace(xParametros.SelectSingleNode("/RESPUESTA/CUOTOT").InnerText, "'", "''") + "'"
		Else
			sRet = sRet + ",'0'"
		End If

		fondeador_add = CStr(oSql.SQL_EjecutaSentencia(sRet, regs, sError))

	End Function

#End Region

End Class
