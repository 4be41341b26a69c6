' Registers a new loan together with its accounting. addPrestamo fills the shared oDetalle with
' the loan's fields, charges and derived amounts, and hands the loan to FRNLorrinix.addPrestamos.
' Only if that call reports ERROR "0" does it do the rest: it sends each administrative charge to
' procesarGenCXPCXC as a receivable or payable, each in its own transaction, and then runs
' procesar for concept 5006. generarXMLConceptosCXC builds the small charge document those calls
' consume. addAmortizacionVar is separate from that flow: it reads a variable amortization
' schedule from XML and passes it to FRNLorrinix inside a command the caller supplies, quota by
' quota for a loan or whole for an application.
Imports PrisaDex
Imports ElraZo
Imports System.Xml.Serialization

Partial Public Class PRSTSM
    ''' <summary>
    ''' Returns Nothing if a transaction cannot be opened, and throws if a charge posting fails. If
    ''' the loan call reports an error, its response comes back unchanged. On success it returns a
    ''' DIARIO document built from oDetalle, not the loan response.
    ''' </summary>
    Public Overloads Function addPrestamo(ByVal idDiario As Long, xSolicitud As Xml.XmlDocument, Optional ByVal xParametros As Xml.XmlDocument = Nothing) As Xml.XmlDocument
        Dim xRta, xValores As New Xml.XmlDocument
        Dim xDetalle As New Xml.XmlDocument
        Dim CtaActivoFondo As String
        Dim oCmdTransaccion As SqlClient.SqlCommand
        Dim sMsgError As String
        Dim pIGIdDiario, pITCodigo As Long
        Dim pDINumero As Long
        Dim CapitalInicialTotal As Decimal
        Dim nValor1 As Decimal
        Dim nValor2 As Decimal
        Dim xDocAmortizacion As New Xml.XmlDocument 'Documento de amortizacion
        Dim NPagaduria As String
        Dim cont As Integer = 1
        ' oDetalle is a class member, not a local. It is replaced on every call so entries from an
        ' earlier call do not carry over, and its contents later become the body of the returned
        ' DIARIO document.
        oDetalle = New ADetalle
        Dim xCXC As Xml.XmlDocument
        Dim sXMLDiario As String
        Dim sXSql As String
        Dim oFinanciero As New FRNLorrinix(IdLorrinix)
        Dim oGSQLCXC As GSQL

        xCXC = New Xml.XmlDocument
        ' The fund account comes back as two numeric parts joined by "-". For example, "12-345"
        ' gives pITCodigo 12 and pDINumero 345. A value without "-", or with non-numeric parts,
        ' makes the conversions below throw.
        CtaActivoFondo = oFinanciero.get_CtivoFondo("5006", True)
        pITCodigo = CtaActivoFondo.Split("-"(0))(0)
        pDINumero = CtaActivoFondo.Split("-"(0))(1)

        ' Opens the entry for concept 5006 as CREACION. It ties together the journal id, the loan
        ' and the two fund account parts.
        oDetalle.addEValor(cont, "5006", "0", 0, 0, "CREACION", idDiario, Me.IdPrestamo, pDINumero, pITCodigo)

        ' Each loan field is recorded by name as an ACTUALIZACION and keyed to the loan and its
        ' document. Plain fields pass "0" and 0 as the fourth and fifth arguments, while charges
        ' and derived amounts below also pass their amount in the fifth position.
        oDetalle.addValor("NDoc", "ACTUALIZACION", Me.NDoc, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("TDoc", "ACTUALIZACION", Me.TDoc, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("IdPrestamo", "ACTUALIZACION", Me.IdPrestamo, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Descripcion", "ACTUALIZACION", Me.Descripcion.TrimEnd, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("IdTipoPrestamo", "ACTUALIZACION", Me.IdTipoPrestamo, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("FechaCreacion", "ACTUALIZACION", Me.FechaCreacion, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("FechaInicial", "ACTUALIZACION", Me.FechaInicial, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("FechaDesembolso", "ACTUALIZACION", Me.FechaDesembolso, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("CapitalSolicitado", "ACTUALIZACION", Me.CapitalSolicitado, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("CapitalInicial", "ACTUALIZACION", Me.CapitalInicial, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Interes", "ACTUALIZACION", Me.Interes, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Plazo", "ACTUALIZACION", Me.Plazo, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("IdEstado", "ACTUALIZACION", Me.IdEstado, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Producto", "ACTUALIZACION", Me.Producto, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Ctivo", "ACTUALIZACION", Me.Ctivo, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Empresa", "ACTUALIZACION", Me.Empresa, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Asociado1", "ACTUALIZACION", Me.Asociado1, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Asociado2", "ACTUALIZACION", Me.Asociado2, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Asociado3", "ACTUALIZACION", Me.Asociado3, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("TDocPagaduria", "ACTUALIZACION", Me.TDocPagaduria, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("NDocPagaduria", "ACTUALIZACION", Me.NDocPagaduria, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("TDocFondeador", "ACTUALIZACION", Me.TDocFondeador, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("NDocFondeador", "ACTUALIZACION", Me.NDocFondeador, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")

        oDetalle.addValor("Solicitud", "ACTUALIZACION", Me.Solicitud, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("SubEstado", "ACTUALIZACION", Me.SubEstado, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("PGCodigo", "ACTUALIZACION", Me.PGCodigo, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("OFCodigo", "ACTUALIZACION", Me.OFCodigo, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("KAsociada", "ACTUALIZACION", Me.KAsociada, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Comercial", "ACTUALIZACION", Me.Comercial, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")


        ' These balances are read from PRSTMSSALDOS, so that member must be set before this method
        ' runs.
        oDetalle.addValor("Ccausadas", "ACTUALIZACION", Me.PRSTMSSALDOS.Ccausadas, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Cpagadas", "ACTUALIZACION", Me.PRSTMSSALDOS.Cpagadas, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("Cvencidas", "ACTUALIZACION", Me.PRSTMSSALDOS.Cvencidas, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("SaldoAFavor", "ACTUALIZACION", Me.PRSTMSSALDOS.SaldoAFavor, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("ValorCuotaCorriente", "ACTUALIZACION", Me.ValorCuotaCorriente, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("ValorCuotaTotal", "ACTUALIZACION", Me.ValorCuotaTotal, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("FechaUltimoPago", "ACTUALIZACION", Me.PRSTMSSALDOS.FechaUltimoPago, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("CapitalVencido", "ACTUALIZACION", Me.PRSTMSSALDOS.CapitalVencido, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")

        oDetalle.addValor("DiasIncorporacion", "ACTUALIZACION", Me.DiasIncorporacion, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("MetodoIncorporacion", "ACTUALIZACION", Me.MetodoIncorporacion, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("IdProyectoVenta", "ACTUALIZACION", Me.IdProyectoVenta, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        oDetalle.addValor("SaldoCapital", "ACTUALIZACION", Me.PRSTMSSALDOS.SaldoCapital, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")

        ' If the NPAGADURIA parameter is absent, NPagaduria stays Nothing and is still passed to
        ' addPrestamos below.
        If xParametros IsNot Nothing Then
            If xParametros.DocumentElement IsNot Nothing Then
                If xParametros.DocumentElement.SelectSingleNode("PARAMETRO[@ID='NPAGADURIA']") IsNot Nothing Then
                    NPagaduria = xParametros.DocumentElement.SelectSingleNode("PARAMETRO[@ID='NPAGADURIA']").InnerText
                    oDetalle.addValor("NPagaduria", "ACTUALIZACION", NPagaduria, "0", 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
                End If
            End If
        End If
        ' Each charge gets one entry under its own name, with its amount in both value positions.
        For Each olstCargo As PrisaDex.PrestamosCargos In PrestamosCargos
            oDetalle.addValor(olstCargo.Nombre, "ACTUALIZACION", olstCargo.Valor, "0", olstCargo.Valor, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        Next
        ' The plan is wrapped in an XMLVALORES root so the absolute paths below resolve from it.
        sXMLDiario = "<XMLVALORES>"
        sXMLDiario &= TraerPlanXML(False).OuterXml
        sXMLDiario &= "</XMLVALORES>"

        xDetalle.LoadXml(sXMLDiario)
        ' If the plan has no ENCABEZADO/VALOR, CapitalInicialTotal stays 0 and VALINGRESO ends up
        ' as the negative sum of the deducted charges.
        If xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/VALOR") IsNot Nothing Then
            CapitalInicialTotal = xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/VALOR").InnerText
        End If
        nValor2 = CapitalInicialTotal
        If xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']") IsNot Nothing Then
            ' The INTINICIALES charge amount is recorded a second time under DIVERSAS.
            nValor1 = xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']").Attributes("VALOR").Value
            oDetalle.addValor("DIVERSAS", "ACTUALIZACION", nValor1, "0", nValor1, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        End If
        If xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']") IsNot Nothing Then
            ' AFILIACION is treated as a gross amount that includes 16%. It is split into net and
            ' tax, and the tax is recorded as IVA. Example: an AFILIACION of 116 gives a net of
            ' 100 and an IVA of 16.
            nValor1 = CDec(xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']").Attributes("VALOR").Value) / 1.16
            nValor2 = nValor1 * 0.16
            oDetalle.addValor("IVA", "ACTUALIZACION", nValor2, "0", nValor2, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        End If
        ' AFILIACION, INTINICIALES, APORTEINICIAL and SEGURO are each subtracted in full from the
        ' plan VALOR, and only when present. Example: a VALOR of 10000 with AFILIACION 116 and
        ' SEGURO 200 gives a VALINGRESO of 9684.
        If xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']") IsNot Nothing Then
            CapitalInicialTotal -= CDec(xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']").Attributes("VALOR").Value)
        End If
        If xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']") IsNot Nothing Then
            CapitalInicialTotal -= CDec(xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']").Attributes("VALOR").Value)
        End If
        If xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='APORTEINICIAL']") IsNot Nothing Then
            CapitalInicialTotal -= CDec(xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='APORTEINICIAL']").Attributes("VALOR").Value)
        End If
        If xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='SEGURO']") IsNot Nothing Then
            CapitalInicialTotal -= CDec(xDetalle.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='SEGURO']").Attributes("VALOR").Value)
        End If
        oDetalle.addValor("VALINGRESO", "ACTUALIZACION", CapitalInicialTotal, "0", CapitalInicialTotal, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
        ' The response must contain an ERROR child, because the check below reads it without
        ' testing for Nothing.
        xRta = oFinanciero.addPrestamos(Me, pIGIdDiario, xSolicitud, NPagaduria)
        ' The charge documents and the journal are posted only when the loan response reports
        ' ERROR "0". Otherwise the caller gets that response unchanged.
        If xRta.DocumentElement.SelectSingleNode("ERROR").InnerText = "0" Then
        ' Only ADMIN charges are posted here. FinIncluido "3" produces a receivable (CXC) and "4"
        ' a payable (CXP); any other charge is skipped.
        For Each oPrestamoCargo In Me.PrestamosCargos
            If oPrestamoCargo.TipoCargo = "ADMIN" AndAlso oPrestamoCargo.FinIncluido = "3" Then
                xCXC = generarXMLConceptosCXC(Me, "CXC", oPrestamoCargo.Valor, oPrestamoCargo.Nombre)
                oFinanciero.OCPrestamo = Me
                oGSQLCXC = New GSQL(oFinanciero.Conexion)
                ' Each charge opens its own connection and transaction. If opening fails, the
                ' method returns Nothing, and charges already committed stay committed.
                oCmdTransaccion = oGSQLCXC.crearTransaccion(pIGIdDiario, sMsgError)
                If oCmdTransaccion Is Nothing Then
                    oGSQLCXC.closeConnection()
                    Return Nothing
                End If
                Call oFinanciero.procesarGenCXPCXC(Date.Now, Me.TDUsuarioActivo, Me.NDUsuarioActivo, Me.UrlStorage, Nothing, oCmdTransaccion, pIGIdDiario, "", Me.Empresa, Me.TDocEmpresa, "", Date.Now, "", "", xCXC.OuterXml, True)
                ' A nonzero pIGIdDiario after processing is treated as failure. The current
                ' transaction is rolled back and an exception naming the loan Ctivo and the charge
                ' is thrown. Earlier charges were committed in their own transactions and are not
                ' undone.
                If pIGIdDiario <> 0 Then
                    oCmdTransaccion.Transaction.Rollback()
                    oGSQLCXC.closeConnection()
                    Throw New Exception("Error al crear CXC Crédito:" & Me.Ctivo & " Cargo:" & oPrestamoCargo.Nombre)
                Else
                    If pIGIdDiario = 0 Then
                        oCmdTransaccion.Transaction.Commit()
                    Else
                        oCmdTransaccion.Transaction.Rollback()
                    End If
                End If
                oGSQLCXC.closeConnection()
                oGSQLCXC = Nothing
            ElseIf oPrestamoCargo.TipoCargo = "ADMIN" AndAlso oPrestamoCargo.FinIncluido = "4" Then
                ' Same sequence as the receivable branch above, but the document is built as CXP.
                xCXC = generarXMLConceptosCXC(Me, "CXP", oPrestamoCargo.Valor, oPrestamoCargo.Nombre)
                oFinanciero.OCPrestamo = Me
                oGSQLCXC = New GSQL(oFinanciero.Conexion)
                oCmdTransaccion = oGSQLCXC.crearTransaccion(pIGIdDiario, sMsgError)
                If oCmdTransaccion Is Nothing Then
                    oGSQLCXC.closeConnection()
                    Return Nothing
                End If
                Call oFinanciero.procesarGenCXPCXC(Date.Now, Me.TDUsuarioActivo, Me.NDUsuarioActivo, Me.UrlStorage, Nothing, oCmdTransaccion, pIGIdDiario, "", Me.Empresa, Me.TDocEmpresa, "", Date.Now, "", "", xCXC.OuterXml, True)
                If pIGIdDiario <> 0 Then
                    oCmdTransaccion.Transaction.Rollback()
                    oGSQLCXC.closeConnection()
                    Throw New Exception("Error al crear CXP Crédito:" & Me.Ctivo & " Cargo:" & oPrestamoCargo.Nombre)
                Else
                    If pIGIdDiario = 0 Then
                        oCmdTransaccion.Transaction.Commit()
                    Else
                        oCmdTransaccion.Transaction.Rollback()
                    End If
                End If
                oGSQLCXC.closeConnection()
                oGSQLCXC = Nothing
            End If
        Next
            Dim oFrnLorrinix As New FRNLorrinix(IdLorrinix)
            Dim xRespuesta As New Xml.XmlDocument
            xRespuesta = oFrnLorrinix.get_DetalleDiario(idDiario)
            Dim sXML2 As String
            If xRespuesta IsNot Nothing Then
                ' Copies every attribute of the stored journal header except IDDIARIO, so the id
                ' written next is the only one on the rebuilt element.
                If xRespuesta.SelectSingleNode("RESPUESTA/DIARIO").Attributes IsNot Nothing Then
                    For Each att As Xml.XmlAttribute In xRespuesta.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                        If Not att.Name.ToUpper.Trim = "IDDIARIO" Then
                            ' Values are placed inside single-quoted attributes, so &, <, > and '
                            ' are escaped before concatenation.
                            sXML2 &= " " & att.Name & "='" & att.Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;") & "'"
                        End If
                    Next
                End If
            End If
            ' xRta is overwritten here, so the caller receives this DIARIO document instead of the
            ' addPrestamos response. idDiario is numeric and needs no escaping.
            sXSql &= ("<DIARIO IdDiario=" & Chr(34) & idDiario & Chr(34) & sXML2 & ">")
            sXSql &= oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
            sXSql &= ("</DIARIO>")
            xRta.LoadXml(sXSql)
            Dim oGSQLCXP As New GSQL(oFrnLorrinix.Conexion)
            ' Concept 5006 is processed in a new transaction, opened only after every charge has
            ' been committed. It commits only if pIGIdDiario is still 0 afterwards.
            Dim scomt2 As SqlClient.SqlCommand = oGSQLCXP.crearTransaccion(pIGIdDiario, sMsgError)
            If scomt2 Is Nothing Then
                oGSQLCXP.closeConnection()
                Return Nothing
            End If
            procesar("5006", idDiario, scomt2, pIGIdDiario, True, True, "", "", Nothing, False)
            If pIGIdDiario = 0 Then
                scomt2.Transaction.Commit()
            Else
                scomt2.Transaction.Rollback()
            End If
            oGSQLCXP.closeConnection()
        End If
        Return xRta
    End Function
    ''' <summary>
    ''' Has no As clause, so it returns Object. The result looks like RESPUESTA/CREDITO, with
    ''' attributes IDPRESTAMO, MEMO, TIPO and TIPOCXCCXP, containing TRXS with VALORTRX and one TRX
    ''' that carries the account name.
    ''' </summary>
    Public Function generarXMLConceptosCXC(ByVal oPrstm As PRSTSM, ByVal sTipoCXCXP As String, ByVal dValor As Double, ByVal sNombreCuenta As String)
        Dim xRta As New Xml.XmlDocument
        Dim ele, nodo As System.Xml.XmlNode, att As Xml.XmlAttribute
        Try
            xRta.LoadXml("<RESPUESTA/>")
            nodo = xRta.CreateElement("CREDITO")
            att = xRta.CreateAttribute("IDPRESTAMO")
            att.Value = oPrstm.IdPrestamo
            nodo.Attributes.Append(att)
            att = xRta.CreateAttribute("MEMO")
            ' The memo reads as the type followed by " generada por " and the trimmed account
            ' name, for example "CXC generada por " plus the charge name.
            att.Value = sTipoCXCXP & " generada por " & sNombreCuenta.Trim
            nodo.Attributes.Append(att)
            att = xRta.CreateAttribute("TIPO")
            att.Value = ""
            nodo.Attributes.Append(att)
            att = xRta.CreateAttribute("TIPOCXCCXP")
            att.Value = sTipoCXCXP
            nodo.Attributes.Append(att)
            xRta.DocumentElement.AppendChild(xRta.ImportNode(nodo, True))

            nodo = xRta.CreateElement("TRXS")
            att = xRta.CreateAttribute("VALORTRX")
            att.Value = dValor
            nodo.Attributes.Append(att)
            xRta.DocumentElement.SelectSingleNode("CREDITO").AppendChild(xRta.ImportNode(nodo, True))


            ele = xRta.CreateElement("TRX")
            att = xRta.CreateAttribute("NombreCuenta")
            att.Value = sNombreCuenta
            ele.Attributes.Append(att)
            att = xRta.CreateAttribute("CR")
            ' The amount always goes on the debit side with CR at 0, for both CXC and CXP
            ' documents.
            att.Value = 0
            ele.Attributes.Append(att)
            att = xRta.CreateAttribute("DB")
            att.Value = dValor
            ele.Attributes.Append(att)
            xRta.DocumentElement.SelectSingleNode("CREDITO/TRXS").AppendChild(xRta.ImportNode(ele, True))

            Return xRta

        Catch ex As Exception
            ' Any failure while building the document returns Nothing instead of throwing.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs on the caller's command and leaves committing to the caller. It returns an empty
    ''' document when xDoc is empty or sTablero is neither PRESTAMO nor SOLICITUD.
    ''' </summary>
    Public Function addAmortizacionVar(ByVal xDoc As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal sTablero As String) As Xml.XmlDocument
        Dim oFrnLorrinix As New FRNLorrinix(IdLorrinix)
        Dim idAmortizacion As Long
        Dim xRespuesta As New Xml.XmlDocument
        Dim xDCXB As New Xml.XmlDocument
        Dim idCuenta As String
        Dim valor As Double
        Dim concepto As String
        Dim nocuota As Integer
        Dim FechaVencimiento As String

        Try

            If Not xDoc.Equals(String.Empty) Then
                xDCXB.LoadXml(xDoc)
                ' idCuenta is read from the first Amortizacion element only, so every quota in the
                ' document is filed under that one account.
                idCuenta = xDCXB.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion").Attributes("idCuenta").Value
                If sTablero.Trim.ToUpper = "PRESTAMO" Then
                    For Each ele As Xml.XmlNode In xDCXB.DocumentElement.SelectNodes("//AmortizacionVar/Amortizacion/Cuota")
                        nocuota = ele.Attributes("NoCuota").Value
                        ' A quota without a valid due date gets Date.MinValue, stored in its
                        ' string form because FechaVencimiento is a String.
                        If IsDate(ele.Attributes("FechaVencimiento").Value) Then
                            FechaVencimiento = ele.Attributes("FechaVencimiento").Value
                        Else
                            FechaVencimiento = Date.MinValue
                        End If
                        concepto = ele.Attributes("Concepto").Value
                        valor = ele.Attributes("Valor").Value
                        ' Sends one call per quota, each with idAmortizacion starting at 0 in this
                        ' method. Every call replaces xRespuesta, so only the last quota's
                        ' response is returned.
                        xRespuesta = oFrnLorrinix.addAmortizacionVar(Me, oCmdEjecutar, idAmortizacion, idCuenta, nocuota, FechaVencimiento, concepto, valor)
                    Next

                ElseIf sTablero.Trim.ToUpper = "SOLICITUD" Then
                    ' For an application, the whole schedule document goes to FRNLorrinix in a
                    ' single call.
                    xRespuesta = oFrnLorrinix.updateAmortizacionVarSol(Me, oCmdEjecutar, idAmortizacion, idCuenta, xDoc)
                End If
            End If

        Catch ex As Exception
            ' Any exception, including a missing attribute or a non-numeric NoCuota or Valor,
            ' becomes an ERROR 1 response that carries the exception message.
            xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
        End Try
        Return xRespuesta
    End Function
End Class
