' Each public method saves one record through a stored procedure and reports the outcome as XML.
' It opens a transaction with a GSQL helper built on gsConexion and fills a command with
' gsIdKatios plus fields of the passed object. It then runs the procedure, and commits or rolls
' back and closes the connection depending on the status left in lIdCtivo. A success returns
' RESPUESTA with ERROR 0. A failure returns ERROR 10004 and a DESCRIPCION built from that status
' and the escaped message. addProYPagos also links detail ids inside the same transaction, so the
' payment and its links are kept together or discarded together.
Option Explicit On
Imports PrisaDex
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Math
Imports System.Web
Imports System.Web.Services
Imports ElraZo
Imports System.Xml
Imports System.Security.Cryptography
Partial Public Class Movimiento


    ''' <summary>
    ''' Stores a ProyCompra through SP_AUProYCompra. It returns Nothing when no transaction can be
    ''' opened; otherwise it returns a RESPUESTA document whose ERROR is 0 on success or 10004 on
    ''' failure.
    ''' </summary>
    Public Function addProyCompra(ByVal ioProyecto As ProyCompra) As XmlDocument
        Dim lodoc As New XmlDocument()
        Dim lsRta As String, lsCampos As String, ldoc As New System.Xml.XmlDocument
        Dim lgsql2 As New GSQL(gsConexion)
        Dim lsMens As String, lIdCtivo As Long
        Dim lComando As Data.SqlClient.SqlCommand
        Dim vGlobales As Globales

        vGlobales = Globales.GetInstance()


        Dim loParmt As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        ' The command returned here already carries the transaction, and every later Commit or
        ' Rollback goes through lComando.Transaction. A Nothing result means there is nothing to
        ' run.
        lComando = lgsql2.crearTransaccion(lIdCtivo, lsMens)

        ' Callers must be ready for Nothing here instead of an XmlDocument, because no RESPUESTA
        ' is built on this path.
        If lComando Is Nothing Then
            Call lgsql2.closeConnection()
            Return Nothing
        End If

        ' As a stored-procedure command, CommandText is only the procedure name and each value
        ' travels as a named parameter below, so values are never spliced into SQL text.
        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_AUProYCompra"

        ' gsIdKatios is a class-level value that every procedure call in this class sends first as
        ' @IdKatios.
        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParmt.Value = gsIdKatios

        loParmt = lComando.Parameters.Add("@TDocF", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.TDocFondeador
        loParmt = lComando.Parameters.Add("@NDocF", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.NDocFondeador
        loParmt = lComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Ctivo
        ' SqlDbType.Date keeps only the calendar day, so any time of day in FCreacion or FCompra
        ' is not stored.
        loParmt = lComando.Parameters.Add("@FCreacion", SqlDbType.Date)
        loParmt.Value = ioProyecto.FCreacion
        loParmt = lComando.Parameters.Add("@FCompra", SqlDbType.Date)
        loParmt.Value = ioProyecto.FCompra
        loParmt = lComando.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        loParmt.Value = ioProyecto.NoOperaciones
        loParmt = lComando.Parameters.Add("@ValorCompra", SqlDbType.Decimal)
        loParmt.Value = ioProyecto.ValorCompra
        loParmt = lComando.Parameters.Add("@Anualidad", SqlDbType.Int)
        loParmt.Value = ioProyecto.Anualidad
        loParmt = lComando.Parameters.Add("@Estado", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Estado
        loParmt = lComando.Parameters.Add("@Fhabiles", SqlDbType.Bit)
        loParmt.Value = ioProyecto.Fhabiles
        loParmt = lComando.Parameters.Add("@Tasa", SqlDbType.Decimal)
        loParmt.Value = ioProyecto.PTasa
        loParmt = lComando.Parameters.Add("@TasaActual", SqlDbType.Decimal)
        loParmt.Value = ioProyecto.TasaActualVenta
        loParmt = lComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Nombre
        loParmt = lComando.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.CodCtivo

        ' A Nothing Observacion is replaced by an empty string so the parameter always carries a
        ' value.
        loParmt = lComando.Parameters.Add("@Observacion", SqlDbType.Text)
        If ioProyecto.Observacion IsNot Nothing Then
            loParmt.Value = ioProyecto.Observacion
        Else
            loParmt.Value = ""
        End If

        ' SubEstado gets the same treatment: Nothing becomes an empty string.
        loParmt = lComando.Parameters.Add("@SubEstado", SqlDbType.VarChar)
        If ioProyecto.SubEstado IsNot Nothing Then
            loParmt.Value = ioProyecto.SubEstado
        Else
            loParmt.Value = ""
        End If
        'IdCuentaDestino
        loParmt = lComando.Parameters.Add("@IdCuentaDestino", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.IdCuentaDestino
        loParmt = lComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Proyecto

        ' Success is judged from the status written to lIdCtivo, not from the returned string.
        lsRta = lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens)

        ' Commit runs while the connection is still open, and closeConnection follows, so the
        ' inserted data is made permanent before the connection goes away.
        If lIdCtivo = 0 Then '' Correcto 
            lComando.Transaction.Commit()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else '' ERROR EN INSERTAR
            ' Any nonzero status undoes the whole transaction before the connection is closed.
            lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            ' The status and message are joined with no separator. For example, status 5 with
            ' message a<b gives DESCRIPCION 5a&lt;b. Escape turns XML special characters into
            ' entities so LoadXml can parse the text.
            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lodoc
    End Function

    ''' <summary>
    ''' Stores a ProyAjustes through SP_ADDProYAjustes using the same transaction and RESPUESTA
    ''' handling as addProyCompra. The procedure receives dates, state values, amounts, project and
    ''' payment type from the object.
    ''' </summary>
    Public Function addProYAjustes(ByVal proyAjustes As ProyAjustes) As XmlDocument
        Dim lodoc As New XmlDocument()
        Dim lsRta As String, lsCampos As String, ldoc As New System.Xml.XmlDocument
        Dim lgsql2 As New GSQL(gsConexion)
        Dim lsMens As String, lIdCtivo As Long
        Dim lComando As Data.SqlClient.SqlCommand
        Dim vGlobales As Globales

        vGlobales = Globales.GetInstance()


        Dim loParmt As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        lComando = lgsql2.crearTransaccion(lIdCtivo, lsMens)

        If lComando Is Nothing Then
            Call lgsql2.closeConnection()
            Return Nothing
        End If

        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_ADDProYAjustes"

        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParmt.Value = gsIdKatios

        loParmt = lComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmt.Value = proyAjustes.Ctivo

        ' Both FProceso and FCreacion are sent as Date values, so only the day part reaches the
        ' procedure.
        loParmt = lComando.Parameters.Add("@FProceso", SqlDbType.Date)
        loParmt.Value = proyAjustes.FProceso

        loParmt = lComando.Parameters.Add("@FCreacion", SqlDbType.Date)
        loParmt.Value = proyAjustes.FCreacion

        loParmt = lComando.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        loParmt.Value = proyAjustes.NoOperaciones

        loParmt = lComando.Parameters.Add("@Estado", SqlDbType.VarChar)
        loParmt.Value = proyAjustes.Estado
        loParmt = lComando.Parameters.Add("@EstadoP", SqlDbType.VarChar)
        loParmt.Value = proyAjustes.EstadoP
        loParmt = lComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
        loParmt.Value = proyAjustes.Nombre
        loParmt = lComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        loParmt.Value = proyAjustes.CodCtivo
        loParmt = lComando.Parameters.Add("@RCaja", SqlDbType.Decimal)
        loParmt.Value = proyAjustes.RCaja
        loParmt = lComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        loParmt.Value = proyAjustes.Proyecto
        loParmt = lComando.Parameters.Add("@TipoPago", SqlDbType.VarChar)
        loParmt.Value = proyAjustes.TipoPago

        loParmt = lComando.Parameters.Add("@KAsociada", SqlDbType.VarChar)
        loParmt.Value = proyAjustes.KAsociada

        ' The outcome is read from lIdCtivo afterwards; zero leads to Commit and anything else to
        ' Rollback.
        lsRta = lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens)

        If lIdCtivo = 0 Then '' Correcto 
            lComando.Transaction.Commit()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            ' On failure the DESCRIPCION is the status number directly followed by the XML-escaped
            ' message.
            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lodoc
    End Function

    ''' <summary>
    ''' Stores a ProyPagos through SP_ADDProYPagos and then, within the same transaction, calls
    ''' SP_AsociarDetPuenteAProyPago once for each valid id in IdDetallePuente. The method commits
    ''' only if the payment and every link succeed.
    ''' </summary>
    Public Function addProYPagos(ByVal proyPagos As ProyPagos) As XmlDocument
        Dim lodoc As New XmlDocument()
        Dim errorStored As String, lsCampos As String, ldoc As New System.Xml.XmlDocument
        Dim lgsql2 As New GSQL(gsConexion)
        Dim lsMens As String, lIdCtivo As Long
        Dim lComando As Data.SqlClient.SqlCommand
        Dim vGlobales As Globales

        vGlobales = Globales.GetInstance()


        Dim loParmt As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        lComando = lgsql2.crearTransaccion(lIdCtivo, lsMens)

        If lComando Is Nothing Then
            Call lgsql2.closeConnection()
            Return Nothing
        End If

        ' The Try covers every step after the transaction exists, so an exception anywhere below
        ' is handled by the Catch, which rolls back and rethrows.
        Try
        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_ADDProYPagos"

        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParmt.Value = gsIdKatios

        loParmt = lComando.Parameters.Add("@TDocPag", SqlDbType.VarChar)
        loParmt.Value = proyPagos.TDocPagaduria
        loParmt = lComando.Parameters.Add("@NDocPag", SqlDbType.VarChar)
        loParmt.Value = proyPagos.NDocPagaduria

        loParmt = lComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmt.Value = proyPagos.Ctivo

        loParmt = lComando.Parameters.Add("@FProceso", SqlDbType.Date)
        loParmt.Value = proyPagos.FProceso

        loParmt = lComando.Parameters.Add("@FCreacion", SqlDbType.Date)
        loParmt.Value = proyPagos.FCreacion

        loParmt = lComando.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        loParmt.Value = proyPagos.NoOperaciones

        loParmt = lComando.Parameters.Add("@ValorPago", SqlDbType.Decimal)
        loParmt.Value = proyPagos.ValorPago
        loParmt = lComando.Parameters.Add("@ValorPagaduria", SqlDbType.Decimal)
        loParmt.Value = proyPagos.ValorPagaduria
        loParmt = lComando.Parameters.Add("@Estado", SqlDbType.VarChar)
        loParmt.Value = proyPagos.Estado
        loParmt = lComando.Parameters.Add("@EstadoP", SqlDbType.VarChar)
        loParmt.Value = proyPagos.EstadoP
        loParmt = lComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
        loParmt.Value = proyPagos.Nombre
        loParmt = lComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        loParmt.Value = proyPagos.CodCtivo
        loParmt = lComando.Parameters.Add("@RCaja", SqlDbType.Decimal)
        loParmt.Value = proyPagos.RCaja
        loParmt = lComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        loParmt.Value = proyPagos.Proyecto
        loParmt = lComando.Parameters.Add("@IdCuenta", SqlDbType.Decimal)
        loParmt.Value = proyPagos.IdCuenta
        loParmt = lComando.Parameters.Add("@CodPagaduria", SqlDbType.VarChar)
        loParmt.Value = proyPagos.CodPagaduria
        loParmt = lComando.Parameters.Add("@ValorReferencia", SqlDbType.Decimal)
        loParmt.Value = proyPagos.ValorReferencia

        loParmt = lComando.Parameters.Add("@KAsociada", SqlDbType.VarChar)
        loParmt.Value = proyPagos.KAsociada

        loParmt = lComando.Parameters.Add("@TipoPago", SqlDbType.VarChar)
        loParmt.Value = proyPagos.TipoPago

        ' The main insert runs first. The link calls below run only if it succeeds, so a detail is
        ' never linked to a payment that was rolled back.
        errorStored = lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens)

        If lIdCtivo = 0 Then '' Correcto
            ' contId counts failed link calls. It stays 0 when every link succeeds or when there
            ' are no ids to link.
            Dim contId As Integer = 0
            ' A Nothing, empty or all-blank IdDetallePuente skips the linking step and goes
            ' straight to the commit in the Else branch.
            If ((proyPagos.IdDetallePuente IsNot Nothing) AndAlso (Not proyPagos.IdDetallePuente.Trim().Equals(String.Empty))) Then
                Dim idsDetalle As String = proyPagos.IdDetallePuente
                ' The ids are separated by semicolons. For example, "12;;abc;15" splits into "12",
                ' "", "abc" and "15", and only 12 and 15 pass the blank and IsNumeric checks
                ' below.
                Dim arrayDetallesPuente As String() = (idsDetalle.Split(";"c))
                Dim detallePuente As String
                For Each detallePuente In arrayDetallesPuente
                    If ((Not detallePuente.Trim().Equals(String.Empty)) AndAlso (IsNumeric(detallePuente))) Then
                        ' The same command object and transaction are reused, so the procedure
                        ' name is reset and Parameters.Clear removes the payment parameters before
                        ' the three link parameters are added.
                        lComando.CommandType = CommandType.StoredProcedure
                        lComando.CommandText = "SP_AsociarDetPuenteAProyPago"
                        lComando.Parameters.Clear()
                        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                        loParmt.Value = gsIdKatios
                        loParmt = lComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
                        loParmt.Value = proyPagos.Proyecto
                        loParmt = lComando.Parameters.Add("@IdDetalle", SqlDbType.Float)
                        ' CInt converts the numeric text. A value outside the Integer range makes
                        ' CInt throw, and that exception reaches the Catch, which rolls back the
                        ' payment too.
                        loParmt.Value = CInt(detallePuente)
                        ' A failed link rolls back everything done in this transaction, including
                        ' the payment insert. It also closes the connection and stores the error
                        ' document, and Exit For stops the remaining ids from running on a
                        ' finished transaction.
                        If Not lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens) Then
                            contId += 1
                            lComando.Transaction.Rollback()
                            Call lgsql2.closeConnection()
                            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
                            Exit For
                        End If
                    End If
                Next
                ' The commit happens only when no link failed. After a failure, lodoc already
                ' holds the 10004 error, so nothing more is done here.
                If contId = 0 Then
                    lComando.Transaction.Commit()
                    Call lgsql2.closeConnection()
                    lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                End If
            Else
                ' With no ids to link, a successful payment insert is committed on its own.
                lComando.Transaction.Commit()
                Call lgsql2.closeConnection()
                lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            End If
        Else '' ERROR EN INSERTAR
            ' A failed payment insert is rolled back before any linking is attempted.
            lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
        End If
        Catch
            ' After a Commit or Rollback the transaction's Connection becomes Nothing, so this
            ' check skips a second Rollback on a transaction that is already finished and only
            ' undoes work still pending.
            If lComando.Transaction IsNot Nothing AndAlso lComando.Transaction.Connection IsNot Nothing Then lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            ' Throw without an argument passes the original exception and its stack trace on to
            ' the caller, after the connection has been closed.
            Throw
        End Try

        Return lodoc
    End Function

    ''' <summary>
    ''' Stores a ProyEndoso through SP_ADDPROYENDOSO using the shared pattern: open a transaction,
    ''' run the procedure, commit or roll back, close, and answer with RESPUESTA.
    ''' </summary>
    Public Function addProyEndoso(proyEndoso As ProyEndoso) As XmlDocument
        Dim lodoc As New XmlDocument()
        Dim lsRta As String, lsCampos As String, ldoc As New System.Xml.XmlDocument
        Dim lgsql2 As New GSQL(gsConexion)
        Dim lsMens As String, lIdCtivo As Long
        Dim lComando As Data.SqlClient.SqlCommand
        Dim vGlobales As Globales

        vGlobales = Globales.GetInstance()

        Dim loParmt As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        lComando = lgsql2.crearTransaccion(lIdCtivo, lsMens)

        If lComando Is Nothing Then
            Call lgsql2.closeConnection()
            Return Nothing
        End If

        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_ADDPROYENDOSO"

        ' Each line both adds a parameter and sets its value, joined with a colon.
        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : loParmt.Value = gsIdKatios
        loParmt = lComando.Parameters.Add("@TDOC", SqlDbType.VarChar) : loParmt.Value = proyEndoso.TDoc
        loParmt = lComando.Parameters.Add("@NDOC", SqlDbType.VarChar) : loParmt.Value = proyEndoso.NDoc
        loParmt = lComando.Parameters.Add("@CTIVO", SqlDbType.VarChar) : loParmt.Value = proyEndoso.Ctivo
        ' Unlike the Date parameters in the other methods, these are sent as DateTime, so the time
        ' of day in FCreacion and Fecha is kept.
        loParmt = lComando.Parameters.Add("@FCREACION", SqlDbType.DateTime) : loParmt.Value = proyEndoso.FCreacion
        loParmt = lComando.Parameters.Add("@FECHA", SqlDbType.DateTime) : loParmt.Value = proyEndoso.Fecha
        loParmt = lComando.Parameters.Add("@NOOPERACIONES", SqlDbType.Int) : loParmt.Value = proyEndoso.NoOperaciones
        ' Descripcion and Observacion are passed as they are, with no replacement of Nothing by an
        ' empty string.
        loParmt = lComando.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar) : loParmt.Value = proyEndoso.Descripcion
        loParmt = lComando.Parameters.Add("@OBSERVACION", SqlDbType.VarChar) : loParmt.Value = proyEndoso.Observacion
        lsRta = lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens)

        If lIdCtivo = 0 Then '' Correcto 
            lComando.Transaction.Commit()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else '' ERROR EN INSERTAR
            lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lodoc
    End Function

    ''' <summary>
    ''' Stores a ProyCustodio through SP_AUProYCustodio. It has the same transaction and RESPUESTA
    ''' handling as the other methods, plus an optional exit date.
    ''' </summary>
    Public Function addProyCustodio(ByVal ioProyecto As ProyCustodio) As XmlDocument
        Dim lodoc As New XmlDocument()
        Dim lsRta As String, lsCampos As String, ldoc As New System.Xml.XmlDocument
        Dim lgsql2 As New GSQL(gsConexion)
        Dim lsMens As String, lIdCtivo As Long
        Dim lComando As Data.SqlClient.SqlCommand
        Dim vGlobales As Globales

        vGlobales = Globales.GetInstance()


        Dim loParmt As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        lComando = lgsql2.crearTransaccion(lIdCtivo, lsMens)

        If lComando Is Nothing Then
            Call lgsql2.closeConnection()
            Return Nothing
        End If

        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_AUProYCustodio"

        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParmt.Value = gsIdKatios

        loParmt = lComando.Parameters.Add("@TDocF", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.TDocFondeador
        loParmt = lComando.Parameters.Add("@NDocF", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.NDocFondeador
        loParmt = lComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Ctivo
        ' FCreacion and FIngreso are sent as DateTime, so their time part reaches the procedure.
        loParmt = lComando.Parameters.Add("@FCreacion", SqlDbType.DateTime)
        loParmt.Value = ioProyecto.FCreacion
        loParmt = lComando.Parameters.Add("@FIngreso", SqlDbType.DateTime)
        loParmt.Value = ioProyecto.FIngreso
        loParmt = lComando.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        loParmt.Value = ioProyecto.NoOperaciones
        loParmt = lComando.Parameters.Add("@Estado", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.EstadoP
        loParmt = lComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Nombre
        loParmt = lComando.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.CodCtivo
        loParmt = lComando.Parameters.Add("@Tipo", SqlDbType.VarChar)
        ' A Nothing Tipo is sent as an empty string so the parameter always carries a value.
        If ioProyecto.Tipo IsNot Nothing Then
            loParmt.Value = ioProyecto.Tipo
        Else
            loParmt.Value = ""
        End If
        loParmt = lComando.Parameters.Add("@Observacion", SqlDbType.Text)
        ' A Nothing Observacion becomes an empty string as well.
        If ioProyecto.Observacion IsNot Nothing Then
            loParmt.Value = ioProyecto.Observacion
        Else
            loParmt.Value = ""
        End If
        loParmt = lComando.Parameters.Add("@SubEstado", SqlDbType.VarChar)
        If ioProyecto.Estado IsNot Nothing Then
            loParmt.Value = ioProyecto.Estado
        Else
            loParmt.Value = ""
        End If
        loParmt = lComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Proyecto

        'Nuevo custodio!!
        loParmt = lComando.Parameters.Add("@FSalida", SqlDbType.DateTime)
        ' DateTime.MinValue is what an unset Date holds. In that case the parameter is left
        ' without a value instead of sending a date that falls before the start of SQL Server's
        ' datetime range.
        If ioProyecto.FSalida <> DateTime.MinValue Then
            loParmt.Value = ioProyecto.FSalida
        End If

        ' The status in lIdCtivo decides between Commit and Rollback below.
        lsRta = lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens)

        If lIdCtivo = 0 Then '' Correcto 
            lComando.Transaction.Commit()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else '' ERROR EN INSERTAR
            lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lodoc
    End Function

    ''' <summary>
    ''' Records only the exit date of a custody entry through SP_ProYCustodioSalida, identified by
    ''' Proyecto. It uses the same transaction and RESPUESTA handling as the other methods.
    ''' </summary>
    Public Function ProyCustodioSalida(ByVal ioProyecto As ProyCustodio) As XmlDocument
        Dim lodoc As New XmlDocument()
        Dim lsRta As String, lsCampos As String, ldoc As New System.Xml.XmlDocument
        Dim lgsql2 As New GSQL(gsConexion)
        Dim lsMens As String, lIdCtivo As Long
        Dim lComando As Data.SqlClient.SqlCommand
        Dim vGlobales As Globales

        vGlobales = Globales.GetInstance()


        Dim loParmt As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        lComando = lgsql2.crearTransaccion(lIdCtivo, lsMens)

        If lComando Is Nothing Then
            Call lgsql2.closeConnection()
            Return Nothing
        End If

        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_ProYCustodioSalida"

        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParmt.Value = gsIdKatios
        loParmt = lComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Proyecto
        loParmt = lComando.Parameters.Add("@FSalida", SqlDbType.DateTime)
        ' FSalida is sent without any check, so the caller must supply a date inside SQL Server's
        ' datetime range for the call to succeed.
        loParmt.Value = ioProyecto.FSalida


        ' A nonzero status from this call leads to Rollback and the 10004 error document.
        lsRta = lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens)

        If lIdCtivo = 0 Then '' Correcto 
            lComando.Transaction.Commit()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else '' ERROR EN INSERTAR
            lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lodoc
    End Function

    Public Function addProyNovedad(ByVal ioProyecto As ProyNovedadV2) As XmlDocument
        Dim lodoc As New XmlDocument()
        Dim lsRta As String, lsCampos As String, ldoc As New System.Xml.XmlDocument
        Dim lgsql2 As New GSQL(gsConexion)
        Dim lsMens As String, lIdCtivo As Long
        Dim lComando As Data.SqlClient.SqlCommand
        Dim vGlobales As Globales

        vGlobales = Globales.GetInstance()


        Dim loParmt As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        lComando = lgsql2.crearTransaccion(lIdCtivo, lsMens)

        If lComando Is Nothing Then
            Call lgsql2.closeConnection()
            Return Nothing
        End If

        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_AUProYNovedad"

        loParmt = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParmt.Value = gsIdKatios

        loParmt = lComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Ctivo
        ' The procedure's @Fecha takes FCreacion, and as a Date value it keeps only the day.
        loParmt = lComando.Parameters.Add("@Fecha", SqlDbType.Date)
        loParmt.Value = ioProyecto.FCreacion
        loParmt = lComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.Nombre
        loParmt = lComando.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
        loParmt.Value = ioProyecto.CodCtivo

        loParmt = lComando.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        loParmt.Value = ioProyecto.NoOperaciones
        ' ValorNovedad is sent as @Valor in Decimal form, and Pagaduria is sent as an Int.
        loParmt = lComando.Parameters.Add("@Valor", SqlDbType.Decimal)
        loParmt.Value = ioProyecto.ValorNovedad
        loParmt = lComando.Parameters.Add("@Pagaduria", SqlDbType.Int)
        loParmt.Value = ioProyecto.Pagaduria

        lsRta = lgsql2.sql_EjecutarProcedimientoXTransaccion(lComando, lIdCtivo, lsMens)

        ' Zero status commits the change before the connection is closed; any other value rolls it
        ' back.
        If lIdCtivo = 0 Then '' Correcto 
            lComando.Transaction.Commit()
            Call lgsql2.closeConnection()

            lodoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else '' ERROR EN INSERTAR
            lComando.Transaction.Rollback()
            Call lgsql2.closeConnection()
            ' The error description is the status followed directly by the escaped message, as in
            ' the other methods.
            lodoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lIdCtivo & System.Security.SecurityElement.Escape(lsMens) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lodoc
    End Function


#Region " ESTRUCTURAS "

    ''' <summary>
    ''' A group of public fields with no behavior. Being a Structure, it is copied on assignment, so
    ''' changing the fields of a copy leaves the original value unchanged.
    ''' </summary>
    Public Structure gContabilidad
        Public oCuentas As Cuenta
        Public dIdDetalle As Decimal
        Public sOperacion As String
        Public dValor As Double
        Public sNDocT As String
        Public sTDocT As String
        Public sIDProducto As String
        Public sMemo As String
    End Structure


#End Region
End Class
