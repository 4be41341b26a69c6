' Runs read-only loan queries and returns their rows as XML documents. Each query function builds
' a SQL text by concatenation, doubles single quotes in caller values, filters by a Katios id,
' ends with a FOR XML clause and passes the text to GSQL.sql_SeleccionRegistrosXMLExplicit. When
' that call reports a non-zero error code, the function returns a RESPUESTA document with error
' 10003 instead. getPrestamosAvanzado assembles optional filters, treating the word SELECCIONE as
' "no filter", and formats numeric bounds through LiteralNumerico.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports Fachada.FACHADA
Imports PrisaDex

Partial Public Class FRNKatios


    ''' <summary>
    ''' Returns the loans of gsIdKatios in state sEstado, each paired with its balance row. sEstado
    ''' is trimmed before use, so it must not be Nothing.
    ''' </summary>
    Public Function get_PrestamosxEmpresa(ByVal sEstado As String) As Xml.XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim oXM As New Xml.XmlDocument
        Dim oG As Globales
        Dim sSql As String
        oG = Globales.GetInstance()
        Dim lerr As Long
        Dim serr As String
        ' FOR XML raw, type makes SQL Server return one row element per record, with each column
        ' as an attribute, typed as xml.
        sSql = " SELECT P.IdPrestamo ,P.FechaInicial, P.Ctivo , P.Interes , p.Plazo , p.CapitalSolicitado , p.CapitalInicial , p.ValorCuotaCorriente , p.ValorCuotaTotal " _
             & " , s.Cpagadas , s.Ccausadas , s.FechaUltimoPago , s.SaldoAFavor , s.SaldoCapital , s.SCAK , s.SCAI , s.SCActual , s.IMTOTAL , s.KPAGADO , S.IPAGADO , S.BUsura" _
             & " FROM Prstms P WITH(NOLOCK) INNER JOIN"
        ' The join matches on IdKatios as well as IdPrestamo, so a balance row is paired only with
        ' a loan of the same Katios id.
        sSql &= " PrstmsSaldos S WITH(NOLOCK) ON P.IdPrestamo = S.IdPrestamo "
        sSql &= " AND P.IdKatios = S.IDKATIOS "
        sSql &= " WHERE p.IDKATIOS='" & gsIdKatios & "' and p.IdEstado='" & sEstado.Trim.Replace("'", "''") & "' FOR XML raw , type "
        oXM = oSql.sql_SeleccionRegistrosXMLExplicit(sSql, lerr, serr)
        If lerr = 0 Then
            Return oXM
        End If
        ' The description places the numeric code directly before the escaped message with no
        ' separator, so code 5 and message "x" give "5x". Escape turns markup characters into
        ' entities so LoadXml can parse the message.
        oXM.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lerr & System.Security.SecurityElement.Escape(serr) & "</DESCRIPCION></RESPUESTA>")
        Return oXM
    End Function

    ''' <summary>
    ''' Returns the detail lines posted under one installment header of a loan, matched by
    ''' installment number, header id and transaction id.
    ''' </summary>
    Public Function get_DetalleCuotaEnc(ByVal sIdPrestamo As String, ByVal sIdEncabezado As String, ByVal sCuota As String,
                                        ByVal sIdTrx As String) As Xml.XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim oXM As New Xml.XmlDocument
        Dim oG As Globales
        Dim sSql As String
        oG = Globales.GetInstance()
        Dim lerr As Long
        Dim serr As String
        sSql = " SELECT ENC.CUOTA , ENC.SALDO, DET.NombreCuenta , DET.VALOR , DET.Debito , DET.Credito , DET.IdDiario , DET.IdEncabezado " _
             & " FROM PRSTMSENC ENC WITH(NOLOCK) INNER JOIN PrstmsDetalle DET  WITH(NOLOCK) "

        ' The header stores the loan id in IdProducto. A detail line belongs to the header only
        ' when loan, journal entry, header id and Katios id all agree.
        sSql &= " ON DET.IdPrestamo =ENC.IdProducto " _
              & " AND DET.IDDIARIO=ENC.IdDiario " _
              & " AND DET.IdEncabezado = ENC.IdEncabezado and DET.IdKatios=ENC.IdKatios "
        ' sCuota is trimmed directly and must not be Nothing. The other three arguments become an
        ' empty string when Nothing, which then only matches empty column values.
        sSql &= " WHERE ENC.CUOTA = '" & sCuota.Trim.Replace("'", "''") & "' AND ENC.IdProducto = '" & If(sIdPrestamo, "").Replace("'", "''") & "' AND ENC.IdEncabezado = '" & If(sIdEncabezado, "").Replace("'", "''") & "' and ENC.IDKATIOS='" & gsIdKatios & "' and ENC.idtrx='" & If(sIdTrx, "").Replace("'", "''") & "' FOR XML raw , type "
        oXM = oSql.sql_SeleccionRegistrosXMLExplicit(sSql, lerr, serr)
        If lerr = 0 Then
            Return oXM
        End If

        oXM.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lerr & System.Security.SecurityElement.Escape(serr) & "</DESCRIPCION></RESPUESTA>")
        Return oXM

    End Function

    ''' <summary>
    ''' Runs on the caller's SqlCommand, so the caller supplies the connection and any transaction.
    ''' The command's text and parameters are overwritten.
    ''' </summary>
    Public Function get_PrestamosDetalle(ByVal oCmdEjecutar As SqlCommand, ByVal sIdPrestamo As String, ByVal dFechaInicial As Date, ByVal dFechaFinal As Date) As Xml.XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim oXM As New Xml.XmlDocument
        Dim oG As Globales
        Dim sSql As String
        oG = Globales.GetInstance()
        Dim lerr As Long
        Dim serr As String
        sSql = "  select d.iddiario, d.FechaEfectiva , det.NombreCuenta , det.valor , det.Debito , det.Credito , det.IdEncabezado" _
             & " from PrstmsDetalle det with(nolock) inner join "
        sSql &= " Diario d with(nolock) on d.iddiario=det.IdDiario" _
                      & " and d.idkatios=det.idkatios "
        ' The date range is half-open: dFechaFinal itself is excluded. To include a whole last
        ' day, the caller passes the following day.
        sSql &= " where d.FechaEfectiva >= '" & dFechaInicial.ToString("yyyy/MM/dd") & "'" _
              & " and d.FechaEfectiva < '" & (dFechaFinal.ToString("yyyy/MM/dd")) & "' and det.IdPrestamo='" & If(sIdPrestamo, "").Replace("'", "''") & "'" _
              & " and det.Idkatios= '" & gsIdKatios & "' and det.Estado= '' and d.TIPOTRX != 'RV' " _
              & " and d.Memo not like 'RV%' ORDER BY  det.Iddetalle desc  " _
              & " for xml raw"
        With oCmdEjecutar
            .CommandType = CommandType.Text
            ' Clearing parameters stops values left on the shared command by earlier calls from
            ' being sent with this text.
            .Parameters.Clear()
            .CommandText = sSql
        End With
        ' This overload takes the prepared command instead of a SQL string; the False flag is
        ' passed through unchanged.
        oXM = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lerr, serr, False)
        If lerr = 0 Then
            Return oXM
        End If

        oXM.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lerr & System.Security.SecurityElement.Escape(serr) & "</DESCRIPCION></RESPUESTA>")
        Return oXM
    End Function

    ''' <summary>
    ''' Returns fund requests whose linked process has sub-state idEstado. It filters by Me.Idkatios
    ''' rather than gsIdKatios.
    ''' </summary>
    Public Function get_SolicitudesxEstado(ByVal idEstado As String) As Xml.XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim oXM As New Xml.XmlDocument
        Dim oG As Globales
        Dim sSql As String
        oG = Globales.GetInstance()
        Dim lerr As Long
        Dim serr As String
        ' RTRIM lets a padded T.Ctivo match IdSolicitud. FOR XML AUTO names the elements after the
        ' aliases P and T and nests the joined process rows inside each request.
        sSql = " SELECT * FROM SolicitudesxFondo P  with(nolock) INNER JOIN TProcesos T ON RTRIM(T.Ctivo) =P.IdSolicitud AND T.IDKatios=P.IdKatios " _
             & " WHERE P.IDKATIOS='" & Me.Idkatios & "' AND T.SubEstado='" & If(idEstado, "").Replace("'", "''") & "' for xml auto"
        oXM = oSql.sql_SeleccionRegistrosXMLExplicit(sSql, lerr, serr)
        If lerr = 0 Then
            Return oXM
        End If
        oXM.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lerr & System.Security.SecurityElement.Escape(serr) & "</DESCRIPCION></RESPUESTA>")
        Return oXM
    End Function

    ''' <summary>
    ''' Builds a filtered search over Prstms from screen-style arguments. An argument equal to
    ''' SELECCIONE, ignoring case, adds no condition. Returns an empty RESPUESTA without querying
    ''' when no counted filter was given.
    ''' </summary>
    Public Function getPrestamosAvanzado(ByVal sCompania As String, ByVal sFondeador As String, ByVal sNPagaduria As String, ByVal sTPagaduria As String, ByVal sOficina As String,
                                         ByVal sComercial As String, ByVal valorI As String, ByVal valorF As String, ByVal plazoI As String, ByVal plazoF As String, ByVal cuotasPI As String,
                                         ByVal cuotasPF As String, ByVal cuotasPPI As String, ByVal cuotasPPF As String, ByVal fCreacionI As String, ByVal fcreacionf As String,
                                         ByVal fDesembolsoI As String, ByVal fDesembolsoF As String,
                                         ByVal fPagoI As String, ByVal fPagoF As String, ByVal sTipoProd As String,
                                         ByVal sEstado As String, ByVal sCalI As String, ByVal sCalF As String, ByVal sValPI As String, ByVal sValPF As String) As Xml.XmlDocument

        Dim sEstado1 As String
        Dim sEstado2 As String
        Dim lError As Long
        Dim sError As String
        Dim sSql As String
        ' Set by each counted filter. The state filters below do not set it, so a search by state
        ' alone returns the empty response.
        Dim _
            bHayCriterio _
            As Boolean = False
        Dim oXM As New Xml.XmlDocument
        Dim oXD As New Xml.XmlDocument
        Dim oSql As GSQL = New GSQL(gsConexion)

        ' The alias Prestamos becomes the element name of each row under FOR XML AUTO.
        sSql = " select * from Prstms Prestamos with(nolock)"

        sSql &= vbTab & "WHERE Prestamos.idkatios='" & gsIdKatios & "' "
        ' "-" selects loans with no funder, meaning both document fields are empty. Any other
        ' value is read as type-number, so "CC-123" filters TDocFondeador = 'CC' and
        ' NDocForndedador = '123'. Without a dash, the index 1 access fails.
        If sFondeador.ToUpper <> "SELECCIONE" Then
            If sFondeador.Equals("-") Then

                sSql &= " and Prestamos.TDocFondeador='' and Prestamos.NDocForndedador=''"
            Else


                sSql &= " and Prestamos.TDocFondeador='" & sFondeador.Split("-"c)(0).Replace("'", "''") & "' and Prestamos.NDocForndedador='" & sFondeador.Split("-"c)(1).Replace("'", "''") & "'"
            End If
            bHayCriterio = True
        End If

        If valorI.ToUpper <> "SELECCIONE" Then
            ' With both bounds present, BETWEEN is inclusive at both ends, so valorI "100" and
            ' valorF "200" keep instalments of exactly 100 and 200.
            If valorI IsNot Nothing AndAlso valorF IsNot Nothing Then
                sSql &= "and Prestamos.ValorCuota between " & LiteralNumerico(valorI) & " and " & LiteralNumerico(valorF) & ""
            Else

                If plazoI IsNot Nothing Then
                    sSql &= "and Prestamos.ValorCuota >=" & LiteralNumerico(valorI)
                Else


                    If plazoF IsNot Nothing Then
                        sSql &= "and Prestamos.ValorCuota =<" & LiteralNumerico(valorF)
                    End If
                End If
            End If
            bHayCriterio = True
        End If

        If sValPI.ToUpper <> "SELECCIONE" Then
            If sValPI IsNot Nothing AndAlso sValPF IsNot Nothing Then
                sSql &= "and Prestamos.CapitalInicial between " & LiteralNumerico(sValPI) & " and " & LiteralNumerico(sValPF) & ""

            Else

                If plazoI IsNot Nothing Then
                    sSql &= "and Prestamos.CapitalInicial >=" & LiteralNumerico(sValPI)
                Else


                    If plazoF IsNot Nothing Then
                        sSql &= "and Prestamos.CapitalInicial =<" & LiteralNumerico(sValPF)
                    End If
                End If
            End If
            bHayCriterio = True
        End If

        If sCalI.ToUpper <> "SELECCIONE" Then
            If sCalI IsNot Nothing AndAlso sCalF IsNot Nothing Then

                sSql &= "and Prestamos.Calificacion between " & LiteralNumerico(sCalI) & " and " & LiteralNumerico(sCalF) & ""
            Else

                If plazoI IsNot Nothing Then
                    sSql &= "and Prestamos.Calificacion >=" & LiteralNumerico(sCalI)
                Else


                    If plazoF IsNot Nothing Then
                        sSql &= "and Prestamos.Calificacion =<" & LiteralNumerico(sCalF)
                    End If
                End If
            End If
            bHayCriterio = True
        End If

        ' Term and paid-instalment ranges follow the same inclusive BETWEEN pattern, using numeric
        ' literals from LiteralNumerico.
        If plazoI.ToUpper <> "SELECCIONE" Then
            If plazoI IsNot Nothing AndAlso plazoF IsNot Nothing Then
                sSql &= "and Prestamos.plazo between " & LiteralNumerico(plazoI) & " and " & LiteralNumerico(plazoF) & ""
            Else

                If plazoI IsNot Nothing Then
                    sSql &= "and Prestamos.plazo >=" & LiteralNumerico(plazoI)
                Else


                    If plazoF IsNot Nothing Then
                        sSql &= "and Prestamos.plazo =<" & LiteralNumerico(plazoF)
                    End If
                End If
            End If
            bHayCriterio = True
        End If

        If cuotasPI.ToUpper <> "SELECCIONE" Then
            If cuotasPI IsNot Nothing AndAlso cuotasPF IsNot Nothing Then

                sSql &= " and" & vbTab & "Prestamos.NumeroCuota between " & LiteralNumerico(cuotasPI) & " and " & LiteralNumerico(cuotasPF) & ""
            Else

                If cuotasPI IsNot Nothing Then
                    sSql &= "and Prestamos.NumeroCuota >=" & LiteralNumerico(cuotasPI)
                Else


                    If cuotasPF IsNot Nothing Then
                        sSql &= "and Prestamos.NumeroCuota =<" & LiteralNumerico(cuotasPF)
                    End If
                End If
            End If
            bHayCriterio = True
        End If


        If cuotasPPI.ToUpper <> "SELECCIONE" Then
            If cuotasPPI IsNot Nothing AndAlso cuotasPPF IsNot Nothing Then

                sSql &= " and Prestamos.pincorporacion between " & LiteralNumerico(cuotasPPI) & " and " & LiteralNumerico(cuotasPPF) & ""
            Else

                If cuotasPI IsNot Nothing Then
                    sSql &= "and Prestamos.pincorporacion >=" & LiteralNumerico(cuotasPPI)
                Else


                    If cuotasPF IsNot Nothing Then
                        sSql &= "and Prestamos.pincorporacion =<" & LiteralNumerico(cuotasPPF)
                    End If
                End If
            End If

            bHayCriterio = True
        End If

        ' Creation dates go in as quoted text, so SQL Server converts them using its own date
        ' parsing rules. The BETWEEN includes both end values.
        If fCreacionI.ToUpper <> "SELECCIONE" Then
            If fCreacionI IsNot Nothing AndAlso fcreacionf IsNot Nothing Then

                sSql &= " and Prestamos.FechaCreacion between '" & fCreacionI.Replace("'", "''") & "' and '" & fcreacionf.Replace("'", "''") & "'"
            Else

                If fCreacionI IsNot Nothing Then
                    sSql &= " and Prestamos.FechaCreacion >= '" & fCreacionI.Replace("'", "''") & "'"
                Else

                    If fcreacionf IsNot Nothing Then
                        sSql &= " and Prestamos.FechaCreacion <= '" & fcreacionf.Replace("'", "''") & "'"
                    End If
                End If
            End If


            bHayCriterio = True

        End If


        ' Product type is an exact, case-handled-by-collation match on the quoted value.
        If sTipoProd.ToUpper <> "SELECCIONE" Then
            sSql &= " and  Prestamos.producto='" & sTipoProd.Replace("'", "''") & "' "
            bHayCriterio = True
        End If

        ' sEstado must contain a dash. The left part filters IdEstado and the right part filters
        ' PRSEstado, and either may be SELECCIONE.
        sEstado1 = sEstado.Split("-"c)(0)
        sEstado2 = sEstado.Split("-"c)(1)


        If sEstado1 <> "SELECCIONE" Then
            ' LIKE '%value%' matches substrings, so "A" also matches any state containing A.
            sSql &= " " & vbTab & "and Prestamos.IdEstado like '%" & sEstado1.Replace("'", "''") & "%'"
        End If
        If sEstado2 <> "SELECCIONE" Then
            sSql &= " " & vbTab & "and Prestamos.PRSEstado  like '%" & sEstado2.Replace("'", "''") & "%'"
        End If


        If sOficina.ToUpper <> "SELECCIONE" Then
            ' A numeric office code is compared unquoted. Non-numeric text falls back to a quoted
            ' string.
            sSql &= " and  Prestamos.OFCodigo=" & LiteralNumerico(sOficina) & ""
            bHayCriterio = True
        End If


        ' Uses Contains rather than equality, so any salesperson value containing SELECCIONE
        ' disables the filter.
        If Not sComercial.ToUpper.Contains("SELECCIONE") Then

            sSql &= " and Prestamos.Comercial='" & sComercial.Replace("'", "''") & "'"
            bHayCriterio = True
        End If

        If (sNPagaduria.ToUpper <> "SELECCIONE") Then
            ' Only sNPagaduria decides whether this filter applies. A Nothing sTPagaduria then
            ' compares TDocPagaduria with an empty string.
            sSql &= " and" & vbTab & "Prestamos.NDocPagaduria ='" & sNPagaduria.Replace("'", "''") & "' and Prestamos.TDocPagaduria ='" & If(sTPagaduria, "").Replace("'", "''") & "'"
            bHayCriterio = True
        End If

        sSql &= " for xml auto"

        ' Skipping the query when nothing was selected avoids returning every loan of the Katios
        ' id. lError is reset so the empty document is returned as a success.
        If bHayCriterio Then
            oXM = oSql.sql_SeleccionRegistrosXMLExplicit(sSql, lError, sError)
        Else
            oXM.LoadXml("<RESPUESTA></RESPUESTA>")
            lError = 0
        End If
        If lError = 0 Then

            Return oXM

        End If
        oXM.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        Return oXM
    End Function

    ''' <summary>
    ''' Turns a user value into SQL literal text. A value parsed with invariant culture and float
    ''' style is emitted as an invariant decimal, so "1500.50" stays 1500.50 and "1e3" becomes 1000.
    ''' </summary>
    Private Shared Function LiteralNumerico(ByVal sValor As String) As String
        Dim dValor As Decimal
        If Decimal.TryParse(sValor, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dValor) Then
            Return dValor.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        ' Text that does not parse is quoted with doubled quotes, so "1,500" becomes '1,500', O'x
        ' becomes 'O''x', and Nothing becomes ''.
        Return "'" & If(sValor, "").Replace("'", "''") & "'"
    End Function

End Class
