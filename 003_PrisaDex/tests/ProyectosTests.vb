Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' The project classes as RenveRex uses them: read from a FOR XML row by XmlSerializer
''' (get_ProYPagoC), handed on as Proyecto (caja_AdministrativoProyectos) and cast back.
''' </summary>
Public Class ProyectosTests

    <Fact>
    Public Sub ProyPagos_ReadFromRow_IsTheSameProjectAsProyecto()
        Dim sFila = "<ProyPagos Ctivo='77' CodCtivo='3' Estado='ACTIVO' EstadoGeneral='PROCESO' Proyecto='P1' IdCuenta='12'>" &
                    "<ProyPagosDetalle Ctivo='77' IdPrestamo='5' ValorPago='10.5' Memo='PAGO 77' StatusDetalle='2'/></ProyPagos>"
        Dim oSer As New XmlSerializer(GetType(PrisaDex.ProyPagos))
        Dim oPago = CType(oSer.Deserialize(New XmlTextReader(New StringReader(sFila))), PrisaDex.ProyPagos)

        Dim oProyecto As PrisaDex.Proyecto = oPago
        Assert.Equal("77", oProyecto.Ctivo)
        Assert.Equal(3, oProyecto.CodCtivo)
        Assert.Equal("PROCESO", oProyecto.EstadoGeneral)
        oProyecto.Estado = "PROCESADO"
        Assert.Equal("PROCESADO", CType(oProyecto, PrisaDex.ProyPagos).Estado)
        Assert.Equal(10.5D, oPago.Detalle(0).ValorPago)
        Assert.Equal(2, oPago.Detalle(0).StatusDetalle)
    End Sub

    <Fact>
    Public Sub ProyVentas_CargosCarryTheChargeList()
        Dim oVenta As New PrisaDex.ProyVentas
        Assert.Null(oVenta.Cargos)
        oVenta.CargosLista.Add(New PrisaDex.ventaCargos With {.ID = "TDESCUENTO", .Descripcion = "TASA DESCUENTO", .ValorNumeric = 1.5D, .Tipo = "NUMERIC"})

        Dim xCargos As New XmlDocument
        xCargos.LoadXml(oVenta.Cargos)
        Dim xCargo = xCargos.SelectSingleNode("/CARGOS/CARGO[@ID='TDESCUENTO']")
        Assert.Equal("1.5", xCargo.Attributes("Valor").Value)
        Assert.Equal("NUMERIC", xCargo.Attributes("Tipo").Value)
    End Sub

    <Fact>
    Public Sub Encripcion_SameKeyGivesSameTextAndDecryptsBack()
        Dim sCifrado = PrisaDex.Encripcion.Encrypt("clave123", "4567-27-1")
        Assert.Equal(sCifrado, PrisaDex.Encripcion.Encrypt("clave123", "4567-27-1"))
        Assert.NotEqual(sCifrado, PrisaDex.Encripcion.Encrypt("clave123", "4567-27-2"))
        Dim sError As String = ""
        Assert.Equal("clave123", PrisaDex.Encripcion.Decrypt(sCifrado, "4567-27-1", sError))
        Assert.Equal("", PrisaDex.Encripcion.Decrypt(sCifrado, "otra", sError))
        Assert.NotEqual("", sError)
    End Sub

    ' A Solicitud whose Solidarios is empty or plain text still goes through XmlSerializer.
    <Fact>
    Public Sub Solicitud_SolidariosVacioOTextoSeSerializa()
        Dim oSer As New XmlSerializer(GetType(PrisaDex.Solicitud))
        Dim oEscrito As New StringWriter
        oSer.Serialize(oEscrito, New PrisaDex.Solicitud With {.Solidarios = ""})
        Assert.Contains("<XMLSolidarios>", oEscrito.ToString())
        oEscrito = New StringWriter
        oSer.Serialize(oEscrito, New PrisaDex.Solicitud With {.Solidarios = "Ana"})
        Assert.Equal("Ana", CType(oSer.Deserialize(New StringReader(oEscrito.ToString())), PrisaDex.Solicitud).Solidarios)
    End Sub

End Class
