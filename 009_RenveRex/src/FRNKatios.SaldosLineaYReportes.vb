Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Net.Mail
Imports System.Security
Imports System.Security.Cryptography
Imports System.Globalization
Imports PrisaDex.Reportes
Imports PrisaDex.Comercial
Imports PrisaDex.Contabilidad
Partial Public Class FRNKatios

#Region "Empresa"

#Region "CARTERA"

#Region "FILE SYSTEM"
#End Region
    Public Function empresa_ActualizarSaldosLinea(ixSaldos As XmlDocument) As XmlDocument
        Dim lxRta As New XmlDocument
        Dim lsSQL As String
        Dim lotTran As Boolean
        Dim loDatos As New GSQL(gsConexion)
        Dim lnvalorPeso As Double = 1
        Dim lodts As DataSet
        Dim lnChequesDev As Double = 0
        Dim licuenta, licheques, debDisp As Integer
        Dim loG As Globales = Globales.GetInstance
        Dim lns As String
        Dim ln_Disponible As Double
        Dim lnCanje As Double
        Dim ln_Total As Double
        Dim ln_ChequesDevueltos As Double
        Dim lnFechaPago As Date
        Dim lnFechaActual As Date
        Dim lns_Moneda As String
        Dim lns_Trx As String
        Dim loNodoA As XmlNode

        Dim lns_cnt As String
        Dim lns_Nombre As String

        Dim loNodos As XmlNodeList
        Dim lns_Numero As String
        Dim ln_rows As Long
        Dim lnResta As Integer
        Dim loCuenta As Cuenta
        Dim lsNodo As String
        Dim lns_legajo As String
        Dim lnI As Integer
        Dim loError As XmlDocument

        Dim lnTipoCuenta As Integer
        Dim lnIdConexion As Decimal

        loNodos = ixSaldos.DocumentElement.SelectNodes("/RESPUESTA/RESUMEN/CUENTA")
        For Each loNodoA In loNodos
            Try
                lns_Numero = ""
                lnFechaActual = CDate("1990/01/01")
                lnFechaPago = CDate("1990/01/01")

                ln_Disponible = 0
                lnCanje = 0
                ln_Total = 0

                ln_ChequesDevueltos = 0

                lns_Numero = Trim(loNodoA.Attributes("NUMERO").InnerText)
                lsSQL = "DELETE CuentasLinea where IdKatios='" & gsIdKatios & "' and Numero like '" & Replace(lns_Numero, "'", "''") & "' "
                lotTran = loDatos.SQL_EjecutaSentencia(lsSQL, ln_rows, lns_Trx)
                If lotTran Then
                End If

                Try
                    lns_cnt = loNodoA.ParentNode.Attributes("TIPO").InnerText
                Catch ex As Exception

                End Try

                If lns_cnt = "MOV" Then
                    lsSQL = "DELETE CuentasMovLinea where IdKatios='" & gsIdKatios & "' and Numero like '" & Replace(lns_Numero, "'", "''") & "' "
                    lotTran = loDatos.SQL_EjecutaSentencia(lsSQL, ln_rows, lns_Trx)
                    If lotTran Then
                    End If
                End If

                Try
                    lnFechaActual = CDate(Trim(loNodoA.Attributes("FECHADIA").InnerText))
                    lnFechaPago = CDate(Trim(loNodoA.Attributes("FECHAPAGO").InnerText))
                Catch ex As Exception

                End Try


                ln_Disponible = CDbl(Trim(loNodoA.Attributes("DISPONIBLE").InnerText))
                lnCanje = CDbl(Trim(loNodoA.Attributes("CANJE").InnerText))
                ln_Total = CDbl(Trim(loNodoA.Attributes("TOTAL").InnerText))
                lns_cnt = Trim(loNodoA.Attributes("TIPO").InnerText)
                lns_Moneda = Trim(loNodoA.Attributes("MONEDA").InnerText)
                lns_Nombre = Trim(loNodoA.Attributes("NOMBRE").InnerText)

            Catch ex As Exception
                lns_Numero = ""
            End Try

            If lns_Numero <> "" AndAlso Decimal.TryParse(Trim(loNodoA.ParentNode.Attributes("IdConexion").InnerText), NumberStyles.Number, CultureInfo.InvariantCulture, lnIdConexion) Then
                'Insertamos la cuenta
                lsSQL = "INSERT INTO CuentasLinea ( idKatios, IdNomConexion, DescGeneral, Tipo, Nombre, Numero, Banco, FechaActual, FechaPago, Disponible, Canje, Total, Moneda, Variable1, IdConexion) values ("
                lsSQL &= " '" & gsIdKatios & "',"
                lsSQL &= " '" & Replace(Trim(loNodoA.ParentNode.Attributes("IdNomConexion").InnerText), "'", "''") & "',"
                lsSQL &= " '" & Replace(Trim(loNodoA.ParentNode.Attributes("DescGeneral").InnerText), "'", "''") & "',"
                lsSQL &= " '" & Replace(lns_cnt, "'", "''") & "',"
                lsSQL &= " '" & Replace(lns_Nombre, "'", "''") & "',"
                lsSQL &= " '" & Replace(lns_Numero, "'", "''") & "',"
                lsSQL &= " '" & lns_legajo & "',"
                lsSQL &= " '" & lnFechaActual.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "',"
                lsSQL &= " '" & lnFechaPago.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "',"
                lsSQL &= "  " & ln_Disponible.ToString(CultureInfo.InvariantCulture) & ","
                lsSQL &= "  " & lnCanje.ToString(CultureInfo.InvariantCulture) & ","
                lsSQL &= "  " & ln_Total.ToString(CultureInfo.InvariantCulture) & ","
                lsSQL &= "  '" & Replace(lns_Moneda, "'", "''") & "',"
                lsSQL &= "  " & ln_ChequesDevueltos & ","
                lsSQL &= " " & lnIdConexion.ToString(CultureInfo.InvariantCulture) & " )"
                lotTran = loDatos.SQL_EjecutaSentencia(lsSQL, ln_rows, lns_Trx)
                If lotTran Then
                    If ln_rows = 0 Then
                        lnI = lnI + 1
                    End If
                Else
                End If
            End If
        Next
        loNodos = ixSaldos.DocumentElement.SelectNodes("/RESPUESTA/RESUMEN/MOV")
        For Each loNodoA In loNodos
            Try

                ln_Total = CDbl(Trim(loNodoA.Attributes("VALOR").InnerText))
                lnFechaActual = CDate(Trim(loNodoA.Attributes("FECHA").InnerText))

                lsSQL = "INSERT INTO CuentasMovLinea ( idKatios, Numero, Fecha, Documento, Oficina, Descripcion, Referencia, Valor, Plazo, Moneda, FechaFacturacion) values ("
                lsSQL &= " '" & gsIdKatios & "',"
                lsSQL &= " '" & Replace(Trim(loNodoA.Attributes("NUMERO").InnerText), "'", "''") & "',"
                lsSQL &= " '" & Format(lnFechaActual, "yyyy/MM/dd") & "',"
                lsSQL &= " '" & Replace(Trim(loNodoA.Attributes("DOCUMENTO").InnerText), "'", "''") & "',"
                lsSQL &= " '" & Replace(Trim(loNodoA.Attributes("OFICINA").InnerText), "'", "''") & "',"
                lsSQL &= " '" & Replace(Trim(loNodoA.Attributes("DESCRIPCION").InnerText), "'", "''") & "',"
                lsSQL &= " '" & Replace(Trim(loNodoA.Attributes("REFERENCIA").InnerText), "'", "''") & "',"
                lsSQL &= " " & ln_Total.ToString(CultureInfo.InvariantCulture) & ","
                lsSQL &= " '" & Replace(Trim(loNodoA.Attributes("PLAZO").InnerText), "'", "''") & "',"
                lsSQL &= "  '" & Replace(Trim(loNodoA.Attributes("MONEDA").InnerText), "'", "''") & "',"
                lsSQL &= "  '" & Replace(Trim(loNodoA.Attributes("FECHAFAC").InnerText), "'", "''") & "')"
                lotTran = loDatos.SQL_EjecutaSentencia(lsSQL, ln_rows, lns_Trx)
                If lotTran Then
                    If ln_rows = 0 Then
                        lnResta = lnResta + 1
                    End If
                Else
                End If
            Catch ex As Exception

            End Try
        Next
        Return loG.ArmarRtaError("00000", "Total Cuentas Actualizadas " & Str(lnI) & " Total Movimientos  " & Str(lnResta))
    End Function

    Public Function empresa_DelArchivo(ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As XmlDocument
        Dim lsSQL As String
        Dim loG As Globales
        Dim lotranOK As Boolean
        Dim lxRta As New XmlDocument
        Dim lxRta1 As New XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim ln_Rta As Long
        Dim ls_Trx As String = ""
        Dim lsIdKatios As String

        lsIdKatios = gsIdKatios

        If isAcceso = "PERSONAL" Then
            lsIdKatios = "NA"
            isNProducto = "NA"
            isCtivo = "0"
        End If

        loG = Globales.GetInstance
        lsSQL = "DELETE  FileSystem WHERE ("
        lsSQL &= " IdUsuario = '" & Replace(isIdUsuario, "'", "''") & "' And "
        lsSQL &= " IdKatios = '" & lsIdKatios & "' And "
        lsSQL &= " Acceso='" & Replace(isAcceso, "'", "''") & "' And "
        lsSQL &= " NProducto='" & Replace(isNProducto, "'", "''") & "' And "
        lsSQL &= " Ctivo='" & isCtivo & "' and "
        lsSQL &= " Tipo='" & Replace(isTipo, "'", "''") & "' and "
        lsSQL &= " Memo='" & Replace(isMemo, "'", "''") & "' )"
        lotranOK = loGSQL.SQL_EjecutaSentencia(lsSQL, ln_Rta, ls_Trx)
        If lotranOK = True Then
            lxRta1.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return lxRta1
        Else
            Return loG.ArmarRtaError("10003", ln_Rta & ls_Trx)
        End If
    End Function

    Public Function empresa_DelArchivoPersona(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As XmlDocument
        Dim lsSQL As String
        Dim loG As Globales
        Dim lotranOK As Boolean
        Dim lxRta As New XmlDocument
        Dim lxRta1 As New XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim ln_Rta As Long
        Dim ls_Trx As String = ""
        Dim lsIdKatios As String
        lsIdKatios = gsIdKatios
        If isAcceso = "PERSONAL" Then
            lsIdKatios = "NA"
            isNProducto = "NA"
            isCtivo = "0"
        End If
        loG = Globales.GetInstance
        lsSQL = "DELETE  FileSystem WHERE ("
        lsSQL &= " TDoc = '" & Replace(isTDoc, "'", "''") & "' And "
        lsSQL &= " NDoc = '" & Replace(isNDoc, "'", "''") & "' And "
        lsSQL &= " IdKatios = '" & lsIdKatios & "' And "
        lsSQL &= " Acceso='" & Replace(isAcceso, "'", "''") & "' And "
        lsSQL &= " NProducto='" & Replace(isNProducto, "'", "''") & "' And "
        lsSQL &= " Ctivo='" & isCtivo & "' and "
        lsSQL &= " Tipo='" & Replace(isTipo, "'", "''") & "' and "
        lsSQL &= " Memo='" & Replace(isMemo, "'", "''") & "' )"
        lotranOK = loGSQL.SQL_EjecutaSentencia(lsSQL, ln_Rta, ls_Trx)
        If lotranOK = True Then
            lxRta1.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return lxRta1
        Else
            Return loG.ArmarRtaError("10003", ln_Rta & ls_Trx)
        End If
    End Function
#End Region

#Region "Reportes"

    'Empresa/Reportes/Propiedades/List(función)
    Public Function Empresa_Perfileslista() As XmlDocument
        Dim loPerfil As New Perfil(gsConexion, gsIdKatios)
        Return loPerfil.Lista()
    End Function
#Region "Reportes Comercial"
    Public Function getSaldoDesembolsado(sCtivoCredito As Decimal, sTrxDesembolso As String) As Decimal
        Dim sSQL As String
        Dim sSaldoDesembolsado As String
        Dim lnRows As Long
        Dim lsTrx As String

        Dim loDatos As New GSQL(gsConexion)

        sSQL = "select isnull(sum(det.valor),0)  as SaldoDesembolsado from diario dia with(nolock)"
        sSQL = sSQL + " inner join prstmsenc enc with(nolock) on enc.IdDiario = dia.IdDiario "
        sSQL = sSQL + "inner join PRSTMsdetalle det with(nolock) on det.IdDiario = enc.IdDiario "
        sSQL = sSQL + "inner join Prstms p with(nolock) on p.idprestamo = enc.IdProducto "
        sSQL = sSQL + "and det.IdEncabezado = enc.IdEncabezado and det.NombreCuenta = 'SaldoDesembolsado'"
        sSQL = sSQL + "where dia.idtrx='" + Replace(sTrxDesembolso, "'", "''") + "' and p.ctivo='" & sCtivoCredito & "'"

        sSaldoDesembolsado = loDatos.sql_SeleccionValor(sSQL, lnRows, lsTrx)

        Return CDec(sSaldoDesembolsado)
    End Function
#End Region

#End Region

    Public Function empresa_GetCtivoxProducto(ByVal isNombre As String) As Decimal
        Dim loD As New XmlDocument
        Dim lo1 As New XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim lsIdKatios As String
        Dim lncodkatios As Decimal
        Dim ln_ok As Decimal
        Dim ln_Rta As Long
        Dim ls_Trx, ls_SQL, lsCandidato As String
        Dim loG As Globales
        Dim lxResp As XmlDocument
        Dim lxDatos As XmlDocument
        Dim lnFila As Long

        Dim lDec_Saldo As Decimal
        Dim lsId As String
        Dim loNodos As XmlNodeList
        Dim loNodo As XmlNode
        Dim lnk As Long
        Dim ln_Escala As Long

        ls_Trx = ""
        lsCandidato = ""
        'buscamos el ctivo en productosxFondo

        ls_SQL = "SELECT ctivo FROM ProductosxFondo WHERE IdKatios='" & gsIdKatios & "' AND Nombre ='" & Replace(isNombre, "'", "''") & "'"
        lncodkatios = loGSQL.sql_SeleccionValor(ls_SQL, ln_Rta, ls_Trx)

        ls_SQL = "SELECT ctivo FROM Prestamos WHERE IdKatios='" & gsIdKatios & "' AND Producto ='" & Replace(isNombre, "'", "''") & "' and Ctivo=" & lncodkatios
        ln_ok = 0
        lsCandidato = loGSQL.sql_SeleccionValor(ls_SQL, ln_Rta, ls_Trx)

        If ln_Rta = 0 Then
            ln_ok = lncodkatios
        End If

        If ln_ok = lncodkatios Then
            Return -1
        Else
            Return lncodkatios
        End If
    End Function


    Public Function empresa_Sincronizacion(ByVal IdKatios As String) As Boolean
        Dim loD As New XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim lnFila As Long
        Dim lobtran As Boolean
        Dim lo1 As XmlDocument
        Dim lsSQL As String
        Dim loG As Globales = Globales.GetInstance
        Dim ln_Rta As Long
        Dim lns_Trx As String

        lsSQL = "SP_TRANSACCION '" & Replace(IdKatios, "'", "''") & "'"
        lobtran = loGSQL.SQL_EjecutaSentencia(lsSQL, ln_Rta, lns_Trx)
        Return lobtran
    End Function
    Public Function empresa_Comparativo(ByVal IdCuenta As String, ByVal fechaI As Date, ByVal fechaF As Date) As XmlDocument
        Dim loD As New XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim lnFila As Long
        Dim lobtran As Boolean
        Dim lo1 As XmlDocument
        Dim lsSQL As String
        Dim loG As Globales
        Dim ln_Rta As Long
        Dim lns_Trx As String

        Dim sFI, sFF As String

        sFI = fechaI.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)
        sFF = fechaF.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)

        sFF = sFF.Replace("#", "")
        sFI = sFI.Replace("#", "")

        loG = Globales.GetInstance
        lsSQL = "SP_COMPARATIVO2 '" & Replace(IdCuenta, "'", "''") & "','" & sFI & "','" & sFF & "'"
        Return loGSQL.sql_SeleccionRegistrosXML(lsSQL, ln_Rta, lns_Trx)

    End Function

    Public Function getDataCredDR(ByVal idKatios As String) As XmlDocument
        Dim loD As New XmlDocument
        Dim loRsp As New XmlDocument

        Dim loGSQL As New GSQL(gsConexion)

        Dim lnFila As Long

        Dim lo1 As XmlDocument
        Dim lsSQL As String
        Dim loG As Globales
        Dim ValResp As Long
        Dim lns_Trx As String

        loG = Globales.GetInstance

        lsSQL = "SP_CONSULTADCREDITO '" & Replace(idKatios, "'", "''") & "'"

        Return loGSQL.sql_SeleccionRegistrosXML(lsSQL, ValResp, lns_Trx)

    End Function

    Public Function empresa_DetalleTrxV3(ByVal IdDiario As Decimal, ByVal idDiarioEnc As String, ByVal idTipoEnc As String) As XmlDocument
        Dim loD As New XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim loG As Globales
        Dim ln_Rta As Long
        Dim ls_Trx As String
        Dim lxRta As XmlDocument
        Dim tblEnc As String
        Dim tblDet As String
        Dim lsEnc As String
        loG = Globales.GetInstance
        lsSQL = ""

        If idTipoEnc.Trim.Equals("CONTABILIDAD") Then
            tblEnc = "ContaENC"
            tblDet = "ContaDetalle"
        ElseIf idTipoEnc.Trim.Equals("PRESTAMO") Then
            tblEnc = "PRSTMSENC"
            tblDet = "PrstmsDetalle"
        End If

        If idTipoEnc.Trim.Equals("CONTABILIDAD") OrElse idTipoEnc.Trim.Equals("PRESTAMO") Then
            lsEnc = Replace(idDiarioEnc, "'", "''")
            lsSQL = "SELECT 1 as TAG, NULL as Parent,  LTRIM(RTRIM(Diario.IdKatios)) as [Diario!1!IdKatios], Diario.IdDiario as [Diario!1!IdDiario], CONVERT(VARCHAR(10), Diario.FechaEfectiva,126) as [Diario!1!FechaEfectiva], CONVERT(VARCHAR(10), Diario.FechaDia,126) as [Diario!1!FechaDia], Diario.NDoc as [Diario!1!NDoc], LTRIM(RTRIM(Diario.IdTrx)) as [Diario!1!IdTrx], LTRIM(RTRIM(Diario.IdTrxEstado)) as [Diario!1!IdTrxEstado], Diario.Valor as [Diario!1!Valor], Diario.Cuenta as [Diario!1!Cuenta], Diario.Nombre as [Diario!1!Nombre], Diario.Memo as [Diario!1!Memo], Diario.Categoria as [Diario!1!Categoria], Diario.Dato1 as [Diario!1!Dato1], Diario.Dato2 as [Diario!1!Dato2], Diario.ref2 as [Diario!1!Ref2], Diario.Tasa as [Diario!1!Tasa], Conte.Ctivo as [Diario!1!Ctivo], Conte.CodCtivo as [Diario!1!CodCtivo], Diario.IPOrigen as [Diario!1!IPOrigen], LTRIM(RTRIM(Diario.TDoc)) as [Diario!1!TDoc], Diario.Observacion as [Diario!1!Observacion], LTRIM(RTRIM(Diario.TipoTrx)) as [Diario!1!TipoTrx], Diario.IdReverso as [Diario!1!IdReverso], NULL AS [TRX!2!IdTrx], NULL AS [TRX!2!Descripcion], NULL AS [TRX!2!PIN1], NULL AS [TRX!2!CtivoDefault], NULL AS [TRX!2!Xsl], NULL AS [TRX!2!Sigla], NULL AS [TRX!2!Tipo], NULL AS [TRX!2!IdKatios], NULL AS [TRX!2!DocIMP], NULL AS [Detalle!3!IdKatios], NULL AS [Detalle!3!IdDiario], NULL AS [Detalle!3!IdEncabezado], NULL AS [Detalle!3!IdDetalle], NULL AS [Detalle!3!IDPrestamo], NULL AS [Detalle!3!IdCuenta], NULL AS [Detalle!3!NombreCuenta], NULL AS [Detalle!3!CuentaContable], NULL AS [Detalle!3!Valor], NULL AS [Detalle!3!Debito], NULL AS [Detalle!3!Credito], NULL AS [Detalle!3!Estado], NULL AS [Detalle!3!TDocT], NULL AS [Detalle!3!NDocT], NULL AS [Detalle!3!Memo] FROM Diario Diario WITH(NOLOCK) INNER JOIN " & tblEnc & " conte WITH(NOLOCK) ON conte.IdKatios = Diario.IdKatios AND conte.IdDiario = Diario.IdDiario AND conte.IdEncabezado = '" & lsEnc & "' WHERE Diario.IdKatios = '" & Idkatios & "' AND Diario.IdDiario= '" & IdDiario & "' UNION ALL SELECT 2 AS TAG, 1 AS Parent, NULL, '" & IdDiario & "', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, LTrim(RTrim(TRX.IdTrx)), LTrim(RTrim(TRX.Descripcion)), LTrim(RTrim(TRX.PIN1)), TRX.CtivoDefault, TRX.Xsl, TRX.Sigla, TRX.Tipo, LTrim(RTrim(TRX.IdKatios)), TRX.DocIMP, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL FROM Diario Diario WITH(NOLOCK) INNER JOIN " & tblEnc & " conte WITH(NOLOCK) ON conte.IdKatios = Diario.IdKatios AND conte.IdDiario = Diario.IdDiario AND conte.IdEncabezado = '" & lsEnc & "' INNER JOIN TRX ON CAST(conte.IdTrx AS DECIMAL(18,0)) = CAST(TRX.IdTrx AS DECIMAL(18,0)) and conte.IdKatios = TRX.IdKatios  WHERE Diario.IdKatios = '" & Idkatios & "' AND Diario.IdDiario= '" & IdDiario & "' UNION ALL SELECT 3 AS TAG, 2 AS Parent, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, LTrim(RTrim(TRX.IdTrx)), NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, Detalle.IdKatios, Detalle.IdDiario, Detalle.IdEncabezado, Detalle.IdDetalle, Detalle.IDPrestamo, IdCuenta, NombreCuenta, CuentaContable, Detalle.Valor, Debito, Credito, ISNULL(Estado,''), TDocT, NDocT, Detalle.Memo FROM Diario Diario WITH(NOLOCK) INNER JOIN " & tblEnc & " conte WITH(NOLOCK) ON conte.IdKatios = Diario.IdKatios AND conte.IdDiario = Diario.IdDiario AND conte.IdEncabezado = '" & lsEnc & "' INNER JOIN TRX ON CAST(conte.IdTrx AS DECIMAL(18,0)) = CAST(TRX.IdTrx AS DECIMAL(18,0)) and conte.IdKatios = TRX.IdKatios INNER JOIN " & tblDet & " AS Detalle ON Detalle.IdKatios = conte.IdKatios AND Detalle.IdDiario = conte.IdDiario AND Detalle.IdEncabezado = conte.IdEncabezado WHERE Diario.IdKatios = '" & Idkatios & "' AND Diario.IdDiario= '" & IdDiario & "' FOR XML EXPLICIT, TYPE "
        ElseIf idTipoEnc.Trim.Equals("PRINCIPAL") Then
            lsSQL += " SELECT * "
            lsSQL += " FROM Diario "
            lsSQL += " INNER JOIN TRX ON Diario.IdTrx = TRX.IdTrx and Diario.IdKatios = TRX.IdKatios "
            lsSQL += " WHERE (Diario.IdDiario = '" & IdDiario & "' and TRX.idkatios ='" & gsIdKatios & "') FOR xml auto, type "
        End If
        lxRta = loGSQL.sql_SeleccionRegistrosXML(lsSQL, ln_Rta, ls_Trx)
        If ln_Rta = 0 Then
            Return lxRta
        Else
            Return loG.ArmarRtaError("10003", ln_Rta & ls_Trx)
        End If
    End Function

    Public Function empresa_DetalleTrx(ByVal IdDiario As Decimal) As XmlDocument
        Dim loD As New XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim loG As Globales
        Dim ln_Rta As Long
        Dim ls_Trx As String
        Dim lxRta As XmlDocument
        Dim tblEnc As String
        Dim tblDet As String
        loG = Globales.GetInstance

        lsSQL = ""
        lsSQL = lsSQL & " SELECT     *  "
        lsSQL = lsSQL & " FROM         Diario INNER JOIN"
        lsSQL = lsSQL & "                      TRX ON Diario.IdTrx = TRX.IdTrx   and Diario.IdKatios = TRX.IdKatios left JOIN"
        lsSQL = lsSQL & "                      Detalle ON Diario.IdDiario = Detalle.IdDiario"
        lsSQL = lsSQL & " WHERE     (Diario.IdDiario = '" & IdDiario & "') FOR xml auto, type"
        lxRta = loGSQL.sql_SeleccionRegistrosXML(lsSQL, ln_Rta, ls_Trx)
        If ln_Rta = 0 Then
            Return lxRta
        Else
            Return loG.ArmarRtaError("10003", ln_Rta & ls_Trx)
        End If
    End Function

#End Region

End Class
