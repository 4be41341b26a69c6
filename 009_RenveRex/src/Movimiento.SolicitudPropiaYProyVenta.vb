' Saves own loan requests ("solicitud propia"), their captured extra fields, sale projects and
' request priorities by calling stored procedures, each method inside a single database
' transaction opened through GSQL.crearTransaccion. Each method fills the returned command's
' parameters, runs the procedure, and reads lcIdTRansaccion afterwards as a status code in which 0
' means success. Only then does it commit; otherwise it rolls back. The connection is closed on
' every path that gets past transaction creation. Results go back to the caller as a small
' RESPUESTA XML document whose ERROR element is 0 on success, or as an error document with codes
' 10002, 10004 or 10008. The class-level gsConexion and gsIdKatios values are shared by all three
' methods, and gsIdKatios is sent as @IdKatios to every procedure.
Imports PrisaDex
Imports System.Web
Imports System.Xml
Partial Public Class Movimiento

#Region "Datos solicitud"

    ''' <summary>
    ''' Inserts the request header, then replaces its capture rows with the ones described in
    ''' ioSolicitud.Adicionales, all in one transaction. Any failure after the transaction is
    ''' opened, including bad XML, missing attributes or a procedure error, reaches the Catch, so
    ''' nothing is saved partially.
    ''' </summary>
    Public Function addSolicitudPropia(ByVal ioSolicitud As Solicitud) As Xml.XmlDocument
        Dim loSQL As New GSQL(gsConexion)
        Dim loDatosResp As New System.Xml.XmlDocument
        Dim loSQLComand As SqlClient.SqlCommand
        Dim lcIdTRansaccion As Long
        Dim lcMensajeError As String
        Dim loGeneral As Globales = Globales.GetInstance()
        ' The command comes back already bound to an open transaction. When it is Nothing, no
        ' transaction exists to roll back, so the method only closes the connection and reports
        ' code 10002 with the status and message text joined together.
        loSQLComand = loSQL.crearTransaccion(lcIdTRansaccion, lcMensajeError)
        If loSQLComand Is Nothing Then
            loSQL.closeConnection()
            Return loGeneral.ArmarRtaError("10002", lcIdTRansaccion & lcMensajeError)
        End If
        Dim loDato As New SqlClient.SqlParameter
        Try
            loSQLComand.CommandType = CommandType.StoredProcedure
            loSQLComand.CommandText = "SP_ADDSolicitudPropia"
            loDato = loSQLComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            loDato.Value = gsIdKatios

            loDato = loSQLComand.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            ' The id is round-tripped through Long so the procedure receives a plain integer
            ' string, for example "00123" becomes "123". Text that is not numeric throws here and
            ' ends in the Catch with code 10008.
            loDato.Value = CStr(CLng(ioSolicitud.IdSolicitud))

            loDato = loSQLComand.Parameters.Add("@Fecha", SqlDbType.Date)
            loDato.Value = ioSolicitud.Fecha

            loDato = loSQLComand.Parameters.Add("@Dias", SqlDbType.Float)
            loDato.Value = ioSolicitud.Dias
            loDato = loSQLComand.Parameters.Add("@Valor", SqlDbType.Float)
            loDato.Value = ioSolicitud.Valor

            ''---------------campos para proyectos----------------------
            loDato = loSQLComand.Parameters.Add("@PlazoInicial", SqlDbType.Int)
            loDato.Value = ioSolicitud.PlazoInicial
            loDato = loSQLComand.Parameters.Add("@ValorInicial", SqlDbType.Float)
            loDato.Value = ioSolicitud.ValorInicial
            loDato = loSQLComand.Parameters.Add("@Plazo", SqlDbType.Int)
            loDato.Value = ioSolicitud.Plazo
            loDato = loSQLComand.Parameters.Add("@ValorCuota", SqlDbType.Float)
            loDato.Value = ioSolicitud.ValorCuota
            loDato = loSQLComand.Parameters.Add("@ValorAdmin", SqlDbType.Float)
            loDato.Value = ioSolicitud.Valoradmin
            loDato = loSQLComand.Parameters.Add("@Interes", SqlDbType.Float)
            loDato.Value = ioSolicitud.Interes
            loDato = loSQLComand.Parameters.Add("@InteresInicial", SqlDbType.Float)
            loDato.Value = ioSolicitud.TasaInicial
            loDato = loSQLComand.Parameters.Add("@Producto", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.Producto
            loDato = loSQLComand.Parameters.Add("@ValorSeguro", SqlDbType.Float)
            loDato.Value = ioSolicitud.ValorSeguro
            loDato = loSQLComand.Parameters.Add("@SEGFactor", SqlDbType.Float)
            loDato.Value = ioSolicitud.SEGFactor
            loDato = loSQLComand.Parameters.Add("@NDoc", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.NDoc
            loDato = loSQLComand.Parameters.Add("@TDoc", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.TDoc
            loDato = loSQLComand.Parameters.Add("@Solidarios", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.Solidarios
            loDato = loSQLComand.Parameters.Add("@Descripcion", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.Descripcion
            loDato = loSQLComand.Parameters.Add("@KAsociada", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.KAsociada
            loDato = loSQLComand.Parameters.Add("@Comercial", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.Comercial
            loDato = loSQLComand.Parameters.Add("@PValorAdmin", SqlDbType.Float)
            loDato.Value = ioSolicitud.PValorAdmin
            loDato = loSQLComand.Parameters.Add("@TipoDesembolso", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.TipoDesembolso
            loDato = loSQLComand.Parameters.Add("@CuentaDesembolso", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.CuentaDesembolso

            loDato = loSQLComand.Parameters.Add("@XCARGOS", SqlDbType.Text)
            loDato.Value = ioSolicitud.Cargos
            ' In VB a Nothing string compares equal to String.Empty, so both empty and Nothing
            ' values leave @PGCodigo (and @OFCodigo below) out of the call entirely. A non-numeric
            ' value is converted to BigInt only when the command runs, and that failure also lands
            ' in the Catch.
            If ioSolicitud.PGCodigo <> String.Empty Then
                loDato = loSQLComand.Parameters.Add("@PGCodigo", SqlDbType.BigInt)
                loDato.Value = ioSolicitud.PGCodigo
            End If


            If ioSolicitud.OFCodigo <> String.Empty Then
                loDato = loSQLComand.Parameters.Add("@OFCodigo", SqlDbType.BigInt)
                loDato.Value = ioSolicitud.OFCodigo
            End If

            loDato = loSQLComand.Parameters.Add("@parteSolicitud", SqlDbType.Text)
            loDato.Value = ioSolicitud.ParteSolicitud

            loDato = loSQLComand.Parameters.Add("@IDTipoAmortizacion", SqlDbType.Text)
            loDato.Value = ioSolicitud.IDTipoAmortizacion

            loDato = loSQLComand.Parameters.Add("@ValorCuotaTotal", SqlDbType.Float)
            loDato.Value = ioSolicitud.ValorCuotaTotal

            ' Integer.TryParse leaves valSegmento at 0 when the text is not a valid integer. For
            ' example "7" gives 7, while "", Nothing or "abc" all give 0, so @Segmento always
            ' receives a number.
            Dim valSegmento As Integer = 0
            loDato = loSQLComand.Parameters.Add("@Segmento", SqlDbType.Int)
            Integer.TryParse(ioSolicitud.Segmento, valSegmento)
            loDato.Value = Integer.Parse(valSegmento)
            ''--------------capturas-----------

            loSQL.sql_EjecutaSPQuery(loSQLComand, lcIdTRansaccion, lcMensajeError)
            ' sql_EjecutaSPQuery reports its outcome through lcIdTRansaccion and lcMensajeError
            ' instead of throwing, so every step checks for 0 before continuing.
            If lcIdTRansaccion = 0 Then
                ' The same command, and therefore the same transaction, is reused for the delete
                ' and for every insert. Clearing the parameters first is required because each
                ' procedure takes a different parameter set and leftover names would be sent
                ' along.
                loSQLComand.Parameters.Clear()
                loSQLComand.CommandType = CommandType.StoredProcedure
                loSQLComand.CommandText = "SP_DELCapturasDProducto"
                loDato = loSQLComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                loDato.Value = gsIdKatios
                loDato = loSQLComand.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                loDato.Value = ioSolicitud.IdSolicitud
                loDato = loSQLComand.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                loDato.Value = ioSolicitud.IdSolicitud
                loSQL.sql_EjecutaSPQuery(loSQLComand, lcIdTRansaccion, lcMensajeError)
                If lcIdTRansaccion = 0 Then
                    Dim xDocument As New XmlDocument
                    ' Adicionales must be well-formed XML with a root element. LoadXml throws on
                    ' anything else, which rolls back the header insert and the delete as well.
                    xDocument.LoadXml(ioSolicitud.Adicionales)
                    'agrega las capturas simples
                    For Each lxGrupo As XmlNode In xDocument.DocumentElement.SelectNodes("GRUPO")
                        For Each lxCaptura As XmlNode In lxGrupo.ChildNodes
                            loSQLComand.Parameters.Clear()
                            loSQLComand.CommandType = CommandType.StoredProcedure
                            loSQLComand.CommandText = "SP_ADDCapturasDProducto"
                            loDato = loSQLComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                            loDato.Value = gsIdKatios
                            loDato = loSQLComand.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                            loDato.Value = ioSolicitud.IdSolicitud
                            loDato = loSQLComand.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                            loDato.Value = lxCaptura.Attributes.GetNamedItem("TIPO").Value & "_" & lxCaptura.Attributes.GetNamedItem("codigo").Value
                            loDato = loSQLComand.Parameters.Add("@Valor", SqlDbType.VarChar)
                            loDato.Value = lxCaptura.Attributes.GetNamedItem("Valor").Value
                            loDato = loSQLComand.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                            loDato.Value = lxCaptura.Attributes.GetNamedItem("DescripcionV").Value
                            loSQL.sql_EjecutaSPQuery(loSQLComand, lcIdTRansaccion, lcMensajeError)
                            ' Throwing here, rather than returning, sends the failure to the
                            ' single Catch that rolls back everything written so far.
                            If lcIdTRansaccion <> 0 Then
                                Throw New Exception(lcMensajeError)
                            End If
                        Next
                    Next

                    'agrega las capturas de las estructuras
                    Dim lcDocEstruc As String
                    Dim lcDocEstrucCaptura As String
                    ' For an ESTRUCTURA with ID="3", the rows are read from its child element
                    ' named "EST3" and the capture ids are prefixed "EST_3". A row such as <R
                    ' Item="1" Monto="50"/> gives the capture "EST_3_1" with value "50" and
                    ' description "Monto".
                    For Each lxEstructura As XmlNode In xDocument.DocumentElement.SelectNodes("ESTRUCTURA")
                        lcDocEstruc = "EST" & lxEstructura.Attributes.GetNamedItem("ID").Value
                        lcDocEstrucCaptura = "EST_" & lxEstructura.Attributes.GetNamedItem("ID").Value
                        ' SelectSingleNode returns Nothing when the matching EST child is absent,
                        ' and reading .ChildNodes then throws into the Catch.
                        For Each lnNegocio As XmlNode In lxEstructura.SelectSingleNode(lcDocEstruc).ChildNodes
                            For Each lxNegAtributo As XmlAttribute In lnNegocio.Attributes
                                ' Item is the row key already built into the capture id, so it is
                                ' skipped as a value. Every other attribute of the same row shares
                                ' that id and is told apart only by its name, which is passed as
                                ' @Descripcion.
                                If lxNegAtributo.Name <> "Item" Then
                                    loSQLComand.Parameters.Clear()
                                    loSQLComand.CommandType = CommandType.StoredProcedure
                                    loSQLComand.CommandText = "SP_ADDCapturasDProducto"
                                    loDato = loSQLComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                                        loDato.Value = gsIdKatios
                                        loDato = loSQLComand.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                                        loDato.Value = ioSolicitud.IdSolicitud
                                        loDato = loSQLComand.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                        loDato.Value = lcDocEstrucCaptura & "_" & lnNegocio.Attributes.GetNamedItem("Item").Value
                                        loDato = loSQLComand.Parameters.Add("@Valor", SqlDbType.VarChar)
                                        loDato.Value = lxNegAtributo.Value
                                        loDato = loSQLComand.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                        loDato.Value = lxNegAtributo.Name
                                        loSQL.sql_EjecutaSPQuery(loSQLComand, lcIdTRansaccion, lcMensajeError)
                                        If lcIdTRansaccion <> 0 Then
                                            Throw New Exception(lcMensajeError)
                                        End If
                                    End If
                            Next

                        Next
                    Next
                    ' The commit happens only after the header, the delete and every capture
                    ' insert have returned status 0.
                    loSQLComand.Transaction.Commit()
                    loSQL.closeConnection()
                    ' The request id is appended as bare text after the ERROR element, so a
                    ' success looks like <RESPUESTA><ERROR>0</ERROR>123</RESPUESTA>.
                    loDatosResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & ioSolicitud.IdSolicitud & "</RESPUESTA>")
                    Return loDatosResp
                Else
                    Throw New Exception(lcMensajeError)
                End If
            Else
                Throw New Exception(lcMensajeError)
            End If
            
        Catch ex As Exception
            ' Every exception after the transaction is opened ends here. The rollback undoes the
            ' header insert and any captures already written, and the exception message is
            ' returned under code 10008.
            loSQLComand.Transaction.Rollback()
            loSQL.closeConnection()
            Return loGeneral.ArmarRtaError("10008", ex.Message)
        End Try

    End Function

#End Region

#Region "Proyecto"
    ''' <summary>
    ''' Inserts one sale project through SP_ADDProYVentas inside its own transaction. Unlike the
    ''' other two methods, it has no Try block and signals a failed transaction start by returning
    ''' Nothing rather than an error document.
    ''' </summary>
    Public Function addProyVenta(ByVal proyVentas As ProyVentas) As Xml.XmlDocument
        Dim lcResultadoRTA As String
        Dim lcIdTRansaccion As Long
        Dim rtaDoc As New Xml.XmlDocument
        Dim docRespuesta As New Xml.XmlDocument
        Dim loSQLComand As SqlClient.SqlCommand
        Dim loSQL As New GSQL(gsConexion)
        Dim loGeneral As Globales = Globales.GetInstance()
        Dim loDato As New SqlClient.SqlParameter
        Dim lcMensajeError As String
        loSQLComand = loSQL.crearTransaccion(lcIdTRansaccion, lcMensajeError)
        ' Callers must check for Nothing, because no RESPUESTA document is produced on this path.
        If loSQLComand Is Nothing Then
            loSQL.closeConnection()
            Return Nothing
        End If
        loSQLComand.CommandType = CommandType.StoredProcedure
        loSQLComand.CommandText = "SP_ADDProYVentas"

        loDato = loSQLComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loDato.Value = gsIdKatios

        loDato = loSQLComand.Parameters.Add("@TDocF", SqlDbType.VarChar)
        loDato.Value = proyVentas.TDocFondeador
        loDato = loSQLComand.Parameters.Add("@NDocF", SqlDbType.VarChar)
        loDato.Value = proyVentas.NDocFondeador
        loDato = loSQLComand.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loDato.Value = proyVentas.Ctivo
        loDato = loSQLComand.Parameters.Add("@FProceso", SqlDbType.Date)
        loDato.Value = proyVentas.FProceso
        loDato = loSQLComand.Parameters.Add("@FCreacion", SqlDbType.Date)
        loDato.Value = proyVentas.FCreacion
        loDato = loSQLComand.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        loDato.Value = proyVentas.NoOperaciones
        loDato = loSQLComand.Parameters.Add("@ValorFacial", SqlDbType.Decimal)
        loDato.Value = proyVentas.ValorFacial
        loDato = loSQLComand.Parameters.Add("@ValorNegociado", SqlDbType.Decimal)
        loDato.Value = proyVentas.ValorNegociado
        loDato = loSQLComand.Parameters.Add("@Anualidad", SqlDbType.Int)
        loDato.Value = proyVentas.Anualidad
        loDato = loSQLComand.Parameters.Add("@Estado", SqlDbType.VarChar)
        loDato.Value = proyVentas.Estado
        loDato = loSQLComand.Parameters.Add("@Fhabiles", SqlDbType.Bit)
        loDato.Value = proyVentas.Fhabiles
        loDato = loSQLComand.Parameters.Add("@Fseguro", SqlDbType.Bit)
        loDato.Value = proyVentas.Fseguro
        loDato = loSQLComand.Parameters.Add("@F4xmilNeg", SqlDbType.Bit)
        loDato.Value = proyVentas.F4xmilNeg
        loDato = loSQLComand.Parameters.Add("@F4xmilCont", SqlDbType.Bit)
        loDato.Value = proyVentas.F4xmilCont
        loDato = loSQLComand.Parameters.Add("@PFR1", SqlDbType.Decimal)
        loDato.Value = proyVentas.PFR1
        loDato = loSQLComand.Parameters.Add("@PFR2", SqlDbType.Decimal)
        loDato.Value = proyVentas.PFR2
        loDato = loSQLComand.Parameters.Add("@PTasa", SqlDbType.Decimal)
        loDato.Value = proyVentas.PTasa
        loDato = loSQLComand.Parameters.Add("@Proceso", SqlDbType.Int)
        loDato.Value = proyVentas.Proceso
        loDato = loSQLComand.Parameters.Add("@FCompra", SqlDbType.Date)
        loDato.Value = proyVentas.FCompra
        loDato = loSQLComand.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        ' @TipoEjecucion is fixed at 1 and is not taken from proyVentas.
        loDato.Value = 1

        loDato = loSQLComand.Parameters.Add("@Nombre", SqlDbType.VarChar)
        loDato.Value = proyVentas.Nombre
        loDato = loSQLComand.Parameters.Add("@Tipo", SqlDbType.VarChar)
        loDato.Value = proyVentas.Tipo
        loDato = loSQLComand.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
        loDato.Value = proyVentas.CodCtivo

        loDato = loSQLComand.Parameters.Add("@AplicaAjustes", SqlDbType.Bit)
        loDato.Value = proyVentas.AplicaAjuste
        loDato = loSQLComand.Parameters.Add("@PuntosDTF", SqlDbType.Decimal)
        loDato.Value = proyVentas.PuntosDTF
        loDato = loSQLComand.Parameters.Add("@idCuentaDes", SqlDbType.Decimal)
        loDato.Value = proyVentas.idcuentaDestino

        loDato = loSQLComand.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        loDato.Value = proyVentas.Proyecto
        loDato = loSQLComand.Parameters.Add("@PRetenida", SqlDbType.Decimal)
        loDato.Value = proyVentas.PRetenida
        loDato = loSQLComand.Parameters.Add("@xCargos", SqlDbType.VarChar)
        loDato.Value = proyVentas.Cargos
        loDato = loSQLComand.Parameters.Add("@Metodologia", SqlDbType.VarChar)
        loDato.Value = proyVentas.Metodologia
        loDato = loSQLComand.Parameters.Add("@Heredada", SqlDbType.VarChar)
        ' Blank or Nothing optional fields are given defaults before being sent: "FALSE" here and
        ' "0" for the three fields that follow. The defaults are written back into proyVentas, so
        ' the caller's object also changes.
        If proyVentas.Heredada Is Nothing OrElse proyVentas.Heredada.Trim.Equals(String.Empty) Then
            proyVentas.Heredada = "FALSE"
        End If
        loDato.Value = proyVentas.Heredada


        loDato = loSQLComand.Parameters.Add("@MetodologiaCont", SqlDbType.VarChar)
        If proyVentas.MetodologiaCont Is Nothing OrElse proyVentas.MetodologiaCont.Trim.Equals(String.Empty) Then
            proyVentas.MetodologiaCont = "0"
        End If
        loDato.Value = proyVentas.MetodologiaCont

        loDato = loSQLComand.Parameters.Add("@MetodologiaPago", SqlDbType.VarChar)
        If proyVentas.MetodologiaPago Is Nothing OrElse proyVentas.MetodologiaPago.Trim.Equals(String.Empty) Then
            proyVentas.MetodologiaPago = "0"
        End If
        loDato.Value = proyVentas.MetodologiaPago

        loDato = loSQLComand.Parameters.Add("@CuentaIndemn", SqlDbType.VarChar)
        If proyVentas.CuentaIndemn Is Nothing OrElse proyVentas.CuentaIndemn.Trim.Equals(String.Empty) Then
            proyVentas.CuentaIndemn = "0"
        End If
        loDato.Value = proyVentas.CuentaIndemn

        loDato = loSQLComand.Parameters.Add("@CuotaTotal", SqlDbType.VarChar)
        If proyVentas.CuotaTotal Is Nothing OrElse proyVentas.CuotaTotal.Trim.Equals(String.Empty) Then
            ' This is the four-letter text "NULL" sent as a VarChar value, not a database null.
            proyVentas.CuotaTotal = "NULL"
        End If
        loDato.Value = proyVentas.CuotaTotal

        ' Success is judged only by lcIdTRansaccion being 0. Commit or rollback follows, and the
        ' connection is closed on both paths.
        lcResultadoRTA = loSQL.sql_EjecutarProcedimientoXTransaccion(loSQLComand, lcIdTRansaccion, lcMensajeError)
        If lcIdTRansaccion = 0 Then
            loSQLComand.Transaction.Commit()
            loSQL.closeConnection()

            docRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loSQLComand.Transaction.Rollback()
            loSQL.closeConnection()
            ' The status code and message are joined and then escaped so they can sit inside the
            ' XML. For example, status 547 with the message "a<b" gives
            ' <DESCRIPCION>547a&lt;b</DESCRIPCION>, and LoadXml does not fail on markup characters
            ' in the message.
            docRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lcIdTRansaccion & lcMensajeError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return docRespuesta

    End Function
#End Region

#Region "datos solicitud propia"
    ''' <summary>
    ''' Updates the priority of an existing own request through SP_UPDPrioridadSolicitudPropia,
    ''' following the same transaction, status-check and error-code pattern as addSolicitudPropia.
    ''' </summary>
    Public Function priorizarSolicitudPropia(ByVal ioSolicitud As Solicitud) As Xml.XmlDocument
        Dim loSQL As New GSQL(gsConexion)
        Dim loDatosResp As New System.Xml.XmlDocument
        Dim loSQLComand As SqlClient.SqlCommand
        Dim lcIdTRansaccion As Long
        Dim lcMensajeError As String
        Dim loGeneral As Globales = Globales.GetInstance()
        loSQLComand = loSQL.crearTransaccion(lcIdTRansaccion, lcMensajeError)
        If loSQLComand Is Nothing Then
            loSQL.closeConnection()
            Return loGeneral.ArmarRtaError("10002", lcIdTRansaccion & lcMensajeError)
        End If
        Dim loDato As New SqlClient.SqlParameter
        Try
            loSQLComand.CommandType = CommandType.StoredProcedure
            loSQLComand.CommandText = "SP_UPDPrioridadSolicitudPropia"
            loDato = loSQLComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            loDato.Value = gsIdKatios
            loDato = loSQLComand.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            ' Here the id is passed as given, without the Long round-trip used in
            ' addSolicitudPropia, so "00123" reaches the procedure unchanged.
            loDato.Value = ioSolicitud.IdSolicitud
            loDato = loSQLComand.Parameters.Add("@PRPrioridad", SqlDbType.VarChar)
            loDato.Value = ioSolicitud.Prioridad
            loSQL.sql_EjecutaSPQuery(loSQLComand, lcIdTRansaccion, lcMensajeError)
            ' A non-zero status is turned into an exception so that the rollback and the 10008
            ' response are handled only in the Catch.
            If (lcIdTRansaccion = 0) Then
                loSQLComand.Transaction.Commit()
                loSQL.closeConnection()
                loDatosResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & ioSolicitud.IdSolicitud & "</RESPUESTA>")
                Return loDatosResp
            Else
                Throw New Exception(lcMensajeError)
            End If
        Catch ex As Exception
            ' Rolls back the priority update and returns the exception message under code 10008.
            loSQLComand.Transaction.Rollback()
            loSQL.closeConnection()
            Return loGeneral.ArmarRtaError("10008", ex.Message)
        End Try
    End Function
#End Region


End Class
