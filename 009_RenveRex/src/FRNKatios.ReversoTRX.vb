Imports System.Web
Imports System.Web.Security
Imports System.Security
Imports System.Security.Cryptography
Imports System.Linq

Imports PrisaDex

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Xml
Imports ElraZo

Imports RenveRex.Trace

Imports System.Net.Mail
Imports System.Management

Imports Fachada


Partial Public Class FRNKatios
#Region "Variables"
    'variables Globales

#End Region
#Region "EmpresaOBJ"

#Region "Efectivo"


#Region "Reverso"
    Public Function TRXReversoV2(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isReferencia As String, ByVal isIdTrx As String, ByVal isAccion As String, ByVal isIdDiario As Long, ByVal isCuentaOrigen As String, ByVal iobservacion As String, Optional ByVal sHerencia As String = "P", Optional ByVal sIDSeguimiento As String = "") As XmlDocument
        Dim lError As Long = 0
        Dim oCaja As Caja
        Dim mLstCuentas As ListaCuentas
        Dim oGlobales As Globales
        Dim ODocOUT As XmlDocument
        Dim ODocTemp As XmlDocument
        Dim sError As String = String.Empty
        Dim oBD As GSQL
        oBD = New GSQL(gsConexion)
        mLstCuentas = New ListaCuentas(gsConexion, gsIdKatios)
        ODocOUT = New XmlDocument
        Dim xDoc As New XmlDocument
        Dim xDocNode As New XmlDocument
        Dim xDocDV As New XmlDocument

        Dim sSQL As String
        Dim sID As String, sIDC As String

        Dim iIdTRXO As String
        iIdTRXO = isIdTrx
        oGlobales = Globales.GetInstance
        Dim sIdTrxR As String
        Dim iResValTrx As Integer

        Dim iCta As String
        Dim iIdCtaEF As String

        iCta = isAccion.Trim
        If iCta.Split("@").Count = 2 Then
            iIdCtaEF = isAccion.Trim.Split("@")(0).Trim
            sIDC = isAccion.Trim.Split("@")(1).Trim
            isAccion = String.Empty
        Else
            Return oGlobales.ArmarRtaError("888888", "Error al reversar. No se envia CTIVO y CODCTIVO.")
        End If
        iResValTrx = validarTRXPosteriores(isIdTrx, isIdDiario, isCuentaOrigen)
        If iResValTrx = 0 Then
            Dim DocTrx As New XmlDocument
            DocTrx = getDetalleTRX(isIdTrx)
            If Not DocTrx.SelectSingleNode("/RESPUESTA/row/@AccionRV") Is Nothing Then isAccion = DocTrx.SelectSingleNode("/RESPUESTA/row/@AccionRV").InnerText
            Dim iEsAUX As Boolean
            iEsAUX = False
            If Not DocTrx.SelectSingleNode("/RESPUESTA/row/@TrxAux") Is Nothing Then
                If Not DocTrx.SelectSingleNode("/RESPUESTA/row/@TrxAux").InnerText.Trim.Equals(String.Empty) Then
                    isIdTrx = DocTrx.SelectSingleNode("/RESPUESTA/row/@TrxAux").InnerText.Trim
                    iEsAUX = True
                End If
            End If

            oCaja = New Caja(mLstCuentas, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
            Dim oCmdEjecutar As SqlCommand
            oCmdEjecutar = oBD.crearTransaccion(lError, sError)
            If oCmdEjecutar Is Nothing Then
                oBD.closeConnection()
                Return Nothing
            End If
            Try
            If lError = 0 Then
                ODocOUT = oCaja.TRXReversoV2(idfecha, isBeneficiario, isDescripcion, ixCategorias, idTotal, isDato1, isDato2, isReferencia, isIdTrx, isAccion, isIdDiario, isCuentaOrigen, oCmdEjecutar, sIDSeguimiento, sHerencia, iIdCtaEF, sIDC, iobservacion, iEsAUX)
                lError = ODocOUT.DocumentElement.SelectSingleNode("ERROR").InnerText
                If lError = 0 Then
                    isIdTrx = iIdTRXO
                    'diario
                    sIdTrxR = ODocOUT.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                    sSQL = "UPDATE Diario SET TipoTrx = 'RV', IdReverso='" & sIdTrxR & "', Observacion='" & If(iobservacion, "").Replace("'", "''") & "' WHERE IdDiario = '" & isIdDiario & "' AND IdKatios = '" & Idkatios & "'"
                    oBD.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sError)
                    If lError = 0 Then

                        '_________________________________________________________________________________________________________________REVERSO DE PRESTAMO

                        If lError = 0 Then

                            Dim iIdPrestamo As String, iIdDetallePrs As String
                            Dim oPrestamo As PRSTSM, xDocPr As XmlNode

                            iIdPrestamo = String.Empty

                            sSQL = " SELECT DISTINCT IDPRESTAMO FROM PrstmsDetalle WHERE IDDiario='" & isIdDiario & "' AND Idkatios='" & Idkatios & "' " &
                            " FOR xml auto, type"
                            ODocTemp = oBD.sql_SeleccionRegistrosXMLTrx(sSQL, oCmdEjecutar, lError, sError)
                            If lError = 1 Then lError = 0
                            For Each xDocPr In ODocTemp.SelectNodes("/RESPUESTA/PrstmsDetalle")
                                iIdPrestamo = xDocPr.Attributes.GetNamedItem("IDPRESTAMO").Value
                            Next

                            If iIdPrestamo IsNot Nothing AndAlso iIdPrestamo <> String.Empty Then
                                oPrestamo = get_OPrestamo(iIdPrestamo, oCmdEjecutar, lError, "1")
                                oPrestamo.procesarReverso(isIdDiario, gsConexion, oCmdEjecutar, isIdTrx, sIdTrxR, lError, sError)
                            End If
                        End If

                    End If
                End If

            End If
            If lError <> 0 Then
                oCmdEjecutar.Transaction.Rollback()
                oBD.closeConnection()
                Return oGlobales.ArmarRtaError("10003", lError & sError)
            Else
                oCmdEjecutar.Transaction.Commit()
                oBD.closeConnection()
                Return ODocOUT
            End If
            Catch ex As Exception
                oCmdEjecutar.Transaction.Rollback()
                oBD.closeConnection()
                Return oGlobales.ArmarRtaError("10003", lError & ex.Message)
            End Try
        Else
            If iResValTrx <> -100 Then
                Return oGlobales.ArmarRtaError("888888", "Error al reversar. Hay transacciones Posteriores, que se deben reversar primero.")
            Else
                Return oGlobales.ArmarRtaError("9999", "Error al reversar. Transacción ya reversada.")
            End If
        End If


    End Function
    Public Function empresa_DetalleTrxReverso(ByVal IdDiario As Decimal, ByVal oCmdEjecutar As SqlCommand, ByVal loCaja As Caja, ByVal idfecha As Date, ByVal isIdSeguimiento As String, ByRef lError As Long, ByRef sError As String, ByVal sTipo As String) As XmlDocument
        Dim sSQL As String
        Dim Odiario As XmlNodeList
        Dim oNodoDiario As XmlNode
        Dim xDoc As New XmlDocument

        Dim xDocNode As New XmlDocument
        Dim iBenef As String, iValor As Double, iDato1 As String, iDato2 As String, iRef As String, iIdTrx As String, iNum As String
        Dim iCuenta As String
        Dim sIdDiario As String, iDescripcion As String
        Dim oBD As GSQL, oGlobal As Globales

        Dim iDBCR As String, iIdCuenta As String, iIdDetalle As String, iValorDt As String, Debito As String, Credito As String, TDocTercero As String, Tercero As String, iMemo As String, iCtaConta As String, iNomCuenta As String
        Dim sCat As String

        Dim iIDProducto As String
        Dim iIdDiario As String

        oBD = New GSQL(gsConexion)
        oGlobal = Globales.GetInstance

        If Not gbMigracion Then

            sSQL = ""
            sSQL = sSQL & " SELECT     *  "
            sSQL = sSQL & " FROM         Diario with(nolock) INNER JOIN"
            sSQL = sSQL & "                      TRX with(nolock) ON Diario.IdTrx = TRX.IdTrx   and Diario.IdKatios = TRX.IdKatios left JOIN"
            sSQL = sSQL & "                      Detalle with(nolock) ON Diario.IdDiario = Detalle.IdDiario"
            If sTipo = "SEGUIMIENTO" Then
                sSQL = sSQL & " WHERE     (Diario.IdSeguimiento = '" & IdDiario & "') FOR xml auto, type"
            Else
                If sTipo = "DIARIO" Then
                    sSQL = sSQL & " WHERE     (Diario.IdDiario = '" & IdDiario & "') FOR xml auto, type"
                End If
            End If

            xDoc = oBD.sql_SeleccionRegistrosXMLTrx(sSQL, oCmdEjecutar, lError, sError)
        End If

        If lError = 1 Then lError = 0
        Dim xDocD As XmlDocument
        Dim sDetallesTrx As String = String.Empty
        Dim xDocDV As XmlDocument
        Dim oNo As Object
        xDocD = New XmlDocument
        xDocDV = New XmlDocument
        'Consultar diario, detalle y trx
        iValor = 0
        For Each oNodoDiario In xDoc.SelectNodes("/RESPUESTA/Diario")
            Odiario = oNodoDiario.SelectNodes("TRX/Detalle")
            sDetallesTrx = "<TRANSACCION><ENCABEZADO><DETALLE>"

            For Each oNo In Odiario
                '---------------------------------------------------------------------------------------------------------
                TDocTercero = String.Empty
                Tercero = String.Empty
                iMemo = String.Empty
                iCtaConta = String.Empty
                iNomCuenta = String.Empty
                iIDProducto = String.Empty
                If oNo.Attributes("IdCuenta") Is Nothing Then
                Else
                    iIdCuenta = oNo.Attributes("IdCuenta").value
                    iIdDetalle = oNo.Attributes("IdDetalle").value
                    iDBCR = oNo.Attributes("DBCR").value
                    iValorDt = oNo.Attributes("Valor").value
                    Debito = oNo.Attributes("Debito").value
                    Credito = oNo.Attributes("Credito").value

                    If Not oNo.Attributes("NDocT") Is Nothing Then
                        Tercero = oNo.Attributes("NDocT").value
                    End If
                    If Not oNo.Attributes("TDocT") Is Nothing Then
                        TDocTercero = oNo.Attributes("TDocT").value
                    End If
                    If Not oNo.Attributes("Memo") Is Nothing Then
                        iMemo = oNo.Attributes("Memo").value
                    End If
                    If Not oNo.Attributes("CuentaContable") Is Nothing Then
                        iCtaConta = oNo.Attributes("CuentaContable").value
                    End If
                    If Not oNo.Attributes("NombreCuenta") Is Nothing Then
                        iNomCuenta = oNo.Attributes("NombreCuenta").value
                    End If
                    If Not oNo.Attributes("IDProducto") Is Nothing Then
                        iIDProducto = oNo.Attributes("IDProducto").value
                    End If
                    Try
                        Dim xDocCta As XmlDocument
                        xDocCta = get_CuentaId(Trim(iIdCuenta))
                        iDescripcion = xDocCta.SelectSingleNode("RESPUESTA/Cuentas").Attributes("Nombre").Value
                        sCat = xDocCta.SelectSingleNode("RESPUESTA/Cuentas").Attributes("Categoria").Value
                    Catch ex As Exception
                        Throw
                    End Try
                    sDetallesTrx += "<CATEGORIAS Debito=""" & SecurityElement.Escape(Debito) & """ Credito=""" & SecurityElement.Escape(Credito) & """ Clasificacion=""" & SecurityElement.Escape(sCat) & """ IdCuenta=""" & SecurityElement.Escape(iIdCuenta) & """ IdDetalle=""" & SecurityElement.Escape(iIdDetalle) & """ DBCR=""" & SecurityElement.Escape(iDBCR) & """ Valor=""" & SecurityElement.Escape(iValorDt) & """ Nombre=""" & SecurityElement.Escape(iDescripcion) & """ Memo=""" & SecurityElement.Escape(iMemo) & """ CuentaContable=""" & SecurityElement.Escape(iCtaConta) & """ NombreCuenta=""" & SecurityElement.Escape(iNomCuenta) & """ Tercero=""" & SecurityElement.Escape(Tercero) & """ TDocTercero=""" & SecurityElement.Escape(TDocTercero) & """ IDProducto=""" & SecurityElement.Escape(iIDProducto) & """ />"
                End If
            Next
            sDetallesTrx += "</DETALLE></ENCABEZADO></TRANSACCION>"
            xDocD.LoadXml(sDetallesTrx)


            iNum = oNodoDiario.Attributes.GetNamedItem("NDoc").Value
            iBenef = "RV " & oNodoDiario.Attributes.GetNamedItem("Memo").Value
            iValor = oNodoDiario.Attributes.GetNamedItem("Valor").Value
            iDato1 = oNodoDiario.Attributes.GetNamedItem("Dato1").Value
            iDato2 = oNodoDiario.Attributes.GetNamedItem("Dato2").Value
            iRef = oNodoDiario.Attributes.GetNamedItem("Ref2").Value
            iIdTrx = oNodoDiario.Attributes.GetNamedItem("IdTrx").Value.Trim

            iCuenta = oNodoDiario.Attributes.GetNamedItem("Cuenta").Value
            iIdDiario = oNodoDiario.Attributes.GetNamedItem("IdDiario").Value

            If sTipo = "SEGUIMIENTO" Then
                xDocDV = loCaja.TRXReversoV2(idfecha, iNum, iBenef, xDocD, iValor, iDato1, iDato2, iRef, iIdTrx, "", CLng(iIdDiario), iCuenta, oCmdEjecutar, isIdSeguimiento, "H", "0", "0", "", False)
            Else
                xDocDV = loCaja.TRXReversoV2(idfecha, iNum, iBenef, xDocD, iValor, iDato1, iDato2, iRef, iIdTrx, "", CLng(iIdDiario), iCuenta, oCmdEjecutar, isIdSeguimiento, "P", "0", "0", "", False)
            End If

            lError = xDocDV.DocumentElement.SelectSingleNode("ERROR").InnerText
            If lError <> 0 Then
                Exit For
            Else
                Dim sIDNewD As String = xDocDV.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                'diario
                sSQL = "UPDATE Diario SET TipoTrx = 'RV', IdReverso='" & sIDNewD & "' WHERE IdDiario = '" & iIdDiario & "' AND IdKatios = '" & Idkatios & "'"
                oBD.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sError)
            End If
            If lError <> 0 Then
                Exit For
            End If
        Next
        'Retorna la información
        Return xDoc
    End Function
#End Region

    Function getDetalleTRXArbolV3(ByVal idDiario As String) As XmlDocument


        Dim oData As New GSQL(gsConexion)
        Dim oCmd As Data.SqlClient.SqlCommand
        Dim oParam As New Data.SqlClient.SqlParameter
        'Traer datos del nit dependiendo del idKatios
        Dim lError As Long
        Dim sError As String

        ' Crear Parametro
        oCmd = oData.crearComando(lError, sError)

        ' Verificar si hay comando
        If oCmd Is Nothing Then
            oData.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETARBOLTRXV3"
        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = Idkatios
        oParam = oCmd.Parameters.Add("@IdDiario", SqlDbType.Int)
        oParam.Value = idDiario


        Dim xDoc As New XmlDocument
        xDoc = oData.sql_SeleccionRegistrosXMLExplicit(oCmd, lError, sError, False)

        'Retorna la información
        Return xDoc


    End Function

    Function getDetalleTRXArbol(ByVal idDiario As String) As XmlDocument


        Dim oData As New GSQL(gsConexion)
        Dim oCmd As Data.SqlClient.SqlCommand
        Dim oParam As New Data.SqlClient.SqlParameter
        'Traer datos del nit dependiendo del idKatios
        Dim lError As Long
        Dim sError As String

        ' Crear Parametro
        oCmd = oData.crearComando(lError, sError)

        ' Verificar si hay comando
        If oCmd Is Nothing Then
            oData.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETARBOLTRX"
        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = Idkatios
        oParam = oCmd.Parameters.Add("@IdDiario", SqlDbType.Int)
        oParam.Value = idDiario


        Dim xDoc As New XmlDocument
        xDoc = oData.sql_SeleccionRegistrosXMLExplicit(oCmd, lError, sError, False)

        'Retorna la información
        Return xDoc


    End Function

#End Region

#Region "Prestamo"
    Public Function procesarDevolucion(ByVal sParametros As String) As XmlDocument
        Dim lError As Long = 0
        Dim oBD As GSQL
        Dim oCmdEjecutar As SqlCommand
        Dim sError As String = String.Empty
        oBD = New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        oCmdEjecutar = oBD.crearTransaccion(lError, sError)
        If oCmdEjecutar Is Nothing Then
            oBD.closeConnection()
            Return Nothing
        End If

        Try
            Dim IdNit As String, IdDiario As String, IdDetalle As String
            Dim xDocOut As New XmlDocument()

            Dim xDocP As New XmlDocument
            xDocP.LoadXml(sParametros)
            IdNit = xDocP.DocumentElement.SelectSingleNode("PARAMETRO[@ID='IdPrestamo']").InnerText
            IdDiario = xDocP.DocumentElement.SelectSingleNode("PARAMETRO[@ID='IdDiario']").InnerText
            IdDetalle = xDocP.DocumentElement.SelectSingleNode("PARAMETRO[@ID='IdDetalle']").InnerText

            Dim xDocTRX As New XmlDocument, xdocO As New XmlDocument

            Dim oPrestamo As PRSTSM = get_OPrestamoObj(IdNit, "")


            Dim mLstCuentas = New ListaCuentas(gsConexion, gsIdKatios)
            Dim oCaja = New Caja(mLstCuentas, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
            Dim xDocD As New XmlDocument
            xDocD = empresa_DetalleTrxReverso(CDec(IdDiario), oCmdEjecutar, oCaja, Date.Now, "", lError, sError, "DIARIO")
            xDocP.DocumentElement.AppendChild(xDocP.ImportNode(xDocD.DocumentElement, True))
            Dim SXML As String = oPrestamo.procesarDevolucion(gsConexion, oCmdEjecutar, lError, xDocP)
            xDocTRX.LoadXml(SXML)



            Dim xDocTRX1 As New XmlDocument
            xDocTRX1.LoadXml(xDocTRX.DocumentElement.SelectSingleNode("TRX").OuterXml)


            xDocTRX.DocumentElement.AppendChild(xDocTRX.ImportNode(xDocP.DocumentElement.SelectSingleNode("Pagos"), True))
            xDocTRX.DocumentElement.RemoveChild(xDocTRX.DocumentElement.SelectSingleNode("TRX"))


            xdocO = AplicarContabilidadTotal(xDocTRX1, "DEVOLUCION " & IdNit, xDocTRX, oCmdEjecutar, lError, CDec(xDocP.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText), oPrestamo.Descripcion.Trim, 0, String.Empty, String.Empty, "0", oPrestamo.IdPrestamo, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim)

            If lError <> 0 Then
                oCmdEjecutar.Transaction.Rollback()
                oBD.closeConnection()
                Return oGlobales.ArmarRtaError("10003", lError & sError)
            Else
                oCmdEjecutar.Transaction.Commit()
                oBD.closeConnection()

                Return oGlobales.ArmarRtaError("00000", lError & sError)
            End If

        Catch ex As Exception
            oCmdEjecutar.Transaction.Rollback()
            oBD.closeConnection()
            Return oGlobales.ArmarRtaError("10003", lError & ex.Message)
        End Try
    End Function
#End Region

#End Region

End Class
