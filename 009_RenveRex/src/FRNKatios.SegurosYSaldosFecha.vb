' Stores and reads insurance records linked to a loan request or loan, saves an address-mask XML
' on the company row, and reads payment data. It also runs two batch jobs: one re-simulates loans
' paid within a date range, and the other rebuilds dated balance snapshots. Most database methods
' follow the same cycle: get a command with an open transaction from GSQL, clear and refill its
' parameters, execute, then commit when xError is 0 or roll back otherwise, and close the
' connection. Results come back as RESPUESTA documents with ERROR and DESCRIPCION children, where
' ERROR 0 means success. Both batch methods report progress by writing a percentage into the
' ProcesosEA object and passing it to updateProceso after each loan.
Imports PrisaDex
Imports ElraZo
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Xml
Imports Trace
Imports WE7EncCLV

Partial Public Class FRNKatios

#Region "Facades"

   ''' <summary>
   ''' Updates an insurance record through SP_UPDTSeguro. When the caller passes oCmdEjecutar, the
   ''' update joins the caller's transaction, and the caller keeps ownership: this method then
   ''' neither commits, rolls back nor closes. When no command is passed, the method opens its own
   ''' transaction and finishes it here. It returns Nothing only when its own transaction cannot be
   ''' created.
   ''' </summary>
   Function UpdSeguroAsociado(ByVal oSeguro As Seguro, Optional sSolicitud As String = "", Optional sIdPrestamo As Integer = 0, Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing) As XmlDocument
      Dim xmlResp As New XmlDocument
      Dim txError As String
      Dim xError As Long
      Dim gbd As New GSQL(gsConexion)
      Dim xParam As SqlClient.SqlParameter
      Dim bInitTrans As Boolean = False

      'Creo la transacción solo si no viene con objeto aplica transacción
      If oCmdEjecutar Is Nothing Then
         oCmdEjecutar = gbd.crearTransaccion(xError, txError)
         If oCmdEjecutar Is Nothing Then
            gbd.closeConnection()
            Return Nothing
         End If
         ' This flag is the only record of who owns the transaction; both outcome branches check
         ' it before committing or closing.
         bInitTrans = True
      End If

      ' A shared command may still carry parameters from the caller's earlier statement, so they
      ' are cleared before this call's parameters are added.
      oCmdEjecutar.Parameters.Clear()
      oCmdEjecutar.CommandType = CommandType.StoredProcedure
      oCmdEjecutar.CommandText = "SP_UPDTSeguro"

      xParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
      xParam.Value = Idkatios
      xParam = oCmdEjecutar.Parameters.Add("@IdSeguro", SqlDbType.Int)
      xParam.Value = oSeguro.IdSeguro
      xParam = oCmdEjecutar.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
      xParam.Value = sSolicitud
      xParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int)
      xParam.Value = sIdPrestamo
      xParam = oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.Int)
      xParam.Value = oSeguro.Tipo
      xParam = oCmdEjecutar.Parameters.Add("@Agencia", SqlDbType.Int)
      xParam.Value = oSeguro.Agencia
      xParam = oCmdEjecutar.Parameters.Add("@Compania", SqlDbType.Int)
      xParam.Value = oSeguro.Compania
      xParam = oCmdEjecutar.Parameters.Add("@FechaIni", SqlDbType.DateTime)
      xParam.Value = oSeguro.FechaIni
      xParam = oCmdEjecutar.Parameters.Add("@FechaFin", SqlDbType.DateTime)
      xParam.Value = oSeguro.FechaFin
      xParam = oCmdEjecutar.Parameters.Add("@Tercero", SqlDbType.VarChar)
      ' The third party is sent as one string made of the document type, a dash and the number.
      ' For example, TDocTercero "CC" and NDocTercero "123" give "CC-123".
      xParam.Value = oSeguro.TDocTercero & "-" & oSeguro.NDocTercero
      xParam = oCmdEjecutar.Parameters.Add("@Referencia", SqlDbType.VarChar)
      xParam.Value = oSeguro.Referencia
      xParam = oCmdEjecutar.Parameters.Add("@ValorSeguro", SqlDbType.Decimal)
      xParam.Value = oSeguro.ValorAsegurado
      xParam = oCmdEjecutar.Parameters.Add("@NumCuotas", SqlDbType.Int)
      xParam.Value = oSeguro.NumCuotas

      ' Success is judged only by xError, which this call fills; the method ignores its return
      ' value.
      gbd.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, xError, txError)

      If xError = 0 Then
         If bInitTrans Then
            oCmdEjecutar.Transaction.Commit()
            gbd.closeConnection()
         End If
         ' An externally owned transaction is left open on success, so ERROR 0 here means the
         ' statement ran, not that anything was committed.
         xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Transacción Exitosa</DESCRIPCION></RESPUESTA>")
      Else
         If bInitTrans Then
            oCmdEjecutar.Transaction.Rollback()
            gbd.closeConnection()
         End If
         xmlResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & txError & "</DESCRIPCION></RESPUESTA>")
      End If
      Return xmlResp

   End Function

   ''' <summary>
   ''' Inserts an insurance record through SP_AddTSeguro. It sends the same fields as the update
   ''' except IdSeguro, and it always runs in a transaction of its own. It returns Nothing when that
   ''' transaction cannot be opened.
   ''' </summary>
   Function AddSeguroAsociado(ByVal oSeguro As Seguro, Optional sSolicitud As String = "", Optional sIdPrestamo As Integer = 0) As XmlDocument
      Dim xmlResp As New XmlDocument
      Dim txError As String
      Dim xError As Long
      Dim gbd As New GSQL(gsConexion)
      Dim xParam As SqlClient.SqlParameter


      ' If the command cannot be created, the connection is closed before returning so no
      ' connection is left open.
      Dim oCmdEje As SqlClient.SqlCommand = gbd.crearTransaccion(xError, txError)
      If oCmdEje Is Nothing Then
         gbd.closeConnection()
         Return Nothing
      End If
      oCmdEje.Parameters.Clear()
      oCmdEje.CommandType = CommandType.StoredProcedure
      oCmdEje.CommandText = "SP_AddTSeguro"

      xParam = oCmdEje.Parameters.Add("@IdKatios", SqlDbType.VarChar)
      xParam.Value = Idkatios
      xParam = oCmdEje.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
      xParam.Value = sSolicitud
      xParam = oCmdEje.Parameters.Add("@IdPrestamo", SqlDbType.Int)
      xParam.Value = sIdPrestamo
      xParam = oCmdEje.Parameters.Add("@Tipo", SqlDbType.Int)
      xParam.Value = oSeguro.Tipo
      xParam = oCmdEje.Parameters.Add("@Agencia", SqlDbType.Int)
      xParam.Value = oSeguro.Agencia
      xParam = oCmdEje.Parameters.Add("@Compania", SqlDbType.Int)
      xParam.Value = oSeguro.Compania
      xParam = oCmdEje.Parameters.Add("@FechaIni", SqlDbType.DateTime)
      xParam.Value = oSeguro.FechaIni
      xParam = oCmdEje.Parameters.Add("@FechaFin", SqlDbType.DateTime)
      xParam.Value = oSeguro.FechaFin
      xParam = oCmdEje.Parameters.Add("@Tercero", SqlDbType.VarChar)
      xParam.Value = oSeguro.TDocTercero & "-" & oSeguro.NDocTercero
      xParam = oCmdEje.Parameters.Add("@Referencia", SqlDbType.VarChar)
      xParam.Value = oSeguro.Referencia
      xParam = oCmdEje.Parameters.Add("@ValorSeguro", SqlDbType.Decimal)
      xParam.Value = oSeguro.ValorAsegurado
      xParam = oCmdEje.Parameters.Add("@NumCuotas", SqlDbType.Int)
      xParam.Value = oSeguro.NumCuotas

      gbd.sql_EjecutarProcedimientoXTransaccion(oCmdEje, xError, txError)

      If xError = 0 Then
         oCmdEje.Transaction.Commit()
         gbd.closeConnection()
         xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Transacción Exitosa</DESCRIPCION></RESPUESTA>")
      Else
         oCmdEje.Transaction.Rollback()
         gbd.closeConnection()
         xmlResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & txError & "</DESCRIPCION></RESPUESTA>")
      End If
      Return xmlResp

   End Function

   ''' <summary>
   ''' Reads insurance records through SP_GetSegurosAsociado. The rows are filtered by request, loan
   ''' and optionally insurance id, and iTipoEjecucion is passed straight through to the procedure.
   ''' This method identifies the company by gsIdKatios, while the insert and update send Idkatios.
   ''' </summary>
   Function GetSeguroAsociada(ByVal iTipoEjecucion As Integer, ByVal sSolicitud As String, ByVal sPrestamo As Integer, Optional sIdSeguro As Integer = 0) As XmlDocument
      Dim xmlResp As New XmlDocument
      Dim txError As String
      Dim xError As Long
      Dim gbd As New GSQL(gsConexion)
      Dim xParam As SqlClient.SqlParameter

      ' Even this read runs inside a transaction; it is committed on success and rolled back on
      ' error.
      Dim oCmdEje As SqlClient.SqlCommand = gbd.crearTransaccion(xError, txError)
      If oCmdEje Is Nothing Then
         gbd.closeConnection()
         Return Nothing
      End If
      oCmdEje.Parameters.Clear()
      oCmdEje.CommandType = CommandType.StoredProcedure
      oCmdEje.CommandText = "SP_GetSegurosAsociado"

      xParam = oCmdEje.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
      xParam.Value = iTipoEjecucion

      xParam = oCmdEje.Parameters.Add("@IdKatios", SqlDbType.VarChar)
      xParam.Value = gsIdKatios
      xParam = oCmdEje.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
      xParam.Value = sSolicitud
      xParam = oCmdEje.Parameters.Add("@IdPrestamo", SqlDbType.Int)
      xParam.Value = sPrestamo
      xParam = oCmdEje.Parameters.Add("@IdSeguro", SqlDbType.Int)
      xParam.Value = sIdSeguro

      ' The XML built from the procedure's result is returned as is on success. On failure, the
      ' same document is reloaded with an ERROR 1 response.
      xmlResp = gbd.sql_SeleccionRegistrosXMLExplicit(oCmdEje, xError, txError, False)

      If xError = 0 Then
         oCmdEje.Transaction.Commit()
      Else
         oCmdEje.Transaction.Rollback()
         xmlResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & txError & "</DESCRIPCION></RESPUESTA>")
      End If
      ' The connection is closed on both paths, after the transaction has been completed.
      gbd.closeConnection()
      Return xmlResp

   End Function

   ''' <summary>
   ''' Writes the address-mask XML into the Katios row of the current company. Like
   ''' UpdSeguroAsociado, it only commits, rolls back and closes when it opened the transaction
   ''' itself. Failures are reported as ERROR 10004 instead of returning Nothing.
   ''' </summary>
   Public Function upd_MascarasDirecciones(ByVal sXmlMascarasDir As String, Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing) As XmlDocument

      Dim xmlRespuesta As New XmlDocument
      Dim res As New XmlDocument

      Dim xError As Long = Nothing
      Dim respuesta As String
      Dim gsqlAvances As New GSQL(gsConexion)

      Dim terror As String = ""

      'CREACION DE INSTANCIAR GLOBALES(LLAMAMOS EL SINGLETON DE NUESTRO HILO) '
      Dim GLOBALES As Globales = Globales.GetInstance

      Dim par As New SqlClient.SqlParameter
      Dim bInitTrans As Boolean = False

      'Creo la transacción solo si no viene con objeto aplica transacción
      If oCmdEjecutar Is Nothing Then
         oCmdEjecutar = gsqlAvances.crearTransaccion(xError, terror)
         If oCmdEjecutar Is Nothing Then
            gsqlAvances.closeConnection()
            ' The description joins the numeric code and the text with no separator. For example,
            ' xError 5 and terror "fallo" give "5fallo".
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & xError & terror & "</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
         End If
         bInitTrans = True
      End If

      oCmdEjecutar.Parameters.Clear()
      ' This is a plain parameterized UPDATE statement, so CommandType is switched to Text; a
      ' shared command may still be set to StoredProcedure from an earlier use.
      oCmdEjecutar.CommandType = CommandType.Text

      'VARIABLE DEL PROCEDIMIENTO A EJECUTAR '
      oCmdEjecutar.CommandText = "UPDATE Katios SET XMLMascaraDIR = @XmlMascaraDir WHERE IdKatios = @IdKatios"
      par = oCmdEjecutar.Parameters.Add("@XmlMascaraDir", SqlDbType.VarChar)
      ' A Nothing value is sent as an empty string, so the column receives an empty value instead
      ' of a missing parameter.
      par.Value = If(sXmlMascarasDir, "")
      par = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
      par.Value = If(Me.gsIdKatios, "")

      respuesta = gsqlAvances.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, xError, terror)

      If xError = 0 Then
         ' The success response has no DESCRIPCION element, so callers must not expect one here.
         xmlRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

         If bInitTrans Then
            oCmdEjecutar.Transaction.Commit()
            ' The connection is closed through the command's own Connection rather than through
            ' gsqlAvances.
            oCmdEjecutar.Connection.Close()
         End If
      Else
         If bInitTrans Then
            oCmdEjecutar.Transaction.Rollback()
            oCmdEjecutar.Connection.Close()
         End If
         xmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & xError & terror & "</DESCRIPCION></RESPUESTA>")
      End If

      Return xmlRespuesta

   End Function

   ''' <summary>
   ''' Returns the distinct payment types found in RecibosCaja for the current company as XML. The
   ''' query uses SQL Server FOR XML AUTO, TYPE, and each row becomes an element with a REFERENCIA
   ''' attribute.
   ''' </summary>
   Public Function getTipoPago_RecibosCaja() As XmlDocument
      Dim varXml As XmlDocument
      Dim xError As Long
      Dim terror As String
      Dim sql As String
      Dim gbd As New GSQL(gsConexion)

      Try
         ' The company id is inserted into the SQL text directly, with each single quote doubled
         ' so it stays inside the string literal.
         sql = " select distinct tipoPago as REFERENCIA from RecibosCaja  WHERE Idkatios ='" & If(Idkatios, "").Replace("'", "''") & "' FOR XML AUTO, TYPE "
         varXml = gbd.sql_SeleccionRegistrosXML(sql, xError, terror)
         Return varXml
      Catch ex As Exception
      Finally
         ' The Catch is empty, so after an exception the function reaches its end and returns
         ' Nothing; the Finally block still closes the connection.
         gbd.closeConnection()
      End Try

   End Function

   ''' <summary>
   ''' Returns the sum of Credito on the CPAGADAS detail lines of the given product, rounded to an
   ''' Integer. Non-numeric results and any exception both give 0.
   ''' </summary>
   Function get_CuotasAjustadas(ByVal idPrestamo As String) As Integer

      Try

         'CREACION DEL OBJETO QUE PERMITE INTERACTUAR CON LA BD 
         Dim gsqlConsulta As New GSQL(gsConexion)

         'DECLARACION DE VARIABLES DE COLSULTA
         Dim terror As String = ""
         ' Only entries that are not of type RV and are not the target of any reversal count. The
         ' LEFT JOIN finds a Diario row whose IdReverso points at the entry, and the IS NULL test
         ' drops the entries that have one. ISNULL makes the sum 0 when nothing matches.
         Dim txQuery As String = ""
         Dim respuesta As String = String.Empty
         Dim cuotasPendientes As Integer = 0
         Dim xError As Long

         'INICIALIZACION DE CLASE GLOBALES 
         Dim GLOBALES As Globales = Globales.GetInstance()

         'SQL CON PARAMETROS NECESARIOS PARA REALIZAR LA CONSULTA
         txQuery = "" &
            " SELECT ISNULL(SUM(PD.Credito), 0) AS CUOTASCR" &
            " FROM PRSTMSENC PENC WITH(NOLOCK)" &
            " INNER JOIN Diario D WITH(NOLOCK) ON D.IdDiario = PENC.IdDiario AND D.IdKatios = PENC.Idkatios " &
            " INNER JOIN PrstmsDetalle PD WITH(NOLOCK) ON PD.IdDiario = PENC.IdDiario AND PD.IdEncabezado = PENC.IdEncabezado AND PD.Idkatios = PENC.Idkatios  AND PD.NombreCuenta ='CPAGADAS' AND Credito <> '0'" &
            " LEFT JOIN Diario DRV WITH(NOLOCK) ON DRV.IdReverso = D.IdDiario" &
            " WHERE D.TIPOTRX <>'RV'  AND PENC.IdProducto ='" & If(idPrestamo, "").Replace("'", "''") & "'" &
            "  AND D.IdKatios ='" & If(Me.Idkatios, "").Replace("'", "''") & "'" &
            " AND DRV.IdDiario IS NULL"


         'EJECUTO EL SQL PARA CONSULTAR LAS CUOTAS PAGADAS
         respuesta = gsqlConsulta.sql_SeleccionValor(txQuery, xError, terror)

         ' Closing the connection has its own Try, so a failure while closing cannot throw away a
         ' value that was already read.
         Try
            gsqlConsulta.closeConnection()
            gsqlConsulta = Nothing
         Catch ex As Exception

         End Try

         'VALIDO SI EL DATO OBTENIDO ES NUMERICO Y SI FUE ENCONTRADO
         If IsNumeric(respuesta) Then
            'EXISTEN CUOTAS PENDIENTES
            cuotasPendientes = respuesta
         End If

         ' The numeric string is converted implicitly to Integer on assignment, so a fractional
         ' sum is rounded.
         Return cuotasPendientes

      Catch ex As Exception
         Return 0
      End Try

   End Function

   ''' <summary>
   ''' Reads values through SP_getValorCDinamicas for an explicit company id, product number and
   ''' capture id. The company id comes from the argument, not from the instance. Transactions and
   ''' errors are handled as in GetSeguroAsociada.
   ''' </summary>
   Function get_ValorCDinamicas(ByVal sIdkatios As String, ByVal sNoProducto As String, ByVal sIdCDinamica As String) As XmlDocument
      Dim xmlResp As New XmlDocument
      Dim txError As String
      Dim xError As Long
      Dim gbd As New GSQL(gsConexion)
      Dim xParam As SqlClient.SqlParameter

      Dim oCmdEje As SqlClient.SqlCommand = gbd.crearTransaccion(xError, txError)
      If oCmdEje Is Nothing Then
         gbd.closeConnection()
         Return Nothing
      End If
      oCmdEje.Parameters.Clear()
      oCmdEje.CommandType = CommandType.StoredProcedure
      oCmdEje.CommandText = "SP_getValorCDinamicas"

      xParam = oCmdEje.Parameters.Add("@IDKatios", SqlDbType.VarChar)
      xParam.Value = sIdkatios

      xParam = oCmdEje.Parameters.Add("@NoProducto", SqlDbType.VarChar)
      xParam.Value = sNoProducto

      xParam = oCmdEje.Parameters.Add("@IDCaptura", SqlDbType.VarChar)
      xParam.Value = sIdCDinamica

      xmlResp = gbd.sql_SeleccionRegistrosXMLExplicit(oCmdEje, xError, txError, False)

      If xError = 0 Then
         oCmdEje.Transaction.Commit()
      Else
         oCmdEje.Transaction.Rollback()
         xmlResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & txError & "</DESCRIPCION></RESPUESTA>")
      End If

      gbd.closeConnection()

      Return xmlResp

   End Function

