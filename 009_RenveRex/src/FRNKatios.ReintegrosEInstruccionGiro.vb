' Loads reintegro records from a stored XML file and registers each one. It also writes
' reintegros, instrucciones de giro and pago detalle rows through stored procedures, and reads
' loans by pagaduria. migrarReintegros reads the file, completes each ProyReintegro from the
' REINTEGRO process configuration and the person registry, and hands it to addProYReintegro.
' addProYReintegro inserts the header, inserts detail rows for TIPO 2, books a journal entry with
' crearTransaccionDiario and changes the record's state through RNProceso. The write methods share
' one rule for transactions: a method that opens its own with crearTransaccion commits or rolls
' back and closes it, while a method that receives a command leaves that to the caller. Every
' stored procedure call here passes gsIdLorrinix as @IdLorrinix, and the write methods answer with
' a RESPUESTA document whose ERROR is 0 on success.
Imports PrisaDex

Partial Public Class FRNKatios

#Region "Metodos"
    ''' <summary>
    ''' Returns a RESPUESTA with ERROR 0 when every REINTEGRO node of the stored file was
    ''' registered. If any step fails, it returns ERROR 100 with the escaped exception text, and
    ''' records registered before the failure are not undone.
    ''' </summary>
    Public Function migrarReintegros(ByVal xMigracion As String, Optional ByVal oProceso As ProcesosEA = Nothing) As Xml.XmlDocument
        Dim sRuta As String
        Dim oXml As New Xml.XmlDocument
        Dim oError As New Xml.XmlDocument
        Dim oProyReintegro As ProyReintegro
        Dim oPersona As PNatural
        Dim qConsec As Decimal
        Dim lError As Long
        Dim bResultado As Boolean
        Dim sTDoc As String
        Dim sNDoc As String
        Dim nReg As Integer
        Dim xCabeceraDetalle As Xml.XmlDocument = New Xml.XmlDocument
        Dim iTipoVenta As Integer

        ' The process configuration is read once, before the loop, because every record takes its
        ' initial state from the same document.
        xCabeceraDetalle = empresa_ProcesosV2("REINTEGRO")

        ' sRuta is passed to existeFisico and then, holding whatever value it has afterward, to
        ' getXML to fetch the document.
        bResultado = aoStorage.existeFisico(xMigracion, sRuta)
        If bResultado Then
            oXml = aoStorage.getXML(xMigracion, sRuta)
        Else
            ' This exception is thrown before the Try, so a missing file reaches the caller as an
            ' exception rather than as an ERROR 100 answer.
            Throw New Exception("No existe XML")
        End If

        nReg = oXml.SelectNodes("REINTEGROS/REINTEGRO").Count

        Dim oXmlRowRge As Xml.XmlNode

        Try

            ' Each record is registered in its own transaction, because no command is passed to
            ' addProYReintegro. A RESPUESTA other than ERROR 0, or an exception, stops the loop.
            ' Records handled before that stay registered.
            For Each oXmlRowRge In oXml.SelectNodes("REINTEGROS/REINTEGRO")
                oProyReintegro = New ProyReintegro
                Dim qConsecutivoT As String

                qConsecutivoT = get_CtivoFondondeador("32", Nothing)

                ' The part after the first hyphen of the new consecutive becomes IdReintegro, so
                ' "R-125" gives 125. A value without a hyphen makes index 1 fail, and a
                ' non-numeric part fails the Double conversion; both end the import with ERROR
                ' 100.
                qConsecutivoT = qConsecutivoT.Split("-")(1)
                oProyReintegro.IdReintegro = CType(qConsecutivoT, Double)
                ' A REINTEGRO node missing any of these attributes yields Nothing from
                ' Attributes(...), so reading InnerText throws and ends the import with ERROR 100.
                oProyReintegro.TIPO = oXmlRowRge.Attributes("TIPOREINTEGRO").InnerText
                oProyReintegro.TDOCTERCERO = oXmlRowRge.Attributes("TIPODOC").InnerText
                oProyReintegro.NDOCTERCERO = oXmlRowRge.Attributes("NDOC").InnerText

                ' Persons are keyed as TDOC-NDOC, so TIPODOC CC and NDOC 123 give "CC-123". When
                ' the lookup returns a person without Nombre, a person named PENDIENTE with blank
                ' other fields is created before the name is read. Lookup and creation use
                ' Idkatios, while the name read below uses gsIdLorrinix.
                oPersona = empresa_getPersonaNGeneral(oProyReintegro.TDOCTERCERO & "-" & oProyReintegro.NDOCTERCERO, Idkatios)
                If oPersona.Nombre Is Nothing Then
                    empresa_AddPersona(Idkatios, oProyReintegro.TDOCTERCERO, oProyReintegro.NDOCTERCERO, "PENDIENTE", "", "", "", "", "", "", "", "")
                End If

                Dim sNombre As String
                ' The name is upper-cased and, on the next line, stripped of apostrophes, so
                ' "o'neil" becomes "ONEIL" in DESCRIPCION. A Nothing name makes ToUpper throw.
                sNombre = empresa_getNombrePersona(oProyReintegro.TDOCTERCERO & "-" & oProyReintegro.NDOCTERCERO, gsIdLorrinix).ToUpper

                sNombre = sNombre.Replace("'", "")

                oProyReintegro.CREDITO = oXmlRowRge.Attributes("LIBRANZA").InnerText
                ' VALOR is converted from the attribute text by CType, so text that does not
                ' convert throws and ends the import with ERROR 100.
                oProyReintegro.VALOR = CType(oXmlRowRge.Attributes("VALOR").InnerText, Double)


                ' DESCRIPCION is the trimmed LIBRANZA followed by a space and the name, so " 4501
                ' " and "ANA PEREZ" give "4501 ANA PEREZ". An empty or blank LIBRANZA leaves only
                ' the name.
                If Not (oProyReintegro.CREDITO.Trim Is Nothing) AndAlso Not (oProyReintegro.CREDITO.Trim = String.Empty) Then

                    oProyReintegro.DESCRIPCION = oProyReintegro.CREDITO.Trim & " " & sNombre
                Else
                    oProyReintegro.DESCRIPCION = sNombre
                End If

                ' An empty configuration answer leaves Estado, SubEstado and EstadoGeneral unset
                ' on the record before it is registered.
                If xCabeceraDetalle.InnerXml <> "" Then

                    ' The state comes from the DESTINO of the SUBESTADO whose SubEstadoOri is
                    ' empty. If any node on this path is missing, the chained SelectSingleNode
                    ' calls throw and the import ends with ERROR 100.
                    oProyReintegro.SubEstado = xCabeceraDetalle.SelectSingleNode("RESPUESTA").SelectSingleNode("PRO").SelectSingleNode("ESTADO").SelectSingleNode("SUBESTADO[@SubEstadoOri='']").SelectSingleNode("DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value
                    oProyReintegro.Estado = xCabeceraDetalle.SelectSingleNode("RESPUESTA").SelectSingleNode("PRO").SelectSingleNode("ESTADO").SelectSingleNode("SUBESTADO[@SubEstadoOri='']").SelectSingleNode("DESTINO").Attributes.GetNamedItem("EstDestino").Value
                    oProyReintegro.EstadoGeneral = "PROCESO"

                End If

                ' oProceso is optional. Without it, the current user's TDoc and NDoc are used.
                ' An answer other than ERROR 0 ends the import with ERROR 100.
                Dim xRespReintegro As Xml.XmlDocument = addProYReintegro(oProyReintegro, If(oProceso Is Nothing, TDocUsuarioActual, oProceso.TDoc), If(oProceso Is Nothing, gsUsuarioActual, oProceso.NDoc))
                ' addProYReintegro returns Nothing when it cannot open its transaction, and it
                ' throws when no journal entry is created; both paths reach the Catch. The message
                ' carries IdReintegro so DESCRIPCION names the failing record.
                If xRespReintegro Is Nothing OrElse xRespReintegro.SelectSingleNode("RESPUESTA/ERROR") Is Nothing OrElse xRespReintegro.SelectSingleNode("RESPUESTA/ERROR").InnerText <> "0" Then
                    Throw New Exception("No se pudo registrar el reintegro " & oProyReintegro.IdReintegro)
                End If

            Next

            ' Reached only after every node succeeded. A file with no REINTEGRO nodes also returns
            ' ERROR 0.
            oError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Catch ex As Exception
            ' Escape turns characters such as < and & in the message into entities, so LoadXml can
            ' parse the built document.
            oError.LoadXml("<RESPUESTA><ERROR>100</ERROR>" & _
                           "<DESCRIPCION> " & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION>" & _
                           "</RESPUESTA>")
        End Try

        Return oError
    End Function

    ''' <summary>
    ''' Runs SP_ADDPROYREINTEGROS on the caller's command and transaction, and never commits or
    ''' rolls back. Parameters are added without clearing, so the command must arrive with no
    ''' parameters. Returns Nothing without a command, otherwise the RESPUESTA.
    ''' </summary>
    Public Function updProyReintegros(ProyReintegro As ProyReintegro, _
                                  oCmdEjecutar As SqlClient.SqlCommand)

        Dim sMsg As String
        Dim XmlResultado As New Xml.XmlDocument
        Dim XmlAux As New Xml.XmlDocument
        Dim oConex As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        Dim lError As Long
        Dim sMsgError As String


        ' closeConnection here acts on the GSQL created in this method from gsConexion.
        If oCmdEjecutar Is Nothing Then
            oConex.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPROYREINTEGROS"

        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        oParam.Value = gsIdLorrinix

        oParam = oCmdEjecutar.Parameters.Add("@IDREINTEGRO", SqlDbType.Decimal)
        oParam.Value = ProyReintegro.IdReintegro

        oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar)
        oParam.Value = ProyReintegro.TDOCTERCERO

        oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar)
        oParam.Value = ProyReintegro.NDOCTERCERO

        oParam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.Decimal)
        oParam.Value = ProyReintegro.VALOR

        oParam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar)
        oParam.Value = ProyReintegro.DESCRIPCION

        oParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar)
        oParam.Value = ProyReintegro.TIPO

        ' The procedure's outcome comes back through lError and sMsgError, and only lError decides
        ' the answer.
        sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)

        If lError = 0 Then
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                     "<ERROR>0</ERROR>" & _
                                   "</RESPUESTA>")
        Else
            ' Any failure yields code 0003 with a fixed description. The numeric error and message
            ' from the procedure are not included.
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                    "<ERROR>0003</ERROR>" & _
                                      "<DESCRIPCION>" & "ERROR ACTUALIZANDO REINTEGRO" & "</DESCRIPCION>" & _
                                   "</RESPUESTA>")
        End If
        ' The function declares no return type, so callers receive the RESPUESTA, or Nothing,
        ' typed as Object.
        Return XmlResultado
    End Function

    ''' <summary>
    ''' INSERTAR LA CABECERA Y DETALLE DE LA INSTRUCCION DE GIRO POR TRANSACCION
    ''' </summary>
    ''' <param name="oInstruccionGiro"></param>
    ''' <param name="sTipoInstruccion"></param>
    ''' <remarks></remarks>
    Function addModDelInstruccionGiro(oInstruccionGiro As InstruccionGiroBD, sTipoInstruccion As String) As Xml.XmlDocument

        ' The header is inserted first through SP_AddInstruccionGiro. sTipoInstruccion is then
        ' compared after trimming and upper-casing, so " addDetalle " selects the detail inserts
        ' and DELDETALLE selects the detail deletes. Any other value writes only the header.
        Dim sMsg As String
        Dim XmlResultado As New Xml.XmlDocument
        Dim XmlAux As New Xml.XmlDocument
        Dim oConex As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        Dim lError As Long
        Dim sMsgError As String
        ' The command carries a transaction that this method owns: it commits or rolls back and
        ' closes it before returning, and returns Nothing when none could be created.
        Dim oCmdEjecutar As SqlClient.SqlCommand = oConex.crearTransaccion(lError, sMsgError)

        If oCmdEjecutar Is Nothing Then
            oConex.closeConnection()
            Return Nothing
        End If

        ' The one command is reused for every procedure in the transaction, so each call clears
        ' the list before adding its own parameters.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_AddInstruccionGiro"

        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        oParam.Value = gsIdLorrinix

        oParam = oCmdEjecutar.Parameters.Add("@IdGiro", SqlDbType.VarChar)
        oParam.Value = oInstruccionGiro.IdGiro

        oParam = oCmdEjecutar.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
        oParam.Value = oInstruccionGiro.TipoEntidad

        oParam = oCmdEjecutar.Parameters.Add("@IdEntidad", SqlDbType.VarChar)
        oParam.Value = oInstruccionGiro.IdEntidad

        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        oParam.Value = oInstruccionGiro.Valor

        oParam = oCmdEjecutar.Parameters.Add("@Fecha", SqlDbType.DateTime)
        oParam.Value = oInstruccionGiro.Fecha

        oParam = oCmdEjecutar.Parameters.Add("@Proceso", SqlDbType.VarChar)
        oParam.Value = oInstruccionGiro.Proceso

        'Ejecuta el procedimiento almacenado
        sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)

        ' Detail work runs only when the header insert succeeded.
        If lError = 0 Then

            'Inserta Detalle
            If sTipoInstruccion.Trim.ToUpper.Equals("ADDDETALLE") Then

                If oInstruccionGiro.Detalle IsNot Nothing AndAlso _
                  oInstruccionGiro.Detalle.Count > 0 Then
                    ' Each detail is written with the header's IdGiro and its own IdGiroDetalle.
                    ' An empty or Nothing list writes no details, and the header alone is
                    ' committed.
                    For Each oDetalle As InstruccionGiroDetalleBD In oInstruccionGiro.Detalle

                        oCmdEjecutar.Parameters.Clear()
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure
                        oCmdEjecutar.CommandText = "SP_AddInstruccionGiroDetalle"

                        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
                        oParam.Value = gsIdLorrinix

                        oParam = oCmdEjecutar.Parameters.Add("@IdGiro", SqlDbType.VarChar)
                        oParam.Value = oInstruccionGiro.IdGiro

                        oParam = oCmdEjecutar.Parameters.Add("@IdGiroDetalle", SqlDbType.VarChar)
                        oParam.Value = oDetalle.IdGiroDetalle

                        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
                        oParam.Value = oDetalle.Valor

                        oParam = oCmdEjecutar.Parameters.Add("@Canal", SqlDbType.VarChar)
                        oParam.Value = oDetalle.Canal

                        oParam = oCmdEjecutar.Parameters.Add("@DetalleCanal", SqlDbType.Xml)
                        oParam.Value = oDetalle.DetalleCanal

                        'Ejecuta el procedimiento almacenado
                        sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)
                        ' The first failing detail stops the loop with lError nonzero. The check
                        ' below then rolls back the header and every earlier detail too.
                        If lError <> 0 Then
                            Exit For
                        End If
                    Next

                End If

            ElseIf sTipoInstruccion.Trim.ToUpper.Equals("DELDETALLE") Then

                If oInstruccionGiro.Detalle IsNot Nothing AndAlso _
                      oInstruccionGiro.Detalle.Count > 0 Then
                    ' Deletes send only IdGiro and IdGiroDetalle. As with inserts, the first
                    ' failure stops the loop and the whole transaction, header included, is rolled
                    ' back.
                    For Each oDetalle As InstruccionGiroDetalleBD In oInstruccionGiro.Detalle

                        oCmdEjecutar.Parameters.Clear()
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure
                        oCmdEjecutar.CommandText = "SP_DelInstruccionGiroDetalle"

                        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
                        oParam.Value = gsIdLorrinix

                        oParam = oCmdEjecutar.Parameters.Add("@IdGiro", SqlDbType.VarChar)
                        oParam.Value = oInstruccionGiro.IdGiro

                        oParam = oCmdEjecutar.Parameters.Add("@IdGiroDetalle", SqlDbType.VarChar)
                        oParam.Value = oDetalle.IdGiroDetalle

                        'Ejecuta el procedimiento almacenado
                        sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)
                        If lError <> 0 Then
                            Exit For
                        End If
                    Next

                End If

            End If

        End If

        ' One outcome covers the header and all details: ERROR 0 after commit, or ERROR 1 after
        ' rollback, with no message from the procedure.
        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            oConex.closeConnection()
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                 "<ERROR>0</ERROR>" & _
                               "</RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            oConex.closeConnection()
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                "<ERROR>1</ERROR>" & _
                               "</RESPUESTA>")
        End If

        Return XmlResultado

    End Function

    ''' <summary>
    ''' funcion para adicionar un reintegro
    ''' </summary>
    ''' <param name="proyReintegro">proyReintegro que se va agregar</param>
    ''' <param name="STDocUsuarioActual">TipoDocumento del usuario</param>
    ''' <param name="SUsuarioActual">numero del documento</param>
    ''' <param name="oCmdEjecutar">proceso</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function addProYReintegro(proyReintegro As ProyReintegro, _
                                     STDocUsuarioActual As String, _
                                         SUsuarioActual As String, _
                                         Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As Xml.XmlDocument

        Dim sMsg As String
        Dim lError As Long
        Dim XmlResultado As New Xml.XmlDocument
        Dim XmlAux As New Xml.XmlDocument
        Dim oConex As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        ' True when this method opened the transaction itself; only then does it commit, roll back
        ' and close. With a caller's command, every branch leaves the transaction open for the
        ' caller, who learns the outcome only from the returned RESPUESTA or an exception.
        Dim bSinTransaccion As Boolean = True
        Dim sMsgError As String

        Dim iResultCambioEstado As Integer

        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = oConex.crearTransaccion(lError, sMsgError)

            If oCmdEjecutar Is Nothing Then
                oConex.closeConnection()
                Return Nothing
            End If
        Else
            bSinTransaccion = False
        End If
        ' Clearing matters for a caller's command, which may still hold parameters from a previous
        ' procedure.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPROYREINTEGROS"

        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        oParam.Value = gsIdLorrinix

        oParam = oCmdEjecutar.Parameters.Add("@IDREINTEGRO", SqlDbType.Decimal)
        oParam.Value = proyReintegro.IdReintegro

        oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar)
        oParam.Value = proyReintegro.TDOCTERCERO

        oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar)
        oParam.Value = proyReintegro.NDOCTERCERO

        oParam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.Decimal)
        oParam.Value = proyReintegro.VALOR

        oParam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar)
        oParam.Value = proyReintegro.DESCRIPCION

        oParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar)
        oParam.Value = proyReintegro.TIPO

        sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)
        Dim sIdDiario As String

        ' After the header insert succeeds, TIPO "1" books the journal entry and changes state
        ' directly, and TIPO "2" first inserts one detail row per Detalle item. Any other TIPO
        ' returns ERROR 1, rolling back the header when the transaction is owned here.
        If lError = 0 Then

            Dim xmlTRX As New Xml.XmlDocument

            ' RNProceso is built from Idkatios and the global current user, while cambiarEstado
            ' below receives the STDocUsuarioActual and SUsuarioActual arguments.
            Dim cError As New RNProceso(Idkatios, TDocUsuarioActual, gsUsuarioActual)
            iResultCambioEstado = 0

            sIdDiario = "0"

            If proyReintegro.TIPO.Equals("1") Then

                'Crea la cabecera D por el monto total de los detalles
                xmlTRX = crearTransaccionDiario("0097", _
                                                proyReintegro.VALOR, _
                                                proyReintegro.TDOCTERCERO & "-" & proyReintegro.NDOCTERCERO, _
                                                proyReintegro.DESCRIPCION, _
                                                "12", _
                                                "", _
                                                "", _
                                                oCmdEjecutar, _
                                                "P", _
                                                "0", _
                                                "0", _
                                                "", _
                                                STDocUsuarioActual, _
                                                SUsuarioActual, _
                                                "", _
                                                "", _
                                                "")

                ' A journal response without IdDiario raises an exception instead of a RESPUESTA,
                ' after rolling back the transaction when this method owns it.
                If xmlTRX.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    If bSinTransaccion Then
                        oCmdEjecutar.Transaction.Rollback()
                        oConex.closeConnection()
                    End If
                    ' With a caller's command nothing is rolled back before this throw, so the
                    ' caller must end its own transaction.
                    Throw New Exception("Error al crear la transaccion principal de la venta")
                End If


                ' The journal id is passed to cambiarEstado together with the record key
                ' IdReintegro & "*", so 125 gives "125*". Estado, SubEstado, EstadoA, SubEstadoA
                ' and EstadoGeneral are taken from the record.
                sIdDiario = xmlTRX.SelectSingleNode("//TRANSACCION/@IdDiario").Value

                'cambiar el estado
                iResultCambioEstado = cError.cambiarEstado(Idkatios, "REINTEGRO", proyReintegro.IdReintegro & "*", proyReintegro.Estado, proyReintegro.SubEstado, proyReintegro.EstadoA, proyReintegro.SubEstadoA, proyReintegro.EstadoGeneral, STDocUsuarioActual, SUsuarioActual, sIdDiario, True, False, False, "", "", Nothing, "")

                ' The commit covers the header insert and the journal entry, both of which used
                ' oCmdEjecutar.
                If bSinTransaccion Then
                    oCmdEjecutar.Transaction.Commit()
                    oConex.closeConnection()
                End If

                XmlResultado.LoadXml("<RESPUESTA>" & _
                              "<ERROR>0</ERROR>" & _
                            "</RESPUESTA>")
            ElseIf proyReintegro.TIPO.Equals("2") Then

                Dim oReintegroDet As ProyReintegrosDetalle

                ' Each ProyReintegrosDetalle becomes one SP_ADDPROYREINTEGROSDETALLE row under the
                ' same IdReintegro, with the item's IdPrestamo sent as @CREDITO. A Nothing Detalle
                ' list makes For Each throw.
                For Each oReintegroDet In proyReintegro.Detalle


                    oCmdEjecutar.Parameters.Clear()
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure
                    oCmdEjecutar.CommandText = "SP_ADDPROYREINTEGROSDETALLE"

                    oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
                    oParam.Value = gsIdLorrinix

                    oParam = oCmdEjecutar.Parameters.Add("@IDREINTEGRO", SqlDbType.Decimal)
                    oParam.Value = proyReintegro.IdReintegro

                    oParam = oCmdEjecutar.Parameters.Add("@CREDITO", SqlDbType.VarChar)
                    oParam.Value = oReintegroDet.IdPrestamo

                    oParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar)
                    oParam.Value = oReintegroDet.Tipo

                    oParam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.Decimal)
                    oParam.Value = oReintegroDet.Valor


                    sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)

                    ' The first failing row stops the loop, and lError then holds that failure for
                    ' the check below.
                    If lError <> 0 Then
                        Exit For
                    End If

                Next

                ' lError still holds the header's result when Detalle is empty, so an empty list
                ' still books the journal entry. The journal entry uses the record's VALOR, not a
                ' sum of the detail values.
                If lError = 0 Then

                    'Crea la cabecera H por el monto total de los detalles
                    xmlTRX = crearTransaccionDiario("0097", _
                                                    proyReintegro.VALOR, _
                                                    proyReintegro.TDOCTERCERO & "-" & proyReintegro.NDOCTERCERO, _
                                                    proyReintegro.DESCRIPCION, _
                                                    "12", _
                                                    "", _
                                                    "", _
                                                    oCmdEjecutar, _
                                                    "P", _
                                                    "0", _
                                                    "0", _
                                                    "", _
                                                    STDocUsuarioActual, _
                                                    SUsuarioActual, _
                                                    "", _
                                                    "", _
                                                    "")

                    If xmlTRX.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        If bSinTransaccion Then
                            oCmdEjecutar.Transaction.Rollback()
                            oConex.closeConnection()
                        End If
                        Throw New Exception("Error al crear la transaccion principal de la venta")
                    End If


                    sIdDiario = xmlTRX.SelectSingleNode("//TRANSACCION/@IdDiario").Value

                    'cambiar el estado
                    iResultCambioEstado = cError.cambiarEstado(Idkatios, "REINTEGRO", proyReintegro.IdReintegro & "*", proyReintegro.Estado, proyReintegro.SubEstado, proyReintegro.EstadoA, proyReintegro.SubEstadoA, proyReintegro.EstadoGeneral, STDocUsuarioActual, SUsuarioActual, sIdDiario, True, False, False, "", "", Nothing, "")

                    If bSinTransaccion Then
                        oCmdEjecutar.Transaction.Commit()
                        oConex.closeConnection()
                    End If

                    XmlResultado.LoadXml("<RESPUESTA>" & _
                                  "<ERROR>0</ERROR>" & _
                                "</RESPUESTA>")
                Else
                    ' A failed detail row undoes the header and earlier rows only when the
                    ' transaction is owned here; a caller's transaction keeps them.
                    If bSinTransaccion Then
                        oCmdEjecutar.Transaction.Rollback()
                        oConex.closeConnection()
                    End If

                    XmlResultado.LoadXml("<RESPUESTA>" & _
                                "<ERROR>1</ERROR>" & _
                               "</RESPUESTA>")

                End If

            Else
                ' The header was already inserted for this TIPO, so it is undone only in an owned
                ' transaction.
                If bSinTransaccion Then
                    oCmdEjecutar.Transaction.Rollback()
                    oConex.closeConnection()
                End If

                XmlResultado.LoadXml("<RESPUESTA>" & _
                                                "<ERROR>1</ERROR>" & _
                                               "</RESPUESTA>")
            End If

        Else
            If bSinTransaccion Then
                oCmdEjecutar.Transaction.Rollback()
                oConex.closeConnection()
            End If

            ' DESCRIPCION joins the numeric error and the message with no separator, so lError 5
            ' and message "fallo" give "5fallo".
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                                     "<ERROR>10004</ERROR>" & _
                                                       "<DESCRIPCION>" & lError & sMsgError & "</DESCRIPCION>" & _
                                                    "</RESPUESTA>")
        End If
        Return XmlResultado
    End Function

    ''' <summary>
    ''' Writes one pago detalle row in its own transaction, committing and closing on success or
    ''' rolling back and closing on failure. It returns Nothing when no transaction could be
    ''' created. Unlike the overload below, it adds parameters to the new command without clearing
    ''' it first.
    ''' </summary>
    Public Function ProyPagoDetalle_add(proyPagos As ProYPagoDetalle) As Xml.XmlDocument

        Dim sMsg As String
        Dim lError As Long
        Dim XmlResultado As New Xml.XmlDocument
        Dim XmlAux As New Xml.XmlDocument
        Dim oConex As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim sMsgError As String

        oCmdEjecutar = oConex.crearTransaccion(lError, sMsgError)

        If oCmdEjecutar Is Nothing Then
            oConex.closeConnection()
            Return Nothing
        End If


        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDProyPagoDetalle"

        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        oParam.Value = gsIdLorrinix

        oParam = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = proyPagos.Ctivo

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        oParam.Value = proyPagos.IdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = proyPagos.CodCtivo

        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
        oParam.Value = proyPagos.Valor

        oParam = oCmdEjecutar.Parameters.Add("@XMLTrx", SqlDbType.VarChar)
        oParam.Value = proyPagos.XMLTrx

        oParam = oCmdEjecutar.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        oParam.Value = 1 'ES ONLINE

        sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)

        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            oConex.closeConnection()
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                 "<ERROR>0</ERROR>" & _
                               "</RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            oConex.closeConnection()
            ' Failure answers use ERROR 10004 with lError and sMsgError joined, in the same form
            ' as addProYReintegro.
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                    "<ERROR>10004</ERROR>" & _
                                      "<DESCRIPCION>" & lError & sMsgError & "</DESCRIPCION>" & _
                                   "</RESPUESTA>")
        End If
        Return XmlResultado
    End Function

    ''' <summary>
    ''' Runs the same procedure on the caller's command and neither commits nor rolls back. lError
    ''' is ByRef, so the caller can use the numeric code to decide whether to commit. A Nothing
    ''' command throws at its first use.
    ''' </summary>
    Public Function ProyPagoDetalle_add(proyPagos As ProYPagoDetalle, _
                                    oCmdEjecutar As SqlClient.SqlCommand, _
                                    ByRef lError As Long) As Xml.XmlDocument

        Dim sMsg As String
        Dim XmlResultado As New Xml.XmlDocument
        Dim XmlAux As New Xml.XmlDocument
        Dim oConex As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        Dim sMsgError As String


        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDProyPagoDetalle"

        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        oParam.Value = gsIdLorrinix

        oParam = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = proyPagos.Ctivo

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        oParam.Value = proyPagos.IdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = proyPagos.CodCtivo

        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
        oParam.Value = proyPagos.Valor

        oParam = oCmdEjecutar.Parameters.Add("@XMLTrx", SqlDbType.VarChar)
        oParam.Value = proyPagos.XMLTrx

        oParam = oCmdEjecutar.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        oParam.Value = 1 'ES ONLINE

        sMsg = oConex.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sMsgError)

        If lError = 0 Then
            ' closeConnection acts on the GSQL created in this method from gsConexion.
            oConex.closeConnection()
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                 "<ERROR>0</ERROR>" & _
                               "</RESPUESTA>")
        Else
            oConex.closeConnection()
            XmlResultado.LoadXml("<RESPUESTA>" & _
                                    "<ERROR>10004</ERROR>" & _
                                      "<DESCRIPCION>" & lError & sMsgError & "</DESCRIPCION>" & _
                                   "</RESPUESTA>")
        End If

        Return XmlResultado
    End Function


    ''' <summary>
    ''' Reads the Prstms rows for one pagaduria through the connection named by getEmpresaBDat,
    ''' returned as XML by FOR XML AUTO, TYPE. The idLorrinix argument filters the rows in place of
    ''' the gsIdLorrinix global.
    ''' </summary>
    Public Function get_PrestamoxPagPer(idLorrinix As String, nDoc As String, sNDocPagaduria As String, Optional bPago As Boolean = False) As Xml.XmlDocument

        Dim oConex As GSQL
        Dim sQuery As String
        Dim xContenido As Xml.XmlDocument
        Dim lError As Long
        Dim sMsgError As String

        Dim EmpresaActual As String = getEmpresaBDat()

        oConex = New GSQL(EmpresaActual)
        xContenido = New Xml.XmlDocument

        sQuery = "SELECT * FROM Prstms WITH (NOLOCK) "
        ' Each value is embedded as a literal with its apostrophes doubled, so "O'Brien" becomes
        ' 'O''Brien' inside the query.
        sQuery &= "WHERE idLorrinix = '" & Replace(idLorrinix, "'", "''") & "' AND NDoc = '" & Replace(nDoc, "'", "''") & "'" & " And NDocPagaduria ='" & Replace(sNDocPagaduria, "'", "''") & "'"

        ' With bPago the rows come oldest FechaInicial first. The ORDER BY is appended before FOR
        ' XML, which must follow it.
        If bPago Then
            sQuery &= " order by FechaInicial asc "
        End If
        sQuery &= "FOR XML AUTO, TYPE"


        ' nDoc equal to "N" replaces the whole query. The NDoc filter is dropped, so every loan of
        ' the pagaduria is returned, and the bPago ordering is dropped as well.
        If nDoc = "N" Then
            sQuery = "SELECT * FROM Prstms WITH (NOLOCK) "
            sQuery &= "WHERE idLorrinix = '" & Replace(idLorrinix, "'", "''") & "'  And NDocPagaduria ='" & Replace(sNDocPagaduria, "'", "''") & "'"
            sQuery &= "FOR XML AUTO, TYPE"

        End If

        ' lError and sMsgError are not examined; the document from sql_SeleccionRegistrosXML is
        ' returned as received.
        xContenido = oConex.sql_SeleccionRegistrosXML(sQuery, lError, sMsgError)


        Return xContenido
    End Function

#End Region

End Class
