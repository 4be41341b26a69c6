' Computes and posts the adjustment between a loan and a simulated copy of it. simular registers
' the simulation through the business object, loads the simulated loan under its negated key, and
' passes it to ajustePago. ajustePago opens a database transaction and calls calcularDiferencia,
' which turns each balance and per-concept difference into debit or credit entries on oDetalle. In
' presentation mode ajustePago then commits straight away; otherwise it posts the entries as a
' dated journal adjustment before deciding between commit and rollback. simular then builds the
' simulation's statement and deletes the simulated loan, while convertirXMLAjuste separately
' reshapes a DETALLES list into a TRXS document with a net value.
Imports System.Xml

Partial Public Class PRSTSM

    ''' <summary>
    ''' Compares the simulated loan against this one, taking every difference as simulation minus
    ''' current. The METODO read from the installment payment XML decides the handling: XCONCEPTO
    ''' records one entry per balance or concept, while SDOFAVOR folds every signed difference into
    ''' a single saldo-a-favor amount. The result is whatever oDetalle.getXMLActualizacion returns
    ''' once these entries have been added.
    ''' </summary>
    Public Function calcularDiferencia(ByVal oPrestamoSimulacion As PRSTSM, ByVal oFRNegocio As FRNKatios, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal bEsPresentacion As Boolean) As Xml.XmlDocument
        Dim iValor As Integer
        Dim esFavor As Double = 0
        Dim tipoAplica As String = ""
        Dim oXMLSimulacionSinAjuste As New XmlDocument
        Dim oXMLTmpSimulacionSinAjuste As New XmlDocument
        Dim oXMLSimulacionConAjuste As New XmlDocument
        Dim name As String = ""
        Dim nodeAtt As XmlAttribute
        Dim nodePrestamoOrigen As XmlNode

        ' A missing METODO attribute falls back to XCONCEPTO. Any other value makes each
        ' per-balance and per-concept branch below do nothing, though the paid-installment entry
        ' and the new-concept loop still add entries.
        oXMLSimulacionConAjuste = getXMLPagosCuota()
        If oXMLSimulacionConAjuste.SelectSingleNode("PGCUOTA/AJUSTES/@METODO") IsNot Nothing Then
            tipoAplica = oXMLSimulacionConAjuste.SelectSingleNode("PGCUOTA/AJUSTES/@METODO").InnerText
        Else
            tipoAplica = "XCONCEPTO"
        End If

        ' The paid-installment count is recorded in both modes. A positive difference becomes a DB
        ' entry and a negative one a CR entry with its absolute value; e.g. simulation 5 against
        ' current 3 gives DB 2 and raises this loan's Cpagadas to 5. Equal counts add nothing.
        iValor = oPrestamoSimulacion.PRSTMSSALDOS.Cpagadas - Me.PRSTMSSALDOS.Cpagadas
        If iValor > 0 Then
            oDetalle.addValor("CPagadas", "DB", iValor, 0, iValor, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
            Me.PRSTMSSALDOS.Cpagadas += iValor
        ElseIf iValor < 0 Then
            iValor = -1 * iValor
            oDetalle.addValor("CPagadas", "CR", iValor, 0, iValor, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
            Me.PRSTMSSALDOS.Cpagadas -= iValor
        End If

        ' Each balance below follows the same pattern: under XCONCEPTO the difference goes to
        ' adicionarDetalle together with the current value, and under SDOFAVOR it is added, sign
        ' included, to esFavor.
        Dim saldoCapital As Double = oPrestamoSimulacion.PRSTMSSALDOS.SaldoCapital - Me.PRSTMSSALDOS.SaldoCapital

        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(saldoCapital, "SaldoCapital", "SaldoCapital", Me.PRSTMSSALDOS.SaldoCapital)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + saldoCapital
        End If

        Dim scak As Double = oPrestamoSimulacion.PRSTMSSALDOS.SCAK - PRSTMSSALDOS.SCAK
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(scak, "SCAK", "SCAK", PRSTMSSALDOS.SCAK)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + scak
        End If
        Dim SCAI As Double = oPrestamoSimulacion.PRSTMSSALDOS.SCAI - PRSTMSSALDOS.SCAI
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(SCAI, "SCAI", "SCAI", Me.PRSTMSSALDOS.SCAI)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + SCAI
        End If

        Dim SCAS As Double = oPrestamoSimulacion.PRSTMSSALDOS.SCAS - PRSTMSSALDOS.SCAS
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(SCAS, "SCAS", "SCAS", Me.PRSTMSSALDOS.SCAS)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + SCAS
        End If

        Dim SCAA As Double = oPrestamoSimulacion.PRSTMSSALDOS.SCAA - PRSTMSSALDOS.SCAA
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(SCAA, "SCAA", "SCAA", Me.PRSTMSSALDOS.SCAA)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + SCAA
        End If

        Dim SCAAV As Double = oPrestamoSimulacion.PRSTMSSALDOS.SCAAV - PRSTMSSALDOS.SCAAV
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(SCAAV, "SCAAV", "SCAAV", Me.PRSTMSSALDOS.SCAAV)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + SCAAV
        End If

        Dim pscactual As Double = oPrestamoSimulacion.PRSTMSSALDOS.SCActual - PRSTMSSALDOS.SCActual
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(pscactual, "SCActual", "SCActual", Me.PRSTMSSALDOS.SCActual)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + pscactual
        End If

        Dim IPTOT As Double = oPrestamoSimulacion.PRSTMSSALDOS.IMTOTAL - PRSTMSSALDOS.IMTOTAL

        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(IPTOT, "IMTOTAL", "IMTOTAL", PRSTMSSALDOS.IMTOTAL)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + IPTOT
        End If

        Dim KPAGADO As Double = oPrestamoSimulacion.PRSTMSSALDOS.KPAGADO - PRSTMSSALDOS.KPAGADO
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(KPAGADO, "KPAGADO", "KPAGADO", PRSTMSSALDOS.KPAGADO)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + KPAGADO
        End If

        Dim IPAGADO As Double = oPrestamoSimulacion.PRSTMSSALDOS.IPAGADO - PRSTMSSALDOS.IPAGADO
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(IPAGADO, "IPAGADO", "IPAGADO", PRSTMSSALDOS.IPAGADO)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor = esFavor + IPAGADO
        End If

        ' Both concept lists are read with the caller's command, which ajustePago creates together
        ' with its transaction.
        oXMLTmpSimulacionSinAjuste = oFRNegocio.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)

        oXMLSimulacionConAjuste = oFRNegocio.get_VConceptosPrestamo(oPrestamoSimulacion.IdPrestamo, oCmdEjecutar)

        For Each nodePrestamoOrigen In oXMLTmpSimulacionSinAjuste.SelectNodes("/RESPUESTA/CONCEPTOSXFONDO[@SIGLA !='K' and @SIGLA !='I']")
            name = nodePrestamoOrigen.Attributes("NOMBRE").Value
            Dim pagadoActual As Double = nodePrestamoOrigen.Attributes("PAGADO").Value
            Dim scActual As Double = nodePrestamoOrigen.Attributes("SC").Value
            Dim totalActual As Double = nodePrestamoOrigen.Attributes("TOTAL").Value

            If Not oXMLSimulacionConAjuste.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']/@PAGADO") Is Nothing Then
                Dim pagado As Double = oXMLSimulacionConAjuste.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']/@PAGADO").InnerText
                Dim sc As Double = oXMLSimulacionConAjuste.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']/@SC").InnerText
                Dim total As Double = oXMLSimulacionConAjuste.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']/@TOTAL").InnerText
                Dim iAjusteTrx As Double = 0

                iAjusteTrx = pagado - pagadoActual
                If tipoAplica = "XCONCEPTO" Then
                    If iAjusteTrx > 0 Then
                        oDetalle.addValor(nodePrestamoOrigen.Attributes("SIGLA").Value & "PAGADO", "DB", iAjusteTrx, 0, iAjusteTrx, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
                        ' The current-loan node is moved to the simulated value, so this working
                        ' document ends up mirroring the simulation's amounts.
                        nodePrestamoOrigen.Attributes("PAGADO").Value = nodePrestamoOrigen.Attributes("PAGADO").Value + iAjusteTrx
                    ElseIf iAjusteTrx < 0 Then
                        iAjusteTrx = -1 * iAjusteTrx
                        oDetalle.addValor(nodePrestamoOrigen.Attributes("SIGLA").Value & "PAGADO", "CR", iAjusteTrx, 0, iAjusteTrx, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
                        nodePrestamoOrigen.Attributes("PAGADO").Value = nodePrestamoOrigen.Attributes("PAGADO").Value - iAjusteTrx

                    End If
                ElseIf tipoAplica = "SDOFAVOR" Then
                    ' Under SDOFAVOR the signed difference is kept, so decreases offset increases
                    ' within esFavor.
                    esFavor += iAjusteTrx
                End If

                iAjusteTrx = sc - scActual
                If tipoAplica = "XCONCEPTO" Then
                    If iAjusteTrx > 0 Then
                        oDetalle.addValor("SC" & nodePrestamoOrigen.Attributes("SIGLA").Value, "DB", iAjusteTrx, 0, iAjusteTrx, IdPrestamo, NDoc, TDoc, "0", "")
                        nodePrestamoOrigen.Attributes("SC").Value = nodePrestamoOrigen.Attributes("SC").Value + iAjusteTrx
                    ElseIf iAjusteTrx < 0 Then
                        iAjusteTrx = -1 * iAjusteTrx
                        oDetalle.addValor("SC" & nodePrestamoOrigen.Attributes("SIGLA").Value, "CR", iAjusteTrx, 0, iAjusteTrx, IdPrestamo, NDoc, TDoc, "0", "")
                        nodePrestamoOrigen.Attributes("SC").Value = nodePrestamoOrigen.Attributes("SC").Value - iAjusteTrx
                    End If
                ElseIf tipoAplica = "SDOFAVOR" Then
                    esFavor += iAjusteTrx
                End If
                '*******TOTAL***********
                iAjusteTrx = total - totalActual
                If tipoAplica = "XCONCEPTO" Then
                    If iAjusteTrx > 0 Then
                        oDetalle.addValor("I" & nodePrestamoOrigen.Attributes("SIGLA").Value & "TOTAL", "DB", iAjusteTrx, 0, iAjusteTrx, IdPrestamo, NDoc, TDoc, "0", "")
                        nodePrestamoOrigen.Attributes("TOTAL").Value = nodePrestamoOrigen.Attributes("TOTAL").Value + iAjusteTrx
                    ElseIf iAjusteTrx < 0 Then
                        iAjusteTrx = -1 * iAjusteTrx
                        oDetalle.addValor("I" & nodePrestamoOrigen.Attributes("SIGLA").Value & "TOTAL", "CR", iAjusteTrx, 0, iAjusteTrx, IdPrestamo, NDoc, TDoc, "0", "")
                        nodePrestamoOrigen.Attributes("TOTAL").Value = nodePrestamoOrigen.Attributes("TOTAL").Value - iAjusteTrx
                    End If
                ElseIf tipoAplica = "SDOFAVOR" Then
                    esFavor += iAjusteTrx
                End If
            End If
        Next

        '************************ CONCEPTOS NO APLICADOS ANTES
        For Each nodePrestamoOrigen In oXMLSimulacionConAjuste.SelectNodes("/RESPUESTA/CONCEPTOSXFONDO[@SIGLA !='K' and @SIGLA !='I']")
            name = nodePrestamoOrigen.Attributes("NOMBRE").Value
            If oXMLTmpSimulacionSinAjuste.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']") Is Nothing Then
                Dim xAjusteConcepto As XmlElement = oXMLTmpSimulacionSinAjuste.CreateElement("CONCEPTOSXFONDO")
                For Each att As XmlAttribute In nodePrestamoOrigen.Attributes
                    nodeAtt = oXMLTmpSimulacionSinAjuste.CreateAttribute(att.Name)
                    If att.Name.ToUpper = "IDPRESTAMO" Then
                        nodeAtt.Value = IdPrestamo
                    Else
                        nodeAtt.Value = att.Value
                    End If

                    xAjusteConcepto.Attributes.Append(nodeAtt)
                    ' PAGADO is matched in any letter case, while SC and TOTAL must match exactly.
                    If att.Name.ToUpper = "PAGADO" Or att.Name = "SC" Or att.Name = "TOTAL" Then
                        If att.Value > 0 Then
                            If att.Name.ToUpper() = "TOTAL" Then
                                ' SIGLA is re-read from the simulation document by NOMBRE, which
                                ' yields the first concept of that name; the naming scheme is the
                                ' same as in the first loop.
                                oDetalle.addValor("I" & nodePrestamoOrigen.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']").Attributes("SIGLA").Value & att.Name, "DB", nodeAtt.Value, 0, nodeAtt.Value, IdPrestamo, NDoc, TDoc, "0", "")
                            ElseIf att.Name = "SC" Then
                                oDetalle.addValor("SC" & nodePrestamoOrigen.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']").Attributes("SIGLA").Value, "DB", nodeAtt.Value, 0, nodeAtt.Value, IdPrestamo, NDoc, TDoc, "0", "")
                            Else
                                oDetalle.addValor(nodePrestamoOrigen.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@NOMBRE='" & name & "']").Attributes("SIGLA").Value & att.Name, "DB", nodeAtt.Value, 0, nodeAtt.Value, IdPrestamo, NDoc, TDoc, "0", "")
                            End If

                        End If
                    End If

                Next
                oXMLTmpSimulacionSinAjuste.SelectSingleNode("/RESPUESTA").AppendChild(xAjusteConcepto)

            End If
        Next
        '*********************************** DIFERENCIA FAVOR **********************
        Dim SaldoFavPAjuste As Double = oPrestamoSimulacion.PRSTMSSALDOS.SaldoAFavor - Me.PRSTMSSALDOS.SaldoAFavor
        If tipoAplica = "XCONCEPTO" Then
            adicionarDetalle(SaldoFavPAjuste, "SaldoAFavor", "SaldoAFavor", Me.PRSTMSSALDOS.SaldoAFavor)
        ElseIf tipoAplica = "SDOFAVOR" Then
            esFavor += SaldoFavPAjuste
            esFavor = -1 * esFavor
            adicionarDetalle(esFavor, "SaldoAFavor", "SaldoAFavor", Me.PRSTMSSALDOS.SaldoAFavor)
        End If

        Dim sDato As String = ""

        sDato = oXMLTmpSimulacionSinAjuste.DocumentElement.SelectSingleNode("//RESPUESTA").OuterXml.Replace("RESPUESTA", "CONCEPTOS").Replace("CONCEPTOSXFONDO", "CONCEPTO")
        oXMLTmpSimulacionSinAjuste.LoadXml(sDato)

        Return oDetalle.getXMLActualizacion

    End Function
     ''' <summary>
     ''' Runs calcularDiferencia inside a new database transaction and, unless in presentation mode,
     ''' posts the resulting entries as a journal adjustment before committing. Failures return a
     ''' RESPUESTA with ERROR 10004 and a description.
     ''' </summary>
     Public Function ajustePago(ByVal oPrestamoSimulacion As PRSTSM, ByVal loRNAKatios As FRNKatios, ByVal sCuota As String, ByVal bVienePresentacion As Boolean, Optional ByVal dFechaAj As String = "", Optional ByRef xConceptosXML As XmlDocument = Nothing) As XmlDocument
        Dim xml As New XmlDocument
        Dim loGsql As GSQL = Nothing
        Dim cmdEjecutar As SqlClient.SqlCommand = Nothing
        Try
            loGsql = New GSQL(loRNAKatios.Conexion)
            Dim CCdebito As Double = 0
            Dim oXMLDetalle As XmlDocument = New XmlDocument
            Dim resp As New XmlDocument
            Dim recordsAffected As Long
            Dim descError As String
            Dim error2 As Boolean = False
            ' crearTransaccion fills recordsAffected and descError. recordsAffected is checked
            ' again after posting to decide between commit and rollback.
            cmdEjecutar = loGsql.crearTransaccion(recordsAffected, descError)
            If cmdEjecutar Is Nothing Then
                loGsql.closeConnection()
                Trace.we7Trace.GetInstance.escribir(1, "calcularDiferencia", "ERROR EN CREAR TRANSACCIÓN DE BASE DE DATOS")
                xml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>ERROR EN CREAR TRANSACCIÓN DE BASE DE DATOS</DESCRIPCION></RESPUESTA>")
                Return xml
            End If
            Dim oXMLDiferenciaConceptos As New XmlDocument

            oXMLDiferenciaConceptos = calcularDiferencia(oPrestamoSimulacion, loRNAKatios, cmdEjecutar, bVienePresentacion)

            ' The ByRef xConceptosXML receives the difference XML only when the caller passed a
            ' document; a Nothing argument stays Nothing.
            If Not xConceptosXML Is Nothing Then
                xConceptosXML = oXMLDiferenciaConceptos
            End If
            ' Presentation mode commits without posting to the journal and returns the difference
            ' entries themselves.
            If bVienePresentacion Then
                cmdEjecutar.Transaction.Commit()
                loGsql.closeConnection()
                Return oXMLDiferenciaConceptos
            Else
                If dFechaAj = "" Then
                    ' An empty date defaults to today. Any supplied string must be parsable by
                    ' CDate below, or the catch block reports the failure.
                    dFechaAj = Now.ToString("yyyy/MM/dd")
                End If
            End If

            ' The entries are homologated into the journal structure and accounting accounts are
            ' appended. They are then processed as a credit adjustment on this loan's XML under
            ' the given date.
            Dim XMLTMPDIARIO As XmlDocument = loRNAKatios.homologarEstructura(oXMLDiferenciaConceptos)
            loRNAKatios.appendXMLContabilidadCuenta(oXMLDiferenciaConceptos, XMLTMPDIARIO)
            loRNAKatios.procesarAjusteCreditoTRX(CDate(dFechaAj), "AJUSTE POR FECHA", "SIMULACION", XMLTMPDIARIO, loRNAKatios.get_OPrestamoXML(Me.IdPrestamo, Me.UrlStorage, "1", False, "", True))
            ' A commit requires both a recordsAffected of 0 and desmarcarDiario returning True;
            ' every other outcome rolls back the transaction.
            If recordsAffected = 0 Then
                error2 = loRNAKatios.desmarcarDiario(Me.IdPrestamo, cmdEjecutar)
                If error2 Then
                    cmdEjecutar.Transaction.Commit()
                    loGsql.closeConnection()
                    Trace.we7Trace.GetInstance.escribir(1, "calcularDiferencia", "Procesamiento de Ajustes Exitoso")
                    resp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return resp
                Else
                    cmdEjecutar.Transaction.Rollback()
                    loGsql.closeConnection()
                    Trace.we7Trace.GetInstance.escribir(1, "calcularDiferencia", "ERROR ARMAR TRX DEL DIARIO")
                    xml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>ERROR ARMAR TRX DEL DIARIO</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If
            Else
                cmdEjecutar.Transaction.Rollback()
                loGsql.closeConnection()
                Trace.we7Trace.GetInstance.escribir(1, "calcularDiferencia", "ERROR ARMAR TRX DEL DIARIO")
                xml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>ERROR ARMAR TRX DEL DIARIO</DESCRIPCION></RESPUESTA>")
                Return xml
            End If
        Catch ex As Exception
            ' Rollback errors are swallowed so that the original exception is what gets reported.
            ' Its message is escaped so it can sit inside the XML text.
            If cmdEjecutar IsNot Nothing Then
                Try
                    cmdEjecutar.Transaction.Rollback()
                Catch
                End Try
                loGsql.closeConnection()
            End If
            Trace.we7Trace.GetInstance.escribir(1, "calcularDiferencia", ex.Message)
            xml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            Return xml
        End Try
    End Function
    ''' <summary>
    ''' Turns each DETALLE into a TRX row. ACCION CR puts VALOR in the CR column and subtracts it
    ''' from VALORTRX; any other or missing ACCION puts it in DB and adds it. E.g. DB 100 and CR 40
    ''' give VALORTRX 60.
    ''' </summary>
    Public Function convertirXMLAjuste(ByVal xConcepto As XmlDocument) As XmlDocument
        Try
            Dim xXML As String
            Dim xXMLDet As String
            Dim iDebito As Double = 0
            Dim iCredito As Double = 0
            Dim iTotal As Double = 0
            Dim oXMLDiarioAjuste As New XmlDocument
            Dim xDetalle As XmlNode
            For Each xDetalle In xConcepto.SelectNodes("/DETALLES/DETALLE")
                iDebito = 0
                iCredito = 0
                ' iDebito holds the CR amount and iCredito the DB amount, and the TRX attributes
                ' below follow that mapping.
                If Not xDetalle.Attributes("ACCION") Is Nothing AndAlso xDetalle.Attributes("ACCION").Value = "CR" Then
                    iDebito = xDetalle.Attributes("VALOR").Value
                    iTotal = iTotal - iDebito
                Else
                    iCredito = xDetalle.Attributes("VALOR").Value
                    iTotal = iTotal + iCredito
                End If
                ' xXMLDet and xXML start as Nothing, which VB string concatenation treats as
                ' empty.
                xXMLDet = xXMLDet & "<TRX NombreCuenta='" & xDetalle.Attributes("NOMBRE").InnerText & "' DB='" & iCredito & "' CR='" & iDebito & "' />"
            Next
            ' With no DETALLE nodes the result is an empty TRXS with VALORTRX 0.
            xXML = xXML & "<TRXS VALORTRX='" & iTotal & "'>"
            xXML = xXML & xXMLDet
            xXML = xXML & "</TRXS>"
            oXMLDiarioAjuste.LoadXml(xXML)
            Return oXMLDiarioAjuste
        Catch ex As Exception
            ' Any failure, such as a missing VALOR or a non-numeric value, returns Nothing instead
            ' of throwing.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ejecuta la transaccion de simulacion 
    ''' </summary>
    ''' <param name="oRNegocio"></param>
    ''' <param name="sCuota"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function simular(Optional ByVal oRNegocio As FRNKatios = Nothing, Optional ByVal sCuota As String = "", Optional ByVal xTRX As XmlDocument = Nothing, Optional ByVal dFechaAj As String = "") As XmlDocument
        Dim bEsPresentacion As Boolean = False
        Dim oPrestamoSimulacion As PRSTSM
        Dim idPrestamoSM As String
        Dim oXML As New XmlDocument
        Dim oXmlRespuesta As New XmlDocument
        Dim resp As New XmlDocument
        Dim xConceptosXML As New XmlDocument
        ' Passing xTRX switches the run to presentation mode, so ajustePago commits the
        ' differences without posting them to the journal.
        If Not xTRX Is Nothing Then
            bEsPresentacion = True
        End If
        If oRNegocio Is Nothing Then
            oRNegocio = New FRNKatios(Me.IdKatios)
        End If
        ' The simulation XML is registered as a new loan through prestamo_AddMGR, using the same
        ' business object that later reads and deletes it.
        oXML = getXMLSimulacion(oRNegocio, xTRX)
        oXmlRespuesta = oRNegocio.prestamo_AddMGR(oXML.OuterXml, True, "", "", "", "", "", "", "", Nothing, Nothing, False)
        ' Work continues only when the response has an ERROR node equal to 0; otherwise the
        ' prestamo_AddMGR response is returned as is.
        If Not oXmlRespuesta.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing AndAlso Not oXmlRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> 0 Then
            ' The simulated loan lives under the negated Ctivo key, which is used here to find its
            ' id and later to build the extract and delete the loan.
            resp = oRNegocio.getPrestamosConsulta("-" & Me.Ctivo)
            idPrestamoSM = resp.SelectSingleNode("/RESPUESTA/Prestamos/@idprestamo").InnerText
            'Realizamos la diferencia
            oPrestamoSimulacion = oRNegocio.get_OPrestamo(idPrestamoSM, "1")
            oXmlRespuesta = New Xml.XmlDocument
            ' xConceptosXML is a non-Nothing document, so ajustePago fills it with the difference
            ' entries that the extract then uses. The extract and the deletion run whatever
            ' ajustePago returns, and the deletion comes last because the extract reads the
            ' simulated loan.
            oXmlRespuesta = ajustePago(oPrestamoSimulacion, oRNegocio, sCuota, bEsPresentacion, dFechaAj, xConceptosXML)
            generarXMLExtractoSimulacion("-" & Me.Ctivo, oRNegocio, xConceptosXML)
            'Eliminamos la simulacion
            oRNegocio.deletePrstms("-" & Me.Ctivo, "-" & Me.Ctivo)
        End If

        Return oXmlRespuesta

    End Function
    ''' <summary>
    ''' Loads the loan by key with option 2 and builds its statement for the date FechaInicial moved
    ''' forward by Cpagadas months. E.g. 3 paid installments place the date three months after the
    ''' start. Any exception is swallowed, so the caller never learns of a failed extract.
    ''' </summary>
    Public Sub generarXMLExtractoSimulacion(ByVal sCtivo As String, ByVal oNegocio As FRNKatios, ByVal xConceptosXMLSIM As XmlDocument)
        Try
            Dim oPrestamoSimulacion As PRSTSM = oNegocio.get_OPrestamo(sCtivo, "2")
            oNegocio.armarXMLExtracto(oPrestamoSimulacion, oPrestamoSimulacion.FechaInicial.AddMonths(oPrestamoSimulacion.PRSTMSSALDOS.Cpagadas), xConceptosXMLSIM)
        Catch ex As Exception

        End Try
    End Sub
End Class
