Imports System.Data
Imports System.Xml
Imports RenveRex.Globales
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Formatting = Newtonsoft.Json.Formatting

Public Class ConvertJson
    ''' <summary>
    ''' Loads the XML into a DataSet, which infers tables and columns from the element structure. It
    ''' then serializes that DataSet without indentation. The JSON therefore follows the inferred
    ''' tables rather than the raw XML tree, so repeated elements come out as arrays of row objects.
    ''' </summary>
    Public Function convertToJson(xmlData As Xml.XmlDocument) As String
        Dim dataSet As New DataSet
        Dim nodeReader As New XmlNodeReader(xmlData)
        dataSet.ReadXml(nodeReader)
        Return JsonConvert.SerializeObject(dataSet, Formatting.None)
    End Function
    Public Function convertXMLToJson(xmlData As Xml.XmlDocument) As String
        ' Serializing the XmlDocument directly keeps the XML tree, and attributes come out as keys
        ' prefixed with "@". The Replace removes every quote-then-@ pair in the text, so attribute
        ' keys appear without the prefix; for example "@ID" becomes "ID".
        Return JsonConvert.SerializeObject(xmlData, Formatting.Indented).Replace("""@", """")
    End Function
    Public Function convertJsonToXML(sJon As String, Optional ByVal nodoPadre As String = "Respuesta") As Xml.XmlDocument
        ' The JSON object's properties are placed under a new root element named nodoPadre, so
        ' JSON with several top-level properties still yields a single-rooted document.
        Return JsonConvert.DeserializeXmlNode(sJon, nodoPadre)
    End Function
    ''' <summary>
    ''' Expects a JSON array of objects. Each object becomes a Row element under SOLIDARIOS, with
    ''' one child element per property in property order.
    ''' </summary>
    Public Function converJsonToXMLSolidarios(ByVal sJsonSolidarios As String) As XmlDocument
        Dim xSalida As New XmlDocument
        xSalida.LoadXml("<SOLIDARIOS/>")
        Dim xNodo As XmlNode
        Dim xItm As XmlNode
        Dim xArr As JArray = JArray.Parse(sJsonSolidarios)
        For Each x As JObject In xArr
            xNodo = xSalida.CreateElement("Row")
            For Each child In x.Properties
                ' Incoming Edad, EdadYMD and Meses values are dropped because they are
                ' recalculated from the birth date; an object without a birth date property
                ' therefore ends up with none of them.
                If child.Name <> "Edad" And child.Name <> "EdadYMD" And child.Name <> "Meses" Then
                    Select Case child.Name
                        Case "fechaNacimiento", "FechaNacimiento"
                            ' If the value does not convert to a date, CDate throws after
                            ' FechaNacimiento has been appended. The catch then leaves the row
                            ' without the derived age elements, while the object's remaining
                            ' properties are still processed.
                            Try
                                xItm = xSalida.CreateElement("FechaNacimiento")
                                xItm.InnerText = CStr(child.Value)
                                xNodo.AppendChild(xItm)
                                xItm = xSalida.CreateElement("Edad")
                                ' Age in years is the elapsed days divided by 365, rounded to two
                                ' decimals; for example, 3650 days gives 10.
                                xItm.InnerText = Math.Round(DateDiff(DateInterval.Day, CDate(child.Value), Now.Date) / 365, 2)
                                xNodo.AppendChild(xItm)
                                xItm = xSalida.CreateElement("EdadYMD")
                                xItm.InnerText = DifFecha(CDate(child.Value), Now.Date)
                                xNodo.AppendChild(xItm)
                                xItm = xSalida.CreateElement("Meses")
                                ' Combines parts 3 and 2 of the DifFecha string as total months
                                ' plus days divided by 100; for example, "33-9-19-405" gives
                                ' 405.19.
                                xItm.InnerText = CDbl(DifFecha(CDate(child.Value), Now.Date).Split("-")(3)) + CDbl(DifFecha(CDate(child.Value), Now.Date).Split("-")(2)) / 100
                                xNodo.AppendChild(xItm)
                            Catch ex As Exception
                            End Try
                        Case Else
                            xItm = xSalida.CreateElement(child.Name)
                            xItm.InnerText = CStr(child.Value)
                            xNodo.AppendChild(xItm)
                    End Select
                End If
            Next
            xSalida.DocumentElement.AppendChild(xSalida.ImportNode(xNodo, True))
        Next
        Return xSalida
    End Function
    ''' <summary>
    ''' Returns whole years, remaining months, remaining days and total months joined by dashes.
    ''' DateDiff counts calendar boundaries, so each step subtracts one when the anniversary has not
    ''' yet been reached. For example, from month 5 day 20 to month 3 day 10 of a year 34 later,
    ''' iAnios is 33, iMeses is 10 minus 1 = 9, and iDias counts the days from month 2 day 20 of the
    ''' final year to the end date.
    ''' </summary>
    Function DifFecha(iAntigua As Date, iActual As Date) As String
        Dim iMeses As Long
        Dim iAnios As Long
        Dim iDias As Long
        Dim iMesesT As Long


        If iAntigua.Month > iActual.Month Or (iAntigua.Month = iActual.Month And iAntigua.Day > iActual.Day) Then
            iAnios = (DateDiff(DateInterval.Year, iAntigua, iActual) - 1)
        Else
            iAnios = (DateDiff(DateInterval.Year, iAntigua, iActual))
        End If
        If iAntigua.Day > iActual.Day Then
            iMeses = (DateDiff(DateInterval.Month, iAntigua.AddYears(iAnios), iActual) - 1)
        Else
            iMeses = (DateDiff(DateInterval.Month, iAntigua.AddYears(iAnios), iActual))
        End If
        ' Moving the start date forward by the computed years and months first leaves only the
        ' leftover days to count.
        iDias = (DateDiff(DateInterval.Day, iAntigua.AddYears(iAnios).AddMonths(iMeses), iActual))
        iMesesT = iAnios * 12 + iMeses
        Return iAnios & "-" & iMeses & "-" & iDias & "-" & iMesesT
    End Function
    ''' <summary>
    ''' Each array object must carry its identifier as the value of its first property and its rows
    ''' as the value of its last property. The result is an ESTRUCTURA element with attribute ID,
    ''' wrapping an element named EST plus that identifier.
    ''' </summary>
    Public Function convertJsonToXmlAdicionales(sAdicionales As String) As XmlDocument
        Dim xSalida As New XmlDocument
        Dim xNodo, xItm As XmlNode
        Dim xAtt As XmlAttribute
        xSalida.LoadXml("<ADICIONALES/>")
        ' An absent, empty or "{}" input yields the bare ADICIONALES root instead of reaching
        ' JArray.Parse.
        If sAdicionales Is Nothing OrElse sAdicionales = "{}" OrElse sAdicionales = String.Empty Then Return xSalida
        Dim ite As Integer = 0
        Dim xArr As JArray = JArray.Parse(sAdicionales)
        For Each x As JObject In xArr
            xNodo = xSalida.CreateElement("ESTRUCTURA")
            xAtt = xSalida.CreateAttribute("ID") : Dim scd As String = CStr(x.First.First) : xAtt.Value = scd : xNodo.Attributes.Append(xAtt)
            xItm = xSalida.CreateElement("EST" & scd)
            ite = 1
            Dim k As New JArray
            ' k is used here only for its token type, Array. An object is skipped unless its last
            ' property holds an array and it also has a property named EST plus the identifier.
            ' The rows iterated are those of the last property.
            If x.Last.First.Type = k.Type Then
                If x(("EST" & scd)) IsNot Nothing Then
                    k = x.Last.First
                    For Each Row As JObject In k
                        Dim xDta As XmlNode = xSalida.CreateElement("DATA")
                        ' Item numbers each DATA row from 1 within its structure, because ite is
                        ' reset for every object.
                        xAtt = xSalida.CreateAttribute("Item") : xAtt.Value = ite : xDta.Attributes.Append(xAtt)
                        For Each child In Row.Properties
                            ' Properties named TP, in any letter case and with surrounding spaces,
                            ' are left out of the row attributes.
                            If child.Name.Trim.ToUpper = "TP" Then Continue For
                            xAtt = xSalida.CreateAttribute(child.Name) : xAtt.Value = CStr(child.Value) : xDta.Attributes.Append(xAtt)
                        Next
                        xItm.AppendChild(xDta)
                        ite += 1
                    Next
                    xNodo.AppendChild(xItm)
                    xSalida.DocumentElement.AppendChild(xSalida.ImportNode(xNodo, True))
                End If
            End If
        Next
        Return xSalida
    End Function
    ''' <summary>
    ''' Appends one GRUPO element per JSON array object directly under the root of the passed
    ''' document. That document must therefore already have a root element, such as the ADICIONALES
    ''' root built by convertJsonToXmlAdicionales.
    ''' </summary>
    Public Sub adicionarGruposAAdicionales(ByRef xAdicionales As XmlDocument, ByVal sJsonGrupos As String)
        Dim xNodo, xitm As XmlNode
        Dim xatt As XmlAttribute
        Dim sTipo As String
        Try
            If sJsonGrupos Is Nothing OrElse sJsonGrupos = "{}" OrElse sJsonGrupos = String.Empty Then Exit Sub
            Dim xArr As JArray = JArray.Parse(sJsonGrupos)
            For Each x As JObject In xArr
                xNodo = xAdicionales.CreateElement("GRUPO")
                For Each child In x.Properties
                    ' The ADCN property becomes child ADCN elements, one per array entry; every
                    ' other property becomes an attribute of GRUPO.
                    Select Case child.Name
                        Case "ADCN"
                            Dim oxArr As JArray = child.Value

                            For Each o As JObject In oxArr
                                xitm = xAdicionales.CreateElement("ADCN")
                                Dim oTipos As JArray = Nothing
                                ' TIPO is read before walking the properties, so the TXT check on
                                ' Valor works whatever order the properties arrive in.
                                sTipo = If(o("TIPO") IsNot Nothing, CStr(o("TIPO")), "")
                                For Each o1 As JProperty In o.Properties
                                    Select Case o1.Name
                                        Case "TP"
                                            If o1.Value.ToString <> "" Then oTipos = o1.Value
                                        Case "Valor"
                                            xatt = xAdicionales.CreateAttribute("Valor") : xatt.Value = CStr(o1.Value) : xitm.Attributes.Append(xatt)
                                            ' For TXT items the value doubles as its description.
                                            ' If a DescripcionV property also exists,
                                            ' Attributes.Append replaces the same-named attribute,
                                            ' so whichever of the two comes later in the object
                                            ' wins.
                                            If sTipo = "TXT" Then xatt = xAdicionales.CreateAttribute("DescripcionV") : xatt.Value = CStr(o1.Value) : xitm.Attributes.Append(xatt)
                                        Case "DescripcionV"
                                            xatt = xAdicionales.CreateAttribute("DescripcionV") : xatt.Value = CStr(o1.Value) : xitm.Attributes.Append(xatt)
                                        Case "TIPO"
                                            xatt = xAdicionales.CreateAttribute("TIPO") : xatt.Value = CStr(o1.Value) : xitm.Attributes.Append(xatt)
                                        Case Else
                                            xatt = xAdicionales.CreateAttribute(o1.Name) : xatt.Value = CStr(o1.Value) : xitm.Attributes.Append(xatt)
                                    End Select
                                Next
                                xNodo.AppendChild(xitm)
                            Next
                        Case Else
                            xatt = xAdicionales.CreateAttribute(child.Name) : xatt.Value = CStr(child.Value) : xNodo.Attributes.Append(xatt)
                    End Select
                Next
                xAdicionales.DocumentElement.AppendChild(xNodo)
            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Resolves the level of an ADCN node in three ways. With a lookup array, it returns the Nivel
    ''' of the first entry whose Descripcion equals the node's DescripcionV. Without an array, it
    ''' returns DescripcionV itself. With no node or no DescripcionV, it returns an empty string.
    ''' </summary>
    Public Function getValorAdcn(arr As JArray, xNodo As XmlNode) As Object
        Try
            Dim sValor As String = ""
            If xNodo IsNot Nothing AndAlso xNodo.Attributes("DescripcionV") IsNot Nothing AndAlso arr IsNot Nothing Then
                ' When no entry matches, FirstOrDefault yields Nothing and the following member
                ' access throws, which the catch turns into an empty string. An entry lacking
                ' Descripcion or Nivel ends the same way.
                sValor = arr.FirstOrDefault(Function(x) x("Descripcion").ToString = xNodo.Attributes("DescripcionV").Value).SelectToken("Nivel").ToString
            ElseIf xNodo IsNot Nothing AndAlso xNodo.Attributes("DescripcionV") IsNot Nothing Then
                sValor = xNodo.Attributes("DescripcionV").Value
            End If
            Return sValor
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
