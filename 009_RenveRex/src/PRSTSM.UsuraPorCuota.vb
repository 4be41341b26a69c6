' Marks, for each loan installment in state 3 or 4, how far its interest goes over a limit built
' from the rate of the period its due date falls in. The single function walks four installment
' sets in a fixed order: PRESTAMO/CUOTAAPAGAR with Estado 3, then with Estado 4, then
' PRESTAMO/AmortizacionAlDia with Estado 3, then with Estado 4. For each node it asks
' RenveRex.FRNKatios, bound to this PRSTSM instance, for a table of dated rate periods. Any excess
' is written as a BUsura attribute straight onto the node of the document passed in, so the
' caller's XML changes in place. Each node that qualifies is also copied into a new RESPUESTA
' document, which is returned.
Imports PrisaDex
Imports ElraZo
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Xml
Imports WinNovasoft.wnvpdfmerge
Imports IDAutomation.Windows.Forms.LinearBarCode
Imports WinNovasoft.wnvhtmltopdf


Partial Public Class PRSTSM


#Region "Propiedades"

#End Region

    ''' <summary>
    ''' Returns RESPUESTA holding copies of the installment nodes that found a rate period and carry
    ''' an Interes attribute, listed in the order the four loops visit them. Nodes with no BUsura in
    ''' the copy did not exceed their limit, or their period rate was not below the instance's
    ''' Interes.
    ''' </summary>
    Function calcularUsura(ByRef xAmortizacion As XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Dim xNodo As XmlNode
        Dim xDTF As XmlNode
        Dim xNodoResultado As XmlDocument
        Dim bEncontrado As Boolean = False
        ' The result is built as a string and parsed only at the end, so each copied node's
        ' OuterXml, including any BUsura just added, must stay well-formed.
        Dim xresult As String = "<RESPUESTA>"

        ' The four loops have identical bodies and differ only in the XPath, so a change to the
        ' limit rule has to be made in all four.
        For Each xNodo In xAmortizacion.SelectNodes("PRESTAMO/CUOTAAPAGAR/Cuota[@Estado='3']")
            Dim xDTFEncontrada As XmlNode = Nothing
            ' A new FRNKatios is built and getUsura is called again for every installment, so the
            ' period table is fetched once per node, not once per call.
            Dim ofnKatios = New RenveRex.FRNKatios(gsIdKatios)
            ofnKatios.OCPrestamo = Me
            Dim xRatioD As New XmlDocument
            xRatioD = ofnKatios.getUsura
            Dim dFchVencimiento As DateTime = CDate(xNodo.Attributes("FechaVencimiento").InnerText)
            ' A DateTime compared with Nothing means DateTime.MinValue, so an installment whose
            ' due date parses to that default is skipped entirely. Text that CDate cannot parse
            ' throws instead.
            If Not dFchVencimiento = Nothing Then
                For Each xDTF In xRatioD.SelectNodes("RESPUESTA/dtf")
                    ' Both bounds are inclusive, and the first matching period wins. For example,
                    ' a due date equal to one period's FechaF and the next period's FechaI takes
                    ' the earlier period in document order.
                    If CDate(xDTF.Attributes("FechaI").Value) <= dFchVencimiento AndAlso CDate(xDTF.Attributes("FechaF").Value) >= dFchVencimiento Then
                        xDTFEncontrada = xDTF
                        Exit For
                    End If
                Next
                If xDTFEncontrada Is Nothing Then xDTFEncontrada = xNodoResultado
                If Not xDTFEncontrada Is Nothing AndAlso Not xNodo.Attributes("Interes") Is Nothing Then
                    ' The excess is only checked when the period's Valor is below the instance's
                    ' Interes value. Otherwise the node is copied to the result unchanged.
                    If CDbl(xDTFEncontrada.Attributes("Valor").Value) < Interes Then
                        Dim xInteres As Decimal = CDec(xNodo.Attributes("Interes").Value)
                        ' The limit is (Saldo + Capital) × Valor / 100. For example, Saldo
                        ' 1,000,000, Capital 100,000 and Valor 2 give 1,100,000 × 0.02 = 22,000.
                        ' Note that Valor goes through Double before the CDec.
                        Dim dLimite As Decimal = CDec((CDec(xNodo.Attributes("Saldo").Value) + CDec(xNodo.Attributes("Capital").Value)) * (CDbl(xDTFEncontrada.Attributes("Valor").Value) / 100))
                        If xInteres - dLimite > 0 Then
                            Dim xCapital As XmlAttribute = xAmortizacion.CreateAttribute("BUsura")
                            ' Continuing the example, an installment Interes of 25,000 gives
                            ' BUsura = 3,000, rounded to oloParametros.Decimales places. The
                            ' Decimal result is stored as attribute text.
                            xCapital.Value = Math.Round(xInteres - dLimite, oloParametros.Decimales)
                            xNodo.Attributes.Append(xCapital)
                        End If
                    End If
                    ' The copy is taken after the attribute is appended, so it already carries
                    ' BUsura when one was added.
                    xresult &= xNodo.OuterXml
                End If
                bEncontrado = True
            End If
        Next

        ' Estado 4 installments of CUOTAAPAGAR follow the same rule and are appended after all
        ' Estado 3 ones.
        For Each xNodo In xAmortizacion.SelectNodes("PRESTAMO/CUOTAAPAGAR/Cuota[@Estado='4']")
            Dim xDTFEncontrada As XmlNode = Nothing
            Dim ofnKatios = New RenveRex.FRNKatios(gsIdKatios)
            ofnKatios.OCPrestamo = Me
            Dim xRatioD As New XmlDocument
            xRatioD = ofnKatios.getUsura
            Dim dFchVencimiento As DateTime = CDate(xNodo.Attributes("FechaVencimiento").InnerText)
            If Not dFchVencimiento = Nothing Then
                For Each xDTF In xRatioD.SelectNodes("RESPUESTA/dtf")
                    If CDate(xDTF.Attributes("FechaI").Value) <= dFchVencimiento AndAlso CDate(xDTF.Attributes("FechaF").Value) >= dFchVencimiento Then
                        xDTFEncontrada = xDTF
                        Exit For
                    End If
                Next
                If xDTFEncontrada Is Nothing Then xDTFEncontrada = xNodoResultado
                If Not xDTFEncontrada Is Nothing AndAlso Not xNodo.Attributes("Interes") Is Nothing Then
                    If CDbl(xDTFEncontrada.Attributes("Valor").Value) < Interes Then
                        Dim xInteres As Decimal = CDec(xNodo.Attributes("Interes").Value)
                        Dim dLimite As Decimal = CDec((CDec(xNodo.Attributes("Saldo").Value) + CDec(xNodo.Attributes("Capital").Value)) * (CDbl(xDTFEncontrada.Attributes("Valor").Value) / 100))
                        If xInteres - dLimite > 0 Then
                            Dim xCapital As XmlAttribute = xAmortizacion.CreateAttribute("BUsura")
                            xCapital.Value = Math.Round(xInteres - dLimite, oloParametros.Decimales)
                            xNodo.Attributes.Append(xCapital)
                        End If

                    End If
                    xresult &= xNodo.OuterXml
                End If
                bEncontrado = True
            End If
        Next

        bEncontrado = False

        ' The same treatment is applied to the AmortizacionAlDia schedule. Its nodes come after
        ' every CUOTAAPAGAR node in the result.
        For Each xNodo In xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[@Estado='3']")
            Dim xDTFEncontrada As XmlNode = Nothing
            Dim ofnKatios = New RenveRex.FRNKatios(gsIdKatios)
            ofnKatios.OCPrestamo = Me
            Dim xRatioD As New XmlDocument
            xRatioD = ofnKatios.getUsura
            Dim dFchVencimiento As DateTime = CDate(xNodo.Attributes("FechaVencimiento").InnerText)
            If Not dFchVencimiento = Nothing Then
                For Each xDTF In xRatioD.SelectNodes("RESPUESTA/dtf")
                    If CDate(xDTF.Attributes("FechaI").Value) <= dFchVencimiento AndAlso CDate(xDTF.Attributes("FechaF").Value) >= dFchVencimiento Then
                        xDTFEncontrada = xDTF
                        Exit For
                    End If
                Next
                If xDTFEncontrada Is Nothing Then xDTFEncontrada = xNodoResultado
                If Not xDTFEncontrada Is Nothing AndAlso Not xNodo.Attributes("Interes") Is Nothing Then
                    If CDbl(xDTFEncontrada.Attributes("Valor").Value) < Interes Then
                        Dim xInteres As Decimal = CDec(xNodo.Attributes("Interes").Value)
                        Dim dLimite As Decimal = CDec((CDec(xNodo.Attributes("Saldo").Value) + CDec(xNodo.Attributes("Capital").Value)) * (CDbl(xDTFEncontrada.Attributes("Valor").Value) / 100))
                        If xInteres - dLimite > 0 Then
                            Dim xCapital As XmlAttribute = xAmortizacion.CreateAttribute("BUsura")
                            xCapital.Value = Math.Round(xInteres - dLimite, oloParametros.Decimales)
                            xNodo.Attributes.Append(xCapital)
                        End If
                    End If
                    xresult &= xNodo.OuterXml
                End If
                bEncontrado = True
            End If
        Next

        ' These are the last nodes added, so the result ends with AmortizacionAlDia installments
        ' in state 4.
        For Each xNodo In xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[@Estado='4']")
            Dim xDTFEncontrada As XmlNode = Nothing
            Dim ofnKatios = New RenveRex.FRNKatios(gsIdKatios)
            ofnKatios.OCPrestamo = Me
            Dim xRatioD As New XmlDocument
            xRatioD = ofnKatios.getUsura
            Dim dFchVencimiento As DateTime = CDate(xNodo.Attributes("FechaVencimiento").InnerText)
            If Not dFchVencimiento = Nothing Then
                For Each xDTF In xRatioD.SelectNodes("RESPUESTA/dtf")
                    If CDate(xDTF.Attributes("FechaI").Value) <= dFchVencimiento AndAlso CDate(xDTF.Attributes("FechaF").Value) >= dFchVencimiento Then
                        xDTFEncontrada = xDTF
                        Exit For
                    End If
                Next
                If xDTFEncontrada Is Nothing Then xDTFEncontrada = xNodoResultado
                If Not xDTFEncontrada Is Nothing AndAlso Not xNodo.Attributes("Interes") Is Nothing Then
                    If CDbl(xDTFEncontrada.Attributes("Valor").Value) < Interes Then
                        Dim xInteres As Decimal = CDec(xNodo.Attributes("Interes").Value)
                        Dim dLimite As Decimal = CDec((CDec(xNodo.Attributes("Saldo").Value) + CDec(xNodo.Attributes("Capital").Value)) * (CDbl(xDTFEncontrada.Attributes("Valor").Value) / 100))
                        If xInteres - dLimite > 0 Then
                            Dim xCapital As XmlAttribute = xAmortizacion.CreateAttribute("BUsura")
                            xCapital.Value = Math.Round(xInteres - dLimite, oloParametros.Decimales)
                            xNodo.Attributes.Append(xCapital)
                        End If

                    End If
                    xresult &= xNodo.OuterXml
                End If
                bEncontrado = True
            End If
        Next
        xresult &= "</RESPUESTA>"
        xNodoResultado = New XmlDocument
        ' If no node qualified, this parses just the empty RESPUESTA element, so callers get a
        ' document with no Cuota children rather than Nothing.
        xNodoResultado.LoadXml(xresult)
        Return (xNodoResultado)
    End Function



End Class
