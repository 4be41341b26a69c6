Imports PrisaDex
Imports System.Globalization
Public Class ListaCuentas
    ''' <summary>
    ''' Code and running sum pair. Arrays of it are indexed as (slot, interval). AdicionarTotales
    ''' fills the slots of each interval column in the order codes first arrive, and treats lCodigo
    ''' = 0 as the first free slot. A real code of 0 therefore cannot be told apart from an empty
    ''' slot.
    ''' </summary>
    Public Structure gstTotales
        Dim lCodigo As Long
        Dim dValor As Decimal
    End Structure
    ''' <summary>
    ''' Holds 601 accounts (indexes 0 to 600). Only the prefix 0 to giCantidadCuentas - 1 is filled,
    ''' and every loop in the class reads only that prefix.
    ''' </summary>
    Dim goCuenta(600) As Cuenta
    Dim gsConexion As String
    Dim gsIdKatios As String
    ''' <summary>
    ''' Set only by the loading constructor, to the IdCuenta of an account whose Nombre is exactly
    ''' "Diferencia en Cambio". If several match, the last one loaded wins. If none match, it stays
    ''' Nothing.
    ''' </summary>
    Dim gsDifCambio As String
    ''' <summary>
    ''' Number of filled slots in goCuenta. It is also the index where the next account is stored.
    ''' </summary>
    Dim giCantidadCuentas As Integer
    ''' <summary>
    ''' The setter writes the count directly and does not touch goCuenta. A value above the number
    ''' of filled slots makes the scanning loops reach Nothing entries.
    ''' </summary>
    Public Property CantidadCuentas As Integer
        Get
            Return giCantidadCuentas
        End Get
        Set(value As Integer)
            giCantidadCuentas = value
        End Set
    End Property
    Public ReadOnly Property CuentaDifCambio As String
        Get
            Return gsDifCambio
        End Get

    End Property
    ''' <summary>
    ''' Reads one account from the database, not from goCuenta. Outside "CC" mode it filters by
    ''' Idkatios and IdCuenta. In "CC" mode it filters by IdCuenta alone when IdUser is empty,
    ''' otherwise by IdUsuario and IdCuenta. Every value goes through TextoSql before it is placed
    ''' between quotes.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal IdCuenta As String, Optional ByVal IdUser As String = "") As Cuenta
        Get
            Dim oXml As AdminXml
            Dim oSql As New GSQL(gsConexion)
            Dim sSql As String
            Dim sSql2 As String
            Dim xpath As String
            Dim xDoc As Xml.XmlDocument
            Dim oNodos As Xml.XmlNodeList
            Dim oNodo As Xml.XmlNode
            Dim Ex As Exception
            Dim aReg() As String

            ' Trim plus UCase makes the mode test ignore case and padding, so " cc " also selects
            ' the "CC" branches.
            If Trim(UCase(gsIdKatios)) <> "CC" Then
                sSql2 = "Select * from cuentas WITH(NOLOCK) where Idkatios = '" & TextoSql(gsIdKatios) & "' AND IdCuenta = '" & TextoSql(IdCuenta) & "' for xml auto"
            Else
                If IdUser = "" Then
                    sSql2 = "Select * from cuentas WITH(NOLOCK) where  IdCuenta = '" & TextoSql(IdCuenta) & "' for xml auto"
                Else
                    sSql2 = "Select * from cuentas WITH(NOLOCK) where IdUsuario = '" & TextoSql(IdUser) & "' AND IdCuenta = '" & TextoSql(IdCuenta) & "' for xml auto"
                End If
            End If
            ' The result is read as an XML document whose cuentas rows sit under /RESPUESTA,
            ' because FOR XML AUTO names each element after the table.
            xDoc = oSql.sql_SeleccionRegistros(sSql2, 0, "")
            xpath = "/RESPUESTA/cuentas"
            oNodos = xDoc.DocumentElement.SelectNodes(xpath)
            oXml = New AdminXml(xDoc)
            ' The connection is closed before any Cuenta is built, so each Cuenta gets only the
            ' connection string. Errors raised while closing are swallowed.
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch Ex
            End Try


            ' Returning inside For Each yields the first cuentas node. The query has no ORDER BY,
            ' so when several rows match, which one is returned is not fixed. With no rows the
            ' loop is skipped and Nothing is returned.
            For Each oNodo In oNodos
                Return New Cuenta(oNodo, gsConexion)
            Next

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as Item, but it matches on Nombre. In "CC" mode it always filters by IdUsuario,
    ''' so an empty IdUser matches only rows whose IdUsuario is ''.
    ''' </summary>
    Public ReadOnly Property ObtenerCuentaxNombre(ByVal IsCuenta As String, Optional ByVal IdUser As String = "") As Cuenta
        Get
            Dim oXml As AdminXml
            Dim oSql As New GSQL(gsConexion)
            Dim sSql As String
            Dim sSql2 As String
            Dim xpath As String
            Dim xDoc As Xml.XmlDocument
            Dim oNodos As Xml.XmlNodeList
            Dim oNodo As Xml.XmlNode
            Dim aReg() As String

            If Trim(UCase(gsIdKatios)) <> "CC" Then
                sSql2 = "Select * from cuentas where Idkatios = '" & TextoSql(gsIdKatios) & "' AND Nombre = '" & TextoSql(IsCuenta) & "' for xml auto"
            Else

                sSql2 = "Select * from cuentas where IdUsuario = '" & TextoSql(IdUser) & "' AND Nombre = '" & TextoSql(IsCuenta) & "' for xml auto"
            End If

            xDoc = oSql.sql_SeleccionRegistros(sSql2, 0, "")

            xpath = "/RESPUESTA/cuentas"
            oNodos = xDoc.DocumentElement.SelectNodes(xpath)
            oXml = New AdminXml(xDoc)


            For Each oNodo In oNodos
                Return New Cuenta(oNodo, gsConexion)
            Next

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Linear scan of the loaded prefix. It returns the first index whose IdCuenta is equal, or -1.
    ''' ResumenPeriodo passes a Decimal here, which VB converts to text, so 1234D is compared as
    ''' "1234".
    ''' </summary>
    Public ReadOnly Property TraerIndiceCuenta(ByVal IdCuenta As String) As Integer
        Get
            Dim i As Integer

            For i = 0 To giCantidadCuentas - 1
                If goCuenta(i).IdCuenta = IdCuenta Then
                    Return i
                End If
            Next

            Return -1
        End Get
    End Property
    ''' <summary>
    ''' Sets LineaTotal and LineaFechaActual on the first loaded account whose Numero matches, and
    ''' returns 1. It returns 0 when no loaded account matches. Later matches are never touched.
    ''' </summary>
    Public Function ActualizarSaldoLinea(ByVal Numero As String, ByVal Total As Decimal, ByVal FechaActual As Date) As Integer
        Dim i As Integer

        For i = 0 To giCantidadCuentas - 1
            If goCuenta(i).Numero = Numero Then
                goCuenta(i).LineaTotal = Total
                goCuenta(i).LineaFechaActual = FechaActual
                Return 1
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Builds an empty list (count 0) without querying. Accounts are then appended through
    ''' AdicionarCuenta.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        MyBase.New()
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub
    ''' <summary>
    ''' Loads every account of isIdKatios, or in "CC" mode every account of isIdUsuario. Each row
    ''' becomes a Cuenta in document order, and the account that marks the exchange difference is
    ''' recorded along the way.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String, ByVal isIdUsuario As String)
        Dim sSql As String
        Dim xpath As String
        Dim xDoc As Xml.XmlDocument
        Dim oNodos As Xml.XmlNodeList
        Dim oNodo As Xml.XmlNode
        Dim oXml As AdminXml
        Dim oSql As New GSQL(isConexion)
        gsConexion = isConexion
        gsIdKatios = isIdKatios

        If Trim(UCase(isIdKatios)) <> "CC" Then
            sSql = "Select * from cuentas where Idkatios = '" & TextoSql(isIdKatios) & "' for xml auto"
        Else
            sSql = "Select * from cuentas where IdUsuario = '" & TextoSql(isIdUsuario) & "' for xml auto"
        End If

        xDoc = oSql.sql_SeleccionRegistros(sSql, 0, "")
        xpath = "/RESPUESTA/cuentas"

        oNodos = xDoc.DocumentElement.SelectNodes(xpath)
        ' The count must start at 0 because it doubles as the slot index used inside the loop.
        giCantidadCuentas = 0
        oXml = New AdminXml(xDoc)

        For Each oNodo In oNodos
            goCuenta(giCantidadCuentas) = New Cuenta(oNodo, gsConexion)

            ' Exact, case-sensitive comparison. Only this literal name fills gsDifCambio.
            If goCuenta(giCantidadCuentas).Nombre = "Diferencia en Cambio" Then
                gsDifCambio = goCuenta(giCantidadCuentas).IdCuenta
            End If

            ' Goes through the property, which is the same as incrementing giCantidadCuentas. This
            ' moves the next row to the following slot.
            CantidadCuentas = CantidadCuentas + 1
        Next

    End Sub
    ''' <summary>
    ''' Appends at slot giCantidadCuentas. The Finally block catches nothing, so a 602nd append
    ''' throws IndexOutOfRangeException. Because the increment comes after the store, the count
    ''' stays unchanged when that happens.
    ''' </summary>
    Public Sub AdicionarCuenta(ByVal Cuenta As Cuenta)
        Try
            goCuenta(giCantidadCuentas) = Cuenta
            giCantidadCuentas = giCantidadCuentas + 1
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns every NegGrupo row joined with its NegGrupoDetalle rows, ordered by IdGrupo, as XML.
    ''' It reads no state of the list. Errors while closing the connection are ignored.
    ''' </summary>
    Public Function CategoriasxNegocio() As Xml.XmlDocument

        Dim oSql As New GSQL(gsConexion)
        Dim sSql As String
        Dim oDoc As New Xml.XmlDocument
        Dim oXml As AdminXml
        sSql = "Select * from NegGrupo, NegGrupoDetalle where NegGrupo.IdGrupo=NegGrupoDetalle.IdGrupo order by NegGrupoDetalle.IdGrupo for xml auto"


        oDoc = oSql.sql_SeleccionRegistros(sSql, 0, "")

        Try
            oSql.closeConnection()
            oSql = Nothing
        Catch Ex As Exception

        End Try

        Return oDoc
    End Function


    ''' <summary>
    ''' Replays every OK movement of idCuenta for this Katios in effective-date order. It keeps a
    ''' weighted average cost and writes it to each Detalle row. For outflows it also posts the
    ''' value difference on the exchange difference account's detail in the same Diario. At the end
    ''' it stores the last cost in Cuentas.ultCosto and recomputes that account's balance. Any
    ''' failed statement throws with the message GSQL returned.
    ''' </summary>
    Public Function RecalculaCostos(ByVal idCuenta As String, ByVal idUser As String)

        Dim oSql As New GSQL(gsConexion)
        Dim sSql As String
        Dim oDoc As New Xml.XmlDocument
        Dim oXml As AdminXml

        Dim idCta As Long
        Dim sWhere As String
        Dim sError As String
        Dim nData As Decimal
        Dim nCantidad As Decimal
        Dim acumValor As Decimal
        Dim Tasa As Decimal
        Dim Valor As Decimal
        Dim idDetalle As Long
        Dim iddiario As Long
        Dim negativo As Decimal
        Dim saldocta As Decimal
        Dim ctaDifCambio As Cuenta
        Dim dValorPesos As Decimal
        Dim ctoPromNew As Decimal


        sSql = " SELECT     detalle.idDetalle, Diario.IdDiario, Diario.Valor as ValorPesos, Diario.Tasa, Diario.FechaEfectiva, Detalle.IdCuenta, Detalle.Valor, "
        sSql += " detalle.CtoPromedio"
        sSql += " FROM         Detalle INNER JOIN"
        ' The idTrxEstado and idcuenta conditions sit in the ON clause of an INNER JOIN, so they
        ' filter rows exactly as a WHERE would.
        sSql += " Diario ON Detalle.IdDiario = Diario.IdDiario and diario.idTrxEstado='OK' and detalle.idcuenta = '" & TextoSql(idCuenta) & "' INNER JOIN"
        sSql += " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta"
        sSql += " WHERE     (Detalle.IdKatios = '" & TextoSql(gsIdKatios) & "')"
        ' The date order matters because the average depends on the order of purchases and
        ' outflows. Reordering the rows changes every stored CtoPromedio.
        sSql += " ORDER BY Diario.FechaEfectiva for xml raw"
        oDoc = oSql.sql_SeleccionRegistros(sSql, 0, "")


        Dim xpath As String = "/RESPUESTA/row"
        Dim oNodos As Xml.XmlNodeList = oDoc.DocumentElement.SelectNodes(xpath)
        Dim oPadre As Xml.XmlNode
        Dim i As Integer
        Dim acumTasaPonderada As Decimal

        acumValor = 0
        acumTasaPonderada = 0

        ' Looked up once by name. When it is Nothing, the difference postings and the final
        ' balance recalculation are skipped.
        ctaDifCambio = ObtenerCuentaxNombre("Diferencia en Cambio", idUser)
        Dim calculado As Boolean
        ' acumValor is the quantity held before the current row. ctoPromNew starts at 0 (the
        ' Decimal default) and carries from row to row.
        For Each oPadre In oNodos
            Valor = CDec(oPadre.Attributes("Valor").InnerText)
            Tasa = CDec(oPadre.Attributes("Tasa").InnerText)

            idDetalle = CLng(oPadre.Attributes("idDetalle").InnerText)
            iddiario = CLng(oPadre.Attributes("IdDiario").InnerText)
            dValorPesos = CDec(oPadre.Attributes("ValorPesos").InnerText)

            If Valor > 0 Then
                ' New average = (held × old cost + bought × rate) / new holding. Example: holding
                ' 100 at 10, buy 50 at 12 gives (1000 + 600) / 150 = 10.6666…, rounded to
                ' 10.666667. A zero new holding throws DivideByZeroException.
                ctoPromNew = ((acumValor * ctoPromNew) + (Valor * Tasa)) / (acumValor + Valor)
                ctoPromNew = Math.Round(ctoPromNew, 6)

                ' InvariantCulture keeps "." as the decimal separator in the SQL literal whatever
                ' the thread culture. A comma separator would break the statement.
                sSql = "UPDATE DETALLE set CtoPromedio = " & ctoPromNew.ToString(CultureInfo.InvariantCulture) & " where idDetalle =" & idDetalle & ""
                ' SQL_EjecutaSentencia returns False and fills sError on failure. The Throw stops
                ' the remaining rows and the final updates.
                calculado = oSql.SQL_EjecutaSentencia(sSql, idCta, sError)

                If calculado = True Then

                Else
                    Throw New Exception(sError)
                End If
            Else
                ' This branch handles Valor = 0 as well as negative values. The average is not
                ' changed here; it is only stamped on the row.
                negativo = Valor
                ' nCantidad converts the local-currency amount back to units at the row's rate.
                ' nData is that amount minus the units valued at average cost. Example: ValorPesos
                ' 1200, Tasa 12 gives 100 units; at cost 10.5 that is 1050, so nData = 150. A Tasa
                ' of 0 throws DivideByZeroException.
                nCantidad = Math.Round(dValorPesos / Tasa, 2)
                nData = Math.Round(dValorPesos - (nCantidad * ctoPromNew), 2)


                sSql = "UPDATE DETALLE set CtoPromedio = " & ctoPromNew.ToString(CultureInfo.InvariantCulture) & " where idDetalle =" & idDetalle & ""
                calculado = oSql.SQL_EjecutaSentencia(sSql, idCta, sError)
                If calculado = True Then

                Else
                    Throw New Exception(sError)
                End If

                If Not ctaDifCambio Is Nothing Then
                    ' Sets both Credito and Valor to the difference on the exchange difference
                    ' account's detail row of this same Diario. The IdCuenta is placed without
                    ' quotes, so it must be numeric text.
                    sSql = "UPDATE DETALLE set Credito = " & nData.ToString(CultureInfo.InvariantCulture) & ", Valor = " & nData.ToString(CultureInfo.InvariantCulture) & " where idDiario =" & iddiario & " and IdCuenta=" & ctaDifCambio.IdCuenta
                    calculado = oSql.SQL_EjecutaSentencia(sSql, idCta, sError)
                    If calculado = True Then

                    Else
                        Throw New Exception(sError)
                    End If
                End If

            End If

            ' Outflows are negative, so adding every Valor lowers the holding that weights the
            ' next purchase.
            acumValor = acumValor + Valor
        Next

        ' Runs after the loop with the last average. If the account had no rows, 0 is written.
        sSql = "UPDATE Cuentas set ultCosto = " & ctoPromNew.ToString(CultureInfo.InvariantCulture) & " where idCuenta ='" & TextoSql(idCuenta) & "'"
        calculado = oSql.SQL_EjecutaSentencia(sSql, idCta, sError)
        If calculado = True Then

        Else
            Throw New Exception(sError)
        End If

        If ctaDifCambio Is Nothing Then Exit Function

        'Damos Curso a la Nueva Actualizacion del Saldo de la Cta

        sSql = " SELECT  * from detalle where detalle.idcuenta = " & ctaDifCambio.IdCuenta & " for xml raw "
        ' Sums Valor over every Detalle row of the exchange difference account. No Katios or state
        ' filter is applied, and the result becomes its new Saldo both in memory and in Cuentas.
        oDoc = oSql.sql_SeleccionRegistros(sSql, 0, "")

        xpath = "/RESPUESTA/row"
        oNodos = oDoc.DocumentElement.SelectNodes(xpath)

        saldocta = 0

        For Each oPadre In oNodos
            Valor = CDec(oPadre.Attributes("Valor").InnerText)
            saldocta = saldocta + Valor
        Next

        ctaDifCambio.Saldo = saldocta

        sSql = "UPDATE Cuentas set Saldo = " & saldocta.ToString(CultureInfo.InvariantCulture) & " where idCuenta =" & ctaDifCambio.IdCuenta & ""
        calculado = oSql.SQL_EjecutaSentencia(sSql, idCta, sError)
        If calculado = True Then

        Else
            Throw New Exception(sError)
        End If

    End Function

    Public Function ResumenPeriodo(ByVal isTipo As String, ByVal isIntervalo As String, ByVal idFI As Date, ByVal idFF As Date) As Xml.XmlDocument
        Dim lAno1, lAno2 As Integer
        Dim sSql As String
        Dim i, j, z As Integer
        Dim oDoc As New Xml.XmlDocument
        Dim oDoc2 As New Xml.XmlDocument
        Dim oXmlC As Xml.XmlElement
        Dim oNodo As Xml.XmlNode
        Dim oNodos As Xml.XmlNodeList
        Dim oPadre As Xml.XmlNode
        Dim oXml As AdminXml
        Dim nCtoPromedio As Decimal
        Dim nSaldo As Decimal
        Dim nTasa As Decimal
        Dim dFecha As Date
        Dim nCuenta As Decimal
        ' Vect and Vect2 become 601 × 16 arrays, one row per goCuenta slot. Columns 1–12 are
        ' months of idFI's year, 13 is all earlier years, 14 is all later years, and 15 in Vect
        ' flags a movement in the year. Vect2 keeps the last positive CtoPromedio seen in each
        ' bucket.
        Dim Vect(,) As Object
        Dim Vect2(,) As Object
        Dim VectM(15) As Object
        Dim nValor As Decimal
        Dim nValorAcum As Decimal
        Dim nValorSaldo As Decimal
        Dim dataSaldo As Decimal
        Dim iRow As Integer
        Dim Xpath As String
        Dim nHM As Decimal
        Dim iAno As Integer
        Dim iMes As Integer
        Dim iMesFecha As Integer
        Dim sHM As String
        Dim iBalConsolidado As Integer
        Dim sPre As String
        Dim lUsado As Integer

        Dim iBorrados As Integer
        '
        ' gstTotales mantiene los totales por clase por cada mes
        '
        Dim stClases(20, 15) As gstTotales
        Dim stGrupos(20, 15) As gstTotales
        Dim stCuentas(100, 15) As gstTotales
        Dim lUtilidad As Integer
        Dim lPerdidas As Integer
        Dim lGastosNoOp As Integer
        Dim lIngresosNoOp As Integer
        Dim oSql As New GSQL(gsConexion)
        Dim bFirstDayLastYear As Date
        Dim bFirstDayThisYear As Date


        ReDim Vect(600, 15)
        ReDim Vect2(600, 15)
        ReDim VectM(15)

        ' iMes is the current month when idFI falls in the current year, otherwise 13. For
        ' example, in April iMes = 4, so the M00 average uses January–March and Saldo sums
        ' January–April. With iMes = 13, Saldo's loop also takes column 13, the earlier-years
        ' total.
        lAno1 = Format(idFI, "yyyy")
        If CInt(Format(Now, "yyyy")) = lAno1 Then
            iMes = Format(Now, "MM")
        Else
            iMes = 13
        End If

        Try
            sSql = " SELECT     Diario.FechaEfectiva, Detalle.IdCuenta, Detalle.Valor, Detalle.CtoPromedio"
            sSql += " FROM         Detalle INNER JOIN"
            sSql += " Diario ON Detalle.IdDiario = Diario.IdDiario and diario.idTrxEstado='OK' INNER JOIN"
            sSql += " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta"
            sSql += " WHERE     (Detalle.IdKatios = '" & TextoSql(gsIdKatios) & "')"
            sSql += " ORDER BY Diario.FechaEfectiva for xml raw, type"

            ' FOR XML RAW, TYPE produces one row element per record, read here through the XML
            ' variant of the selection call.
            oDoc2 = oSql.sql_SeleccionRegistrosXML(sSql, 0, "")
            xpath = "/RESPUESTA/row"
            oNodos = oDoc2.DocumentElement.SelectNodes(xpath)

            For Each oPadre In oNodos
                nCuenta = CDec(oPadre.Attributes("IdCuenta").InnerText)
                dFecha = CDate(oPadre.Attributes("FechaEfectiva").InnerText)
                ' Movements whose account is not loaded in goCuenta are ignored.
                i = TraerIndiceCuenta(nCuenta)
                If i < 0 Then Continue For
                iMesFecha = DatePart(DateInterval.Month, dFecha)
                iAno = DatePart(DateInterval.Year, dFecha)
                nValor = CDec(oPadre.Attributes("Valor").InnerText)
                If oPadre.Attributes("CtoPromedio") Is Nothing Then
                    nCtoPromedio = 0
                Else
                    nCtoPromedio = CDec(oPadre.Attributes("CtoPromedio").InnerText)
                End If


                If iAno = lAno1 Then
                    Vect(i, iMesFecha) += nValor
                    Vect(i, 15) = 1

                    ' Only positive costs overwrite. Since rows arrive by date, each bucket ends
                    ' with the latest positive cost, and zero or missing costs keep the earlier
                    ' one.
                    If nCtoPromedio > 0 Then
                        Vect2(i, iMesFecha) = nCtoPromedio
                    End If
                ElseIf iAno < lAno1 Then
                    Vect(i, 13) += nValor
                    If nCtoPromedio > 0 Then
                        Vect2(i, 13) = nCtoPromedio
                    End If
                ElseIf iAno > lAno1 Then
                    Vect(i, 14) += nValor
                    If nCtoPromedio > 0 Then
                        Vect2(i, 14) = nCtoPromedio
                    End If
                End If

            Next

            'Calculamos el Saldo de Cuentas por Cobrar y Cuentas por Pagar

            Dim Usuario As Boolean = False

            For i = 0 To giCantidadCuentas - 1
                ' For names starting with "@U", Substring(3) drops the first three characters, so
                ' "@U:ABC" gives "ABC". A name shorter than three characters throws
                ' ArgumentOutOfRangeException.
                If goCuenta(i).Nombre.StartsWith("@U") Then
                    Usuario = True
                    Dim sIdKatios As String

                    sIdKatios = goCuenta(i).Nombre.Substring(3)

                    sSql = " SELECT * FROM RentxUsuarioxFondo "
                    sSql += " WHERE     ( IdKatios = '" & TextoSql(sIdKatios) & "' and TDoc ='" & TextoSql(goCuenta(i).TDocUsuario) & "' and NDoc ='" & TextoSql(goCuenta(i).NDocUsuario) & "'and Ano = '" & lAno1 & "' )"
                    sSql += " ORDER BY Mes for xml raw, type"

                    oDoc2 = oSql.sql_SeleccionRegistrosXML(sSql, 0, "")
                    xpath = "/RESPUESTA/row"
                    oNodos = oDoc2.DocumentElement.SelectNodes(xpath)

                    For Each oPadre In oNodos
                        nValor = CDec(oPadre.Attributes("Valor").InnerText)
                        iMesFecha = CInt(oPadre.Attributes("Mes").InnerText)
                        ' Rows with Mes 0 are skipped. Other months are added to the account and
                        ' also to VectM, which totals every "@U" account per month.
                        If iMesFecha > 0 Then
                            Vect(i, iMesFecha) += nValor
                            Vect(i, 15) = 1
                            VectM(iMesFecha) += nValor
                        End If

                    Next
                End If

            Next

            ' VectM is added to months 1–12 of every account whose name starts with "@CXC", and
            ' those accounts are flagged as having movement. This happens only when at least one
            ' "@U" account exists.
            If Usuario = True Then

                For i = 0 To giCantidadCuentas - 1

                    If goCuenta(i).Nombre.StartsWith("@CXC") Then
                        For z = 1 To 12
                            Vect(i, z) += VectM(z)
                            Vect(i, 15) = 1
                        Next
                    End If


                Next

            End If

            'Damos Curso a la generacion del Estado de Resultado Comparativo

            Select Case UCase(gsIdKatios)
                ' The chart is chosen by the upper-cased but untrimmed gsIdKatios. The first three
                ' cases load two-level Clase/Cuenta charts named PERSONAL or CORP. "SFD", "ORG"
                ' and any other value load a four-level chart named after gsIdKatios.
                Case "INVERLOZ"
                    sSql = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre],  Cuenta as [Cuenta!2!Codigo], rtrim(clase) + rtrim(cuenta) as [Cuenta!2!CodCompleto], Descripcion as [Cuenta!2!Nombre] "
                    sSql += "  from PUC1 where Nombre = 'PERSONAL' order by clase,  cuenta for xml EXPLICIT"
                    oDoc.LoadXml(oSql.sql_SeleccionRegistros(sSql, 0, "").InnerXml)
                Case "FLHCENTRAL"
                    sSql = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre],  Cuenta as [Cuenta!2!Codigo], rtrim(clase) + rtrim(cuenta) as [Cuenta!2!CodCompleto], Descripcion as [Cuenta!2!Nombre] "
                    sSql += "  from PUC1 where Nombre = 'PERSONAL' order by clase,  cuenta for xml EXPLICIT"
                    oDoc.LoadXml(oSql.sql_SeleccionRegistros(sSql, 0, "").InnerXml)
                Case "GALNEREL", "ALTA", "ALTAINVERSIONES", "PF", "PFGESTION", "ALTAGESTION", "PFG"
                    sSql = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre],  Cuenta as [Cuenta!2!Codigo], rtrim(clase) + rtrim(cuenta) as [Cuenta!2!CodCompleto], Descripcion as [Cuenta!2!Nombre] "
                    sSql += "  from PUC1 where Nombre = 'CORP' order by clase,  cuenta for xml EXPLICIT"
                    oDoc.LoadXml(oSql.sql_SeleccionRegistros(sSql, 0, "").InnerXml)

                Case "SFD", "ORG"
                    sSql = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre], rtrim(clase)  as [Clase!1!CodCompleto], Grupo as [Grupo!2!Codigo], Descripcion as [Grupo!2!Nombre], rtrim(clase) +rtrim(grupo) as [Grupo!2!CodCompleto],  Cuenta as [Cuenta!3!Codigo], rtrim(clase) +rtrim(grupo) + rtrim(cuenta) as [Cuenta!3!CodCompleto], Descripcion as [Cuenta!3!Nombre], SubCuenta as [SubCuenta!4!Codigo], rtrim(clase) +rtrim(grupo) + rtrim(cuenta) + + rtrim(subcuenta) as [SubCuenta!4!CodCompleto], Descripcion as [SubCuenta!4!Nombre]"
                    sSql += " from PUC1 where Nombre = '" & TextoSql(gsIdKatios) & "' order by clase, grupo, cuenta, subcuenta for xml EXPLICIT"
                    oDoc.LoadXml(oSql.sql_SeleccionRegistros(sSql, 0, "").InnerXml)
                Case Else
                    sSql = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre], rtrim(clase)  as [Clase!1!CodCompleto], Grupo as [Grupo!2!Codigo], Descripcion as [Grupo!2!Nombre], rtrim(clase) +rtrim(grupo) as [Grupo!2!CodCompleto],  Cuenta as [Cuenta!3!Codigo], rtrim(clase) +rtrim(grupo) + rtrim(cuenta) as [Cuenta!3!CodCompleto], Descripcion as [Cuenta!3!Nombre], SubCuenta as [SubCuenta!4!Codigo], rtrim(clase) +rtrim(grupo) + rtrim(cuenta) + + rtrim(subcuenta) as [SubCuenta!4!CodCompleto], Descripcion as [SubCuenta!4!Nombre]"
                    sSql += " from PUC1 where Nombre = '" & TextoSql(gsIdKatios) & "' order by clase, grupo, cuenta, subcuenta for xml EXPLICIT"
                    oDoc.LoadXml(oSql.sql_SeleccionRegistros(sSql, 0, "").InnerXml)

            End Select

            ' If the loaded chart has no Grupo level, accounts and category totals both attach to
            ' Clase/Cuenta. Otherwise accounts go under SubCuenta and category totals go to
            ' Cuenta.
            Dim sRutaCuenta As String = "/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta"
            Dim sRutaTotal As String = "/RESPUESTA/Clase/Grupo/Cuenta"
            If oDoc.SelectSingleNode("/RESPUESTA/Clase/Grupo") Is Nothing Then
                sRutaCuenta = "/RESPUESTA/Clase/Cuenta"
                sRutaTotal = "/RESPUESTA/Clase/Cuenta"
            End If


            oXml = New AdminXml(oDoc)

            For i = 0 To giCantidadCuentas - 1

                ' When isTipo is "1", closed accounts without movement in the year get no node and
                ' add nothing to any total.
                If goCuenta(i).Estado = "Cerrada" And Not Vect(i, 15) = 1 And isTipo = "1" Then
                Else
                    Dim iMesAcum As Integer
                    ' ubicamos la cuenta en donde le corresponde  
                    sPre = sRutaCuenta & "[@CodCompleto='" & goCuenta(i).Categoria & "']"

                    ' The account node is placed where the category's CodCompleto equals
                    ' Categoria. The attribute calls follow immediately so they land on that new
                    ' node.
                    oXml.XmlInsertarValor(sPre, "CCuenta", "")
                    nTasa = goCuenta(i).ValorConversion
                    oXml.AdicionarAtributo("Codigo", goCuenta(i).IdCuenta)
                    oXml.AdicionarAtributo("Nombre", Left(goCuenta(i).Nombre, 100))
                    oXml.AdicionarAtributo("Numero", goCuenta(i).Numero)
                    oXml.AdicionarAtributo("FechaActual", Format(goCuenta(i).LineaFechaActual, "yyyy-MM-ddTHH:mm:ss"))
                    oXml.AdicionarAtributo("Tipo", goCuenta(i).Tipo)
                    oXml.AdicionarAtributo("Cx", goCuenta(i).LineaConexion)
                    oXml.AdicionarAtributo("NomCtaCx", goCuenta(i).NomCuentaConexion)
                    oXml.AdicionarAtributo("Moneda", goCuenta(i).Moneda)
                    oXml.AdicionarAtributo("Conver", goCuenta(i).Conversion)
                    oXml.AdicionarAtributo("Estado", goCuenta(i).Estado)
                    oXml.AdicionarAtributo("TDoc", goCuenta(i).TDocUsuario)
                    oXml.AdicionarAtributo("NDoc", goCuenta(i).NDocUsuario)

                    ' nHM is the multiplier for values. It starts at 1, takes the earlier-years
                    ' cost if positive, and then carries forward month by month, so each month
                    ' uses the latest positive cost seen so far.
                    nHM = 1
                    If Vect2(i, 13) > 0 Then
                        nHM = Vect2(i, 13)
                    End If
                    ' Categories starting with 4 or 5 show M00 as the monthly average of the
                    ' months before iMes. Example: with iMes = 4 and Jan 100, Feb 200, Mar 300,
                    ' M00 is 200. With iMes = 1 the loop is empty and M00 is 0.
                    If goCuenta(i).Categoria.Substring(0, 1) = "4" Or goCuenta(i).Categoria.Substring(0, 1) = "5" Then

                        nValorAcum = 0
                        For j = 1 To iMes - 1
                            nValorAcum += Vect(i, j)
                        Next
                        If iMes > 1 Then
                            nValorAcum = nValorAcum / (iMes - 1)
                        End If
                        oXml.AdicionarAtributo("M00", nValorAcum)
                        AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), nValorAcum, 13)
                        AdicionarTotales(stGrupos, goCuenta(i).Categoria.Substring(0, 2), nValorAcum, 13)
                        AdicionarTotales(stCuentas, goCuenta(i).Categoria, nValorAcum, 13)

                    Else
                        ' Other categories show M00 as the earlier-years total times nHM.
                        oXml.AdicionarAtributo("M00", Vect(i, 13) * nHM)
                        AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), Vect(i, 13) * nHM, 13)
                        AdicionarTotales(stGrupos, goCuenta(i).Categoria.Substring(0, 2), Vect(i, 13) * nHM, 13)
                        AdicionarTotales(stCuentas, goCuenta(i).Categoria, Vect(i, 13) * nHM, 13)
                    End If

                    ' The earlier-years total is the opening balance for the running sum below.
                    nValorAcum = Vect(i, 13)

                    For j = 1 To 12
                        If Vect2(i, j) > 0 Then
                            nHM = Vect2(i, j)
                        End If

                        ' Categories starting with 1 or 2 show running balances, while all others
                        ' show each month on its own. Example: opening 1000, Jan 50, Feb -20 gives
                        ' M01 = 1050 and M02 = 1030, each times nHM.
                        If goCuenta(i).Categoria.Substring(0, 1) = "1" Or goCuenta(i).Categoria.Substring(0, 1) = "2" Then
                            nValorAcum += Vect(i, j)
                        Else
                            nValorAcum = Vect(i, j)
                        End If

                        oXml.AdicionarAtributo("M" & Format(j, "00"), nValorAcum * nHM)
                        AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), nValorAcum * nHM, j)
                        AdicionarTotales(stGrupos, goCuenta(i).Categoria.Substring(0, 2), nValorAcum * nHM, j)
                        AdicionarTotales(stCuentas, goCuenta(i).Categoria, nValorAcum * nHM, j)
                    Next

                    ' Saldo sums months 1 to iMes at the last nHM, and Total scales LineaTotal the
                    ' same way. nHM may then switch to the later-years cost before M13 is written.
                    If goCuenta(i).Categoria.Substring(0, 1) = "4" Or goCuenta(i).Categoria.Substring(0, 1) = "5" Then

                        nValorSaldo = 0

                        For j = 1 To iMes
                            nValorSaldo += Vect(i, j)
                        Next


                        oXml.AdicionarAtributo("Saldo", nValorSaldo * nHM)
                        oXml.AdicionarAtributo("Total", goCuenta(i).LineaTotal * nHM)

                        If Vect2(i, 14) > 0 Then
                            nHM = Vect2(i, 14)
                        End If

                        oXml.AdicionarAtributo("M13", Vect(i, 14) * nHM)
                        AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), Vect(i, 14) * nHM, 14)
                        AdicionarTotales(stGrupos, goCuenta(i).Categoria.Substring(0, 2), Vect(i, 14) * nHM, 14)
                        AdicionarTotales(stCuentas, goCuenta(i).Categoria, Vect(i, 14) * nHM, 14)

                        ' Saldo (interval 0) is added to class and category sums only, never to
                        ' groups.
                        AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), nValorSaldo * nHM, 0)
                        AdicionarTotales(stCuentas, goCuenta(i).Categoria, nValorSaldo * nHM, 0)
                    Else

                        dataSaldo = 0

                        ' An account named exactly "@CXC" shows the plain sum of months 1 to iMes
                        ' without nHM. Every other account shows its stored Saldo times nHM. Both
                        ' add dataSaldo × nHM to the sums.
                        If goCuenta(i).Nombre = "@CXC" Then
                            For j = 1 To iMes
                                dataSaldo += Vect(i, j)
                            Next
                            oXml.AdicionarAtributo("Saldo", dataSaldo)
                        Else
                            dataSaldo = goCuenta(i).Saldo
                            oXml.AdicionarAtributo("Saldo", dataSaldo * nHM)
                        End If

                        oXml.AdicionarAtributo("Total", goCuenta(i).LineaTotal * nHM)

                        If Vect2(i, 14) > 0 Then
                            nHM = Vect2(i, 14)
                        End If

                        oXml.AdicionarAtributo("M13", Vect(i, 14) * nHM)
                        AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), Vect(i, 14) * nHM, 14)
                        AdicionarTotales(stGrupos, goCuenta(i).Categoria.Substring(0, 2), Vect(i, 14) * nHM, 14)
                        AdicionarTotales(stCuentas, goCuenta(i).Categoria, Vect(i, 14) * nHM, 14)

                        AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), dataSaldo * nHM, 0)
                        AdicionarTotales(stCuentas, goCuenta(i).Categoria, dataSaldo * nHM, 0)
                    End If

                End If
            Next

            'Damos Curso al Calculo de los Resultados del Periodo...

            i = 0
            ' Every included account adds its class code to every interval in the same call order,
            ' so slot i holds the same code in each column. Column 1 is walked until the first
            ' empty slot.
            Do While stClases(i, 1).lCodigo <> 0
                ' Classes 11 and 12 get no attributes here. The slot positions of classes 1, 2, 4
                ' and 5 are remembered for the derived classes below.
                If stClases(i, 1).lCodigo = 11 Or stClases(i, 1).lCodigo = 12 Then
                Else
                    If stClases(i, 1).lCodigo = 1 Then iBalConsolidado = i
                    If stClases(i, 1).lCodigo = 2 Then lUtilidad = i
                    If stClases(i, 1).lCodigo = 4 Then lPerdidas = i
                    If stClases(i, 1).lCodigo = 5 Then lGastosNoOp = i

                    oXml.SeleccionarNodo("/RESPUESTA/Clase[@Codigo='" & stClases(i, 1).lCodigo & "']")
                    oXml.AdicionarAtributo("Saldo", stClases(i, 0).dValor)
                    oXml.AdicionarAtributo("M00", stClases(i, 13).dValor)
                    For j = 1 To 12
                        oXml.AdicionarAtributo("M" & Format(j, "00"), stClases(i, j).dValor)
                    Next
                    oXml.AdicionarAtributo("M13", stClases(i, 14).dValor)
                End If

                i = i + 1
            Loop

            ' Class 21 receives class 1 minus class 2 for every column. If either class never
            ' appeared, its index variable is still 0 and slot 0 is used.
            oXml.SeleccionarNodo("/RESPUESTA/Clase[@Codigo='" & 21 & "']")
            oXml.AdicionarAtributo("Saldo", stClases(iBalConsolidado, 0).dValor - stClases(lUtilidad, 0).dValor)
            oXml.AdicionarAtributo("M00", stClases(iBalConsolidado, 13).dValor - stClases(lUtilidad, 13).dValor)
            For j = 1 To 12
                oXml.AdicionarAtributo("M" & Format(j, "00"), stClases(iBalConsolidado, j).dValor - stClases(lUtilidad, j).dValor)
            Next

            oXml.AdicionarAtributo("M13", stClases(iBalConsolidado, 14).dValor - stClases(lUtilidad, 14).dValor)


            'Calculo de la Perdida o Ganancia del Ejercicio

            oXml.SeleccionarNodo("/RESPUESTA/Clase[@Codigo='" & 51 & "']")
            ' Class 51 receives class 4 minus class 5 in the same way.
            oXml.AdicionarAtributo("Saldo", stClases(lPerdidas, 0).dValor - stClases(lGastosNoOp, 0).dValor)
            oXml.AdicionarAtributo("M00", stClases(lPerdidas, 13).dValor - stClases(lGastosNoOp, 13).dValor)
            For j = 1 To 12
                oXml.AdicionarAtributo("M" & Format(j, "00"), stClases(lPerdidas, j).dValor - stClases(lGastosNoOp, j).dValor)
            Next

            oXml.AdicionarAtributo("M13", stClases(lPerdidas, 14).dValor - stClases(lGastosNoOp, 14).dValor)


            i = 0
            ' Category sums are written onto the chart nodes chosen by sRutaTotal. The Long code
            ' is compared as text, so leading zeros in Categoria would not match.
            Do While stCuentas(i, 1).lCodigo <> 0
                oXml.SeleccionarNodo(sRutaTotal & "[@CodCompleto='" & stCuentas(i, 1).lCodigo & "']")
                oXml.AdicionarAtributo("Saldo", stCuentas(i, 0).dValor)
                oXml.AdicionarAtributo("M00", stCuentas(i, 13).dValor)

                For j = 1 To 12
                    oXml.AdicionarAtributo("M" & Format(j, "00"), stCuentas(i, j).dValor)
                Next

                oXml.AdicionarAtributo("M13", stCuentas(i, 14).dValor)

                i = i + 1
            Loop


        Finally
        End Try

        ' The Finally block is empty, so any exception inside the Try propagates to the caller.
        Return oXml.xGetDocuemt

    End Function

    ''' <summary>
    ''' Lists every loaded account under the PERSONAL chart, which is two-level, with Saldo and
    ''' Total scaled by ValorConversion. Balances are summed by class, group and category. Classes
    ''' and categories get a Saldo attribute; groups are written only where a matching Grupo node
    ''' exists.
    ''' </summary>
    Public Function ListadeCuentas() As Xml.XmlDocument
        Dim oDoc As New Xml.XmlDocument
        Dim sSql As String
        Dim i, j As Integer
        Dim oXml As AdminXml
        Dim nCategoria As String
        Dim nCodigo As String
        Dim nGrupo As String
        Dim nCtoRep As Decimal
        Dim sPre As String = ""
        Dim stClases(20, 13) As gstTotales
        Dim stGrupos(20, 13) As gstTotales
        Dim stCuentas(100, 13) As gstTotales
        Dim oSql As New GSQL(gsConexion)

        Try

            sSql = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre],  Cuenta as [Cuenta!2!Codigo], rtrim(clase) + rtrim(cuenta) as [Cuenta!2!CodCompleto], Descripcion as [Cuenta!2!Nombre] "
            sSql += "  from PUC1 where Nombre = 'PERSONAL' order by clase,  cuenta for xml EXPLICIT"

            oDoc.LoadXml(oSql.sql_SeleccionRegistros(sSql, 0, "").InnerXml)

            oXml = New AdminXml(oDoc)
            For i = 0 To giCantidadCuentas - 1

                ' ubicamos la cuenta en donde le corresponde
                sPre = "/RESPUESTA/Clase/Cuenta[@CodCompleto='" & goCuenta(i).Categoria & "']"

                oXml.XmlInsertarValor(sPre, "SubCuenta", "")
                nCtoRep = goCuenta(i).ValorConversion
                oXml.AdicionarAtributo("Codigo", goCuenta(i).IdCuenta)
                oXml.AdicionarAtributo("Nombre", Left(goCuenta(i).Nombre, 30))
                oXml.AdicionarAtributo("Saldo", goCuenta(i).Saldo * nCtoRep)
                oXml.AdicionarAtributo("Numero", goCuenta(i).Numero)
                oXml.AdicionarAtributo("Total", goCuenta(i).LineaTotal * nCtoRep)
                oXml.AdicionarAtributo("FechaActual", goCuenta(i).LineaFechaActual)
                oXml.AdicionarAtributo("Tipo", goCuenta(i).Tipo)
                oXml.AdicionarAtributo("Cx", goCuenta(i).LineaConexion)
                oXml.AdicionarAtributo("NomCtaCx", goCuenta(i).NomCuentaConexion)

                ' Only interval 0 is used. Categoria and its prefixes are converted to Long, so
                ' "4105" adds to class 4, group 41 and category 4105. Non-numeric text throws
                ' InvalidCastException.
                AdicionarTotales(stClases, goCuenta(i).Categoria.Substring(0, 1), goCuenta(i).Saldo * nCtoRep, 0)
                AdicionarTotales(stGrupos, goCuenta(i).Categoria.Substring(0, 2), goCuenta(i).Saldo * nCtoRep, 0)
                AdicionarTotales(stCuentas, goCuenta(i).Categoria, goCuenta(i).Saldo * nCtoRep, 0)

            Next
            i = 0
            Do While stClases(i, 0).lCodigo <> 0
                oXml.SeleccionarNodo("/RESPUESTA/Clase[@Codigo='" & stClases(i, 0).lCodigo & "']")
                oXml.AdicionarAtributo("Saldo", stClases(i, 0).dValor)
                i = i + 1
            Loop
            i = 0
            Do While stGrupos(i, 0).lCodigo <> 0
                ' Format pads codes to two digits, so 5 becomes "05" to match the chart's
                ' CodCompleto text.
                nGrupo = Format(stGrupos(i, 0).lCodigo, "00")
                If Not oDoc.SelectSingleNode("/RESPUESTA/Clase/Grupo[@CodCompleto='" & nGrupo & "']") Is Nothing Then
                    oXml.SeleccionarNodo("/RESPUESTA/Clase/Grupo[@CodCompleto='" & nGrupo & "']")
                    oXml.AdicionarAtributo("Saldo", stGrupos(i, 0).dValor)
                End If
                i = i + 1
            Loop
            i = 0
            Do While stCuentas(i, 0).lCodigo <> 0
                oXml.SeleccionarNodo("/RESPUESTA/Clase/Cuenta[@CodCompleto='" & stCuentas(i, 0).lCodigo & "']")
                oXml.AdicionarAtributo("Saldo", stCuentas(i, 0).dValor)
                i = i + 1
            Loop

        Finally
        End Try
        Return oXml.xGetDocuemt
    End Function

    ''' <summary>
    ''' Scans column iiIntervalo until it finds ilCodigo, then adds to its sum; otherwise it claims
    ''' the first empty slot. Example on interval 1: (41, 10), (42, 5), (41, 3) leaves slot 0 = {41,
    ''' 13} and slot 1 = {42, 5}. More distinct codes than slots throws IndexOutOfRangeException.
    ''' </summary>
    Private Sub AdicionarTotales(ByRef istVector(,) As gstTotales, ByVal ilCodigo As Long, ByVal idValor As Decimal, ByVal iiIntervalo As Integer)
        Dim i As Integer

        i = 0
        Do While istVector(i, iiIntervalo).lCodigo <> 0
            If istVector(i, iiIntervalo).lCodigo = ilCodigo Then
                istVector(i, iiIntervalo).dValor += idValor
                Exit Sub
            End If
            i = i + 1
        Loop
        istVector(i, iiIntervalo).lCodigo = ilCodigo
        istVector(i, iiIntervalo).dValor = idValor
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value stays inside a quoted SQL literal; for example O'Neil
    ''' becomes O''Neil. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function TextoSql(ByVal sValor As String) As String
        If sValor Is Nothing Then Return ""
        Return sValor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Unlike the two-argument Item, every branch also filters by IdKatios, including "CC" mode.
    ''' The first matching row becomes the Cuenta, and Nothing is returned when none match.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal IdCuenta As String, ByVal IdUser As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As Cuenta
        Get
            Dim oXml As AdminXml
            Dim oSql As New GSQL(gsConexion)
            Dim sSql As String
            Dim sSql2 As String
            Dim xpath As String
            Dim xDoc As Xml.XmlDocument
            Dim oNodos As Xml.XmlNodeList
            Dim oNodo As Xml.XmlNode
            Dim aReg() As String

            If Trim(UCase(gsIdKatios)) <> "CC" Then
                sSql2 = "Select * from cuentas WITH(NOLOCK) where IdCuenta = '" & TextoSql(IdCuenta) & "' and IdKatios='" & TextoSql(gsIdKatios) & "' for xml auto"
            Else
                If IdUser = "" Then
                    sSql2 = "Select * from cuentas WITH(NOLOCK) where  IdCuenta = '" & TextoSql(IdCuenta) & "' and IdKatios='" & TextoSql(gsIdKatios) & "' for xml auto"
                Else
                    sSql2 = "Select * from cuentas WITH(NOLOCK) where IdUsuario = '" & TextoSql(IdUser) & "' AND IdCuenta = '" & TextoSql(IdCuenta) & "' and IdKatios='" & TextoSql(gsIdKatios) & "' for xml auto"
                End If
            End If

            xDoc = oSql.sql_SeleccionRegistros(sSql2, 0, "")
            xpath = "/RESPUESTA/cuentas"
            oNodos = xDoc.DocumentElement.SelectNodes(xpath)
            oXml = New AdminXml(xDoc)


            For Each oNodo In oNodos
                Return New Cuenta(oNodo, gsConexion)
            Next

            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Same name lookup as the shorter overload, but it passes oCmdEjecutar to the GSQL overload
    ''' that takes a command.
    ''' </summary>
    Public ReadOnly Property ObtenerCuentaxNombre(ByVal IsCuenta As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional ByVal IdUser As String = "") As Cuenta
        Get
            Dim oXml As AdminXml
            Dim oSql As New GSQL(gsConexion)
            Dim sSql As String
            Dim sSql2 As String
            Dim xpath As String
            Dim xDoc As Xml.XmlDocument
            Dim oNodos As Xml.XmlNodeList
            Dim oNodo As Xml.XmlNode
            Dim aReg() As String

            If Trim(UCase(gsIdKatios)) <> "CC" Then
                sSql2 = "Select * from cuentas where Idkatios = '" & TextoSql(gsIdKatios) & "' AND Nombre = '" & TextoSql(IsCuenta) & "' for xml auto"
            Else

                sSql2 = "Select * from cuentas where IdUsuario = '" & TextoSql(IdUser) & "' AND Nombre = '" & TextoSql(IsCuenta) & "' for xml auto"
            End If

            xDoc = oSql.sql_SeleccionRegistros(sSql2, oCmdEjecutar, 0, "")

            xpath = "/RESPUESTA/cuentas"
            oNodos = xDoc.DocumentElement.SelectNodes(xpath)
            oXml = New AdminXml(xDoc)


            For Each oNodo In oNodos
                Return New Cuenta(oNodo, gsConexion)
            Next

            Return Nothing
        End Get
    End Property


End Class
