' Plain stand-in for Fachada.FachadaM2, the client of the Motor2 origination service that
' RenveRex's CargarPlantillaMotor2 and CargarPlantillaV18 create. No folder holds that service or
' its proxy, so nothing is sent: constructor reports that the load was not started.
Namespace Fachada
    Public Class FachadaM2
        Public Function constructor(ByVal sIdSolicitud As String) As Boolean
            Return False
        End Function
    End Class
End Namespace