#End Region

#Region "AjusteEstadisticos"

   ''' <summary>
   ''' Re-simulates each loan returned for the payment date range dFechaI to dFechaF, using dFechaAj
   ''' as the adjustment date. It returns ERROR 0 with the descriptions of the simulated loans, or
   ''' ERROR -1 on any exception.
   ''' </summary>
   Function procesarAjustes(ByRef oProceso As ProcesosEA, ByVal dFechaI As Date, ByVal dFechaF As Date, ByVal dFechaAj As Date) As XmlDocument
      Dim xmlResp As XmlDocument

      Dim xmlRepuesta As New XmlDocument
      Dim iCont As Double
      Dim iTotal As Double

      Dim oPrestamo As PRSTSM
      Dim sCadena As String
      Dim sIdPrestamo As String = ""
      Dim sNoPrestamo As String = ""
      Dim xmlSaldos As XmlDocument
      Dim xNodo As XmlNode

      Try

         xmlSaldos = New XmlDocument()
         iTotal = 0
         iCont = 0
         ' iTotal counts all Diario nodes, but iCont counts only the loans that were found. A
         ' missing loan therefore adds nothing to the progress value.
         xmlSaldos = prestamo_getCreditosPagoAnterioresxFecha(dFechaI, dFechaF)
         iTotal = xmlSaldos.SelectNodes("/RESPUESTA/Diario").Count



         For Each xNodo In xmlSaldos.SelectNodes("/RESPUESTA/Diario")

            sIdPrestamo = xNodo.Attributes("IdPrestamo").Value
            ' The second argument "1" is passed unchanged to get_OPrestamo; generarSaldosFecha
            ' uses "2" to look up by libranza.
            oPrestamo = get_OPrestamo(sIdPrestamo, "1")

            If oPrestamo Is Nothing Then
               Trace.we7Trace.GetInstance.escribir(1, "Procesar Ajustes", "Prestamo con #:" & sIdPrestamo & " No existe")
               xmlRepuesta = New XmlDocument
               xmlRepuesta.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>PRESTAMO NO EXISTE</DESCRIPCION></RESPUESTA>")
            Else
               iCont += 1
               Trace.we7Trace.GetInstance.escribir(1, "Procesar Ajustes", "Prestamo con #:" & sIdPrestamo & " OK")
               oPrestamo.simular(Me, "", Nothing, dFechaAj)
               ' Each description is escaped with SecurityElement.Escape because it is
               ' concatenated directly into the DESCRIPCION element loaded below.
               sCadena += "  " & System.Security.SecurityElement.Escape(oPrestamo.Descripcion) & "  " & vbCrLf

               ' Progress is a percentage of all nodes. For example, the 3rd found loan out of 4
               ' nodes sets Avance to 75.
               oProceso.Avance = 100 * iCont / iTotal
               updateProceso(oProceso)

            End If

         Next

         xmlRepuesta = New XmlDocument
         xmlRepuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>CREDITOS AJUSTADOS: " & sCadena & "</DESCRIPCION></RESPUESTA>")
         xmlResp = xmlRepuesta


      Catch ex As Exception
         ' Any exception, whether from the query, a lookup, a simulation or updateProceso, ends
         ' the whole run with this single generic response.
         xmlRepuesta = New XmlDocument
         xmlRepuesta.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN NEGOCIO</DESCRIPCION></RESPUESTA>")
         xmlResp = xmlRepuesta
      End Try

      Return xmlResp

   End Function

   ''' <summary>
   ''' Rebuilds the balances as of dFecha and runs in one of two modes. Replay mode loads concepts
   ''' saved on disk earlier into the database. Rebuild mode computes the balances for a list of
   ''' libranzas, or for all loans in state sEstado, saves them to disk, and inserts them unless the
   ''' company is in the configured list.
   ''' </summary>
   Public Function generarSaldosFecha(sIdkatios As String, ByRef oProceso As ProcesosEA, ByVal sLibranzas As String, ByVal sEstado As String, ByVal dFecha As Date) As XmlDocument

      Dim iCont, iTotal As Integer
      Dim sCodPrestamo, sError, sLibs, sConst, sIdPrestamo As String
      Dim gbd As GSQL
      Dim xError As Long
      Dim sAjenas As String
      Dim oPrestamo As PRSTSM
      Dim oCmdEje As SqlClient.SqlCommand
      Dim xmlDocu, xmlComp, xmlRta, xmlSaldos As XmlDocument
      Dim xmlRepuesta As New XmlDocument
      Dim sFlag As String
      Dim LkatiosSaldosFinales As String
      Dim sParam As String
      Dim xmlConceptos As New XmlDocument
      Dim sConceptosIndividual As String = ""


      Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Entro")

      ' This is the default list of company ids that is used when the EmpresasSaldosFinales
      ' setting is missing; the list is separated by semicolons.
      LkatiosSaldosFinales = "CERT;MIGR;REINT;ORG;ORIGINAR"
      gbd = New GSQL(Me.Conexion)
      xmlDocu = New XmlDocument
      sError = ""
      sLibs = ""
      sAjenas = ""
      xmlRta = New XmlDocument
      xmlComp = New XmlDocument
      sCodPrestamo = ""
      oPrestamo = New PRSTSM
      oCmdEje = Nothing

      ' These are the query parameters sent to every comparison call. FPG takes dFecha converted
      ' with the current culture's date format.
      sParam = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFecha & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO><ATRIBUTO ID='PARAMETROS'>TTTTFT</ATRIBUTO>"
      sFlag = getFlagsDefecto(0, False)
      sParam += "<ATRIBUTO ID=""FLAGS"">" & sFlag & "</ATRIBUTO>"
      sParam += "</PARAMETROS>"

      ' Collects the balance fragments gathered for every loan; the closing tag is added after
      ' both loops.
      sConceptosIndividual = "<SALDOS>"
      'SE TRAEN LAS EMPRESAS QUE SE RECALCULARAN LOS SALDOS FINALES 
      If Not ConfigurationManager.AppSettings("EmpresasSaldosFinales") Is Nothing Then
         LkatiosSaldosFinales = ConfigurationManager.AppSettings("EmpresasSaldosFinales").ToString()
      End If

      ' The same fixed file is read in replay mode and overwritten in rebuild mode, so one run's
      ' output becomes the next replay run's input.
      Const carpetasubRespaldo As String = "C://Desarrollo/BD/xConceptos.xml"

      ' Replay happens only when the company is outside the list and the file exists. For example,
      ' with the default list, "MIGR" always rebuilds. "ABC" replays when the file exists and
      ' rebuilds when it does not.
      If Not (LkatiosSaldosFinales.Split(CChar(";")).Contains(sIdkatios) OrElse File.Exists(carpetasubRespaldo) = False) Then
         ' This branch answers ERROR 0, or ERROR -1 when any concept failed.
         xmlConceptos.Load(carpetasubRespaldo)
         ' Each SALDO is wrapped in its own SALDOS root and inserted in a separate transaction, so
         ' one failed concept rolls back only itself.
         For Each nConcepto As XmlNode In xmlConceptos.SelectNodes("SALDOS/SALDO")
            sConst = "<SALDOS>"
            sConst += nConcepto.OuterXml
            sConst += "</SALDOS>"

            gbd = New GSQL(Me.Conexion)
            oCmdEje = gbd.crearTransaccion(xError, sError)
            If oCmdEje Is Nothing Then
               gbd.closeConnection()
               sError = sError & " Error creando transaccion"
               ' When a transaction cannot be opened, the error is recorded in sError and the
               ' concept is skipped.
               xError = 0
               Continue For
            End If

            xmlSaldos = New XmlDocument()

            xmlSaldos = AddSaldosConceptosXDia(sConst, oCmdEje, xError)

            ' A failed insert is logged into sError and its transaction is rolled back below.
            If xError <> 0 Then
               Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Error agregar saldo prestamo: " & xmlSaldos.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText)
               sError = sError & "Error agregar saldo prestamo: " & xmlSaldos.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText
            End If

            If xError = 0 Then
               oCmdEje.Transaction.Commit()
            Else
               oCmdEje.Transaction.Rollback()
            End If
            ' xError is reset after every concept so the next iteration's check reflects only its
            ' own insert.
            xError = 0

            gbd.closeConnection()
            gbd = Nothing

         Next

         xmlRepuesta = New XmlDocument
         ' The response is judged only by sError. Any recorded failure turns the whole replay into
         ' ERROR -1 even if other concepts were committed.
         If sError.Trim = "" Then
            xmlRepuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
         Else
            xmlRepuesta.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN NEGOCIO</DESCRIPCION></RESPUESTA>")
         End If
         Return xmlRepuesta

      Else

         If Not ConfigurationManager.AppSettings("EmpresasSaldosFinales") Is Nothing Then
            LkatiosSaldosFinales = ConfigurationManager.AppSettings("EmpresasSaldosFinales").ToString()
         End If
         Dim sLib As String

         Try
            ' A sLibranzas value of exactly "0", ignoring spaces, selects the mode that loads
            ' every loan in state sEstado; any other value is read as a comma-separated list of
            ' libranzas.
            If sLibranzas.Trim <> "0" Then
               Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Cargo Archivo")
               iTotal = 0
               ' Blank entries are not counted, and they are skipped in the loop below, so the
               ' last non-blank libranza brings progress to 100. For example, "A, ,B" gives iTotal
               ' 2.
               For Each sLib In sLibranzas.Split(","c)
                  If sLib.Trim <> "" Then
                     iTotal += 1
                  End If
               Next
               ' The existing balances for the listed libranzas and the date are deleted before
               ' any are rebuilt.
               xmlRepuesta = CType(delete_SaldosFecha(sLibranzas, dFecha), XmlDocument)
               For Each sLib In sLibranzas.Split(","c)
                  Try
                     sIdPrestamo = "0"
                     If sLib.Trim <> "" Then

                        oPrestamo = get_OPrestamo(sLib.Trim(), "2")

                        If Not oPrestamo Is Nothing Then
                           sIdPrestamo = oPrestamo.IdPrestamo

                           ' The comparison result is read under /COMAPARACIONES/SALDOSCORTE, and
                           ' that spelling must match the document get_OPrestamoPagoComparacion
                           ' returns.
                           xmlComp = get_OPrestamoPagoComparacion("1", "792424941", "", sParam, sLib)

                           leerSaldosCortes(xmlComp, "/COMAPARACIONES/SALDOSCORTE", sIdPrestamo, sLib, dFecha, sConceptosIndividual, sAjenas, xmlRta, gbd, oCmdEje, xError, sError, False)

                           iCont += 1
                           Trace.we7Trace.GetInstance.escribir(1, "Generar Saldos", "Prestamo con #:" & sIdPrestamo & " OK")
                           oProceso.Avance = 100 * iCont / iTotal
                           updateProceso(oProceso)
                        Else

                           ' A missing libranza is only noted in sCodPrestamo; it still counts
                           ' toward progress and does not stop the loop.
                           sCodPrestamo = sCodPrestamo & " No se encontró la libranza " & sLib & ","
                           iCont += 1
                           Trace.we7Trace.GetInstance.escribir(1, "Generar Saldos", "No encontro libranza: " & sLib)
                           oProceso.Avance = 100 * iCont / iTotal
                           updateProceso(oProceso)
                        End If
                     End If
                  Catch ex As Exception
                     ' An exception for one libranza is recorded in sCodPrestamo and progress
                     ' moves on, so one bad loan does not stop the batch.
                     Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Error en libranza: " & sLib & "," & ex.Message)
                     sCodPrestamo = sCodPrestamo & " " & ex.Message & " " & sLib & ","
                     iCont += 1
                     oProceso.Avance = 100 * iCont / iTotal
                     updateProceso(oProceso)

                  End Try
               Next
            Else

               Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Consulto BD")
               xmlDocu = getPrestamosEstado(sEstado)
               ' In this mode, progress is measured against the number of Prestamos nodes returned
               ' for the state.
               iTotal = xmlDocu.SelectNodes("RESPUESTA/Prestamos").Count
               For Each xNodoPrestamo As XmlNode In xmlDocu.SelectNodes("RESPUESTA/Prestamos")
                  Try
                     ' The libranza comes from the ctivo attribute and the loan id from
                     ' idprestamo; both are trimmed before use.
                     sLib = xNodoPrestamo.Attributes("ctivo").InnerText.Trim
                     sIdPrestamo = xNodoPrestamo.Attributes("idprestamo").InnerText.Trim

                     oPrestamo = get_OPrestamo(sLib.Trim(), "2")

                     xmlComp = get_OPrestamoPagoComparacion("1", "792424941", "", sParam, sLib)

                     leerSaldosCortes(xmlComp, "/COMAPARACIONES/SALDOSCORTE", sIdPrestamo, sLib, dFecha, sConceptosIndividual, sAjenas, xmlRta, gbd, oCmdEje, xError, sError, False)

                     iCont += 1
                     Trace.we7Trace.GetInstance.escribir(1, "Generar Saldos", "Prestamo con #:" & sIdPrestamo & " OK")

                     oProceso.Avance = 100 * iCont / iTotal
                     updateProceso(oProceso)


                  Catch ex As Exception
                     Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Error en libranza: " & sLib & "," & ex.Message)
                     sCodPrestamo = sCodPrestamo & " " & ex.Message & " " & sLib & ","
                     iCont += 1
                     oProceso.Avance = 100 * iCont / iTotal
                     updateProceso(oProceso)
                  End Try

               Next

            End If

            'ACTUALIZAMOS EL XML CON LA INFORMACION DE LOS SALDOS FINALES '
            sConceptosIndividual += "</SALDOS>"

            ' Loading the collected text checks that it is well-formed XML before the file is
            ' overwritten; if it is not, the run falls into the generic error response.
            xmlComp.LoadXml(sConceptosIndividual)
            xmlComp.Save(carpetasubRespaldo)


            ' Companies in the configured list only refresh the file; every other company also
            ' inserts all collected balances in one transaction.
            If Not LkatiosSaldosFinales.Split(CChar(";")).Contains(sIdkatios) Then

               gbd = New GSQL(Me.Conexion)
               oCmdEje = gbd.crearTransaccion(xError, sError)
               If oCmdEje Is Nothing Then
                  gbd.closeConnection()
                  ' Throwing here sends control to the outer Catch, which answers ERROR -1.
                  Throw New Exception("Error creando transaccion: " & sError)
               End If

               xmlSaldos = New XmlDocument()


               xmlSaldos = AddSaldosConceptosXDia(sConceptosIndividual, oCmdEje, xError)

               If xError <> 0 Then
                  Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Error agregar saldo prestamo: " & xmlSaldos.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText)
                  sError = sError & "Error agregar saldo prestamo: " & xmlSaldos.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText
               End If

               If xError = 0 Then
                  oCmdEje.Transaction.Commit()
               Else
                  oCmdEje.Transaction.Rollback()
               End If

               gbd.closeConnection()
               gbd = Nothing

            End If

         Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Error inesperado: " & ex.Message)
            xmlRepuesta = New XmlDocument
            xmlRepuesta.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN NEGOCIO</DESCRIPCION></RESPUESTA>")
            Return xmlRepuesta
         End Try

         ' Errors collected per libranza in sCodPrestamo do not affect the error code: the run
         ' still answers ERROR 0 and lists them in DESCRIPCION. Only a non-empty sError produces
         ' ERROR -1.
         If sError.Trim = "" Then
            Trace.we7Trace.GetInstance.escribir(0, "generarSaldos()", "Carga de saldos OK")
            xmlRepuesta = New XmlDocument
            If sCodPrestamo <> "" Then
               sCodPrestamo = "Las siguientes libranzas presentaron error: " & sCodPrestamo & " por favor validar."
            End If
            xmlRepuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" & sCodPrestamo & "</DESCRIPCION></RESPUESTA>")
            Return xmlRepuesta
         Else
            xmlRepuesta = New XmlDocument
            xmlRepuesta.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN NEGOCIO</DESCRIPCION></RESPUESTA>")
            Return xmlRepuesta
         End If

      End If

   End Function

#End Region

End Class
