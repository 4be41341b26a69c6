' Computes late-payment interest (mora) for consecutive overdue installments of a loan's
' amortization schedule and writes the results back into the schedule XML. For each concept, its
' configured methodology decides whether a usury rate limits or replaces the loan rate. The
' product configuration is parsed first to decide which concepts accrue mora, whether business
' days apply and whether mora is added to the installment total. A dictionary keyed
' "NAME-SIGLA-METHOD" carries each concept's balance from one installment to the next: it is
' seeded from loan balances, then refilled from each installment's own attributes. The class
' fields oFestivos and gsFFestivo are used with buscaFestivo for the holiday lookup, so
' get_Festivos runs before any business-day shift.
Imports System.Data.SqlClient
Imports System.Web
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports PrisaDex.Keys
Imports PrisaDex.Productos
Imports System.Xml.XPath
Imports Trace
Imports Trace.we7Trace
Imports RenveRex.Utilidades
Imports System.Web.UI

Partial Public Class FRNKatios

	''' <summary>
	''' Results are written into xAmortizacion, passed ByRef, starting at installment iCuotaPagar
	''' and moving one installment per outer pass; the payment date used throughout is the FPG
	''' attribute of xParametros. Any exception ends the method in the empty Catch, and attributes
	''' already written stay as they are.
	''' </summary>
	Public Function calcularInteresesCSMetodologiaUsura(ByRef xAmortizacion As XmlDocument, ByVal xParametros As XmlDocument, ByVal iCuotaPagar As Integer, ByVal dFechaVencimiento As DateTime, ByVal oPrestamo As PRSTSM, Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing)
		we7Trace.GetInstance.escribir(1, "Libranza " & oPrestamo.Ctivo, "calcularInteresesCS inicio")
		Try
			'Variable para determinar que fecha utilizar
			'Situacion que se presenta cuando la fecha de proceso es mayor a la fecha de vencimiento de pago
			Dim dFechaVencimientoAPagar As DateTime = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
			Dim dFVR As DateTime = Nothing
			Dim CuotaNodo As DateTime = Nothing
			Dim bMoraEncontrada As Boolean = False
			Dim bCalculoMora As Boolean = False
			'Parche para obtener el primer interes (interes corriente asegurados sobre el valor desembolsado)
			Dim iInteresIniciales As Decimal = oPrestamo.calcularCuotaE("SEGURO", False)
			Dim xFinanciera As New XmlDocument
			Dim oDias360 As New Days360
			Dim MoraTotal As Decimal = 0
			Dim bDiasHabiles As Boolean = False
			' Keys are "NOMBRE-SIGLA-VALOR" joined by hyphens and later split on "-", so a concept
			' name or sigla containing a hyphen would shift the parts; each value is the balance
			' mora is charged on.
			Dim SaldosTransMora As New Dictionary(Of String, Decimal)
			Dim MC As Boolean = True
			Dim xmlPagos As New XmlDocument
			Dim TipoCalulo As String = ""
			Dim Strcalculo As String = getConfiguracionCalculoFinanciero()
			' An AMR value of False keeps the day counts but forces every computed mora to zero
			' further down.
			If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']") Is Nothing Then
				MC = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText
			End If
			' Product configuration comes from the loan when it is already loaded, otherwise it is
			' fetched by product.
			If Not oPrestamo.XProductoO Is Nothing Then
				xFinanciera = oPrestamo.XProductoO
			Else
				xFinanciera = empresa_DProductosxFondo(oPrestamo.Producto)
			End If
			Dim xPagoCuotas As New XmlDocument
			' The first /RESPUESTA/row holds PagoCuota, Pagos and xAPLPago as attributes
			' containing XML text, each parsed into its own document; a missing row or attribute
			' raises and ends the method.
			Dim CuotaNode As XmlNode = xFinanciera.SelectSingleNode("/RESPUESTA/row")
			' PagoCuota lists the PCUOTA concepts with their REGLA, METODOLOGIA and VALOR; Pagos
			' holds the MTAMORA rule whose value "1" makes mora also be added to CuotaTotal.
			xPagoCuotas.LoadXml(CuotaNode.Attributes("PagoCuota").InnerText)
			xmlPagos.LoadXml(xFinanciera.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
			TipoCalulo = xmlPagos.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
			Dim xConceptosP As XmlDocument
			' Loan-specific concepts are only looked up when a command is supplied; without one,
			' the block that seeds balances is skipped entirely, so no concept gets mora.
			If Not oCmdEjecutar Is Nothing Then
				xConceptosP = get_VConceptosPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar)
			End If
			Dim XMLREF As String = String.Empty
			Dim xConXFO As XmlDocument
			If Not xFinanciera Is Nothing Then
				xConXFO = New XmlDocument
				xConXFO.LoadXml(xFinanciera.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
			End If
			' XMLREF takes the NOMBRE of the reference item marked GENERAL='0', uppercased and
			' trimmed.
			If Not xConXFO.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='REFERENCIAS']/ITEM[@GENERAL='0']") Is Nothing Then
				XMLREF = xConXFO.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='REFERENCIAS']/ITEM[@GENERAL='0']").Attributes("NOMBRE").Value.ToUpper.Trim
			End If
			' DHABILES on the PAGOS node turns on the shift of the mora start date past weekends
			' and holidays; a missing document, node or attribute means plain calendar days.
			If xConXFO Is Nothing OrElse xConXFO.SelectSingleNode("PAGOS") Is Nothing OrElse xConXFO.SelectSingleNode("PAGOS").Attributes("DHABILES") Is Nothing Then
				bDiasHabiles = False
			Else
				bDiasHabiles = xConXFO.SelectSingleNode("PAGOS").Attributes("DHABILES").Value
			End If
			' Holidays load into the class field oFestivos, which is searched later through the
			' buscaFestivo predicate.
			If bDiasHabiles = True Then
				oFestivos = get_Festivos()
			End If
			Dim bSeguroTerceros As Boolean = False

			' Third-party insurance mode is set only when the loan has exactly one concept and it
			' is SFTERCEROS; in that case the Else branch seeds balances from the product's PCUOTA
			' list instead.
			If Not xConceptosP Is Nothing Then
				If xConceptosP.DocumentElement IsNot Nothing AndAlso xConceptosP.DocumentElement.SelectNodes("CONCEPTOSXFONDO").Count = 1 Then
					bSeguroTerceros = Not xConceptosP.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SFTERCEROS']") Is Nothing
				End If

			End If

			we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Traer Saldos Anteriores Inicio")
			If xConceptosP IsNot Nothing Then
				If Not xConceptosP.DocumentElement Is Nothing Then
					' Loan concepts are matched by NOMBRE against PCUOTA entries, and only entries
					' with REGLA MORA and METODOLOGIA APLICACIONDEUSURA get a key. Dictionary.Add
					' throws on a repeated key, which ends the method through the Catch.
					If xConceptosP.DocumentElement.SelectNodes("CONCEPTOSXFONDO").Count > 0 And bSeguroTerceros = False Then
						For Each oNode As XmlNode In xConceptosP.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
							If Not xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNode.Attributes("NOMBRE").Value & "']") Is Nothing Then
								If Not xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNode.Attributes("NOMBRE").Value & "']").Attributes("REGLA") Is Nothing AndAlso Not xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNode.Attributes("NOMBRE").Value & "']").Attributes("METODOLOGIA") Is Nothing Then
									If xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNode.Attributes("NOMBRE").Value & "']").Attributes("REGLA").Value = "MORA" And xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNode.Attributes("NOMBRE").Value & "']").Attributes("METODOLOGIA").Value.Trim = "APLICACIONDEUSURA" Then
										'Si existe una mora  para el vencimiento procede a actualizar para los siguientes conceptos los pagos realizados
										Dim strMetodologia As String = ""
										If Not xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNode.Attributes("NOMBRE").Value & "']").Attributes("VALOR") Is Nothing Then
											strMetodologia = xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNode.Attributes("NOMBRE").Value & "']").Attributes("VALOR").Value.Trim.ToUpper
										End If
										If oNode.Attributes("NOMBRE").Value.ToUpper.Trim = "CAPITAL" Then
											' Capital starts from the loan's SCAK balance, and
											' other concepts start from the SC attribute of the
											' loan concept.
											SaldosTransMora.Add(oNode.Attributes("NOMBRE").Value & "-" & oNode.Attributes("SIGLA").Value & "-" & strMetodologia, oPrestamo.PRSTMSSALDOS.SCAK)
										Else
											SaldosTransMora.Add(oNode.Attributes("NOMBRE").Value & "-" & oNode.Attributes("SIGLA").Value & "-" & strMetodologia, CDec(oNode.Attributes("SC").Value))
										End If
									End If
								End If
							End If
						Next
					Else
						' With zero loan concepts or in third-party insurance mode, every
						' qualifying PCUOTA entry of the product gets a key; here METODOLOGIA is
						' compared without trimming.
						For Each oNode As XmlNode In xPagoCuotas.SelectNodes("PGCUOTA/PCUOTA")
							If Not oNode.Attributes("REGLA") Is Nothing AndAlso Not oNode.Attributes("METODOLOGIA") Is Nothing Then
								If oNode.Attributes("REGLA").Value = "MORA" AndAlso oNode.Attributes("METODOLOGIA").Value = "APLICACIONDEUSURA" Then
									'Si existe una mora  para el vencimiento procede a actualizar para los siguientes conceptos los pagos realizados
									Dim strMetodologia As String = ""
									If Not oNode.Attributes("VALOR") Is Nothing Then
										strMetodologia = oNode.Attributes("VALOR").Value.Trim.ToUpper
									End If
									If oNode.Attributes("NOMBRE").Value.ToUpper.Trim = "CAPITAL" Then
										SaldosTransMora.Add(oNode.Attributes("NOMBRE").Value & "-" & oNode.Attributes("SIGLA").Value & "-" & strMetodologia, oPrestamo.PRSTMSSALDOS.SCAK)
									Else
										' Non-capital balances start at zero so that the
										' per-installment pass below fills them from the
										' installment's own attribute.
										SaldosTransMora.Add(oNode.Attributes("NOMBRE").Value & "-" & oNode.Attributes("SIGLA").Value & "-" & strMetodologia, Decimal.Zero)
									End If
								End If
							End If
						Next
					End If
				End If
			End If
			we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Primera validacion moras Inicio")
			' Before the walk, the installment being paid is cleared of mora when its due month
			' equals the payment month, compared as yyyyMM numbers regardless of the day. Capital
			' uses the ValorMoraC and DiasMoraC attributes; other concepts use ValorMora and
			' DiasMora followed by the sigla.
			Dim AmortizacionAlDiaTmp As XmlNode = xAmortizacion.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "']")
			If Not AmortizacionAlDiaTmp Is Nothing Then
				If Not AmortizacionAlDiaTmp.Attributes("FechaVencimiento") Is Nothing Then
					CuotaNodo = CDate(AmortizacionAlDiaTmp.Attributes("FechaVencimiento").InnerText)
					bMoraEncontrada = True
				End If
				If CLng(Format(CuotaNodo, "yyyyMM")) = CLng(Format(dFechaVencimientoAPagar, "yyyyMM")) Then
					For Each key As String In SaldosTransMora.Keys
						Dim id As String = key.Split("-")(1).ToUpper
						If key.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
							If Not AmortizacionAlDiaTmp.Attributes("ValorMoraC") Is Nothing Then
								AmortizacionAlDiaTmp.Attributes("ValorMoraC").Value = 0
							End If
							If Not AmortizacionAlDiaTmp.Attributes("DiasMoraC") Is Nothing Then
								AmortizacionAlDiaTmp.Attributes("DiasMoraC").Value = 0
							End If
						Else
							If Not AmortizacionAlDiaTmp.Attributes("ValorMora" & id) Is Nothing Then
								AmortizacionAlDiaTmp.Attributes("ValorMora" & id).Value = 0
							End If
							If Not AmortizacionAlDiaTmp.Attributes("DiasMora" & id) Is Nothing Then
								AmortizacionAlDiaTmp.Attributes("DiasMora" & id).Value = 0
							End If
						End If
					Next
				End If
			End If
			we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Primera validacion moras Fin")

			we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Recorrido pagos Inicio")
			' Each pass handles installment iCuotaPagar if its Estado is 3 or 5, then advances to
			' the next number, so consecutive installments are walked. The number of passes is one
			' more than the count of installments in those states.
			For j As Integer = 0 To xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[(@Estado='3' or @Estado='5')]").Count
				Dim SaldosMoraTmp As New Dictionary(Of String, Decimal)
				' Selection is by number and state, so an installment in another state is skipped
				' but still uses up a pass and advances iCuotaPagar.
				For Each AmortizacionAlDiaTmp In xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "' and (@Estado='3' or @Estado='5')]")
					we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Cuota " & iCuotaPagar & " validacion de moras Inicio")
					SaldosMoraTmp.Clear()
					' A zero balance is refilled from the installment attribute named after the
					' concept with only its first letter uppercase; for example, key
					' "SEGURO-S-@TASAMAXIMA" reads attribute "Seguro". Non-zero balances, such as
					' capital seeded from SCAK, are kept as they are.
					For Each kcapital As String In SaldosTransMora.Keys
						Dim vlr As String = kcapital.Split("-")(0).ToLower.Trim
						Dim letraFrase = vlr.First
						vlr = letraFrase.ToString.ToUpper & vlr.Substring(1)
						If SaldosTransMora(kcapital) = 0 AndAlso Not AmortizacionAlDiaTmp.Attributes(vlr) Is Nothing Then
							SaldosMoraTmp.Add(kcapital, AmortizacionAlDiaTmp.Attributes(vlr).InnerText)
						Else
							SaldosMoraTmp.Add(kcapital, SaldosTransMora(kcapital))
						End If
					Next
					' The dictionary is rebuilt from the temporary copy instead of being changed
					' while its Keys are enumerated, which would throw InvalidOperationException.
					SaldosTransMora.Clear()
					For Each kstm As String In SaldosMoraTmp.Keys
						SaldosTransMora.Add(kstm, SaldosMoraTmp(kstm))
					Next

					If Not AmortizacionAlDiaTmp.Attributes("FechaVencimiento") Is Nothing Then
						CuotaNodo = CDate(AmortizacionAlDiaTmp.Attributes("FechaVencimiento").InnerText)
						bMoraEncontrada = True
					End If

					' Mora applies only when the installment falls due in or before the payment
					' month; installments due later have their mora attributes zeroed in the Else
					' branch.
					If bMoraEncontrada AndAlso CLng(Format(CuotaNodo, "yyyyMM")) <= CLng(Format(dFechaVencimientoAPagar, "yyyyMM")) Then
						bCalculoMora = True
					Else
						bCalculoMora = False
					End If
					If bCalculoMora Then
						dFVR = CuotaNodo
						' For Estado 5, counting starts from the last payment date when that date
						' is not before the due date.
						If Not AmortizacionAlDiaTmp.Attributes("Estado") Is Nothing AndAlso AmortizacionAlDiaTmp.Attributes("Estado").Value.Trim = "5" Then
							If dFVR <= oPrestamo.PRSTMSSALDOS.FechaUltimoPago Then
								dFVR = oPrestamo.PRSTMSSALDOS.FechaUltimoPago
							End If
						End If
						Dim ValorMoraCalculada As Decimal = Decimal.Zero
						Dim ValorMoraCalculadaSE As Decimal = Decimal.Zero
						Dim tasaUsura As Decimal
						Dim valorUsura As Decimal
						For Each kmora As String In SaldosTransMora.Keys
							Dim Metodologia As String = kmora.Split("-")(2)
							tasaUsura = 0
							tasaUsura = oPrestamo.Interes
							' The rate defaults to the loan's Interes, and a calcularUsura result
							' of -1 keeps it. @TASAMAXIMA replaces the rate with the usury rate
							' outright. @TASAORIGINACION replaces it only when lower: loan 2.5 and
							' usury 2.1 gives 2.1, while usury 2.8 keeps 2.5.
							Select Case Metodologia.Trim.ToUpper
								Case "@TASAMAXIMA"
									valorUsura = oPrestamo.calcularUsura(xAmortizacion, dFechaVencimientoAPagar, oCmdEjecutar)
									If Not valorUsura = -1 Then
										tasaUsura = valorUsura
									End If
									Exit Select
								Case "@TASAORIGINACION"
									valorUsura = oPrestamo.calcularUsura(xAmortizacion, dFechaVencimientoAPagar, oCmdEjecutar)
									If CDbl(valorUsura) < oPrestamo.Interes AndAlso Not valorUsura = -1 Then
										tasaUsura = valorUsura
									End If
									Exit Select
								Case Else
							End Select
							Dim FechaTmp As DateTime
							Dim DFVRS As DateTime
							' The start date moves forward past non-working days, repeating until
							' it lands on a working day: Sunday adds 1 day, Saturday adds 2, a
							' holiday adds 1. For example, a Saturday due date followed by a
							' holiday Monday ends on Tuesday.
							If bDiasHabiles = True Then
								FechaTmp = dFVR

								' gsFFestivo is set along with every move of FechaTmp, before the
								' loop condition evaluates oFestivos.Exists(AddressOf
								' buscaFestivo) again.
								gsFFestivo = dFVR
								' Caso del Domingo
								While FechaTmp.DayOfWeek = DayOfWeek.Sunday OrElse FechaTmp.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)

									' No calculamos a partir del dia actual si no a partir del dia siguiente al actual
									If FechaTmp.DayOfWeek = DayOfWeek.Sunday Then
										FechaTmp = FechaTmp.AddDays(1)
										gsFFestivo = FechaTmp
									Else
										If FechaTmp.DayOfWeek = DayOfWeek.Saturday Then
											FechaTmp = FechaTmp.AddDays(2)
											gsFFestivo = FechaTmp
										Else
											If oFestivos.Exists(AddressOf buscaFestivo) Then
												FechaTmp = FechaTmp.AddDays(1)
												gsFFestivo = FechaTmp
											End If
										End If
									End If

								End While

								' The unshifted start date is saved so it can be restored below
								' when the shifted date passes the payment date.
								DFVRS = dFVR
								' A shifted date on or after the payment date moves the start to
								' the payment date, giving zero days. Otherwise the shifted date
								' is used only when Idkatios is FSM and the installment is not in
								' Estado 5; all other cases keep the unshifted date.
								If FechaTmp >= dFechaVencimientoAPagar Then
									'Si la fecha de vencimiento calculada es superior a la fechaproceso debe permanecer la que existe 
									dFVR = dFechaVencimientoAPagar
								Else
									If Idkatios.Trim.ToUpper = "FSM" Then
										If FechaTmp = dFechaVencimientoAPagar And Not AmortizacionAlDiaTmp.Attributes("Estado") Is Nothing AndAlso AmortizacionAlDiaTmp.Attributes("Estado").Value.Trim = "5" Then
											dFVR = FechaTmp
										Else
											If Not AmortizacionAlDiaTmp.Attributes("Estado") Is Nothing AndAlso Not AmortizacionAlDiaTmp.Attributes("Estado").Value.Trim = "5" Then
												dFVR = FechaTmp
											End If
										End If
									End If

								End If
							End If


							' When the shifted date is strictly after the payment date, the
							' assignment above is overridden. The start becomes the last payment
							' date if the shifted date is not after it, or the saved unshifted
							' date otherwise, so only an exact match keeps zero days.
							If bDiasHabiles = True AndAlso FechaTmp > dFechaVencimientoAPagar Then
								If FechaTmp <= oPrestamo.PRSTMSSALDOS.FechaUltimoPago Then
									dFVR = oPrestamo.PRSTMSSALDOS.FechaUltimoPago
								Else
									dFVR = DFVRS
								End If
							End If
							' LINEAL, and any unrecognised type, charge the monthly rate divided
							' by 30 per day. For example, 1,000,000 at 2 for 15 days gives
							' 1,000,000 × 0.02 / 30 × 15 = 10,000. Math.Round without digits
							' rounds to whole units, half to even.
							Select Case Strcalculo.Trim.ToUpper
								Case "LINEAL"
									ValorMoraCalculada = Math.Round(SaldosTransMora(kmora) * (tasaUsura / 100 / 30) * DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar))
									Exit Select
								Case "FINANCIERO"
									'Proceso para realizaer calculo a modo financiero por mora 
									Dim tanualTmp As Double = CDbl(((tasaUsura / 100) + 1) ^ (12) - 1)
									Dim tdiaria As Double = Math.Round(((1 + tanualTmp) ^ (1 / 365) - 1), 6)
									ValorMoraCalculada = Math.Round(CDbl(SaldosTransMora(kmora)) * CDbl(tdiaria) * DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar))
								Case "MORAANUAL"
									' MORAANUAL ignores the usury choice, uses the loan's Interes
									' and multiplies the daily rate by 1.5. It rounds to
									' oloParametros.Decimales when that object exists, otherwise
									' to whole units.
									Dim tanualTmp As Double = CDbl(((oPrestamo.Interes / 100) + 1) ^ (12) - 1)
									Dim tdiaria As Double = CDbl(((1 + tanualTmp) ^ (1 / 365) - 1)) * 1.5
									If Not oloParametros Is Nothing Then
										ValorMoraCalculada = Math.Round(tdiaria * CDbl(SaldosTransMora(kmora)) * DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar), oloParametros.Decimales)
									Else
										ValorMoraCalculada = Math.Round(tdiaria * CDbl(SaldosTransMora(kmora)) * DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar))
									End If
								Case Else
									ValorMoraCalculada = Math.Round(SaldosTransMora(kmora) * (tasaUsura / 100 / 30) * DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar))
									Exit Select
							End Select
							' A negative result, which comes from a start date after the payment
							' date, becomes zero, and so does any result when AMR is False; this
							' happens before the value is added to the installment total.
							If ValorMoraCalculada < 0 OrElse MC = False Then
								ValorMoraCalculada = Decimal.Zero
							End If
							MoraTotal = MoraTotal + ValorMoraCalculada
							Dim id As String = kmora.Split("-")(1).ToUpper
							' Capital writes ValorMoraC and DiasMoraC, while other concepts write
							' ValorMora and DiasMora plus the uppercased sigla; a missing
							' attribute is skipped.
							If kmora.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
								If Not AmortizacionAlDiaTmp.Attributes("ValorMoraC") Is Nothing Then
									AmortizacionAlDiaTmp.Attributes("ValorMoraC").Value = ValorMoraCalculada
								End If
								If DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar) < 0 Then
									If Not AmortizacionAlDiaTmp.Attributes("DiasMoraC") Is Nothing Then
										AmortizacionAlDiaTmp.Attributes("DiasMoraC").Value = 0
									End If
								Else
									' Every calculation type writes the same plain day count, and
									' a negative count is written as zero above.
									Select Case Strcalculo.Trim.ToUpper
										Case "LINEAL"
											If Not AmortizacionAlDiaTmp.Attributes("DiasMoraC") Is Nothing Then AmortizacionAlDiaTmp.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar)
											Exit Select
										Case "FINANCIERO"
											Dim tanualTmp As Double = CDbl(((tasaUsura / 100) + 1) ^ (12) - 1)
											If Not AmortizacionAlDiaTmp.Attributes("DiasMoraC") Is Nothing Then AmortizacionAlDiaTmp.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar)

											Exit Select
										Case Else
											If Not AmortizacionAlDiaTmp.Attributes("DiasMoraC") Is Nothing Then AmortizacionAlDiaTmp.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar)
											Exit Select
									End Select
								End If
							Else
								If Not AmortizacionAlDiaTmp.Attributes("ValorMora" & id) Is Nothing Then
									AmortizacionAlDiaTmp.Attributes("ValorMora" & id).Value = ValorMoraCalculada
								End If
								If DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar) < 0 Then
									If Not AmortizacionAlDiaTmp.Attributes("DiasMora" & id) Is Nothing Then
										AmortizacionAlDiaTmp.Attributes("DiasMora" & id).Value = 0
									End If
								Else
									Dim FinIni As String = Strcalculo.Trim.ToUpper
									Select Case FinIni
										Case "LINEAL"
											If Not AmortizacionAlDiaTmp.Attributes("DiasMora" & id) Is Nothing Then AmortizacionAlDiaTmp.Attributes("DiasMora" & id).Value = DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar)
											Exit Select
										Case "FINANCIERO"
											Dim tanualTmp As Double = CDbl(((tasaUsura / 100) + 1) ^ (12) - 1)
											If Not AmortizacionAlDiaTmp.Attributes("DiasMora" & id) Is Nothing Then AmortizacionAlDiaTmp.Attributes("DiasMora" & id).Value = DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar)
											Exit Select
										Case Else
											If Not AmortizacionAlDiaTmp.Attributes("DiasMora" & id) Is Nothing Then AmortizacionAlDiaTmp.Attributes("DiasMora" & id).Value = DateDiff(DateInterval.Day, dFVR, dFechaVencimientoAPagar)
											Exit Select
									End Select
								End If
							End If
							we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Cuota " & iCuotaPagar & " validacion de moras Fin")
						Next
					Else
						' For installments due after the payment month, every concept's mora value
						' and days are reset to zero.
						For Each kmora As String In SaldosTransMora.Keys
							Dim id As String = kmora.Split("-")(1).ToUpper
							If kmora.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
								If Not AmortizacionAlDiaTmp.Attributes("ValorMoraC") Is Nothing Then
									AmortizacionAlDiaTmp.Attributes("ValorMoraC").Value = 0
								End If
								If Not AmortizacionAlDiaTmp.Attributes("DiasMoraC") Is Nothing Then
									AmortizacionAlDiaTmp.Attributes("DiasMoraC").Value = 0
								End If
							Else
								If Not AmortizacionAlDiaTmp.Attributes("ValorMora" & id) Is Nothing Then
									AmortizacionAlDiaTmp.Attributes("ValorMora" & id).Value = 0
								End If
								If Not AmortizacionAlDiaTmp.Attributes("DiasMora" & id) Is Nothing Then
									AmortizacionAlDiaTmp.Attributes("DiasMora" & id).Value = 0
								End If
							End If
						Next
					End If
					' ValorMoraTotal receives the sum over all concepts of this installment;
					' MoraTotal is then reset, so a total never carries over to the next
					' installment.
					If Not AmortizacionAlDiaTmp.Attributes("ValorMoraTotal") Is Nothing Then
						AmortizacionAlDiaTmp.Attributes("ValorMoraTotal").Value = MoraTotal
					End If
					If Not AmortizacionAlDiaTmp.Attributes("CuotaTotal") Is Nothing Then
						' With MTAMORA equal to "1", the existing CuotaTotal is increased in place
						' by the mora rather than recomputed from its parts.
						If TipoCalulo = "1" Then
							AmortizacionAlDiaTmp.Attributes("CuotaTotal").Value = CDbl(AmortizacionAlDiaTmp.Attributes("CuotaTotal").Value) + MoraTotal
						End If
					End If
					MoraTotal = Decimal.Zero
				Next
				we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Recorrido pagos Fin")
				' After each pass, every balance is set to zero. The next installment therefore
				' takes all its balances, capital included, from its own attributes, and only the
				' first installment uses the seeded loan balances.
				SaldosMoraTmp.Clear()
				For Each ksaldos As String In SaldosTransMora.Keys
					SaldosMoraTmp.Add(ksaldos, 0)
				Next
				SaldosTransMora.Clear()
				For Each kstm As String In SaldosMoraTmp.Keys
					SaldosTransMora.Add(kstm, SaldosMoraTmp(kstm))
				Next
				iCuotaPagar = iCuotaPagar + 1
			Next
			' Capital entries are zeroed here only when the name part is exactly "CAPITAL" in
			' uppercase, because this comparison neither trims nor uppercases.
			Dim SaldosMoraCLimpios As New Dictionary(Of String, Decimal)
			For Each ksaldos As String In SaldosTransMora.Keys
				If ksaldos.Split("-")(0) = "CAPITAL" Then
					SaldosMoraCLimpios.Add(ksaldos, 0)
				Else
					SaldosMoraCLimpios.Add(ksaldos, SaldosTransMora(ksaldos))
				End If
			Next
			SaldosTransMora.Clear()
			For Each kstm As String In SaldosMoraCLimpios.Keys
				SaldosTransMora.Add(kstm, SaldosMoraCLimpios(kstm))
			Next
			we7Trace.GetInstance.escribir(1, "Libranza " & oPrestamo.Ctivo, "calcularInteresesCS fin")
		Catch ex As Exception

		End Try
	End Function

End Class
