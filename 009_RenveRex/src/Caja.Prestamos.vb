Imports System.Data.SqlClient
Imports System.Xml
Imports PrisaDex

Partial Public Class Caja

    ''' <summary>
    ''' Administrativo's operation (the journal entry of isTransaccion, its novelty and, by isDato2,
    ''' the request's creation or update; the 0031 SMS aside) with the journal entry created in the
    ''' caller's oCmdEjecutar transaction, which the caller commits or rolls back. Returns the journal
    ''' response (RESPUESTA/TRANSACCION with IdDiario) or that of the step that failed.
    ''' </summary>
    Public Function AdministrativoTrx(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal, ByVal isTransaccion As String, ByVal isRef2 As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal xParametros As XmlDocument, ByVal ioSolicitud As Solicitud, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim loingreso As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, 0, isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
        loingreso.IPOrigen = gsIPOrigen
        loingreso.Ref2 = isRef2
        loingreso.Dato2 = isDato2
        loingreso.Dato1 = isDato1
        loingreso.Valor = idTotal
        loingreso.Observacion = String.Empty
        If xParametros IsNot Nothing Then
            If xParametros.SelectSingleNode("/PARAMETROS/TDOCCOMERCIAL") IsNot Nothing Then loingreso.TdocComercial = xParametros.SelectSingleNode("/PARAMETROS/TDOCCOMERCIAL").InnerText
            If xParametros.SelectSingleNode("/PARAMETROS/NDOCCOMERCIAL") IsNot Nothing Then loingreso.NdocComercial = xParametros.SelectSingleNode("/PARAMETROS/NDOCCOMERCIAL").InnerText
            If xParametros.SelectSingleNode("/PARAMETROS/TDOCUSUARIOACTIVO") IsNot Nothing Then loingreso.TdocUsuarioActivo = xParametros.SelectSingleNode("/PARAMETROS/TDOCUSUARIOACTIVO").InnerText
            If xParametros.SelectSingleNode("/PARAMETROS/NDOCUSUARIOACTIVO") IsNot Nothing Then loingreso.NdocUsuarioActivo = xParametros.SelectSingleNode("/PARAMETROS/NDOCUSUARIOACTIVO").InnerText
            If xParametros.SelectSingleNode("/PARAMETROS/OFCODIGO") IsNot Nothing AndAlso IsNumeric(xParametros.SelectSingleNode("/PARAMETROS/OFCODIGO").InnerText) Then loingreso.OfCodigo = CInt(xParametros.SelectSingleNode("/PARAMETROS/OFCODIGO").InnerText)
        End If
        If ioSolicitud IsNot Nothing Then
            loingreso.Observacion = ioSolicitud.Observacion
            ioSolicitud.IdSolicitud = CStr(CLng(ioSolicitud.IdSolicitud))
            loingreso.Ref2 = ioSolicitud.IdSolicitud
        End If

        Dim respDiario As XmlDocument = loingreso.crearTransaccionDiario(oCmdEjecutar)
        If respDiario.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then Return respDiario
        Dim xTransaccion As XmlNode = respDiario.SelectSingleNode("/RESPUESTA/TRANSACCION")
        If xTransaccion IsNot Nothing AndAlso xTransaccion.Attributes.GetNamedItem("XMLNovedad") IsNot Nothing AndAlso xTransaccion.Attributes.GetNamedItem("XMLNovedad").Value <> String.Empty Then
            Dim respNovedad As XmlDocument = loingreso.registrarNovedad("", xTransaccion.Attributes.GetNamedItem("XMLNovedad").Value, "Novedad " + isDescripcion)
            If respNovedad.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then Return respNovedad
        End If

        Dim respMovimiento As XmlDocument = respDiario
        Select Case isTransaccion.Trim()
            Case "0021"
                respMovimiento = loingreso.AddSolicitud()
            Case "0022"
                respMovimiento = loingreso.AddSolicitudxFondo()
            Case "0023"
                respMovimiento = loingreso.UpdSolicitudxFondo("Propuesta")
            Case "0024"
                respMovimiento = loingreso.UpdSolicitudxFondo("Aceptada")
                respMovimiento = loingreso.UpdSolicitud("Aceptada")
            Case "0025"
                respMovimiento = loingreso.UpdSolicitudxFondo("Rechazada")
        End Select
        Select Case isDato2
            Case "CRSL"
                respMovimiento = loingreso.addSolicitudPropia(ioSolicitud)
            Case "AESL"
                respMovimiento = loingreso.actualizarDatosXEstadoSP(ioSolicitud, respDiario.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value)
            Case "ADSL"
                respMovimiento = loingreso.actualizarDatosSolicitudPropia(ioSolicitud, gsTDocUsuarioActual, gsUsuarioActual)
            Case "ACPR"
                respMovimiento = loingreso.priorizarSolicitudPropia(ioSolicitud)
        End Select
        If respMovimiento.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then Return respMovimiento
        Return respDiario
    End Function

End Class
