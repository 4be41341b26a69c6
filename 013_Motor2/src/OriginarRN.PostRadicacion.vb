Imports PrisaDex
Imports WE7Fachada.FachadaWeb
Imports System.Configuration.ConfigurationSettings
Imports System.Data.SqlClient
Imports System.Xml
Imports ElraZo
Imports Trace

Partial Public Class OriginarRN

    Private Function validaSolicitudesPostRadicacion(ByVal bvXSolicitudes As XmlDocument, ByVal pixParam As XmlDocument) As String
        Dim lsCausales As String = ""
        Dim LIvalores As New ArrayList
        Dim lsNDoc As String = ""
        Dim LNplazo As Double = -1
        Dim lsPGcodigo As String = ""
        Dim LVcodPagaduria As New ArrayList
        Dim lloSectorPagaduria As Integer = 1
        Dim lsProducto As String = ""
        Dim LsFechaNac As String = ""
        Dim lsCalificacion As String = ""

        we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "ENTRO")

        Try

            bvXSolicitudes.Save(System.Configuration.ConfigurationManager.AppSettings("PathArchivoTrace") + "\" + Format(Now, "yyyyMMdd HHmmss") + "-bvXSolicitudes.xml")
            pixParam.Save(System.Configuration.ConfigurationManager.AppSettings("PathArchivoTrace") + "\" + Format(Now, "yyyyMMdd HHmmss") + "-pixParam.xml")

            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@NDoc") Is Nothing Then
                lsNDoc = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@NDoc").InnerText
            End If
            ' 0
            LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@Valor").InnerText)

            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER[@NDoc='" & lsNDoc & "']/PERT/PNGeneral/@PERFechaNacimiento") Is Nothing Then
                LsFechaNac = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER[@NDoc='" & lsNDoc & "']/PERT/PNGeneral/@PERFechaNacimiento").InnerText
                ' Edad 1
                LIvalores.Add(getEdad(LsFechaNac))
            Else
                'no se ha diligenciado la fecha de nacimiento
            End If

            lsPGcodigo = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@PGCodigo").InnerText

            If bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos") Is Nothing Then
                lsCausales = lsCausales & "<CAUSALES><CAUSAL ID='337' DETALLE='No se diligencio la informacion del Contrato' /></CAUSALES>"
                Return lsCausales
            End If

            Dim lsNDocJuridico As String = ""
            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@NDocJuridico") Is Nothing Then
                lsNDocJuridico = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@NDocJuridico").InnerText
            End If

            If bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCTipoContrato") Is Nothing Then
                lsCausales = lsCausales & "<CAUSALES><CAUSAL ID='50' DETALLE='No existen datos de contrato para la Pagaduria de la solicitud'/></CAUSALES>"
                Return lsCausales
            End If

            '2
            LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCTipoContrato").InnerText)
            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER[@NDoc='" & lsNDoc & "']/PERT/PNGeneral/@PERSexo") Is Nothing Then
                '3
                LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER[@NDoc='" & lsNDoc & "']/PERT/PNGeneral/@PERSexo").InnerText)
            Else
                'no se ha diligenciado el sexo
            End If

            LNplazo = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@Plazo").InnerText
            '4
            LIvalores.Add(getSumaNacimientoXCuotas(LsFechaNac, LNplazo))
            ' 5
            LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@PGCodigo").InnerText)
            ' 6
            LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@Producto").InnerText)

            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCEscalafonNivel1") Is Nothing Then
                '7
                LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCEscalafonNivel1").InnerText)
            Else
                LIvalores.Add("")
            End If

            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCEscalafonNivel2") Is Nothing Then
                '8
                LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCEscalafonNivel2").InnerText)
            Else
                LIvalores.Add("")
            End If

            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCFechaIngreso") Is Nothing Then
                '9
                LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCFechaIngreso").InnerText)
            Else
                LIvalores.Add(Date.MaxValue)
            End If
            '10
            Dim loRes As New XmlDocument
            loRes = lofachadaWeb.PagaduriaBusqueda("3-" & lsNDocJuridico, loParametros.Carpeta)
            If Not loRes.SelectSingleNode("RESPUESTA/Pagaduria/@sector") Is Nothing Then
                lloSectorPagaduria = loRes.SelectSingleNode("RESPUESTA/Pagaduria/@sector").InnerText
            End If
            LIvalores.Add(lsNDocJuridico)

            ' 11
            LIvalores.Add(LNplazo)
            ' 12
            LIvalores.Add(LsFechaNac)

            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@KAsociada") Is Nothing Then
                ' 13
                LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@KAsociada").InnerText)
            Else
                LIvalores.Add("ORIGINAR")
            End If

            lsCalificacion = ""
            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/@CALIFICACION") Is Nothing Then
                lsCalificacion = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/@CALIFICACION").InnerText.Trim()
            End If

            If lsCalificacion = "" Then
                lsCalificacion = "-1"
            End If

            ' 14
            LIvalores.Add(lsCalificacion)

            ' 15
            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCFechaSalida") Is Nothing Then
                LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCFechaSalida").InnerText)
            Else
                LIvalores.Add(Date.MinValue)
            End If

            If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCTotalIngresos") Is Nothing Then
                ' 16
                LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER/PERT/PContratos[@PCNDocEmpresa = '" & lsNDocJuridico & "']/@PCTotalIngresos").InnerText)
            Else
                LIvalores.Add(0)
            End If


            LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@PGCodigoPropio").InnerText)
            LIvalores.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@PGEscalafon").InnerText.Trim)

            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Conceptos valores ****************************************************************")
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (0)  | Valor = " + LIvalores.Item(0).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (1)  | Edad Titular = " + LIvalores.Item(1).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (2)  | Tipo de Contrato = " + LIvalores.Item(2).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (3)  | Genero = " + LIvalores.Item(3).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (4)  | Edad + Plazo = " + LIvalores.Item(4).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (5)  | Codigo Pagaduria = " + LIvalores.Item(5).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (6)  | Producto = " + LIvalores.Item(6).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (7)  | PCEscalafonNivel1 = " + LIvalores.Item(7).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (8)  | PCEscalafonNivel2 = " + LIvalores.Item(8).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (9)  | Fecha Ingreso = " + LIvalores.Item(9).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (10) | Pagaduria en TecF = " + LIvalores.Item(10).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (11) | Plazo = " + LIvalores.Item(11).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (12) | Fecha Nacimiento = " + LIvalores.Item(12).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (13) | Originadora = " + LIvalores.Item(13).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (14) | Acierta = " + LIvalores.Item(14).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (15) | Fecha Salida = " + LIvalores.Item(15).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (16) | Ingresos en la Ocupacion = " + LIvalores.Item(16).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (17) | Pagaduria Codigo Unico Originar = " + LIvalores.Item(17).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "Concepto (18) | Pagaduria PGEscalafon = " + LIvalores.Item(18).ToString.Trim)

            If CType(LIvalores.Item(2), String) = CCONT_LIBNOM Then
                lsCausales = lsCausales & "<CAUSAL ID='150'/> "
            End If

            Dim bEsPensionado As Boolean = False
            If lloSectorPagaduria = 1 Then
                Dim lsPGEscalafon As Integer = Convert.ToInt32(LIvalores.Item(18).ToString.Trim)
                If lsPGEscalafon = 12 Then
                    If LIvalores.Item(7).ToString.Trim.ToUpper.Equals("PENSIONADOS") Then
                        bEsPensionado = True
                    End If
                End If
            End If

            lsCausales = lsCausales & validaPoliticasMotor1(LIvalores, pixParam)
            lsCausales = lsCausales & validaPoliticasEdadPension(LIvalores, pixParam, bEsPensionado)
            lsCausales = lsCausales & validaPoliticasProductoRetanqueo(LIvalores)

            If lloSectorPagaduria = 1 Then

                lsCausales = lsCausales & validaPoliticasPolicia(LIvalores)
                lsCausales = lsCausales & validaPoliticasMilitares(LIvalores)
                lsCausales = lsCausales & validaPoliticasSectorOficial(LIvalores, bEsPensionado)
                lsCausales = lsCausales & validaPoliticasPensionados(LIvalores, bEsPensionado)
                lsCausales = lsCausales & validaPoliticasSecretariasEducacion(LIvalores)

            ElseIf lloSectorPagaduria = 2 Then

                lsCausales = lsCausales & validaSectorPrivado(LIvalores)

            End If

            ' politica aplica a todas las cuotas
            lsCausales = lsCausales & "<CAUSAL ID='140'/>"
            lsCausales = lsCausales & "<CAUSAL ID='469'/>"

            'Politicas leidas desde el libremonte
            lsCausales = lsCausales & validaPoliticasVenta(LIvalores)

            lsCausales = "<CAUSALES>" & lsCausales & "</CAUSALES><INTERES>" & Str(cambioTasaxAcierta(LIvalores.Item(14))) & "</INTERES><ACIERTA>" & Str(LIvalores.Item(14)) & "</ACIERTA>"

            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "SALIO OK " + lsCausales)
            Return lsCausales

        Catch ex As Exception
            we7Trace.GetInstance.escribir(0, "validaSolicitudesPostRadicacion", "SALIO ERROR " + ex.Message)
            Throw
        End Try

    End Function
End Class
