Imports System.Xml
Imports Winnovative

Partial Public Class OriginarRN


    ''' <summary>
    ''' Returns CAUSAL fragments for one bureau account node. A Nothing node or a rating of "1" or
    ''' "6" gives none. Any other rating gives a numbered causal with readable details, plus 201
    ''' when tipoCuenta is missing. A missing rating attribute gives 200.
    ''' </summary>
    Private Function analizaCredito(ByVal piXMLNCred As XmlNode) As String
        Dim lsExcepciones As String
        Dim lsCalifica As String = ""
        Dim lsDescripcion As String
        Dim lsNumero As String
        Dim lsComportamiento As String
        Dim lsSaldoActual As String
        Dim lsGarante As String
        Dim llSaldoMora As String
        Dim lsEstado As String
        Dim lsCaracteristica As String = ""
        Dim liIndice As Integer
        Dim lsObservacion As String = ""
        Dim lsMora As String

        lsDescripcion = ""
        lsNumero = ""
        lsComportamiento = ""
        lsGarante = ""
        lsEstado = ""
        lsSaldoActual = ""
        llSaldoMora = ""
        lsMora = ""
        lsExcepciones = ""
        Trace.we7Trace.GetInstance.escribir(0, "analizaCredito", "Entro: ")

        Try

            ' A Nothing node skips every check, so the method returns an empty string.
            If Not piXMLNCred Is Nothing Then
                lsCalifica = ""
                If Not piXMLNCred.Attributes("calificacion") Is Nothing Then
                    lsCalifica = piXMLNCred.Attributes("calificacion").InnerText.Trim
                    ' This is an exact string match. Only "1" and "6" skip the account, so a
                    ' padded "01" or any unknown value still produces a causal.
                    If lsCalifica <> "1" And lsCalifica <> "6" Then
                        If Not piXMLNCred.SelectSingleNode("Caracteristicas") Is Nothing Then
                            If Not piXMLNCred.SelectSingleNode("Caracteristicas").Attributes("tipoCuenta") Is Nothing Then
                                lsCaracteristica = piXMLNCred.SelectSingleNode("Caracteristicas").Attributes("tipoCuenta").InnerText.Trim
                            End If
                        End If
                        lsDescripcion = "No Registrada"
                        If Not piXMLNCred.Attributes("entidad") Is Nothing Then
                            lsDescripcion = piXMLNCred.Attributes("entidad").InnerText.Trim
                        End If
                        lsNumero = ""
                        If Not piXMLNCred.Attributes("numero") Is Nothing Then
                            lsNumero = piXMLNCred.Attributes("numero").InnerText.Trim
                        End If
                        '-----vector
                        lsComportamiento = ""
                        If Not piXMLNCred.Attributes("comportamiento") Is Nothing Then
                            lsComportamiento = piXMLNCred.Attributes("comportamiento").InnerText.Trim
                            lsMora = "NO"
                            ' Any vector character other than N, 1, - or space marks mora. For
                            ' "NN1-2" the 2 gives "SI", and "NN1 -" gives "NO". Without a
                            ' comportamiento attribute, lsMora stays empty.
                            For liIndice = 0 To lsComportamiento.Length - 1
                                If (lsComportamiento.Substring(liIndice, 1) <> "N" And lsComportamiento.Substring(liIndice, 1) <> "1" And lsComportamiento.Substring(liIndice, 1) <> "-" And lsComportamiento.Substring(liIndice, 1) <> " ") Then
                                    lsMora = "SI"
                                    Exit For
                                End If
                            Next
                        End If
                        lsSaldoActual = "0"
                        If Not piXMLNCred.SelectSingleNode("Valores/Valor") Is Nothing Then
                            If Not piXMLNCred.SelectSingleNode("Valores/Valor").Attributes("saldoActual") Is Nothing Then
                                lsSaldoActual = piXMLNCred.SelectSingleNode("Valores/Valor").Attributes("saldoActual").InnerText.Trim
                            End If
                        End If
                        llSaldoMora = "0"
                        If Not piXMLNCred.SelectSingleNode("Valores/Valor") Is Nothing Then
                            If Not piXMLNCred.SelectSingleNode("Valores/Valor").Attributes("saldoMora") Is Nothing Then
                                llSaldoMora = piXMLNCred.SelectSingleNode("Valores/Valor").Attributes("saldoMora").InnerText.Trim
                            End If
                        End If
                        lsGarante = "00"
                        If Not piXMLNCred.SelectSingleNode("Caracteristicas") Is Nothing Then
                            If Not piXMLNCred.SelectSingleNode("Caracteristicas").Attributes("calidadDeudor") Is Nothing Then
                                lsGarante = piXMLNCred.SelectSingleNode("Caracteristicas").Attributes("calidadDeudor").InnerText.Trim
                            End If
                        End If
                        lsEstado = "00"
                        If Not piXMLNCred.SelectSingleNode("Estados/EstadoCuenta") Is Nothing Then
                            If Not piXMLNCred.SelectSingleNode("Estados/EstadoCuenta").Attributes("codigo") Is Nothing Then
                                lsEstado = piXMLNCred.SelectSingleNode("Estados/EstadoCuenta").Attributes("codigo").InnerText.Trim
                            End If
                        End If
                        ' The rating is converted only after the raw check above, so that check
                        ' works on bureau codes and not on labels.
                        lsCalifica = Me.convertirTablaDatacredito("calificacion", lsCalifica)
                        lsGarante = Me.convertirTablaDatacredito("garante", lsGarante)
                        ' A missing EstadoCuenta code defaults to "00". That code has no case in
                        ' estadocartera, like 42 to 44, 48 and anything above 49, so the label
                        ' comes back as "Error".
                        lsEstado = Me.convertirTablaDatacredito("estadocartera", lsEstado)

                        ' DETALLE carries these bracketed fields. Absent values show their
                        ' defaults: saldos "0", garante "Deudor Principal", and an empty
                        ' tipoCuenta.
                        lsObservacion = "[" & "Calificacion: " & lsCalifica & "]" & "[Tipo Cuenta: " & lsCaracteristica & "]" & "[Estado Obligacion: " & lsEstado & "]" & "[Mora Mas 30 dias: " & lsMora & "]"
                        lsObservacion = lsObservacion & "[Saldo Actual: " & lsSaldoActual & "]" & "[Saldo Mora: " & llSaldoMora & "]"
                        lsObservacion = lsObservacion & "[Entidad: " & lsDescripcion & "]" & "[Garante: " & lsGarante & "]"
                        lsObservacion = lsObservacion & "[Obligacion: " & lsNumero & "]" & "[Vector Comportamiento: " & lsComportamiento & "]"
                        'Agrega Observacion
                        iContAnalisisCredito = iContAnalisisCredito + 1
                        lsExcepciones = lsExcepciones & "<CAUSAL ID='" & iContAnalisisCredito & "' DETALLE='" & System.Security.SecurityElement.Escape(lsObservacion) & "'/> "
                        Trace.we7Trace.GetInstance.escribir(1, "Crea Causal", "Causal: 200, con Observaciones: " & lsObservacion)

                        ' This is added on top of the numbered causal, so one account can yield
                        ' two fragments.
                        If lsCaracteristica = "" Then
                            lsExcepciones = lsExcepciones & "<CAUSAL ID='201'/> "
                            Trace.we7Trace.GetInstance.escribir(1, "analizaCredito", "No reporto correctamente el tipo de obligación")
                        End If
                    End If
                End If
                ' Only a missing calificacion attribute leaves this empty. An empty attribute
                ' enters the block above, where the conversion turns it into "0", so causal 200
                ' marks an absent attribute only.
                If lsCalifica = "" Then
                    lsExcepciones = lsExcepciones & "<CAUSAL ID='200'/> "
                    Trace.we7Trace.GetInstance.escribir(1, "analizaCredito", "No reporto correctamente la clasificación")
                End If
            End If
            Trace.we7Trace.GetInstance.escribir(0, "analizaCredito", "Salio OK")
            Return lsExcepciones
        Catch ex As Exception
            ' On any exception the fragments built so far are dropped. Callers get the literal
            ' "NoOk" in place of XML.
            lsExcepciones = "NoOk"
            Trace.we7Trace.GetInstance.escribir(0, "analizaCredito", "Salio ERROR: " & ex.Message)
            Return lsExcepciones
        End Try

    End Function


    ''' <summary>
    ''' Returns "Error" for an unknown table name and for estadocartera codes with no case. Unknown
    ''' calificacion codes give "0", and unknown garante codes give "No Aplica".
    ''' </summary>
    Private Function convertirTablaDatacredito(ByVal piTipo As String, ByVal piCodigo As String) As String
        Dim lsDescripcion As String = "Error"
        Try
            ' Only the table name is case-insensitive. piCodigo is matched exactly, so "01" as
            ' calificacion falls to "0" and "0" as garante falls to "No Aplica".
            Select Case LCase(piTipo)
                Case "calificacion"
                    Select Case piCodigo
                        Case "1" '01	N		Clasificación “A” Créditos de Riesgo Normal	
                            lsDescripcion = "A"
                        Case "2" '02	B		Clasificación “B” Créditos de Riesgo Aceptable	
                            lsDescripcion = "B"
                        Case "3" '03	C		Clasificación “C” Créditos de Riesgo Apreciable	
                            lsDescripcion = "C"
                        Case "4" '04	D		Clasificación “D” Créditos de Riesgo Significativo	
                            lsDescripcion = "D"
                        Case "5" '05	E		Clasificación “E” Créditos de Riesgo de Incobrabilidad	
                            lsDescripcion = "E"
                        Case "6" '06	AA		Digita cuenta con calificación “AA” desmejorable	
                            lsDescripcion = "AA"
                        Case "7" '07	BB		Digita cuenta con calificación “BB” desmejorable	
                            lsDescripcion = "BB"
                        Case "8" '08	CC		Digita cuenta con calificación “CC” desmejorable	
                            lsDescripcion = "CC"
                        Case "9" '09	K		Digita cuenta que se clasifica como “K”	
                            lsDescripcion = "K"
                        Case Else
                            lsDescripcion = "0"
                    End Select
                Case "garante"
                    Select Case piCodigo
                        Case "00"
                            lsDescripcion = "Deudor Principal"
                        Case "01", "02", "03"
                            lsDescripcion = "Codeudor"
                        Case "04"
                            lsDescripcion = "Avalista"
                        Case "05"
                            lsDescripcion = "Deudor Solidario"
                        Case "06"
                            lsDescripcion = "Coarrendatario"
                        Case "07"
                            lsDescripcion = "Otros Garantes"
                        Case "08"
                            lsDescripcion = "Fiador"
                        Case "96"
                            lsDescripcion = "Cotitular"
                        Case "97"
                            lsDescripcion = "Comunal"
                        Case Else
                            lsDescripcion = "No Aplica"
                    End Select
                Case "estadocartera"
                    Select Case piCodigo
                        Case "01" '01	Al día		Créditos que al cierre del periodo presentan siete días calendario o menos de vencimientos en los pagos pactados.	
                            lsDescripcion = "Al Dia"
                        Case "02" '02	Tarjeta no entregada		Cuenta castigada por saldo, aún no se ha entregado la tarjeta débito por parte del banco.	
                            lsDescripcion = "T. No entregada"
                        Case "03" '03	Cancelación mediante mora o mora		Obligaciones que han iniciado proceso ejecutivo y/o de persecución y que han sido canceladas por su valor en mora (capital, intereses corrientes, intereses moratorios, primas de seguros, multas y honorarios).	
                            lsDescripcion = "Cancel MM"
                        Case "04" '04	Tarjeta Robada		Cuenta cancelada por Robo.	
                            lsDescripcion = "T. Robada"
                        Case "05" '05	Cancelada voluntariamente		Obligaciones que fueron canceladas anticipadamente por el deudor, sin que exista mora superior a siete días calendario al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Cancelada Vol."
                        Case "06" '06	Cancelada con mora que no inició proceso de ejecución y/o de persecución		Obligaciones que fueron canceladas por su valor en mora (capital, intereses corrientes, intereses moratorios, primas de seguros, multas y honorarios), antes del inicio del proceso de persecución o cobro por la vía ejecutiva con o sin acción real.	
                            lsDescripcion = "Cancelada MX"
                        Case "07" '07	Extraviada		Tarjeta reportada por el cliente como extraviada.	
                            lsDescripcion = "T. Extraviada"
                        Case "08" '08	Cancelada voluntariamente dentro de los siete días calendario o menos de mora al cierre del mes anterior		Obligaciones canceladas voluntariamente por el deudor, dentro de los siete días calendario o menos de mora al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Pago Vol."
                        Case "09" '09	Cancelada voluntariamente de 8 a 30 días de mora al cierre del mes anterior		Obligaciones canceladas voluntariamente por el deudor, con mas de 7 días y hasta 30 días de mora al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Pago Vol. MX 30"
                        Case "10" '10	Cancelada voluntariamente de 31 a 60 días de mora al cierre del mes anterior		Obligaciones canceladas voluntariamente por el deudor, con más de 30 días y hasta 60 días de mora al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Pago Vol. MX 60"
                        Case "11" '11	Cancelada voluntariamente de 61 a 90 días de mora al cierre del mes anterior		Obligaciones canceladas voluntariamente por el deudor, con más de 60 días y hasta 90 días de mora al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Pago Vol. MX 90"
                        Case "12" '12	Cancelada voluntariamente de 91 a 120 días de mora al cierre del mes anterior		Obligaciones canceladas voluntariamente por el deudor, con más de 90 días y hasta 120 días de mora al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Pago Vol. MX 120"
                        Case "13" '13	Al día, que al cierre del mes anterior presentó mora de 30 días o menos		Créditos al día con moras de 30 días o menos al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Al dia Mora 30"
                        Case "14" '14	Al día, que al cierre del mes anterior presentó mora en un rango de 31 a 60 días		Créditos al día con mora en un rango entre 31 y 60 días al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Al Dia Mora 60"
                        Case "15" '15	Al día, que al cierre del mes anterior presentó mora en un rango de 61 a 90 días		Créditos al día con mora en un rango entre 61 y 90 días al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Al Dia Mora 90"
                        Case "16" '16	Al día, que al cierre del mes anterior presentó mora en un rango de 91 a 120 días		Créditos al día con mora en un rango entre 91 y 120 días al cierre del mes anterior a la fecha de reporte.	
                            lsDescripcion = "Al Dia Mora 120"
                        Case "17" '17	Mora de 30 días o menos		Créditos con mora de 30 días o menos al cierre del periodo objeto de reporte.	
                            lsDescripcion = "Esta en Mora 30"
                        Case "18" '18	Mora en un rango de 31 a 60 días		Créditos con mora en un rango entre 31 y 60 días al cierre del periodo objeto de reporte.	
                            lsDescripcion = "Esta en Mora 60"
                        Case "19" '19	Mora en un rango de 61 a 90 días		Créditos con mora en un rango entre 61 y 90 días al cierre del periodo objeto de reporte.	
                            lsDescripcion = "Esta en Mora 90"
                        Case "20" '20	Mora en un rango de 91 a 120 días		Créditos con mora en un rango entre 91 y 120 días al cierre del periodo objeto de reporte.	
                            lsDescripcion = "Esta en Mora 120"
                        Case "21" '21	Distinta a 0 en FM 60 y el estado actual de la cuenta es 30		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: 60-90-120 días de mora al cierre del mes anterior	
                            lsDescripcion = "FM 60 esta M 30"
                        Case "22" '22	Distinta a 0 en FM 90 y el estado actual de la cuenta es 30		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: 90-120 días de mora al cierre del mes anterior	
                            lsDescripcion = "FM 90 esta M 30"
                        Case "23" '23	Distinta a 0 en FM 90 y el estado actual de la cuenta es 60		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: 90-120 días de mora al cierre del mes anterior	
                            lsDescripcion = "FM 90 esta M 60"
                        Case "24" '24	Distinta a 0 en FM 120 y el estado actual de la cuenta es 30		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: 120 días de mora al cierre del mes anterior	
                            lsDescripcion = "FM 120 esta M 30"
                        Case "25" '25	Distinta a 0 en FM 120 y el estado actual de la cuenta es 60		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: 120 días de mora al cierre del mes anterior	
                            lsDescripcion = "FM 120 esta M 60"
                        Case "26" '26	Distinta a 0 en FM 120 y el estado actual de la cuenta es 90		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: 120 días de mora al cierre del mes anterior	
                            lsDescripcion = "FM 120 esta M 90"
                        Case "27" '27	Es 0 en RM 30 y el estado actual de la cuenta es 60		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 30 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 30 esta M 60"
                        Case "28" '28	Es 0 en RM 30 y el estado actual de la cuenta es 90		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 30 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 30 esta M 90"
                        Case "29" '29	Es 0 en RM 30 y el estado actual de la cuenta es 120		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 30 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 30 esta M 120"
                        Case "30" '30	Es 0 en RM 60 y el estado actual de la cuenta es 30		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 60 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 60 esta M 30"
                        Case "31" '31	Es 0 en RM 60 y el estado actual de la cuenta es 60		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 60 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 60 esta M 60"
                        Case "32" '32	Es 0 en RM 60 y el estado actual de la cuenta es 90		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 60 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 60 esta M 90"
                        Case "33" '33	Es 0 en RM 60 y el estado actual de la cuenta es 120		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 60 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 60 esta M 120"
                        Case "34" '34	Es 0 en RM 90 y el estado actual de la cuenta es 30		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 90 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 90 esta M 30"
                        Case "35" '35	Es 0 en RM 90 y el estado actual de la cuenta es 60		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 90 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 90 esta M 60"
                        Case "36" '36	Es 0 en RM 90 y el estado actual de la cuenta es 90		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 90 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 90 esta M 90"
                        Case "37" '37	Es 0 en RM 90 y el estado actual de la cuenta es 120		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 90 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 90 esta M 120"
                        Case "38" '38	Es 0 en RM 120 y el estado actual de la cuenta es 30		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 120 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 120 esta M 30"
                        Case "39" '39	Es 0 en RM 120 y el estado actual de la cuenta es 60		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 120 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 120 esta M 60"
                        Case "40" '40	Es 0 en RM 120 y el estado actual de la cuenta es 90		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 120 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 120 esta M 90"
                        Case "41" '41	Es 0 en RM 120 y el estado actual de la cuenta es 120		Cuenta con mora superior a 120 días y Durante los cuatro períodos inmediatamente anteriores al mes de reporte tuvo perfomance de mora de: vector: 2-3-4-5: ninguna de ellas tuvo más de 120 días de mora al cierre del mes anterior	
                            lsDescripcion = "RM 120 esta M 120"
                        Case "45" '45	Cartera Castigada	
                            lsDescripcion = "Cart. Castigada"
                        Case "46" '46	Cartera Recuperada	
                            lsDescripcion = "Cart. Recuperada"
                        Case "47" '47	Cartera Recuperada por Dudoso Recaudo	
                            lsDescripcion = "Dudoso Recaudo"
                        Case "49" '49	Tarjeta Cancela BKD
                            lsDescripcion = "Tarjeta NO"
                    End Select
            End Select
            Return lsDescripcion
        Catch ex As Exception
            Return lsDescripcion
        End Try

    End Function

    ''' <summary>
    ''' Este Metodo valida que el aspirante tenga o no una lista restrictiva,
    ''' </summary>
    ''' <param name="piXMLEnvio"> XML de envio al inspektor </param>
    ''' <param name="piXMLInspektor">XML de respuesta del inspektor.</param>
    ''' <returns>String con las Causales de Rechazo</returns>
    Private Function validaRespuestaInspektor(ByVal piXMLEnvio As System.Xml.XmlDocument, ByVal piXMLInspektor As System.Xml.XmlDocument) As String
        Dim lsRetorno As String = ""
        Dim lsCadena As String = ""
        Dim lsDocumentoE As String
        Dim lsTipoD As String = ""
        Dim lsNumeroL As String = ""
        Dim lbListaRestrictiva As Boolean = False

        Try

            ' When ESTADO is absent, lsRetorno stays empty, which routes to causal 121.
            If Not piXMLInspektor.SelectSingleNode("RESPUESTA/INSPEKTOR/ESTADO") Is Nothing Then
                lsRetorno = piXMLInspektor.SelectSingleNode("RESPUESTA/INSPEKTOR/ESTADO").InnerText
            End If

            ' The ESTADO text itself starts the returned string, and causales are appended after
            ' it. A missing or empty ESTADO adds 121 and skips the coincidence check.
            If lsRetorno <> "" Then
                ' DOCUMENTO is required once ESTADO is present. If it is missing, the exception
                ' handler returns only the ESTADO text.
                lsDocumentoE = piXMLEnvio.SelectSingleNode("ENVIO/DOCUMENTO").InnerText
                ' Leading zeros are stripped from both numbers, so "00012345" and "12345" match.
                ' Numeric values are then compared as Double, and non-numeric ones as exact
                ' strings.
                lsDocumentoE = lsDocumentoE.TrimStart("0"c)
                Dim lsDocumentoL As String = ""
                Dim lbSeguir As Boolean = False
                ' Only coincidences whose TIPODOCUMENTO is 'C' are checked. Registers with other
                ' document types never add a causal.
                For Each lxReg As XmlNode In piXMLInspektor.SelectNodes("RESPUESTA/INSPEKTOR/COINCIDENCIAS/REG[@TIPODOCUMENTO='C']")
                    If Not lxReg.SelectSingleNode("@NUMERODOCUMENTO") Is Nothing Then
                        lsDocumentoL = lxReg.SelectSingleNode("@NUMERODOCUMENTO").InnerText
                        lsDocumentoL = lsDocumentoL.TrimStart("0"c)
                        lbSeguir = False
                        ' CDbl runs only when both sides are numeric, because AndAlso skips it
                        ' otherwise.
                        If IsNumeric(lsDocumentoE) And IsNumeric(lsDocumentoL) AndAlso CDbl(lsDocumentoE) = CDbl(lsDocumentoL) Then
                            lbSeguir = True
                        Else
                            If lsDocumentoE = lsDocumentoL Then
                                lbSeguir = True
                            End If
                        End If

                        ' Any matching register sets the flag, whether or not its list is in the
                        ' restricted set. That flag alone is what produces 123 below.
                        If lbSeguir Then
                            lbListaRestrictiva = True
                            ' NUMLISTA and LISTA must exist on a matching register. If either is
                            ' missing, the handler returns without 120 or 123, because those are
                            ' appended only after the loop.
                            lsNumeroL = lxReg.Attributes("NUMLISTA").InnerText
                            If validaListaRestrictiva(lsNumeroL) Then
                                lsCadena = lsCadena & "[Numero: " & lsNumeroL & " Descripcion: " & lxReg.Attributes("LISTA").InnerText & "]"
                            End If
                        End If
                    End If
                Next
            Else
                lsRetorno = lsRetorno & "<CAUSAL ID='121'/> "
            End If

            ' 120 lists every matched register whose list number is in the restricted set. 123
            ' means every match was on lists outside that set. No match adds neither.
            If Len(lsCadena) > 0 Then
                lsRetorno = lsRetorno & "<CAUSAL ID='120' DETALLE='" & System.Security.SecurityElement.Escape(lsCadena) & "'/>"
            Else
                If lbListaRestrictiva Then
                    lsRetorno = lsRetorno & "<CAUSAL ID='123'/>"
                End If
            End If

            Return lsRetorno

        Catch ex As Exception
            ' An exception returns whatever was built before it, which holds the ESTADO text and
            ' at most 121.
            Return lsRetorno
        End Try
    End Function

    ''' <summary>
    ''' Returns True when piLista is one of the list numbers below.
    ''' </summary>
    Private Function validaListaRestrictiva(ByVal piLista As String) As Boolean
        Dim lvListas As String()
        ' Membership is an exact match on the trimmed text, so "04" does not match 4. Empty
        ' entries from stray commas are ignored.
        lvListas = Split("4,5,8,12,13,15,16,17,18,19,20,22,23,24,25,26,27,28,29,33,34,35,37", ",")
        For liInd As Integer = 0 To lvListas.Length - 1
            If Len(lvListas(liInd).Trim) > 0 Then
                If UCase(piLista.Trim) = UCase(lvListas(liInd).Trim) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Este Metodo Genera la conversion del XML de respuesta del inspektor a un PDF.
    ''' </summary>
    ''' <param name="xInsp">XmlDocument con la informacion del INSPEKTOR</param>
    ''' <param name="xslPath">Template para la xsl que sera aplicado.</param>
    ''' <param name="pdfPath">Archivo de salida.</param>
    ''' <returns>String Ok en caso de exito.</returns>
    ''' <remarks>El PDF generado es grabado en la ruta dada en pdfPath.</remarks>
    Public Function transformarXml(xInsp As XmlDocument, xslPath As String, pdfPath As String) As String

        ' Used by Load to resolve the stylesheet path and any xsl:include or xsl:import it
        ' references.
        Dim resolver As New System.Xml.XmlUrlResolver
        ' The first argument disables the document() function in the stylesheet. The second
        ' enables embedded script blocks.
        Dim settings As New System.Xml.Xsl.XsltSettings(False, True)
        Try

            Dim container As String
            Trace.we7Trace.GetInstance.escribir(0, "transformarXml", "Entro " & xslPath & " pdfPath")
            Dim htmlToPdfConverter As New PdfConverter()

            htmlToPdfConverter.PdfDocumentOptions.GenerateSelectablePdf = True
            htmlToPdfConverter.PdfDocumentOptions.PdfPageSize = PdfPageSize.A4
            htmlToPdfConverter.PdfDocumentOptions.PdfCompressionLevel = PdfCompressionLevel.Normal
            htmlToPdfConverter.PdfDocumentOptions.ShowHeader = False
            htmlToPdfConverter.PdfDocumentOptions.ShowFooter = False

            ' The key is read from the pdfLicense app setting on every call.
            htmlToPdfConverter.LicenseKey = System.Configuration.ConfigurationManager.AppSettings("pdfLicense")

            ' True compiles the stylesheet with debug information.
            Dim xslt As New System.Xml.Xsl.XslCompiledTransform(True)
            xslt.Load(xslPath, settings, resolver)
            Dim results As New System.IO.StringWriter
            xslt.Transform(xInsp, Nothing, results)
            container = results.GetStringBuilder().ToString()
            ' This must run before the next replacement. The StringWriter is UTF-16, so the
            ' transform writes its XML declaration with double quotes, and only after this swap
            ' does it match the single-quoted literal removed below. Every double quote in the
            ' HTML becomes a single quote, including those in text and attribute values.
            container = container.Replace("""", "'")
            ' The declaration is removed only when it matches this literal exactly. Any other
            ' version, encoding or spacing leaves it at the start of the HTML given to the
            ' converter.
            container = container.Replace("<?xml version='1.0' encoding='utf-16'?>", "")
            results.Close()

            ' Writes the PDF to pdfPath. A failure here or in the transform is logged and reported
            ' as "Error" instead of being thrown.
            htmlToPdfConverter.SavePdfFromHtmlStringToFile(container, pdfPath)

            Trace.we7Trace.GetInstance.escribir(0, "transformarXml", "Salio OK")
            Return "OK"
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "transformarXml", "Salio ERROR " & ex.Message)
            Return "Error"
        End Try
    End Function
End Class
