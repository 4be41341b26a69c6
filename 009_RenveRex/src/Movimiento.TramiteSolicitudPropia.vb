' Partial Movimiento methods that write a loan request's data and workflow state to SQL Server,
' each inside its own transaction obtained from RenveRex.GSQL.crearTransaccion. All four public
' methods share one shape: open the transaction, return error 10002 if no command comes back, fill
' parameters on the one SqlCommand, run it, then commit and close on success or roll back and
' close on failure. Replies are XmlDocument objects: a RESPUESTA document with ERROR 0 on success,
' or the document Globales.ArmarRtaError builds from a code and a message otherwise. The company
' id is read through gsIdLorrinix, which reads and writes gsIdKatios, so that field has to be set
' before any method runs.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.Services
Imports PrisaDex
Imports ElraZo
Imports WE7EncCLV
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Protocols
Imports System.Security.AccessControl
Imports IDAutomation.LinearBarCode.XtremePrintImage
Imports EPPlus = OfficeOpenXml

Partial Public Class Movimiento
    ' gsIdLorrinix and gsIdKatios are one company id under two names: both use gsIdKatios, which the
    ' constructors set.
    Private Property gsIdLorrinix As String
        Get
            Return gsIdKatios
        End Get
        Set(value As String)
            gsIdKatios = value
        End Set
    End Property


    ''' <summary>
    ''' Replica datos de una solicitud construida en salida) en otra (entrada) que fue previamente semibrada
    ''' </summary>
    ''' <param name="ioSolicitud">Objeto con los datos de la solicitud</param>
    ''' <returns>Mensaje de respuesta del proceso</returns>
    ''' <remarks>Creado 2016/02/08</remarks>
    Public Function actualizarDatosSolicitudPropia(ByVal ioSolicitud As PrisaDex.Solicitud, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String) As System.Xml.XmlDocument
        ' Updates the request header through SP_UPDSolicitudPropia, then takes one of two paths:
        ' when IdPrestamo holds a loan id other than empty or "0" it calls
        ' FRNLorrinix.prestamos_upd and commits; otherwise it deletes the request's captured
        ' product fields and writes them again from the XML in Adicionales. Every statement run on
        ' objSqlCmd shares one transaction, so a failure in any capture insert also undoes the
        ' header update and the delete.
        Dim iErrorBD As Long, sMsgBD As String
        Dim oGSQLc As RenveRex.GSQL = New RenveRex.GSQL(Me.gsConexion)
        Dim xmlRtaOF As New XmlDocument
        Dim objSqlCmd As SqlCommand
        Dim oGlobales As RenveRex.Globales = RenveRex.Globales.GetInstance
        Dim sqlParam As New SqlParameter
        ' Failures come back through iErrorBD and sMsgBD by reference; with no command there is no
        ' transaction to roll back, so only the connection is closed. The message joins both
        ' values with no separator, so error 5 with text "x" is sent as "5x".
        objSqlCmd = oGSQLc.crearTransaccion(iErrorBD, sMsgBD)
        If objSqlCmd Is Nothing Then
            oGSQLc.closeConnection()
            Return oGlobales.ArmarRtaError("10002", "" & iErrorBD & sMsgBD)
        End If
        Try
            'Datos generales de la solicitud
            objSqlCmd.CommandType = CommandType.StoredProcedure
            objSqlCmd.CommandText = "SP_UPDSolicitudPropia"
            sqlParam = objSqlCmd.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
            sqlParam.Value = Me.gsIdLorrinix
            sqlParam = objSqlCmd.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.IdSolicitud
            sqlParam = objSqlCmd.Parameters.Add("@Fecha", SqlDbType.Date)
            sqlParam.Value = ioSolicitud.Fecha
            sqlParam = objSqlCmd.Parameters.Add("@Dias", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.Dias
            sqlParam = objSqlCmd.Parameters.Add("@Valor", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.Valor
            sqlParam = objSqlCmd.Parameters.Add("@Plazo", SqlDbType.Int)
            sqlParam.Value = ioSolicitud.Plazo
            sqlParam = objSqlCmd.Parameters.Add("@ValorCuota", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.ValorCuota
            sqlParam = objSqlCmd.Parameters.Add("@ValorAdmin", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.Valoradmin
            sqlParam = objSqlCmd.Parameters.Add("@Interes", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.Interes
            sqlParam = objSqlCmd.Parameters.Add("@Producto", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.Producto
            sqlParam = objSqlCmd.Parameters.Add("@ValorSeguro", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.ValorSeguro
            sqlParam = objSqlCmd.Parameters.Add("@SEGFactor", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.SEGFactor
            sqlParam = objSqlCmd.Parameters.Add("@Solidarios", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.Solidarios
            sqlParam = objSqlCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.Descripcion
            sqlParam = objSqlCmd.Parameters.Add("@KAsociada", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.KAsociada
            sqlParam = objSqlCmd.Parameters.Add("@Comercial", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.Comercial
            sqlParam = objSqlCmd.Parameters.Add("@PValorAdmin", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.PValorAdmin
            sqlParam = objSqlCmd.Parameters.Add("@TipoDesembolso", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.TipoDesembolso
            sqlParam = objSqlCmd.Parameters.Add("@CuentaDesembolso", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.CuentaDesembolso
            sqlParam = objSqlCmd.Parameters.Add("@NDocTitular", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.NDoc
            sqlParam = objSqlCmd.Parameters.Add("@TDocTitular", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.TDoc
            ' PGCodigo and OFCodigo are strings sent as BigInt; an empty value leaves the
            ' parameter off the call entirely, and a non-numeric value fails when the command
            ' executes and ends in the Catch block.
            If ioSolicitud.PGCodigo <> String.Empty Then
                sqlParam = objSqlCmd.Parameters.Add("@PGCodigo", SqlDbType.BigInt)
                sqlParam.Value = ioSolicitud.PGCodigo
            End If
            If ioSolicitud.OFCodigo <> String.Empty Then
                sqlParam = objSqlCmd.Parameters.Add("@OFCodigo", SqlDbType.BigInt)
                sqlParam.Value = ioSolicitud.OFCodigo
            End If
            sqlParam = objSqlCmd.Parameters.Add("@parteSolicitud", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.ParteSolicitud
            sqlParam = objSqlCmd.Parameters.Add("@Cargos", SqlDbType.Text)
            sqlParam.Value = ioSolicitud.Cargos
            sqlParam = objSqlCmd.Parameters.Add("@ValorCuotaTotal", SqlDbType.Float)
            sqlParam.Value = ioSolicitud.ValorCuotaTotal
            sqlParam = objSqlCmd.Parameters.Add("@Segmento", SqlDbType.Int)
            sqlParam.Value = ioSolicitud.Segmento
            ' Database errors arrive in iErrorBD and sMsgBD rather than as exceptions; zero means
            ' success, and any other value is turned into an exception further down so the shared
            ' Catch rolls back.
            oGSQLc.sql_EjecutaSPQuery(objSqlCmd, iErrorBD, sMsgBD)

            If iErrorBD = 0 Then
                ' A value of "0" counts as no loan, just like an empty string, and sends the
                ' request down the capture-rewrite branch.
                If ioSolicitud.IdPrestamo <> String.Empty AndAlso ioSolicitud.IdPrestamo <> "0" Then
                    Dim oFRNLorrinix As FRNLorrinix = New FRNLorrinix(Me.gsIdLorrinix)
                    ' The call gets the active user's document type and number plus the credit's
                    ' storage URL, plan XML, incorporation, installment and administrative values,
                    ' with an empty string as the last argument.
                    xmlRtaOF = oFRNLorrinix.prestamos_upd(sTDocUsuarioActivo, sNDocUsuarioActivo, ioSolicitud.Credito.URLStorage, ioSolicitud.Credito.XMLPlan, ioSolicitud.Credito.Incorporacion, ioSolicitud.Credito.Cuota, ioSolicitud.Credito.Administrativos, "")
                    objSqlCmd.Transaction.Commit()
                    oGSQLc.closeConnection()
                    ' LoadXml replaces whatever prestamos_upd returned, so the caller receives the
                    ' standard success reply; for IdSolicitud "123" it is
                    ' <RESPUESTA><ERROR>0</ERROR>123</RESPUESTA>.
                    xmlRtaOF.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & ioSolicitud.IdSolicitud & "</RESPUESTA>")
                    Return xmlRtaOF
                Else
                    ' The same command object is reused, so clearing is required; otherwise the
                    ' header parameters would also be sent to the delete procedure.
                    objSqlCmd.Parameters.Clear()
                    objSqlCmd.CommandType = CommandType.StoredProcedure
                    objSqlCmd.CommandText = "SP_DELCapturasDProducto"
                    sqlParam = objSqlCmd.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
                    sqlParam.Value = Me.gsIdLorrinix
                    sqlParam = objSqlCmd.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                    sqlParam.Value = ioSolicitud.IdSolicitud
                    ' On this branch IdPrestamo is empty or "0", and @IdPrestamo is given the
                    ' request id instead, so IdSolicitud has to convert to Decimal for the delete
                    ' to run.
                    sqlParam = objSqlCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                    sqlParam.Value = ioSolicitud.IdSolicitud
                    oGSQLc.sql_EjecutaSPQuery(objSqlCmd, iErrorBD, sMsgBD)
                    If iErrorBD = 0 Then
                        Dim oXMLAdic As XmlDocument = New XmlDocument()
                        ' Adicionales has to be well-formed XML; an empty or malformed string
                        ' makes LoadXml throw, which rolls back the header update and the delete.
                        oXMLAdic.LoadXml(ioSolicitud.Adicionales)

                        ' Only GRUPO elements directly under the root are read, and every child of
                        ' a group is handled as one field that needs TIPO, codigo, Valor and
                        ' DescripcionV attributes; a missing attribute gives Nothing, the .Value
                        ' access throws, and the whole transaction is rolled back.
                        For Each xmlNodoGrupo As XmlNode In oXMLAdic.DocumentElement.SelectNodes("GRUPO")
                            For Each xmlNodoCampo As XmlNode In xmlNodoGrupo.ChildNodes
                                objSqlCmd.Parameters.Clear()
                                objSqlCmd.CommandType = CommandType.StoredProcedure
                                objSqlCmd.CommandText = "SP_ADDCapturasDProducto"
                                sqlParam = objSqlCmd.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
                                sqlParam.Value = Me.gsIdLorrinix
                                sqlParam = objSqlCmd.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                                sqlParam.Value = ioSolicitud.IdSolicitud
                                sqlParam = objSqlCmd.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                ' The capture key joins type and code with an underscore, so TIPO
                                ' "T" and codigo "5" are stored as "T_5".
                                sqlParam.Value = xmlNodoCampo.Attributes.GetNamedItem("TIPO").Value & "_" & xmlNodoCampo.Attributes.GetNamedItem("codigo").Value
                                sqlParam = objSqlCmd.Parameters.Add("@Valor", SqlDbType.VarChar)
                                ' Single quotes are removed from the stored value and description,
                                ' so "O'Neil" is saved as "ONeil".
                                sqlParam.Value = xmlNodoCampo.Attributes.GetNamedItem("Valor").Value.Replace("'", "")
                                sqlParam = objSqlCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                sqlParam.Value = xmlNodoCampo.Attributes.GetNamedItem("DescripcionV").Value.Replace("'", "")
                                oGSQLc.sql_EjecutaSPQuery(objSqlCmd, iErrorBD, sMsgBD)
                                ' Any failed insert stops the loop at once; the exception carries
                                ' the database message to the Catch, which rolls back every
                                ' earlier insert.
                                If iErrorBD <> 0 Then
                                    Throw New Exception(sMsgBD)
                                End If
                            Next
                        Next

                        Dim sNombreEstructura,sAtributosEstructura as string
                        ' Each ESTRUCTURA element has to contain a child named EST plus its ID,
                        ' whose children are rows; for ID "3" the code looks for child EST3 and
                        ' uses the key prefix EST_3.
                        For Each xmlNodoEtructura As XmlNode In oXMLAdic.DocumentElement.SelectNodes("ESTRUCTURA")
                            sNombreEstructura = "EST" & xmlNodoEtructura.Attributes.GetNamedItem("ID").Value
                            sAtributosEstructura = "EST_" & xmlNodoEtructura.Attributes.GetNamedItem("ID").Value
                            ' If the EST child is absent, SelectSingleNode gives Nothing and
                            ' reading ChildNodes throws, which rolls back the transaction like any
                            ' other failure.
                            For Each xmlNodoGrupo As XmlNode In xmlNodoEtructura.SelectSingleNode(sNombreEstructura).ChildNodes
                                For Each xmlNodoCampo As XmlAttribute In xmlNodoGrupo.Attributes
                                    ' Item is the row number used in the key, so it is skipped as
                                    ' a value; every other attribute of the row becomes one
                                    ' capture.
                                    If xmlNodoCampo.Name <> "Item" Then
                                        objSqlCmd.Parameters.Clear()
                                        objSqlCmd.CommandType = CommandType.StoredProcedure
                                        objSqlCmd.CommandText = "SP_ADDCapturasDProducto"
                                        sqlParam = objSqlCmd.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
                                        sqlParam.Value = Me.gsIdLorrinix
                                        sqlParam = objSqlCmd.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                                        sqlParam.Value = ioSolicitud.IdSolicitud
                                        sqlParam = objSqlCmd.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                        ' All attributes of one row share the same key, for
                                        ' example EST_3_2 for Item "2", and are told apart only by
                                        ' @Descripcion, which holds the attribute name.
                                        sqlParam.Value = sAtributosEstructura & "_" & xmlNodoGrupo.Attributes.GetNamedItem("Item").Value
                                        sqlParam = objSqlCmd.Parameters.Add("@Valor", SqlDbType.VarChar)
                                        sqlParam.Value = xmlNodoCampo.Value.Replace("'", "")
                                        sqlParam = objSqlCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                        sqlParam.Value = xmlNodoCampo.Name.Replace("'", "")
                                        oGSQLc.sql_EjecutaSPQuery(objSqlCmd, iErrorBD, sMsgBD)
                                        If iErrorBD <> 0 Then
                                            Throw New Exception(sMsgBD)
                                        End If
                                    End If

                                Next

                            Next
                        Next



                        ' Commit happens only after every group and structure field is written,
                        ' and before the connection is closed.
                        objSqlCmd.Transaction.Commit()
                        oGSQLc.closeConnection()
                        xmlRtaOF.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & ioSolicitud.IdSolicitud & "</RESPUESTA>")
                        Return xmlRtaOF
                    Else
                        ' A failed delete goes to the Catch, so the header update is rolled back
                        ' as well.
                        Throw New Exception(sMsgBD)
                    End If
                End If
            Else
                ' A failed header update skips both branches and ends in the rollback below.
                Throw New Exception(sMsgBD)
            End If

        Catch e As Exception
            ' Rollback is guarded because a failure can come before a transaction exists on the
            ' command; every error on this path is returned as code 10008 with the exception
            ' message.
            If objSqlCmd.Transaction IsNot Nothing Then
                objSqlCmd.Transaction.Rollback()
            End If
            oGSQLc.closeConnection()
            Return oGlobales.ArmarRtaError("10008", e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Permite actualizar las novedades activas por movimiento en estados diferentes a CANCELADO
    ''' </summary>
    ''' <param name="isPrestamo">Identificador de la solicitud</param>
    ''' <param name="isNovedad">Datos de la novedad que puede ser serializada (XML) o una cadena de caracteres</param>
    ''' <param name="sNombre">Nombre de la persona que realiza la pignoración o liberación </param>
    ''' <returns>Mensaje de respuesta del proceso de registro de la novedad</returns>
    Public Function registrarNovedad(ByVal isPrestamo As String, ByVal isNovedad As String, ByVal sNombre As String) As System.Xml.XmlDocument
        ' Inserts one novelty row through SP_ADDNovedad for loan isPrestamo, taking Tipo, Estado
        ' and TipoTercero from attributes on the root element of isNovedad. isNovedad has to be
        ' XML: plain text makes LoadXml throw, and the caller gets error 10008.
        Dim iErrorBD As Long, sMsgBD As String
        Dim oGSQLc As RenveRex.GSQL = New RenveRex.GSQL(Me.gsConexion)
        Dim oXMLRta As XmlDocument = New XmlDocument
        Dim oXmlNovedad As XmlDocument = New XmlDocument
        Dim objSqlCmd As SqlCommand
        Dim oGlobales As RenveRex.Globales = RenveRex.Globales.GetInstance
        Dim sqlParam As New SqlParameter
        objSqlCmd = oGSQLc.crearTransaccion(iErrorBD, sMsgBD)
        If objSqlCmd Is Nothing Then
            oGSQLc.closeConnection()
            Return oGlobales.ArmarRtaError("10002", "" & iErrorBD & sMsgBD)
        End If
        Try
            oXmlNovedad.LoadXml(isNovedad)
            objSqlCmd.CommandType = CommandType.StoredProcedure
            objSqlCmd.CommandText = "SP_ADDNovedad"
            sqlParam = objSqlCmd.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
            sqlParam.Value = Me.gsIdLorrinix
            sqlParam = objSqlCmd.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            ' isPrestamo arrives as a string and is sent as BigInt, so a non-numeric id fails when
            ' the command executes.
            sqlParam.Value = isPrestamo
            sqlParam = objSqlCmd.Parameters.Add("@Tipo", SqlDbType.Int)
            ' A missing Tipo, Estado or TipoTercero attribute makes GetNamedItem return Nothing,
            ' and the .Value access throws into the Catch.
            sqlParam.Value = oXmlNovedad.DocumentElement.Attributes.GetNamedItem("Tipo").Value
            sqlParam = objSqlCmd.Parameters.Add("@Estado", SqlDbType.VarChar)
            sqlParam.Value = oXmlNovedad.DocumentElement.Attributes.GetNamedItem("Estado").Value
            sqlParam = objSqlCmd.Parameters.Add("@TipoGeneracion", SqlDbType.Int)
            ' TipoGeneracion is always 1 for novelties registered through this method.
            sqlParam.Value = 1
            sqlParam = objSqlCmd.Parameters.Add("@TipoTercero", SqlDbType.Int)
            sqlParam.Value = oXmlNovedad.DocumentElement.Attributes.GetNamedItem("TipoTercero").Value
            sqlParam = objSqlCmd.Parameters.Add("@Nombre", SqlDbType.VarChar)
            sqlParam.Value = sNombre
            oGSQLc.sql_EjecutaSPQuery(objSqlCmd, iErrorBD, sMsgBD)
            If iErrorBD = 0 Then
                objSqlCmd.Transaction.Commit()
                oGSQLc.closeConnection()
                oXMLRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return oXMLRta
            Else
                Throw New Exception(sMsgBD)
            End If

        Catch e As Exception
            ' Undoes the insert before closing the connection, then returns the exception message
            ' under code 10008.
            objSqlCmd.Transaction.Rollback()
            oGSQLc.closeConnection()
            Return oGlobales.ArmarRtaError("10008", e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Método que procesa las solucitudes que los usuarios recogen de la cartera.
    ''' Se actualizan los datos de estado y subestado.
    ''' </summary>
    ''' <param name="idPrestamo">Identificador de la solicitud</param>
    ''' <param name="estado">valor correspondiente a la nueva o actual etapa de la solicitud</param>
    ''' <param name="subestado">valor correspondiente a la nueva o actual etapa de la solicitud</param>
    ''' <remarks>Creado: 2015/01/23</remarks>
    Public Function upTramite(ByVal idPrestamo As String, ByVal estado As String, ByVal subestado As String) As System.Xml.XmlDocument
        ' Sets subestado and idEstado on one Prestamos row with an inline parameterized UPDATE,
        ' matching the company id against the idkatios column and the loan against idPrestamo.
        Dim iErrorBD As Long, sMsgBD As String
        Dim oGSQLc As RenveRex.GSQL = New RenveRex.GSQL(Me.gsConexion)
        Dim xmlResp As New XmlDocument
        Dim objSqlCmd As SqlCommand
        Dim oGlobales As RenveRex.Globales = RenveRex.Globales.GetInstance
        Dim condicion As Integer
        Dim oCuenta As Cuenta
        objSqlCmd = oGSQLc.crearTransaccion(iErrorBD, sMsgBD)
        If objSqlCmd Is Nothing Then
            oGSQLc.closeConnection()
            Return oGlobales.ArmarRtaError("10002", "" & iErrorBD & sMsgBD)
        End If
        Try
            Dim sSQL As String = "update Prestamos set subestado= @subestado, idEstado= @idEstado where idkatios=@idLorrinix and idPrestamo= @idPrestamo"
            objSqlCmd.Parameters.Clear()
            ' If(x, String.Empty) turns a Nothing argument into an empty string, so a null estado
            ' writes '' and not DBNull.
            objSqlCmd.Parameters.Add("@subestado", SqlDbType.VarChar).Value = If(subestado, String.Empty)
            objSqlCmd.Parameters.Add("@idEstado", SqlDbType.VarChar).Value = If(estado, String.Empty)
            objSqlCmd.Parameters.Add("@idLorrinix", SqlDbType.VarChar).Value = If(Me.gsIdLorrinix, String.Empty)
            objSqlCmd.Parameters.Add("@idPrestamo", SqlDbType.VarChar).Value = If(idPrestamo, String.Empty)
            ' The Integer result is tested as a Boolean on the next line: any nonzero value
            ' commits, and zero rolls back and returns code 10003.
            condicion = oGSQLc.SQL_EjecutaSentencia(sSQL, objSqlCmd, iErrorBD, sMsgBD)
            If condicion Then
                Dim xmlDoc As New XmlDocument
                objSqlCmd.Transaction.Commit()
                oGSQLc.closeConnection()
                'creando cuerpo de la transaccion'
                xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & idPrestamo & "</RESPUESTA>")
                Return xmlResp
            Else
                objSqlCmd.Transaction.Rollback()
                oGSQLc.closeConnection()
                Return oGlobales.ArmarRtaError("10003", "" & iErrorBD & sMsgBD)
            End If
        Catch e As Exception
            If objSqlCmd.Transaction IsNot Nothing Then
                objSqlCmd.Transaction.Rollback()
            End If
            oGSQLc.closeConnection()
            ' The error reply is built from iErrorBD and sMsgBD, not from the exception, so it
            ' carries whatever the last database call recorded.
            Return oGlobales.ArmarRtaError("10001", "" & iErrorBD & sMsgBD)
        End Try
    End Function
    ''' <summary>
    ''' Verifica que el registro recogido en cartera cumple con la condición de ser una solicitud propia recogida por un único gestor
    ''' </summary>
    ''' <param name="ioSolicitud">Objeto con los datos de la solicitud</param>
    ''' <returns>Mensaje de respuesta</returns>
    Public Function validaAsignacionSolicitudPropia(ByVal ioSolicitud As PrisaDex.Solicitud) As System.Xml.XmlDocument
        ' Runs SP_ValidarASolicitudPropia with the request's id, Estado and EstadoP, and reads
        ' back one value through sql_valorSPQuery. The request counts as taken only by this user
        ' when that value is exactly the string "1".
        Dim iErrorBD As Long, sMsgBD As String
        Dim oGSQLc As RenveRex.GSQL = New RenveRex.GSQL(Me.gsConexion)
        Dim xmlRtaOF As New XmlDocument
        Dim objSqlCmd As SqlCommand
        Dim oGlobales As RenveRex.Globales = RenveRex.Globales.GetInstance
        Dim sqlParam As New SqlParameter
        objSqlCmd = oGSQLc.crearTransaccion(iErrorBD, sMsgBD)
        If objSqlCmd Is Nothing Then
            oGSQLc.closeConnection()
            Return oGlobales.ArmarRtaError("10002", "" & iErrorBD & sMsgBD)
        End If
        Try
            objSqlCmd.CommandType = CommandType.StoredProcedure
            objSqlCmd.CommandText = "SP_ValidarASolicitudPropia"
            sqlParam = objSqlCmd.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
            sqlParam.Value = Me.gsIdLorrinix
            sqlParam = objSqlCmd.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.IdSolicitud
            sqlParam = objSqlCmd.Parameters.Add("@Estado", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.Estado
            sqlParam = objSqlCmd.Parameters.Add("@EstadoP", SqlDbType.VarChar)
            sqlParam.Value = ioSolicitud.EstadoP

            ' Rta is the single value the procedure returns; its database error, if any, is
            ' reported separately in iErrorBD.
            Dim Rta As String = oGSQLc.sql_valorSPQuery(objSqlCmd, iErrorBD, sMsgBD)

            If iErrorBD = 0 Then
                ' Equals is an exact ordinal match, so " 1" or "01" fail the check; a Nothing
                ' result throws here and also ends as code 10008.
                If Rta.Equals("1") Then
                    objSqlCmd.Transaction.Commit()
                    oGSQLc.closeConnection()
                    xmlRtaOF.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & ioSolicitud.IdSolicitud & "</RESPUESTA>")
                    Return xmlRtaOF
                Else
                    ' Any other value, such as "0", is reported to the caller as a request already
                    ' taken by another officer, through the Catch under code 10008.
                    Throw New Exception("La transacción ya ha sido tomada por otro funcionario")
                End If
            Else
                Throw New Exception(sMsgBD)
            End If

        Catch e As Exception
            ' Rolls back only when a transaction exists, then closes the connection and returns
            ' the exception message.
            If objSqlCmd.Transaction IsNot Nothing Then objSqlCmd.Transaction.Rollback()
            oGSQLc.closeConnection()
            Return oGlobales.ArmarRtaError("10008", e.Message)
        End Try
        End Function
End Class
