' Stores the additional data captured for a loan, builds per-installment payment notes from a
' stored spreadsheet, updates the disbursement data of an obligation, and runs several queries
' that return results as XML. registrarAdicionales works through the caller's SqlCommand. It first
' clears the existing captures for the loan. It then inserts one capture row per GRUPO child and
' one per ESTRUCTURA attribute. Finally it turns the EST02 and EST03 DATA nodes into PrstmsCC
' entries and saves them through registrarPrstmsCCTransaccional on that same command. Every method
' filters by the shared gsIdKatios or Idkatios and opens GSQL with gsConexion. The query methods
' return either the FOR XML result or an error document with code 10003.
Imports System.Data.SqlClient
Imports ElraZo
Imports System.Xml

Imports PrisaDex

Partial Public Class FRNKatios

    ''' <summary>
    ''' Does nothing when the document is Nothing or its InnerXml is empty. lError and sError are
    ''' ByRef, and after each stored procedure call they hold that call's outcome. A failed insert
    ''' ends the method with an exception carrying sError.
    ''' </summary>
    Private Sub registrarAdicionales(oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByRef sError As String, xAdicionales As XmlDocument, sSolicitud As String, sIdPrestamo As String, sProducto As String)
        If xAdicionales IsNot Nothing AndAlso xAdicionales.InnerXml <> "" Then

            Dim gSql As New GSQL(gsConexion)
            Dim oParametro As New SqlParameter
            Dim xNodo As XmlNode
            Dim xNodoAux As XmlNode
            Dim sNodo As String
            Dim sNodoCod As String
            Try
                ' With no command, it throws using the sError text the caller passed in, because
                ' no procedure has run yet.
                If oCmdEjecutar Is Nothing Then
                    Throw New Exception(sError)
                End If
                ' The same command object is reused for every call, so its parameters are cleared
                ' before each procedure is set up. Deleting first means a repeated registration
                ' does not keep the earlier captures next to the new ones.
                oCmdEjecutar.Parameters.Clear()
                oCmdEjecutar.CommandType = CommandType.StoredProcedure
                oCmdEjecutar.CommandText = "SP_DELCapturasDProducto"
                oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                oParametro.Value = gsIdKatios
                oParametro = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                oParametro.Value = sSolicitud
                ' The loan id arrives as text but goes into a Decimal parameter, so it must hold
                ' numeric text when the command executes.
                oParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                oParametro.Value = sIdPrestamo
                gSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)
                ' The inserts run only if the delete reports no error. Otherwise the method
                ' returns without throwing, and the delete's error stays in lError and sError.
                If lError = 0 Then
                    ' Each child of each GRUPO becomes one capture whose IdCaptura is TIPO and
                    ' codigo joined by an underscore, so TIPO "A" with codigo "12" gives "A_12".
                    ' If either attribute is missing, GetNamedItem returns Nothing and reading
                    ' .Value throws.
                    For Each xNodo In xAdicionales.DocumentElement.SelectNodes("GRUPO")
                        For Each xNodoAux In xNodo.ChildNodes
                            oCmdEjecutar.Parameters.Clear()
                            oCmdEjecutar.CommandType = CommandType.StoredProcedure
                            oCmdEjecutar.CommandText = "SP_ADDCapturasDProducto"
                            oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                            oParametro.Value = gsIdKatios
                            oParametro = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                            oParametro.Value = sSolicitud
                            oParametro = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                            oParametro.Value = xNodoAux.Attributes.GetNamedItem("TIPO").Value + "_" + xNodoAux.Attributes.GetNamedItem("codigo").Value
                            oParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
                            ' A missing Valor or DescripcionV attribute is stored as an empty
                            ' string rather than skipped.
                            If xNodoAux.Attributes.GetNamedItem("Valor") Is Nothing Then
                                oParametro.Value = ""
                            Else
                                oParametro.Value = xNodoAux.Attributes.GetNamedItem("Valor").Value
                            End If
                            oParametro = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                            If xNodoAux.Attributes.GetNamedItem("DescripcionV") Is Nothing Then
                                oParametro.Value = ""
                            Else
                                oParametro.Value = xNodoAux.Attributes.GetNamedItem("DescripcionV").Value
                            End If
                            gSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)
                            ' Captures inserted before a failure are not undone here; whether they
                            ' persist depends on what the caller does with the command.
                            If lError <> 0 Then
                                Throw New Exception(sError)
                            End If
                        Next
                    Next

                    ' For an ESTRUCTURA with ID "02", the child element EST02 is read and the
                    ' capture prefix is "EST_02".
                    For Each xNodo In xAdicionales.DocumentElement.SelectNodes("ESTRUCTURA")
                        sNodo = "EST" & xNodo.Attributes.GetNamedItem("ID").Value
                        sNodoCod = "EST_" & xNodo.Attributes.GetNamedItem("ID").Value
                        ' Each row under EST<ID> yields one capture per attribute other than Item.
                        ' All of them share the IdCaptura "EST_02_<Item>" and are told apart by
                        ' Descripcion, which holds the attribute name. For example, Item="3"
                        ' Banco="X" Cuota="100" gives two rows, both with IdCaptura EST_02_3. A
                        ' missing EST<ID> child makes SelectSingleNode return Nothing, and the
                        ' loop then throws.
                        For Each xNodoAux In xNodo.SelectSingleNode(sNodo).ChildNodes
                            For Each xAtributo As XmlAttribute In xNodoAux.Attributes
                                If xAtributo.Name <> "Item" Then
                                    oCmdEjecutar.Parameters.Clear()
                                    oCmdEjecutar.CommandType = CommandType.StoredProcedure
                                    oCmdEjecutar.CommandText = "SP_ADDCapturasDProducto"
                                    oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                                    oParametro.Value = gsIdKatios
                                    oParametro = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                                    oParametro.Value = sSolicitud
                                    oParametro = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                    oParametro.Value = sNodoCod & "_" & xNodoAux.Attributes.GetNamedItem("Item").Value
                                    oParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
                                    oParametro.Value = xAtributo.Value
                                    oParametro = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                    oParametro.Value = xAtributo.Name
                                    gSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)
                                    If lError <> 0 Then
                                        Throw New Exception(sError)
                                    End If
                                End If
                            Next

                        Next
                    Next

                    Try
                        'OBLIGACIONES
                        If xAdicionales.SelectSingleNode("/ADICIONALES/ESTRUCTURA/EST02/DATA") IsNot Nothing Then
                            Dim prstms As PrstmsCC

                            For Each xNodo In xAdicionales.SelectNodes("/ADICIONALES/ESTRUCTURA/EST02/DATA")
                                prstms = New PrstmsCC
                                If xNodo.Attributes("Tipo_Compra") IsNot Nothing Then
                                    ' The comparison is exact and case-sensitive. Any other value,
                                    ' or no attribute at all, gives CC.
                                    If xNodo.Attributes("Tipo_Compra").Value = "SANEAMIENTO" Then
                                        prstms.Tipo = "SN"
                                    Else
                                        prstms.Tipo = "CC"
                                    End If
                                Else
                                    prstms.Tipo = "CC"
                                End If

                                If xNodo.Attributes("NIT_Entidad") IsNot Nothing Then
                                    Dim valor As String = xNodo.Attributes("NIT_Entidad").Value
                                    ' A value with exactly one hyphen is split into its two parts:
                                    ' "13-900123" gives TDocEntidad "13" and NDocEntidad "900123".
                                    ' A value with no hyphen, or with two or more hyphens, is kept
                                    ' whole as NDocEntidad, and TDocEntidad becomes "3".
                                    If valor.Split("-").Count = 2 Then
                                        prstms.NDocEntidad = xNodo.Attributes("NIT_Entidad").Value.Split("-")(1)
                                        prstms.TDocEntidad = xNodo.Attributes("NIT_Entidad").Value.Split("-")(0)
                                    Else
                                        prstms.NDocEntidad = xNodo.Attributes("NIT_Entidad").Value
                                        prstms.TDocEntidad = "3"
                                    End If
                                End If

                                If xNodo.Attributes("Fecha_Vencimiento") IsNot Nothing Then
                                    ' There is no IsDate check in this branch, so text that cannot
                                    ' be converted to a date under the current culture throws and
                                    ' stops the whole registration.
                                    prstms.FVencimiento = CType(xNodo.Attributes("Fecha_Vencimiento").Value, Date)
                                End If

                                If xNodo.Attributes("Numero_Obligacion") IsNot Nothing Then
                                    prstms.NoObligacion = xNodo.Attributes("Numero_Obligacion").Value
                                End If

                                If xNodo.Attributes("Valor_Obligacion") IsNot Nothing Then
                                    ' A Valor_Obligacion that cannot be converted throws, while a
                                    ' bad Valor_Cuota just below falls back to 0.
                                    prstms.ValorTotal = CType(xNodo.Attributes("Valor_Obligacion").Value, Double)
                                End If

                                If xNodo.Attributes("Valor_Cuota") IsNot Nothing Then
                                    Try
                                        prstms.ValorCuota = CType(xNodo.Attributes("Valor_Cuota").Value, Double)
                                    Catch ex As Exception
                                        prstms.ValorCuota = 0
                                    End Try
                                End If

                                ' The account defaults to "00001" and is replaced only when a
                                ' Cuentas attribute is present.
                                prstms.CuentaPrin = "00001"
                                If xNodo.Attributes("Cuentas") IsNot Nothing Then
                                    prstms.CuentaPrin = xNodo.Attributes("Cuentas").Value
                                End If

                                prstms.IdPrestamo = sIdPrestamo

                                ' Each obligation is saved immediately through the shared command,
                                ' with "1" as the third argument. This reuse is why the parameters
                                ' are cleared before every procedure call in this method.
                                registrarPrstmsCCTransaccional(prstms, oCmdEjecutar, "1")
                            Next
                        End If

                        ' EST03 DATA nodes become CP entries that also carry the product code.
                        ' Unlike EST02, a missing or invalid Fecha_Vencimiento falls back to today
                        ' instead of throwing.
                        If xAdicionales.SelectSingleNode("/ADICIONALES/ESTRUCTURA/EST03/DATA") IsNot Nothing Then
                            Dim prstms As PrstmsCC

                            For Each xNodo In xAdicionales.SelectNodes("/ADICIONALES/ESTRUCTURA/EST03/DATA")
                                prstms = New PrstmsCC
                                prstms.Tipo = "CP"

                                If xNodo.Attributes("Numero_Obligacion") IsNot Nothing Then
                                    prstms.NoObligacion = xNodo.Attributes("Numero_Obligacion").Value
                                End If

                                prstms.Producto = sProducto
                                If xNodo.Attributes("Valor_Cuota") IsNot Nothing Then
                                    Try
                                        prstms.ValorCuota = CType(xNodo.Attributes("Valor_Cuota").Value, Double)
                                    Catch ex As Exception
                                        prstms.ValorCuota = 0
                                    End Try
                                End If

                                prstms.CuentaPrin = "00001"
                                If xNodo.Attributes("Cuentas") IsNot Nothing Then
                                    prstms.CuentaPrin = xNodo.Attributes("Cuentas").Value
                                End If

                                If xNodo.Attributes("Fecha_Vencimiento") IsNot Nothing AndAlso IsDate(xNodo.Attributes("Fecha_Vencimiento").Value) Then
                                    prstms.FVencimiento = CType(xNodo.Attributes("Fecha_Vencimiento").Value, Date)
                                Else
                                    prstms.FVencimiento = Now.Date
                                End If

                                prstms.IdPrestamo = sIdPrestamo
                                If xNodo.Attributes("Valor_Obligacion") IsNot Nothing Then
                                    prstms.ValorTotal = CType(xNodo.Attributes("Valor_Obligacion").Value, Double)
                                End If

                                registrarPrstmsCCTransaccional(prstms, oCmdEjecutar, "1")
                            Next
                        End If
                    Catch ex As Exception
                        ' The plain Throw rethrows with the original stack trace, so this block
                        ' behaves the same as having no handler.
                        Throw
                    End Try

                    ' Runs after all the entries above are registered. Any exception raised here
                    ' is swallowed. An error reported through lError and sError is still left
                    ' there for the caller, because the method does not check it.
                    Try
                        oCmdEjecutar.Parameters.Clear()
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure
                        oCmdEjecutar.CommandText = "SP_DELPrstmscc"
                        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                        oParametro.Value = gsIdKatios
                        oParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                        oParametro.Value = sIdPrestamo
                        gSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)

                    Catch ex As Exception

                    End Try

                End If
            Catch ex As Exception
                ' Throw ex restarts the exception's stack trace at this line.
                Throw ex
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks up the company's loans with get_PrestamoxPersona and keeps those matching prst's Ctivo
    ''' and Producto. For each match it reads "Notas\&lt;IdKatios&gt;\&lt;Descripcion&gt;.xml" and
    ''' emits one Cuota element per installment from 1 to Plazo. If nothing matches or no file
    ''' exists, it returns an empty RESPUESTA element.
    ''' </summary>
    Public Function getInfoNotas(ByVal prst As PRSTSM) As String
        Dim OXMLProductos As XmlDocument = New XmlDocument()
        ' The empty document created on the line above is replaced by the query result.
        OXMLProductos = get_PrestamoxPersona(gsIdKatios, "N")

        Dim CREDITO As String = ""

        Dim ODocAux As XmlDocument = New XmlDocument()
        Dim BANCO As String = ""
        Dim REGIONAL As String = ""
        Dim NODOC As String = ""
        Dim DIAS As String = ""
        Dim TDOC As String = ""
        Dim PLAZO As Integer = 0
        Dim dfechaCuota As Date = Now.Date
        Dim banco_ctaCredito As String = ""
        Dim vlrCuotaActual As String = ""

        Dim rta As String = "<RESPUESTA>"
        Dim oNodoR As XmlNode
        For Each oNodoR In OXMLProductos.SelectNodes("/RESPUESTA/Prstms[@Ctivo = '" & prst.Ctivo & "' and @Producto= '" & prst.Producto & "']")

            CREDITO = oNodoR.Attributes("Descripcion").InnerText


            Dim sRuta As String
            sRuta = ""
            ' Plazo is converted implicitly to Integer and sets how many installment rows are
            ' looked for.
            PLAZO = oNodoR.Attributes("Plazo").InnerText
            ' The existence check also fills sRuta, which getXML then receives. A loan without a
            ' stored file adds nothing to the response.
            If Not aoStorage.existe("Notas\" & gsIdKatios & "\" & CREDITO & ".xml", sRuta) Then

            Else
                ODocAux = aoStorage.getXML("Notas\" & gsIdKatios & "\" & CREDITO & ".xml", sRuta)
                Dim ns As XmlNamespaceManager
                Dim xNodoAux As XmlNode
                Dim xNodoSAP As XmlNode
                ns = New XmlNamespaceManager(ODocAux.NameTable)
                ns.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                Dim iCont As Integer = 1
                For iCont = 1 To PLAZO

                    ' The XPath picks the Titulos row that has a cell whose Data equals the
                    ' installment number. It also requires the Presentacion table to exist;
                    ' without it, no installment is written.
                    xNodoAux = ODocAux.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row[ss:Cell/ss:Data='" & iCont & "']", ns)
                    xNodoSAP = ODocAux.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table", ns)

                    If Not xNodoSAP Is Nothing Then
                        If Not xNodoAux Is Nothing Then

                            ' The columns are read by fixed child position: 2 is the due date, 3
                            ' the bank, 5 the account, 7 the document number, 8 the installment
                            ' value and 9 the document type. These variables are declared outside
                            ' the loops, so an empty cell keeps the previous installment's value.
                            If Not xNodoAux.ChildNodes(3).ChildNodes(0) Is Nothing Then
                                BANCO = xNodoAux.ChildNodes(3).ChildNodes(0).InnerText
                            End If
                            If Not xNodoAux.ChildNodes(7).ChildNodes(0) Is Nothing Then
                                NODOC = xNodoAux.ChildNodes(7).ChildNodes(0).InnerText
                            End If

                            If Not xNodoAux.ChildNodes(9).ChildNodes(0) Is Nothing Then
                                TDOC = xNodoAux.ChildNodes(9).ChildNodes(0).InnerText
                            End If
                            If Not xNodoAux.ChildNodes(5).ChildNodes(0) Is Nothing Then
                                banco_ctaCredito = xNodoAux.ChildNodes(5).ChildNodes(0).InnerText
                            End If

                            If Not xNodoAux.ChildNodes(2).ChildNodes(0) Is Nothing Then
                                ' The cell text is converted implicitly to Date, so non-date text
                                ' throws.
                                dfechaCuota = xNodoAux.ChildNodes(2).ChildNodes(0).InnerText
                            End If

                            If Not xNodoAux.ChildNodes(8).ChildNodes(0) Is Nothing Then
                                vlrCuotaActual = xNodoAux.ChildNodes(8).ChildNodes(0).InnerText
                            End If


                            ' When the loan carries ValorCuotaCorriente, it overrides the
                            ' spreadsheet value for every installment. It goes through Decimal and
                            ' back to text.
                            If Not oNodoR.Attributes.Item("ValorCuotaCorriente") Is Nothing Then
                                vlrCuotaActual = CType(oNodoR.Attributes.Item("ValorCuotaCorriente").InnerText, Decimal)
                            End If



                            rta = rta & "<Cuota><BANCO>" & BANCO & "</BANCO><NoDoc>" & NODOC & "</NoDoc><TDOc>" & TDOC & "</TDOc>"
                            rta = rta & "<ctaBanc>" & banco_ctaCredito & "</ctaBanc>"
                            rta = rta & "<Cuota>" & iCont & "</Cuota>"
                            ' DateDiff counts the days from disbursement to this installment's due
                            ' date: a due date 30 days later gives 30, and an earlier one gives a
                            ' negative number.
                            rta = rta & "<dias>" & DateDiff(DateInterval.Day, prst.FechaDesembolso, dfechaCuota) & "</dias>"
                            rta = rta & "<cuotaCorriente>" & vlrCuotaActual & "</cuotaCorriente>"
                            rta = rta & "<fechaVencimiento>" & dfechaCuota & "</fechaVencimiento>"
                            ' capitalVenc is the present value of the remaining installments, this
                            ' one included. It uses a per-period rate of Interes/100,
                            ' PLAZO-iCont+1 periods, the installment rounded to whole units, and
                            ' end-of-period payments. Pv returns a negative value for a positive
                            ' payment, so the result is negated and rounded. For example, PLAZO
                            ' 12, iCont 12, Interes 1 and cuota 1010 give 1010/1.01 = 1000.
                            Dim capitalVenc As Double = Math.Round(Pv(prst.Interes / 100, PLAZO - iCont + 1, Math.Round(CType(vlrCuotaActual, Double), 0), 0, DueDate.EndOfPeriod) * -1, 0)
                            rta = rta & "<capitalVenc>" & capitalVenc & "</capitalVenc>"
                            rta = rta & "</Cuota>"
                        End If

                    End If

                Next
            End If

        Next
        Return rta & "</RESPUESTA>"
    End Function

    ''' <summary>
    ''' Builds and runs one UPDATE on PRSTMSCC from the RESPUESTA fields in xParametros. On success
    ''' it returns ERROR 0; otherwise it returns ArmarRtaError with code 10003 and the row count
    ''' joined to the error text.
    ''' </summary>
    Public Function prestamo_DesembolsoCartera(nit As String, fechaEfectiva As Date, valor As Double, xParametros As String) As XmlDocument
        Dim gSql As New GSQL(gsConexion)

        Dim lRegs As Long = 0

        Dim sError = ""
        Dim sSQL As String = ""

        Dim ODocAux As XmlDocument = New XmlDocument()
        ODocAux.LoadXml(xParametros)

        Dim oCfg = Globales.GetInstance()

        sSQL = "UPDATE PRSTMSCC SET "

        ' FDesembolso is written when AFECHA is missing or converts to True. AFECHA text that is
        ' not a boolean throws.
        If ODocAux.SelectSingleNode("RESPUESTA/AFECHA") Is Nothing OrElse CType(ODocAux.SelectSingleNode("RESPUESTA/AFECHA").InnerText, Boolean) Then
            sSQL = sSQL & "FDesembolso='" & fechaEfectiva & "', "
        End If
        ' VDesembolso is always set, so the SET list is never empty and each optional column after
        ' it can begin with a comma. The date and the amount are written with default culture
        ' formatting.
        sSQL = sSQL & "VDesembolso='" & valor & "' "

        If ODocAux.SelectSingleNode("RESPUESTA/DOCUMENTO") IsNot Nothing Then
            sSQL = sSQL & ", DOCUMENTO='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/DOCUMENTO").InnerText, "'", "''") & "' "
        End If

        ' ValorCuota and ValorTotal are written only when FVENCIMIENTO also holds a valid date. If
        ' their node is present but FVENCIMIENTO is absent, reading its InnerText throws.
        If ODocAux.SelectSingleNode("RESPUESTA/VALORCUOTA") IsNot Nothing AndAlso IsDate(ODocAux.SelectSingleNode("RESPUESTA/FVENCIMIENTO").InnerText) Then
            sSQL = sSQL & ",ValorCuota ='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/VALORCUOTA").InnerText, "'", "''") & "'"
        End If

        If ODocAux.SelectSingleNode("RESPUESTA/VALOR") IsNot Nothing AndAlso IsDate(ODocAux.SelectSingleNode("RESPUESTA/FVENCIMIENTO").InnerText) Then
            sSQL = sSQL & ",ValorTotal ='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/VALOR").InnerText, "'", "''") & "'"
        End If

        If ODocAux.SelectSingleNode("RESPUESTA/FVENCIMIENTO") IsNot Nothing AndAlso IsDate(ODocAux.SelectSingleNode("RESPUESTA/FVENCIMIENTO").InnerText) Then
            sSQL = sSQL & ",FVencimiento ='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/FVENCIMIENTO").InnerText, "'", "''") & "'"
        End If

        ' IDDIARIO is added without quotes, and only when it is numeric.
        If ODocAux.SelectSingleNode("RESPUESTA/IDDIARIO") IsNot Nothing AndAlso IsNumeric(ODocAux.SelectSingleNode("RESPUESTA/IDDIARIO").InnerText) Then
            sSQL = sSQL & " ,IDDIARIO= " & ODocAux.SelectSingleNode("RESPUESTA/IDDIARIO").InnerText
        End If

        ' The quote opened after NoObligacion is closed by whichever fragment comes next, because
        ' both the entity filter and the IdPrestamo filter start with a closing quote.
        ' NOOBLIGACION, NDOCENTIDAD, TDOCENTIDAD and IDPRESTAMO must all be present.
        sSQL = sSQL & " WHERE NoObligacion='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/NOOBLIGACION").InnerText, "'", "''")

        ' The text "NULL" in NDOCENTIDAD leaves out the entity filters, so the update then matches
        ' on obligation, loan and company only.
        If ODocAux.SelectSingleNode("RESPUESTA/NDOCENTIDAD").InnerText <> "NULL" Then
            sSQL = sSQL & "' AND NDocEntidad='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/NDOCENTIDAD").InnerText, "'", "''") & "' AND TDocEntidad='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/TDOCENTIDAD").InnerText, "'", "''")
        End If

        sSQL = sSQL & "' AND IdPrestamo='" & Replace(ODocAux.SelectSingleNode("RESPUESTA/IDPRESTAMO").InnerText, "'", "''") & "' AND IDKATIOS='" & Idkatios & "'"

        If gSql.SQL_EjecutaSentencia(sSQL, lRegs, sError) Then
            ODocAux.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return ODocAux
        Else
            Return oCfg.ArmarRtaError("10003", lRegs & sError)
        End If
    End Function

    ''' <summary>
    ''' Returns Ctivo and SaldoAFavor for loans not in state TERMINADO whose balance in favor
    ''' exceeds dValor. When paraTodos is False, it keeps only loans that have movements recorded
    ''' for idProceso.
    ''' </summary>
    Public Function getPrstmsCorteProceso(ByVal dValor As Decimal, ByVal idProceso As String, ByVal paraTodos As Boolean) As XmlDocument
        Dim oRta As New XmlDocument
        Dim gSql As New GSQL(gsConexion)
        Dim lNoErr As Long
        Dim sError As String

        Dim sSQL As String
        ' dValor is concatenated with the current culture's decimal format, so a comma decimal
        ' separator would change the SQL text.
        sSQL = "select p.Ctivo,s.SaldoAFavor  from Prstms p with(nolock) " &
               "inner join PrstmsSaldos s with(nolock) on p.IdPrestamo = s.IdPrestamo where p.IdKatios ='" & gsIdKatios & "' and s.SaldoAFavor >" & dValor &
               " and p.IdEstado <> 'TERMINADO'"

        If Not paraTodos Then
            sSQL = sSQL & " and p.Ctivo in (select distinct(Ctivo) from PRSTMSMovimientos with(nolock) where IdProceso ='" & Replace(idProceso, "'", "''") & "') "
        End If

        sSQL = sSQL & " for xml auto , type"


        oRta = gSql.sql_SeleccionRegistrosXML(sSQL, lNoErr, sError)
        ' On failure, the returned document carries ERROR 10003 and a DESCRIPCION made of the
        ' error number followed by the message.
        If lNoErr = 0 Then
            Return oRta
        Else
            oRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lNoErr & sError & "</DESCRIPCION></RESPUESTA>")
            Return oRta
        End If

    End Function
    ''' <summary>
    ''' Returns only Ctivo, under the same balance and state filters as getPrstmsCorteProceso with
    ''' paraTodos True.
    ''' </summary>
    Public Function getPrstmsCorte(ByVal dValor As Decimal) As XmlDocument
        Dim oRta As New XmlDocument
        Dim gSql As New GSQL(gsConexion)
        Dim lNoErr As Long
        Dim sError As String

        Dim sSQL As String
        sSQL = "select p.Ctivo from Prstms p with(nolock) " &
               "inner join PrstmsSaldos s with(nolock) on p.IdPrestamo = s.IdPrestamo where p.IdKatios ='" & gsIdKatios & "' and s.SaldoAFavor >" & dValor &
               " and p.IdEstado <> 'TERMINADO'" &
                  " for xml auto , type"

        oRta = gSql.sql_SeleccionRegistrosXML(sSQL, lNoErr, sError)
        If lNoErr = 0 Then
            Return oRta
        Else
            oRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lNoErr & sError & "</DESCRIPCION></RESPUESTA>")
            Return oRta
        End If
    End Function

    ''' <summary>
    ''' Returns the movements of one process within the half-open range after fechaCorteIn up to and
    ''' including fechaCorte, ordered by Ctivo and then Fecha. The dates are formatted as
    ''' yyyy-MM-dd, so the range does not depend on the culture. When no process is given, "-1" is
    ''' used.
    ''' </summary>
    Public Function getPrstmsMovimientos(ByVal fechaCorte As Date, fechaCorteIn As Date, Optional sIdProceso As String = "-1") As XmlDocument
        Dim oRta As New XmlDocument
        Dim gSql As New GSQL(gsConexion)
        Dim lNoErr As Long
        Dim sError As String

        Dim sSQL As String
        sSQL = " select * from PRSTMSMovimientos with(nolock) where IdProceso ='" & Replace(sIdProceso, "'", "''") & "' and IdKatios ='" & gsIdKatios &
               "' and  fecha > '" & fechaCorteIn.ToString("yyyy-MM-dd") & "' and fecha <= '" & fechaCorte.ToString("yyyy-MM-dd") &
               "' order by Ctivo , Fecha asc for xml auto , type "

        oRta = gSql.sql_SeleccionRegistrosXML(sSQL, lNoErr, sError)
        If lNoErr = 0 Then
            Return oRta
        Else
            oRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lNoErr & sError & "</DESCRIPCION></RESPUESTA>")
            Return oRta
        End If
    End Function

    Public Function getRegionales() As XmlDocument
        Dim oRta As New XmlDocument
        Dim gSql As New GSQL(gsConexion)
        Dim lNoErr As Long
        Dim sError As String

        Dim sSQL As String
        ' Lists the units under nivel1 '0001'. Each code is the three levels concatenated, so
        ' '0001', '02' and '03' give '00010203'.
        sSQL = " select nivel1 + nivel2 + nivel3 AS Codigo, descripcion AS Descripcion from claempresas where nivel1='0001' and idkatios = '" & gsIdKatios & "' " & " for xml auto , type "

        oRta = gSql.sql_SeleccionRegistrosXML(sSQL, lNoErr, sError)
        If lNoErr = 0 Then
            Return oRta
        Else
            oRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lNoErr & sError & "</DESCRIPCION></RESPUESTA>")
            Return oRta
        End If
    End Function

End Class
