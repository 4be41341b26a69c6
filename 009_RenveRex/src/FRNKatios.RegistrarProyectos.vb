' Registers and removes project records and their detail lines for the Pago, Custodio, Compra,
' Causar, Endoso, Novedad, Ventas, Ajuste and PagosF variants. There are two ways of writing. The
' Novedad methods open their own transaction, fill a stored-procedure command from the shared
' gsIdLorrinix and the object's fields, then commit or roll back. The Pago, Custodio, Compra and
' Causar methods instead hand the object, a fixed code pair and a kind tag to
' caja_AdministrativoProyectos. The registrar_* wrappers read /RESPUESTA/ERROR through AdminXml
' and turn any nonzero code into a -1 marker on the returned object. Most eliminar_* wrappers call
' the matching delete routine and, on success, reload the project so the caller sees its current
' state.
Imports System.Xml
Imports PrisaDex

Partial Public Class FRNKatios

    ''' <summary>
    ''' Writes one novelty detail row through SP_AUProYNovedadDetalle inside its own transaction. It
    ''' returns Nothing when no transaction could be opened. Otherwise it returns a RESPUESTA
    ''' document: ERROR 0 after a commit, or ERROR 10004 with the escaped code and message after a
    ''' rollback. registrar_CambioProYNovedadDetalle checks for the Nothing case before reading the
    ''' document.
    ''' </summary>
    Public Function addProyNovedadDetalle(ByVal ioProyecto As ProyNovedadDetalle) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter

        Dim oCmdEjecutar As SqlClient.SqlCommand
        ' crearTransaccion yields either Nothing or a command whose Transaction is committed or
        ' rolled back below. lCodError and sMensaje are handed to it along with the call.
        oCmdEjecutar = gsql.crearTransaccion(lCodError, sMensaje)
        If oCmdEjecutar Is Nothing Then
            ' The connection is closed even on this early exit, and the caller receives Nothing,
            ' which it must treat as a failed write.
            gsql.closeConnection()
            Return Nothing
        End If

        ' Clearing first means only the parameters added below reach the procedure, whatever the
        ' returned command already carried.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure

        oCmdEjecutar.CommandText = "SP_AUProYNovedadDetalle"

        ' Parameters of a stored-procedure command are matched by name, so their order here does
        ' not matter, but each name and SQL type must agree with the procedure. The Lorrinix id
        ' comes from shared state, not from the object.
        pParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        pParametro.Value = gsIdLorrinix

        pParametro = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        pParametro.Value = ioProyecto.Ctivo

        pParametro = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        pParametro.Value = ioProyecto.CodCtivo

        pParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        pParametro.Value = ioProyecto.IdPrestamo

        pParametro = oCmdEjecutar.Parameters.Add("@TipoNovedad", SqlDbType.Int)
        pParametro.Value = ioProyecto.TipoNovedad

        pParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        pParametro.Value = ioProyecto.Valor

        pParametro = oCmdEjecutar.Parameters.Add("@Comentario", SqlDbType.Text)
        pParametro.Value = ioProyecto.Comentario

        pParametro = oCmdEjecutar.Parameters.Add("@LIncorporada", SqlDbType.VarChar)
        pParametro.Value = ioProyecto.LIncorporada

        ' Only lCodError decides the outcome after this call; the returned string in mensaje is
        ' not examined.
        Dim mensaje As String = gsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lCodError, sMensaje)
        If lCodError = 0 Then
            ' The transaction is finished on the still-open connection, which is why Commit comes
            ' before closeConnection.
            oCmdEjecutar.Transaction.Commit()
            gsql.closeConnection()

            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            gsql.closeConnection()

            ' Code and message are joined with no separator, so 547 and "Conflicto" become
            ' "547Conflicto". Escape turns &, <, > and quotes into entities so that LoadXml still
            ' parses the response when the message contains them.
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lCodError & sMensaje) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRespuesta
    End Function

    ''' <summary>
    ''' Builds a Proyecto from the incoming string through serializarProyecto under the PAGO kind.
    ''' It then hands that Proyecto to caja_AdministrativoProyectos, dated today and stamped with
    ''' the current user's document type and number. The result document is returned exactly as
    ''' produced there.
    ''' </summary>
    Public Function auProyPago(ByVal sProyecto As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCatego As XmlDocument

        oCatego = New XmlDocument
        ' An empty CATEGORIAS root is passed as the category set; every delegating method in this
        ' file builds the same empty document.
        oCatego.LoadXml("<CATEGORIAS/>")

        Dim inputProyecto As Proyecto
        inputProyecto = serializarProyecto(sProyecto, "PAGO")

        ' The ACPAG and 0704 pair and the PAGO tag are the same ones addProyPago passes, so a
        ' change to one call must be mirrored in the other.
        oRespuesta = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oCatego, 0, "6901", gsIdLorrinix, "ACPAG", 0, "0704", inputProyecto.Ctivo, inputProyecto, "PAGO", "", "", "", "")

        Return oRespuesta

    End Function
    ''' <summary>
    ''' Same flow as auProyPago for the CUSTODIO kind, using the ACCUS and 98791 pair that
    ''' addProyCustodio also passes.
    ''' </summary>
    Public Function auProyCustodio(ByVal sProyecto As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCatego As XmlDocument

        oCatego = New XmlDocument
        oCatego.LoadXml("<CATEGORIAS/>")

        Dim inputProyecto As Proyecto
        inputProyecto = serializarProyecto(sProyecto, "CUSTODIO")

        oRespuesta = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oCatego, 0, "6901", gsIdLorrinix, "ACCUS", 0, "98791", inputProyecto.Ctivo, inputProyecto, "CUSTODIO", "", "", "", "")

        Return oRespuesta

    End Function
    ''' <summary>
    ''' Same flow as auProyPago for the COMPRA kind, using ACCMP and 0504, matching addProyCompra.
    ''' </summary>
    Public Function auProyCompra(ByVal sProyecto As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCatego As XmlDocument

        oCatego = New XmlDocument
        oCatego.LoadXml("<CATEGORIAS/>")

        Dim inputProyecto As Proyecto
        inputProyecto = serializarProyecto(sProyecto, "COMPRA")

        oRespuesta = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oCatego, 0, "6901", gsIdLorrinix, "ACCMP", 0, "0504", inputProyecto.Ctivo, inputProyecto, "COMPRA", "", "", "", "")

        Return oRespuesta

    End Function

    ''' <summary>
    ''' Registers an already built ProyPagos object by delegating to caja_AdministrativoProyectos.
    ''' No transaction is opened here, so the response document is whatever that routine returns.
    ''' registrar_CambioProYPagoV3 reads /RESPUESTA/ERROR from it.
    ''' </summary>
    Public Function addProyPago(ByVal ioProyecto As ProyPagos) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCatego As XmlDocument

        oCatego = New XmlDocument
        oCatego.LoadXml("<CATEGORIAS/>")

        oLogs = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oCatego, 0, "6901", gsIdLorrinix, "ACPAG", 0, "0704", ioProyecto.Ctivo, ioProyecto, "PAGO", "", "", "", "")

        Return oLogs
    End Function

    ''' <summary>
    ''' Custody counterpart of addProyPago, sharing the ACCUS/98791 pair and the CUSTODIO tag with
    ''' auProyCustodio.
    ''' </summary>
    Public Function addProyCustodio(ByVal ioProyecto As ProyCustodio) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCatego As XmlDocument

        oCatego = New XmlDocument
        oCatego.LoadXml("<CATEGORIAS/>")

        oLogs = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oCatego, 0, "6901", gsIdLorrinix, "ACCUS", 0, "98791", ioProyecto.Ctivo, ioProyecto, "CUSTODIO", "", "", "", "")

        Return oLogs
    End Function
    ''' <summary>
    ''' Passes the same ACCMP/0504 pair as addProyCompra; only the CAUSAR tag distinguishes this
    ''' call from a purchase.
    ''' </summary>
    Public Function addProyCausar(ByVal ioProyecto As ProyCausar) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCatego As XmlDocument

        oCatego = New XmlDocument
        oCatego.LoadXml("<CATEGORIAS/>")

        oLogs = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oCatego, 0, "6901", gsIdLorrinix, "ACCMP", 0, "0504", ioProyecto.Ctivo, ioProyecto, "CAUSAR", "", "", "", "")

        Return oLogs
    End Function
    ''' <summary>
    ''' Purchase counterpart of addProyPago, sharing ACCMP/0504 and the COMPRA tag with
    ''' auProyCompra.
    ''' </summary>
    Public Function addProyCompra(ByVal ioProyecto As ProyCompra) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCatego As XmlDocument

        oCatego = New XmlDocument
        oCatego.LoadXml("<CATEGORIAS/>")

        oLogs = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oCatego, 0, "6901", gsIdLorrinix, "ACCMP", 0, "0504", ioProyecto.Ctivo, ioProyecto, "COMPRA", "", "", "", "")

        Return oLogs
    End Function

    ''' <summary>
    ''' Writes the novelty header through SP_AUProYNovedad under the same contract as
    ''' addProyNovedadDetalle: it returns Nothing when no transaction opens, ERROR 0 on commit, and
    ''' ERROR 10004 on rollback.
    ''' </summary>
    Public Function addProyNovedad(ByVal ioProyecto As ProyNovedadV2) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand

        oCmdEjecutar = gsql.crearTransaccion(lCodError, sMensaje)
        If oCmdEjecutar Is Nothing Then
            gsql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure

        oCmdEjecutar.CommandType = CommandType.StoredProcedure

        oCmdEjecutar.CommandText = "SP_AUProYNovedad"

        pParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        pParametro.Value = gsIdLorrinix

        pParametro = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        pParametro.Value = ioProyecto.Ctivo

        ' @Fecha is filled from FCreacion and, further down, @Valor from ValorNovedad, so the
        ' procedure's parameter names differ from the object's field names.
        pParametro = oCmdEjecutar.Parameters.Add("@Fecha", SqlDbType.Date)
        pParametro.Value = ioProyecto.FCreacion

        pParametro = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        pParametro.Value = ioProyecto.Nombre

        ' In this header procedure CodCtivo is sent as VarChar, whereas the detail procedure
        ' receives it as Decimal.
        pParametro = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
        pParametro.Value = ioProyecto.CodCtivo

        pParametro = oCmdEjecutar.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        pParametro.Value = ioProyecto.NoOperaciones

        pParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        pParametro.Value = ioProyecto.ValorNovedad

        pParametro = oCmdEjecutar.Parameters.Add("@Pagaduria", SqlDbType.Int)
        pParametro.Value = ioProyecto.Pagaduria

        Dim mensaje As String = gsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lCodError, sMensaje)
        If lCodError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            gsql.closeConnection()

            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            gsql.closeConnection()

            ' Same error shape as the detail write: code and message are concatenated, escaped and
            ' placed in DESCRIPCION.
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lCodError & sMensaje) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRespuesta
    End Function

    ''' <summary>
    ''' Calls addProyPago and reports the outcome inside the returned object. Any ERROR value other
    ''' than 0 sets Ctivo to -1; otherwise the object comes back as given. The ERROR text must be
    ''' numeric, because CLng throws on anything else.
    ''' </summary>
    Public Function registrar_CambioProYPagoV3(ByVal iProyCustodio As ProyPagos) As ProyPagos
        Dim loProyUpdate As ProyPagos = iProyCustodio
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyPago(loProyUpdate))
        ' CLng makes the text a number before the comparison with "0", so "0" and "00" both count
        ' as success, while "10004" sets the -1 marker.
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyUpdate.Ctivo = -1
        End If

        Return loProyUpdate

    End Function

    ''' <summary>
    ''' Same check-and-mark pattern as registrar_CambioProYPagoV3, via addProyCustodio.
    ''' </summary>
    Public Function registrar_CambioProYCustodioV3(ByVal iProyCustodio As ProyCustodio) As ProyCustodio
        Dim loProyUpdate As ProyCustodio = iProyCustodio
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyCustodio(loProyUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyUpdate.Ctivo = -1
        End If

        Return loProyUpdate

    End Function
    ''' <summary>
    ''' Same check-and-mark pattern, via addProyCausar.
    ''' </summary>
    Public Function registrar_CambioProYCausar(ByVal ioProyCausar As ProyCausar) As ProyCausar
        Dim loProyUpdate As ProyCausar = ioProyCausar
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyCausar(loProyUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyUpdate.Ctivo = -1
        End If

        Return loProyUpdate

    End Function

    ''' <summary>
    ''' Same check-and-mark pattern, via addProyCompra.
    ''' </summary>
    Public Function registrar_CambioProYCompraV3(ByVal ioProyCmpra As ProyCompra) As ProyCompra
        Dim loProyUpdate As ProyCompra = ioProyCmpra
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyCompra(loProyUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyUpdate.Ctivo = -1
        End If

        Return loProyUpdate

    End Function
    ''' <summary>
    ''' Unlike the wrappers above, this one checks for Nothing first, because addProyNovedad returns
    ''' Nothing when no transaction could be opened. That marks the object with -1 without building
    ''' AdminXml on a missing document.
    ''' </summary>
    Public Function registrar_CambioProYNovedad(ByVal ioProyNovedad As ProyNovedadV2) As ProyNovedadV2
        Dim loProyUpdate As ProyNovedadV2 = ioProyNovedad
        Dim lorespuesta As AdminXml

        Dim loDocNovedad As XmlDocument = addProyNovedad(loProyUpdate)
        If loDocNovedad Is Nothing Then
            loProyUpdate.Ctivo = -1
            Return loProyUpdate
        End If
        lorespuesta = New AdminXml(loDocNovedad)
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyUpdate.Ctivo = -1
        End If

        Return loProyUpdate

    End Function

    ''' <summary>
    ''' The optional command argument is not forwarded: addProyAjusteDetalle always receives Nothing
    ''' as its second argument. A nonzero ERROR marks Ctivo with -1.
    ''' </summary>
    Public Function registrar_CambioProYAjusteDetalleV3(ByVal iProyAjusteDetalle As ProyAjustesDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String, Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As ProyAjustesDetalle
        Dim loProyAjusteDetalleUpdate As ProyAjustesDetalle = iProyAjusteDetalle
        Dim sValor As String
        Dim lorespuesta As AdminXml
        lorespuesta = New AdminXml(addProyAjusteDetalle(loProyAjusteDetalleUpdate, Nothing))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyAjusteDetalleUpdate.Ctivo = -1
        End If
        Return loProyAjusteDetalleUpdate

    End Function

    ''' <summary>
    ''' Same shape as the Ajuste wrapper: addProyPagoDetalle receives Nothing rather than the
    ''' optional command, and a nonzero ERROR sets Ctivo to -1.
    ''' </summary>
    Public Function registrar_CambioProYPagoDetalleV3(ByVal iProyPagoDetalle As ProYPagoDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String, Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As ProYPagoDetalle
        Dim loProyPagoDetalleUpdate As ProYPagoDetalle = iProyPagoDetalle
        Dim sValor As String
        Dim lorespuesta As AdminXml
        lorespuesta = New AdminXml(addProyPagoDetalle(loProyPagoDetalleUpdate, Nothing))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyPagoDetalleUpdate.Ctivo = -1
        End If
        Return loProyPagoDetalleUpdate

    End Function

    ''' <summary>
    ''' Registers an endorsement detail through addProyEndosoDetalle and marks Ctivo with -1 when
    ''' ERROR is not 0.
    ''' </summary>
    Public Function registrar_CambioProYEndoso(ByVal iProyCustodioDetalle As ProyEndosoDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As ProyEndosoDetalle
        Dim loProyCustodioDetalleUpdate As ProyEndosoDetalle = iProyCustodioDetalle
        Dim sValor As String
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyEndosoDetalle(loProyCustodioDetalleUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyCustodioDetalleUpdate.Ctivo = -1
        End If

        Return loProyCustodioDetalleUpdate

    End Function
    ''' <summary>
    ''' Custody detail registration through addProyCustodioDetalle, using the same -1 marker on
    ''' Ctivo.
    ''' </summary>
    Public Function registrar_CambioProYCustodioDetalleV3(ByVal iProyCustodioDetalle As ProYCustodioDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As ProYCustodioDetalle
        Dim loProyCustodioDetalleUpdate As ProYCustodioDetalle = iProyCustodioDetalle
        Dim sValor As String
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyCustodioDetalle(loProyCustodioDetalleUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyCustodioDetalleUpdate.Ctivo = -1
        End If

        Return loProyCustodioDetalleUpdate

    End Function
    ''' <summary>
    ''' Here the -1 failure marker goes into Proyecto rather than Ctivo, so callers of this wrapper
    ''' must check Proyecto to detect a failed write.
    ''' </summary>
    Public Function registrar_CambioProYCausarDetalle(ByVal iProyCausarDetalle As ProyCausarDetalle) As ProyCausarDetalle
        Dim loProyCustodioDetalleUpdate As ProyCausarDetalle = iProyCausarDetalle
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyCausarDetalle(loProyCustodioDetalleUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyCustodioDetalleUpdate.Proyecto = -1
        End If
        Return loProyCustodioDetalleUpdate
    End Function

    ''' <summary>
    ''' Purchase detail registration through addProyCompraDetalle, marking Ctivo with -1 on a
    ''' nonzero ERROR.
    ''' </summary>
    Public Function registrar_CambioProYComprasDetalleV3(ByVal iProyComprasDetalle As ProyCompraDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As ProyCompraDetalle
        Dim loProyCustodioDetalleUpdate As ProyCompraDetalle = iProyComprasDetalle
        Dim sValor As String
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyCompraDetalle(loProyCustodioDetalleUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyCustodioDetalleUpdate.Ctivo = -1
        End If

        Return loProyCustodioDetalleUpdate
    End Function

    ''' <summary>
    ''' PagosF detail registration through addProyPagoFDetalle, using the same Ctivo marker.
    ''' </summary>
    Public Function registrar_CambioProYPagosFDetalle(ByVal ioProyPagoFDetalle As ProyPagosFDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As ProyPagosFDetalle
        Dim loProyPagoFDetalleUpdate As ProyPagosFDetalle = ioProyPagoFDetalle
        Dim sValor As String
        Dim lorespuesta As AdminXml

        lorespuesta = New AdminXml(addProyPagoFDetalle(loProyPagoFDetalleUpdate))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyPagoFDetalleUpdate.Ctivo = -1
        End If

        Return loProyPagoFDetalleUpdate
    End Function

    ''' <summary>
    ''' Checks for Nothing before reading ERROR, because addProyNovedadDetalle returns Nothing when
    ''' it cannot open a transaction. Both failure paths end with Ctivo set to -1.
    ''' </summary>
    Public Function registrar_CambioProYNovedadDetalle(ByVal iProyNovedadDetalle As ProyNovedadDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As ProyNovedadDetalle
        Dim loProyNovedadDetalleUpdate As ProyNovedadDetalle = iProyNovedadDetalle
        Dim sValor As String
        Dim lorespuesta As AdminXml

        Dim loDocDetalle As XmlDocument = addProyNovedadDetalle(loProyNovedadDetalleUpdate)
        If loDocDetalle Is Nothing Then
            loProyNovedadDetalleUpdate.Ctivo = -1
            Return loProyNovedadDetalleUpdate
        End If
        lorespuesta = New AdminXml(loDocDetalle)
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            loProyNovedadDetalleUpdate.Ctivo = -1
        End If

        Return loProyNovedadDetalleUpdate
    End Function

    ''' <summary>
    ''' Runs deleteProYPagosFDetalle and returns the object it was given. The response's ERROR is
    ''' not examined and the project is not reloaded, so the caller cannot see the deletion outcome
    ''' in the result.
    ''' </summary>
    Public Function eliminarProYPagosFDetalle(ByVal ioProyecto As ProyPagosF, ByVal sIdPrestamo As String) As ProyPagosF
        Dim lcNodoXML As XmlDocument
        Dim lorespuesta As AdminXml

        lcNodoXML = deleteProYPagosFDetalle(ioProyecto, sIdPrestamo)

        lorespuesta = New AdminXml(lcNodoXML)

        Return ioProyecto
    End Function

    ''' <summary>
    ''' Passes iID (0 by default) through to deleteProyPagoDetalle. On success, ioProyecto is
    ''' replaced by a fresh copy from get_ProYPagoC so the caller sees the project after the
    ''' deletion. On failure, the original object comes back with Ctivo set to -1.
    ''' </summary>
    Public Function eliminarProYPagoDetalleV3(ByVal ioProyecto As ProyPagos, ByVal sIdPrestamo As String, Optional iID As Integer = 0) As ProyPagos
        Dim lcNodoXML As XmlDocument
        Dim lorespuesta As AdminXml

        lcNodoXML = deleteProyPagoDetalle(ioProyecto, sIdPrestamo, iID)

        '6) genera la respuesta al usuario y sube el proyecto
        lorespuesta = New AdminXml(lcNodoXML)
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            ioProyecto.Ctivo = -1
        Else
            ' The reload is keyed on the object's Proyecto value, not on Ctivo, with the fixed
            ' arguments 0, -1 and 0.
            ioProyecto = get_ProYPagoC(ioProyecto.Proyecto, 0, -1, 0)
        End If

        Return ioProyecto
    End Function

    ''' <summary>
    ''' Custody variant: deletes through deleteProyCustodioDetalle, then either marks Ctivo with -1
    ''' or reloads the project by Proyecto through get_ProYCustodioC.
    ''' </summary>
    Public Function eliminarProYCustodioDetalleV3(ByVal ioProyecto As ProyCustodio, ByVal sIdPrestamo As String) As ProyCustodio
        Dim lcNodoXML As XmlDocument
        Dim lorespuesta As AdminXml

        lcNodoXML = deleteProyCustodioDetalle(ioProyecto, sIdPrestamo)

        '6) genera la respuesta al usuario y sube el proyecto
        lorespuesta = New AdminXml(lcNodoXML)
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            ioProyecto.Ctivo = -1
        Else
            ioProyecto = get_ProYCustodioC(ioProyecto.Proyecto, 0, -1)
        End If

        Return ioProyecto
    End Function

    ''' <summary>
    ''' Unlike the other removals, this method runs SP_DeleteProyEndosoDetalle itself in its own
    ''' transaction, keyed by loan id and project id. The RESPUESTA built afterwards is not
    ''' returned. Whatever the outcome, the project is reloaded through get_ProYEndoso and that
    ''' object is returned, so a failed delete shows only as the detail still being present. The
    ''' method returns Nothing when no transaction could be opened.
    ''' </summary>
    Public Function eliminarProyEndosoDetalle(ByVal idProyecto As String, ByVal sIdPrestamo As String) As ProyEndoso
        Dim oRespuesta As New XmlDocument
        Dim oLogs As New XmlDocument

        Dim gsql As New GSQL(gsConexion)
        Dim lCodError As Long
        Dim sMensaje As String
        Dim gl As Globales
        gl = Globales.GetInstance()
        Dim pParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim ioProyecto As New ProyEndoso


        oCmdEjecutar = gsql.crearTransaccion(lCodError, sMensaje)
        If oCmdEjecutar Is Nothing Then
            gsql.closeConnection()
            Return Nothing
        End If


        oCmdEjecutar.CommandType = CommandType.StoredProcedure

        oCmdEjecutar.CommandText = "SP_DeleteProyEndosoDetalle"

        pParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        pParametro.Value = gsIdLorrinix

        pParametro = oCmdEjecutar.Parameters.Add("@IDPRESTAMO", SqlDbType.VarChar)
        pParametro.Value = sIdPrestamo

        pParametro = oCmdEjecutar.Parameters.Add("@CTIVO", SqlDbType.VarChar)
        ' The project id goes in as @CTIVO and is the same value later used to reload the project.
        pParametro.Value = idProyecto

        Dim mensaje As String = gsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lCodError, sMensaje)
        If lCodError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            gsql.closeConnection()

            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            gsql.closeConnection()

            oRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lCodError & sMensaje) & "</DESCRIPCION></RESPUESTA>")
        End If

        ' This reload runs after the connection has been closed on both branches, so on success it
        ' reads the committed state.
        ioProyecto = get_ProYEndoso(idProyecto, 0, -1)

        Return ioProyecto
    End Function
    ''' <summary>
    ''' Accrual variant: deletes through deleteProyCausarDetalle, then either marks Ctivo with -1 or
    ''' reloads by Proyecto through get_ProYCausarC.
    ''' </summary>
    Public Function eliminarProYCausarDetalle(ByVal ioProyecto As ProyCausar, ByVal sIdPrestamo As String) As ProyCausar
        Dim lcNodoXML As XmlDocument
        Dim lorespuesta As AdminXml

        lcNodoXML = deleteProyCausarDetalle(ioProyecto, sIdPrestamo)

        '6) genera la respuesta al usuario y sube el proyecto
        lorespuesta = New AdminXml(lcNodoXML)
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            ioProyecto.Ctivo = -1
        Else
            ioProyecto = get_ProYCausarC(ioProyecto.Proyecto, 0, -1)
        End If

        Return ioProyecto
    End Function

    ''' <summary>
    ''' Purchase variant: deletes through deleteProyCompraDetalle, then either marks Ctivo with -1
    ''' or reloads by Proyecto through get_ProYComprasC.
    ''' </summary>
    Public Function eliminarProYComprasDetalleV3(ByVal ioProyecto As ProyCompra, ByVal sIdPrestamo As String) As ProyCompra
        Dim lcNodoXML As XmlDocument
        Dim lorespuesta As AdminXml

        lcNodoXML = deleteProyCompraDetalle(ioProyecto, sIdPrestamo)

        '6) genera la respuesta al usuario y sube el proyecto
        lorespuesta = New AdminXml(lcNodoXML)
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            ioProyecto.Ctivo = -1
        Else
            ioProyecto = get_ProYComprasC(ioProyecto.Proyecto, 0, -1)
        End If

        Return ioProyecto
    End Function

    ''' <summary>
    ''' Returns a RESPUESTA document rather than a project object. On failure, DESCRIPCION repeats
    ''' the error code instead of a message, so ERROR 10004 yields ERROR 10004 and DESCRIPCION
    ''' 10004. On success, DESCRIPCION carries Proceso Exitoso.
    ''' </summary>
    Public Function eliminarProYNovedadDetalle(ByVal ioProyecto As ProyNovedadV2, ByVal sIdPrestamo As String) As XmlDocument
        Dim lcNodoXML As New XmlDocument
        Dim lorespuesta As AdminXml


        lorespuesta = New AdminXml(deleteProyNovedadDetalle(ioProyecto, sIdPrestamo))
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            lcNodoXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lorespuesta.XmlTraerValor("/RESPUESTA/ERROR") & "</DESCRIPCION></RESPUESTA>")
        Else
            lcNodoXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Proceso Exitoso</DESCRIPCION></RESPUESTA>")
        End If

        Return lcNodoXML
    End Function

    ''' <summary>
    ''' Sales variant: deletes through deleteProyVentaDetalle, then either marks Ctivo with -1 or
    ''' reloads by Proyecto through get_ProYVentasC.
    ''' </summary>
    Public Function eliminarProYVentasDetalleV3(ByVal ioProyecto As ProyVentas, ByVal sIdPrestamo As String) As ProyVentas
        Dim lcNodoXML As XmlDocument
        Dim lorespuesta As AdminXml

        lcNodoXML = deleteProyVentaDetalle(ioProyecto, sIdPrestamo)

        '6) genera la respuesta al usuario y sube el proyecto
        lorespuesta = New AdminXml(lcNodoXML)
        If Not (CLng(lorespuesta.XmlTraerValor("/RESPUESTA/ERROR")) = "0") Then
            ioProyecto.Ctivo = -1
        Else
            ioProyecto = get_ProYVentasC(ioProyecto.Proyecto, 0, -1)
        End If

        Return ioProyecto
    End Function


End Class
