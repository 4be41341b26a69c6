Imports PrisaDex
Imports System.Management
Imports System.Xml
Imports System.Data
Imports System.Security.Cryptography
Imports Trace
Partial Public Class FRNKatios
    Public Function personasMGR(ByVal xNodePersonasL As String, ByVal noPersonas As Integer) As XmlDocument
        Dim wResult As New XmlDocument
        Dim wError As New Long
        Dim wDescrip As String
        Dim wSQL As New GSQL(Me.gsConexion)
        Dim wSQL1 As New GSQL(Me.gsConexion)
        Dim w_Comando As SqlClient.SqlCommand
        Dim wParam As New SqlClient.SqlParameter
        Dim wMError As String = ""
        Dim wNDom As New XmlDocument
        Dim wNode As XmlNode
        Dim wNDoc As String = ""
        Dim wTDoc As String = ""
        wNDom.LoadXml(xNodePersonasL)
        wNode = wNDom.SelectSingleNode("/PERSONA/GENERALES")
        we7Trace.GetInstance.escribir(1, "Inicio Migración de: " & wNode.SelectSingleNode("NDoc").InnerText, "Personas")
        w_Comando = wSQL.crearTransaccion(wError, wDescrip)
        If w_Comando Is Nothing Then
            wSQL.closeConnection()
            wResult.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE PERSONAS</DESCRIPCION></RESPUESTA>")
            we7Trace.GetInstance.escribir(1, "Termino con errores ERROR MIGRACIÓN DE PERSONAS " & wNode.SelectSingleNode("NDoc").InnerText, "Personas")
            Return wResult
        End If
        Try
            If wNode.HasChildNodes Then
                wNDoc = wNode.SelectSingleNode("NDoc").InnerText
                wTDoc = wNode.SelectSingleNode("TDoc").InnerText
                w_Comando.Parameters.Clear()
                w_Comando.CommandType = CommandType.StoredProcedure
                w_Comando.CommandText = "SP_AUPersonasMGR"
                wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                wParam.Value = Me.Idkatios
                wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                wParam = w_Comando.Parameters.Add("@Nombres", SqlDbType.VarChar)
                wParam.Value = wNode.SelectSingleNode("Nombres").InnerText
                wParam = w_Comando.Parameters.Add("@Clave", SqlDbType.VarChar)
                wParam.Value = Microsoft.VisualBasic.Right(Trim(wNode.SelectSingleNode("TDoc").InnerText + wNode.SelectSingleNode("NDoc").InnerText), 4)
                wParam = w_Comando.Parameters.Add("@Email", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("Email") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("Email").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@FechaInscripcion", SqlDbType.Date)
                If IsDate(wNode.SelectSingleNode("FechaInscripcion").InnerText) Then
                    wParam.Value = CDate(wNode.SelectSingleNode("FechaInscripcion").InnerText)
                Else
                    wParam.Value = DateTime.MinValue
                End If
                wParam = w_Comando.Parameters.Add("@IdKey", SqlDbType.VarChar)
                wParam.Value = Microsoft.VisualBasic.Left(wNode.SelectSingleNode("NDoc").InnerText, 1) & Format(Now, "MMddsmh")
                wParam = w_Comando.Parameters.Add("@PERDocDane", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("PERDocDane") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("PERDocDane").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@Estado", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("Estado") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("Estado").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@PERIdUsuarioValidado", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("PERIdUsuarioValidado") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("PERIdUsuarioValidado").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@RecibirInformacion", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("RecibirInformacion") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("RecibirInformacion").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@Perfil", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("Perfil") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("Perfil").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@Tipo", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("Tipo") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("Tipo").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@IdTercero", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("IdTercero") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("IdTercero").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@Procesos", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("Procesos") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("Procesos").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@PERFechaExpedicion", SqlDbType.Date)
                If IsDate(wNode.SelectSingleNode("PERFechaExpedicion").InnerText) Then
                    wParam.Value = CDate(wNode.SelectSingleNode("PERFechaExpedicion").InnerText)
                Else
                    wParam.Value = DateTime.MinValue
                End If
                wParam = w_Comando.Parameters.Add("@CALIFICACION", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("CALIFICACION") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("CALIFICACION").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@Calificacion1", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("Calificacion1") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("Calificacion1").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@Calificacion2", SqlDbType.VarChar)
                If Not wNode.SelectSingleNode("Calificacion2") Is Nothing Then
                    wParam.Value = wNode.SelectSingleNode("Calificacion2").InnerText
                Else
                    wParam.Value = ""
                End If
                wParam = w_Comando.Parameters.Add("@TipoPersona", SqlDbType.VarChar)
                wParam.Value = wNode.SelectSingleNode("TipoPersona").InnerText
                wParam = w_Comando.Parameters.Add("@Celular", SqlDbType.VarChar)
                wParam.Value = wNode.SelectSingleNode("Celular").InnerText
                wParam = w_Comando.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar)
                wParam.Value = ""
                Dim wDOM As New XmlDocument
                wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                If Not wError = 0 Then
                    wError = -1
                    wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                    we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Personas  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                End If
            Else
                wError = -1
                wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Personas, No tiene información Fundamental", "Personas")
            End If
        Catch ex As Exception
            wError = -1
            wMError = "Error al Grabar el tabla Personas"
            we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Personas, " & " NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
        End Try
        If wError = 0 Then
            Try
                Dim wNodeOcupa As XmlNode
                wNodeOcupa = wNDom.SelectSingleNode("/PERSONA/OCUPACION")
                If Not wNodeOcupa Is Nothing Then
                    w_Comando.Parameters.Clear()
                    w_Comando.CommandType = CommandType.StoredProcedure
                    w_Comando.CommandText = "SP_AUOcupacion"
                    wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    wParam.Value = Me.Idkatios
                    wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                    wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                    wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                    wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                    wParam = w_Comando.Parameters.Add("@TipoOcupacion", SqlDbType.VarChar)
                    wParam.Value = wNodeOcupa.SelectSingleNode("TipoOcupacion").InnerText
                    wParam = w_Comando.Parameters.Add("@Actividad", SqlDbType.VarChar)
                    If Not wNodeOcupa.SelectSingleNode("Actividad") Is Nothing Then
                        wParam.Value = wNodeOcupa.SelectSingleNode("Actividad").InnerText
                    Else
                        wParam.Value = "00"
                    End If
                    wParam = w_Comando.Parameters.Add("@Empresa", SqlDbType.VarChar)
                    wParam.Value = wNodeOcupa.SelectSingleNode("Empresa").InnerText
                    wParam = w_Comando.Parameters.Add("@Cargo", SqlDbType.VarChar)
                    wParam.Value = wNodeOcupa.SelectSingleNode("Cargo").InnerText
                    wParam = w_Comando.Parameters.Add("@FechaIngreso", SqlDbType.Date)
                    If IsDate(wNodeOcupa.SelectSingleNode("FechaIngreso").InnerText) Then
                        wParam.Value = wNodeOcupa.SelectSingleNode("FechaIngreso").InnerText
                    Else
                        wParam.Value = DateTime.MinValue
                    End If
                    wParam = w_Comando.Parameters.Add("@EmailEmpresa", SqlDbType.VarChar)
                    wParam.Value = wNodeOcupa.SelectSingleNode("EmailEmpresa").InnerText
                    wParam = w_Comando.Parameters.Add("@Profesion", SqlDbType.VarChar)
                    wParam.Value = wNodeOcupa.SelectSingleNode("Profesion").InnerText
                    wParam = w_Comando.Parameters.Add("@NivelEducacion", SqlDbType.VarChar)
                    wParam.Value = wNodeOcupa.SelectSingleNode("NivelEducacion").InnerText
                    Dim wDOM As New XmlDocument
                    wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                    If Not wError = 0 Then
                        wError = -1
                        wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                        we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Contratos  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                    End If

                End If
            Catch ex As Exception
                wError = -1
                wMError = "Error al Grabar el tabla Contratos"
                we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Contratos" & " NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
            End Try
            If wError = 0 Then
                Try
                    Dim wNodeFINAN As XmlNode
                    wNodeFINAN = wNDom.SelectSingleNode("/PERSONA/FINANCIEROS")
                    If Not wNodeFINAN Is Nothing Then
                        w_Comando.Parameters.Clear()
                        w_Comando.CommandType = CommandType.StoredProcedure
                        w_Comando.CommandText = "SP_AUFinanciero"
                        wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                        wParam.Value = Me.Idkatios
                        wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                        wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                        wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                        wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                        wParam = w_Comando.Parameters.Add("@Ingresos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("Ingresos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("Ingresos").InnerText) Then

                            wParam.Value = wNodeFINAN.SelectSingleNode("Ingresos").InnerText
                        Else
                            wParam.Value = 0
                        End If

                        wParam = w_Comando.Parameters.Add("@Gastos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("Gastos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("Gastos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("Gastos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@Activos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("Activos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("Activos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("Activos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@Pasivos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("Pasivos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("Pasivos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("Pasivos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@Declaracion", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("Declaracion") Is Nothing Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("Declaracion").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@Honorarios", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("Honorarios") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("Honorarios").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("Honorarios").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@Arrendamientos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("Arrendamientos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("Arrendamientos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("Arrendamientos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@IFinancieros", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("IFinancieros") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("IFinancieros").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("IFinancieros").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@IGastos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("IGastos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("IGastos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("IGastos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@IGCVehiculo", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("IGCVehiculo") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("IGCVehiculo").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("IGCVehiculo").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@IGTC", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("IGTC") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("IGTC").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("IGTC").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@GOCuotas", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("GOCuotas") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("GOCuotas").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("GOCuotas").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@GGFamiliares", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("GGFamiliares") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("GGFamiliares").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("GGFamiliares").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@OtrosPasivos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("OtrosPasivos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("OtrosPasivos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("OtrosPasivos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@OtrosIngresos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("OtrosIngresos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("OtrosIngresos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("OtrosIngresos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        wParam = w_Comando.Parameters.Add("@GOGastos", SqlDbType.VarChar)
                        If Not wNodeFINAN.SelectSingleNode("GOGastos") Is Nothing AndAlso IsNumeric(wNodeFINAN.SelectSingleNode("GOGastos").InnerText) Then
                            wParam.Value = wNodeFINAN.SelectSingleNode("GOGastos").InnerText
                        Else
                            wParam.Value = 0
                        End If
                        Dim wDOM As New XmlDocument
                        wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                        If Not wError = 0 Then
                            wError = -1
                            wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                            we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla finacieros  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                        End If
                    End If
                Catch ex As Exception
                    wError = -1
                    wMError = "Error al Grabar el tabla Financiera"
                    we7Trace.GetInstance.escribir(1, "Error al Grabar datos finacieros" & " NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
                End Try
                If wError = 0 Then
                    If wNode.SelectSingleNode("TDoc").InnerText <> "3" Then
                        Try
                            Dim wDomPE As New XmlDocument
                            wDomPE.LoadXml(wNode.SelectSingleNode("/PERSONA/NATURAL").OuterXml)
                            w_Comando.Parameters.Clear()
                            w_Comando.CommandType = CommandType.StoredProcedure
                            w_Comando.CommandText = "SP_AUPNGeneral"
                            wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                            wParam.Value = Me.Idkatios
                            wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                            wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                            wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                            wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                            wParam = w_Comando.Parameters.Add("@PERNombres", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERNombres").InnerText
                            wParam = w_Comando.Parameters.Add("@PERApellidos", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERApellidos").InnerText
                            wParam = w_Comando.Parameters.Add("@PEREstadoCivil", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PEREstadoCivil").InnerText
                            wParam = w_Comando.Parameters.Add("@PERFechaNacimiento", SqlDbType.Date)
                            If IsDate(wDomPE.SelectSingleNode("NATURAL/PERFechaNacimiento").InnerText) Then
                                wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERFechaNacimiento").InnerText
                            Else
                                wParam.Value = DateTime.MinValue
                            End If
                            wParam = w_Comando.Parameters.Add("@PERSexo", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERSexo").InnerText
                            wParam = w_Comando.Parameters.Add("@PERNacionalidad", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERNacionalidad").InnerText
                            wParam = w_Comando.Parameters.Add("@PERLugarNacimiento", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERLugarNacimiento").InnerText
                            wParam = w_Comando.Parameters.Add("@PEREmailConyige", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PEREmailConyige").InnerText
                            wParam = w_Comando.Parameters.Add("@PERNdocCYG", SqlDbType.VarChar)
                            If Not wDomPE.SelectSingleNode("NATURAL/PERNdocCYG") Is Nothing Then
                                wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERNdocCYG").InnerText
                            Else
                                wParam.Value = ""
                            End If
                            wParam = w_Comando.Parameters.Add("@PERTVivienda", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERTVivienda").InnerText
                            wParam = w_Comando.Parameters.Add("@PERNTdocCYG", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERNTdocCYG").InnerText
                            wParam = w_Comando.Parameters.Add("@PERDocCiudad", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERDocCiudad").InnerText
                            wParam = w_Comando.Parameters.Add("@PEREstrato", SqlDbType.VarChar)
                            wParam.Value = wDomPE.SelectSingleNode("NATURAL/PEREstrato").InnerText
                            wParam = w_Comando.Parameters.Add("@PERNombre1", SqlDbType.VarChar)
                            If Not wDomPE.SelectSingleNode("NATURAL/PERNombre1") Is Nothing Then
                                wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERNombre1").InnerText
                            Else
                                wParam.Value = ""
                            End If
                            wParam = w_Comando.Parameters.Add("@PERNombre2", SqlDbType.VarChar)
                            If Not wDomPE.SelectSingleNode("NATURAL/PERNombre2") Is Nothing Then
                                wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERNombre2").InnerText
                            Else
                                wParam.Value = ""
                            End If
                            wParam = w_Comando.Parameters.Add("@PERApellido1", SqlDbType.VarChar)
                            If Not wDomPE.SelectSingleNode("NATURAL/PERApellido1") Is Nothing Then
                                wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERApellido1").InnerText
                            Else
                                wParam.Value = ""
                            End If
                            wParam = w_Comando.Parameters.Add("@PERApellido2", SqlDbType.VarChar)
                            If Not wDomPE.SelectSingleNode("NATURAL/PERApellido2") Is Nothing Then
                                wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERApellido2").InnerText
                            Else
                                wParam.Value = ""
                            End If
                            wParam = w_Comando.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar)
                            If Not wDomPE.SelectSingleNode("NATURAL/PERCodigoLector") Is Nothing Then
                                wParam.Value = wDomPE.SelectSingleNode("NATURAL/PERCodigoLector").InnerText
                            Else
                                wParam.Value = ""
                            End If
                            Dim wDOM As New XmlDocument
                            wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                            If Not wError = 0 Then
                                wError = -1
                                wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                                we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Persona Natural  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                            End If
                        Catch ex As Exception
                            wError = -1
                            wMError = "Error al Grabar el tabla Persona Natural"
                            we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Persona Natural" & " NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
                        End Try
                    Else
                        Try
                            Dim wDOMPJ As New XmlDocument
                            wDOMPJ.LoadXml(wNode.SelectSingleNode("/PERSONA/JURIDICA").OuterXml)
                            w_Comando.Parameters.Clear()
                            w_Comando.CommandType = CommandType.StoredProcedure
                            w_Comando.CommandText = "SP_AUPJGeneral"
                            wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                            wParam.Value = Me.Idkatios
                            wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                            wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                            wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                            wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                            wParam = w_Comando.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)

                            wParam.Value = wDOMPJ.SelectSingleNode("JURIDICA/TipoEntidad").InnerText
                            wParam = w_Comando.Parameters.Add("@ActividadEconomica", SqlDbType.VarChar)

                            wParam.Value = wDOMPJ.SelectSingleNode("JURIDICA/ActividaEconomica").InnerText
                            wParam = w_Comando.Parameters.Add("@TDocRL", SqlDbType.VarChar)

                            wParam.Value = wDOMPJ.SelectSingleNode("JURIDICA/TdocRL").InnerText
                            wParam = w_Comando.Parameters.Add("@NDocRL", SqlDbType.VarChar)

                            wParam.Value = wDOMPJ.SelectSingleNode("JURIDICA/NdocRL").InnerText
                            wParam = w_Comando.Parameters.Add("@InfTributaria", SqlDbType.VarChar)

                            wParam.Value = wDOMPJ.SelectSingleNode("JURIDICA/InfTributaria").InnerText
                            wParam = w_Comando.Parameters.Add("@CodigoEscalafon", SqlDbType.Decimal)

                            If Not wDOMPJ.SelectSingleNode("JURIDICA/CodigoEscalafon") Is Nothing AndAlso IsNumeric(wDOMPJ.SelectSingleNode("JURIDICA/CodigoEscalafon").InnerText) Then
                                wParam.Value = wDOMPJ.SelectSingleNode("JURIDICA/CodigoEscalafon").InnerText
                            Else
                                wParam.Value = 0
                            End If

                            Dim wDOM As New XmlDocument
                            wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                            If Not wError = 0 Then
                                wError = -1
                                wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                                we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Persona Juridica  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                            End If
                        Catch ex As Exception
                            wError = -1
                            wMError = "Error al Grabar el tabla Persona Juridica"
                            we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Persona Juridica" & " NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
                        End Try
                    End If
                    If wError = 0 Then
                        Try
                            Dim wNodeDirec As XmlNode
                            If Not wNDom.SelectNodes("/PERSONA/DIRECCIONES") Is Nothing Then
                                For Each wNodeDirec In wNDom.SelectNodes("/PERSONA/DIRECCIONES/DIRECCION")
                                    If Not wNodeDirec Is Nothing AndAlso wNodeDirec.HasChildNodes Then
                                        If wError = 0 Then
                                            w_Comando.Parameters.Clear()
                                            w_Comando.CommandType = CommandType.StoredProcedure
                                            w_Comando.CommandText = "SP_AUDirecciones"
                                            wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                            wParam.Value = Me.Idkatios
                                            wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                            wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                                            wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                            wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                                            wParam = w_Comando.Parameters.Add("@TDIRECCION", SqlDbType.VarChar)
                                            wParam.Value = wNodeDirec.SelectSingleNode("TDireccion").InnerText
                                            wParam = w_Comando.Parameters.Add("@LINEA1", SqlDbType.VarChar)
                                            wParam.Value = wNodeDirec.SelectSingleNode("Linea1").InnerText
                                            wParam = w_Comando.Parameters.Add("@LINEA2", SqlDbType.VarChar)
                                            wParam.Value = wNodeDirec.SelectSingleNode("Linea2").InnerText
                                            wParam = w_Comando.Parameters.Add("@CODPAIS", SqlDbType.VarChar)
                                            wParam.Value = wNodeDirec.SelectSingleNode("CodPais").InnerText
                                            wParam = w_Comando.Parameters.Add("@CODCIUDAD", SqlDbType.VarChar)
                                            If Not wNodeDirec.SelectSingleNode("CODCIUDAD") Is Nothing Then
                                                wParam.Value = wNodeDirec.SelectSingleNode("CODCIUDAD").InnerText
                                            Else
                                                wParam.Value = ""
                                            End If
                                            wParam = w_Comando.Parameters.Add("@CODDANE", SqlDbType.VarChar)
                                            wParam.Value = wNodeDirec.SelectSingleNode("CodDane").InnerText
                                            wParam = w_Comando.Parameters.Add("@CODESTADO", SqlDbType.VarChar)
                                            If Not wNodeDirec.SelectSingleNode("CODESTADO") Is Nothing Then
                                                wParam.Value = wNodeDirec.SelectSingleNode("CODESTADO").InnerText
                                            Else
                                                wParam.Value = ""
                                            End If
                                            wParam = w_Comando.Parameters.Add("@TELEFONO", SqlDbType.VarChar)
                                            wParam.Value = wNodeDirec.SelectSingleNode("Telefono").InnerText
                                            wParam = w_Comando.Parameters.Add("@CONTRATO", SqlDbType.Int)
                                            If IsNumeric(wNodeDirec.SelectSingleNode("PCNoContrato").InnerText) Then
                                                wParam.Value = wNodeDirec.SelectSingleNode("PCNoContrato").InnerText
                                            Else
                                                wParam.Value = 0
                                            End If
                                            wParam = w_Comando.Parameters.Add("@Barrio", SqlDbType.VarChar)
                                            wParam.Value = wNodeDirec.SelectSingleNode("Linea2").InnerText
                                            Dim wDOM As New XmlDocument
                                            wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                                            If Not wError = 0 Then
                                                wError = -1
                                                wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                                                we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Direcciones  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                                            End If
                                        Else
                                            wError = -1
                                            wMError = "Error al Grabar el tabla Direcciones"
                                            we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Direcciones" & " NDoc:" & wNDoc & " TDOc:" & wTDoc, "Personas")
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            wError = -1
                            wMError = "Error al Grabar el tabla Direcciones"
                        End Try
                        If wError = 0 Then
                            Try
                                Dim wNodeDirecContrato As XmlNode
                                If Not wNDom.SelectNodes("/PERSONA/CONTRATOS") Is Nothing Then

                                    For Each wNodeDirecContrato In wNDom.SelectNodes("/PERSONA/CONTRATOS/CONTRATO")
                                        If Not wNodeDirecContrato Is Nothing AndAlso wNodeDirecContrato.HasChildNodes Then
                                            If wError = 0 Then
                                                w_Comando.Parameters.Clear()
                                                w_Comando.CommandType = CommandType.StoredProcedure
                                                w_Comando.CommandText = "SP_AUcontratos"
                                                wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                                wParam.Value = Me.Idkatios
                                                wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                                wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                                                wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                                wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                                                wParam = w_Comando.Parameters.Add("@PCmAIL", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCEmail") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCEmail").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCNoContrato", SqlDbType.Decimal)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCNoContrato") Is Nothing AndAlso IsNumeric(wNodeDirecContrato.SelectSingleNode("PCNoContrato").InnerText) Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCNoContrato").InnerText
                                                Else
                                                    wParam.Value = 0
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCTDocEmpresa", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCTDocEmpresa") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCTDocEmpresa").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCNDocEmpresa", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCNDocEmpresa") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCNDocEmpresa").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCNombreEmpresa", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCNombreEmpresa") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCNombreEmpresa").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCTipoContrato", SqlDbType.Int)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCTipoContrato") Is Nothing AndAlso IsNumeric(wNodeDirecContrato.SelectSingleNode("PCTipoContrato").InnerText) Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCTipoContrato").InnerText
                                                Else
                                                    wParam.Value = 0
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCCargo", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCCargo") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCCargo").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                If Not wNodeDirecContrato.SelectSingleNode("PCFechaIngreso") Is Nothing AndAlso IsDate(wNodeDirecContrato.SelectSingleNode("PCFechaIngreso").InnerText) Then
                                                    wParam = w_Comando.Parameters.Add("@PCFechaIngreso", SqlDbType.Date)
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCFechaIngreso").InnerText
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCEscalafonNivel1", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCEscalafonNivel1") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCEscalafonNivel1").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCEscalafonNivel2", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCEscalafonNivel2") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCEscalafonNivel2").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCTotalIngresos", SqlDbType.Decimal)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCTotalIngresos") Is Nothing AndAlso IsNumeric(wNodeDirecContrato.SelectSingleNode("PCTotalIngresos").InnerText) Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCTotalIngresos").InnerText
                                                Else
                                                    wParam.Value = 0
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCTotalDeducciones", SqlDbType.Decimal)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCTotalDeducciones") Is Nothing AndAlso IsNumeric(wNodeDirecContrato.SelectSingleNode("PCTotalDeducciones").InnerText) Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCTotalDeducciones").InnerText
                                                Else
                                                    wParam.Value = 0
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCEstado", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCEstado") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCEstado").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCTipo1", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCTipo1") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCTipo1").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCTipo2", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCTipo2") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCTipo2").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCObservacion", SqlDbType.VarChar)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCObservaciones") Is Nothing Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCObservaciones").InnerText
                                                Else
                                                    wParam.Value = ""
                                                End If
                                                wParam = w_Comando.Parameters.Add("@PCPagaduria", SqlDbType.Int)
                                                If Not wNodeDirecContrato.SelectSingleNode("PCPagaduria") Is Nothing AndAlso IsNumeric(wNodeDirecContrato.SelectSingleNode("PCPagaduria").InnerText) Then
                                                    wParam.Value = wNodeDirecContrato.SelectSingleNode("PCPagaduria").InnerText
                                                Else
                                                    wParam.Value = 0
                                                End If

                                                Dim wDOM As New XmlDocument
                                                wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                                                If Not wError = 0 Then
                                                    wError = -1
                                                    wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                                                    we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Contratos  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                                                End If
                                            Else
                                                wError = -1
                                                wMError = "Error al Grabar el tabla Contratos"
                                                we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Contratos" & " NDoc:" & wNDoc & " TDOc:" & wTDoc, "Personas")
                                            End If

                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                wError = -1
                                wMError = "Error al Grabar el tabla Contratos"
                            End Try

                            If wError = 0 Then
                                Try
                                    Dim wNodeRefe As XmlNode
                                    If Not wNDom.SelectNodes("/PERSONA/REFERENCIAS") Is Nothing Then
                                        For Each wNodeRefe In wNDom.SelectNodes("/PERSONA/REFERENCIAS/REFERENCIA")
                                            If Not wNodeRefe Is Nothing AndAlso wNodeRefe.HasChildNodes Then
                                                If wError = 0 Then
                                                    w_Comando.Parameters.Clear()
                                                    w_Comando.CommandType = CommandType.StoredProcedure
                                                    w_Comando.CommandText = "SP_AUReferencia"
                                                    wParam = w_Comando.Parameters.Add("@idKatios", SqlDbType.VarChar)
                                                    wParam.Value = Me.Idkatios
                                                    wParam = w_Comando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                                                    wParam = w_Comando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                                                    wParam = w_Comando.Parameters.Add("@IdKey", SqlDbType.VarChar)
                                                    wParam.Value = Microsoft.VisualBasic.Left(wNodeRefe.SelectSingleNode("CelularReferencia").InnerText, 1) & Format(Now, "MMddsmh")
                                                    wParam = w_Comando.Parameters.Add("@CelularReferencia", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("CelularReferencia").InnerText
                                                    wParam = w_Comando.Parameters.Add("@FechaSolicitud", SqlDbType.Date)
                                                    wParam.Value = DateTime.MinValue
                                                    wParam = w_Comando.Parameters.Add("@Nombre", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Nombre").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Obsv1", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Obsv1").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Obsv2", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Obsv2").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Telefono", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Telefono").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Parentezco", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Parentezco").InnerText
                                                    wParam = w_Comando.Parameters.Add("@TiempoConocer", SqlDbType.Int)
                                                    If IsNumeric(wNodeRefe.SelectSingleNode("TiempoConocer").InnerText) Then
                                                        wParam.Value = wNodeRefe.SelectSingleNode("TiempoConocer").InnerText
                                                    Else
                                                        wParam.Value = 0
                                                    End If
                                                    wParam = w_Comando.Parameters.Add("@Actividad", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Actividad").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Email", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("EMail").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Ciudad", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Ciudad").InnerText
                                                    wParam = w_Comando.Parameters.Add("@TipoReferencia", SqlDbType.Int)

                                                    If IsNumeric(wNodeRefe.SelectSingleNode("TipoReferencia").InnerText) Then
                                                        wParam.Value = wNodeRefe.SelectSingleNode("TipoReferencia").InnerText
                                                    Else
                                                        wParam.Value = 0
                                                    End If

                                                    wParam = w_Comando.Parameters.Add("@Direccion", SqlDbType.VarChar)
                                                    wParam.Value = wNodeRefe.SelectSingleNode("Direccion").InnerText

                                                    Dim wDOM As New XmlDocument
                                                    wDOM = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                                                    If Not wError = 0 Then
                                                        wError = -1
                                                        wMError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                                                        we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Referencias  No Error: " & wError & " Descripcion: " & wDescrip, "Personas")
                                                    End If
                                                End If

                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                    wError = -1
                                    wMError = "Error al Grabar el tabla Referencias"
                                    we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Referencias" & " NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
                                End Try
                                If wError = 0 And Me.Idkatios = "sfd" Then
                                    Try
                                        'armar
                                        Dim wAVDCaptura As New Dictionary(Of String, String)
                                        If Not wNode.SelectSingleNode("PEREstrato") Is Nothing Then wAVDCaptura.Add("PEREstrato", wNode.SelectSingleNode("PEREstrato").InnerText)
                                        If Not wNode.SelectSingleNode("UT_CTipoCasa2") Is Nothing Then wAVDCaptura.Add("UT_CTipoCasa2", wNode.SelectSingleNode("UT_CTipoCasa2").InnerText)
                                        If Not wNode.SelectSingleNode("UT_SAfectacionF") Is Nothing Then wAVDCaptura.Add("UT_SAfectacionF", wNode.SelectSingleNode("UT_SAfectacionF").InnerText)
                                        If Not wNode.SelectSingleNode("UT_THipotecaFavor") Is Nothing Then wAVDCaptura.Add("UT_THipotecaFavor", wNode.SelectSingleNode("UT_THipotecaFavor").InnerText)
                                        If Not wNode.SelectSingleNode("UT_ARRGAS") Is Nothing Then wAVDCaptura.Add("UT_ARRGAS", wNode.SelectSingleNode("UT_ARRGAS").InnerText)
                                        If Not wNode.SelectSingleNode("UT_NHij") Is Nothing Then wAVDCaptura.Add("UT_NHij", wNode.SelectSingleNode("UT_NHij").InnerText)
                                        If Not wNode.SelectSingleNode("UT_PersonasCargo") Is Nothing Then wAVDCaptura.Add("UT_PersonasCargo", wNode.SelectSingleNode("UT_PersonasCargo").InnerText)
                                        If Not wNode.SelectSingleNode("UT_CTipo") Is Nothing Then wAVDCaptura.Add("UT_CTipo", wNode.SelectSingleNode("UT_CTipo").InnerText)
                                        If Not wNode.SelectSingleNode("UT_EXPATaxis") Is Nothing Then wAVDCaptura.Add("UT_EXPATaxis", wNode.SelectSingleNode("UT_EXPATaxis").InnerText)
                                        If Not wNode.SelectSingleNode("UT_SUELDO") Is Nothing Then wAVDCaptura.Add("UT_SUELDO", wNode.SelectSingleNode("UT_SUELDO").InnerText)
                                        If Not wNode.SelectSingleNode("UT_HON") Is Nothing Then wAVDCaptura.Add("UT_HON", wNode.SelectSingleNode("UT_HON").InnerText)
                                        If Not wNode.SelectSingleNode("UT_INGFUT") Is Nothing Then wAVDCaptura.Add("UT_INGFUT", wNode.SelectSingleNode("UT_INGFUT").InnerText)
                                        If Not wNode.SelectSingleNode("UT_OTROSING") Is Nothing Then wAVDCaptura.Add("UT_OTROSING", wNode.SelectSingleNode("UT_OTROSING").InnerText)
                                        If Not wNode.SelectSingleNode("UT_CALIFCR") Is Nothing Then wAVDCaptura.Add("UT_CALIFCR", wNode.SelectSingleNode("UT_CALIFCR").InnerText)
                                        If Not wNode.SelectSingleNode("UT_NMORAS") Is Nothing Then wAVDCaptura.Add("UT_NMORAS", wNode.SelectSingleNode("UT_NMORAS").InnerText)
                                        If Not wNode.SelectSingleNode("UT_DMORA") Is Nothing Then wAVDCaptura.Add("UT_DMORA", wNode.SelectSingleNode("UT_DMORA").InnerText)
                                        If Not wNode.SelectSingleNode("UT_OCActSector") Is Nothing Then wAVDCaptura.Add("UT_OCActSector", wNode.SelectSingleNode("UT_OCActSector").InnerText)
                                        If Not wNode.SelectSingleNode("UT_SCR") Is Nothing Then wAVDCaptura.Add("UT_SCR", wNode.SelectSingleNode("UT_SCR").InnerText)
                                        If Not wNode.SelectSingleNode("UT_PPE") Is Nothing Then wAVDCaptura.Add("UT_PPE", wNode.SelectSingleNode("UT_PPE").InnerText)
                                        If Not wNode.SelectSingleNode("UT_PPI") Is Nothing Then wAVDCaptura.Add("UT_PPI", wNode.SelectSingleNode("UT_PPI").InnerText)
                                        If Not wNode.SelectSingleNode("UT_PDI") Is Nothing Then wAVDCaptura.Add("UT_PDI", wNode.SelectSingleNode("UT_PDI").InnerText)
                                        If Not wNode.SelectSingleNode("UT_TConyu") Is Nothing Then wAVDCaptura.Add("UT_TConyu", wNode.SelectSingleNode("UT_TConyu").InnerText)
                                        If Not wNode.SelectSingleNode("UT_NTiempoVivienda") Is Nothing Then wAVDCaptura.Add("UT_NTiempoVivienda", wNode.SelectSingleNode("UT_NTiempoVivienda").InnerText)
                                        If Not wNode.SelectSingleNode("UT_TNMatricula") Is Nothing Then wAVDCaptura.Add("UT_TNMatricula", wNode.SelectSingleNode("UT_TNMatricula").InnerText)
                                        If Not wNode.SelectSingleNode("UT_CLF") Is Nothing Then wAVDCaptura.Add("UT_CLF", wNode.SelectSingleNode("UT_CLF").InnerText)
                                        If Not wNode.SelectSingleNode("UT_EXPTaxis") Is Nothing Then wAVDCaptura.Add("UT_EXPTaxis", wNode.SelectSingleNode("UT_EXPTaxis").InnerText)

                                        If Not wNode.SelectSingleNode("UT_EXPActividad") Is Nothing Then wAVDCaptura.Add("UT_EXPActividad", wNode.SelectSingleNode("UT_EXPActividad").InnerText)
                                        If Not wNode.SelectSingleNode("UT_OCTipoExp") Is Nothing Then wAVDCaptura.Add("UT_OCTipoExp", wNode.SelectSingleNode("UT_OCTipoExp").InnerText)
                                        If Not wNode.SelectSingleNode("UT_NTiempoSector") Is Nothing Then wAVDCaptura.Add("UT_NTiempoSector", wNode.SelectSingleNode("UT_NTiempoSector").InnerText)
                                        If Not wNode.SelectSingleNode("UT_OCQuienM") Is Nothing Then wAVDCaptura.Add("UT_OCQuienM", wNode.SelectSingleNode("UT_OCQuienM").InnerText)
                                        If Not wNode.SelectSingleNode("UT_TPRT") Is Nothing Then wAVDCaptura.Add("UT_TPRT", wNode.SelectSingleNode("UT_TPRT").InnerText)
                                        If Not wNode.SelectSingleNode("UT_TCOND") Is Nothing Then wAVDCaptura.Add("UT_TCOND", wNode.SelectSingleNode("UT_TCOND").InnerText)
                                        If Not wNode.SelectSingleNode("UT_TPCOND") Is Nothing Then wAVDCaptura.Add("UT_TPCOND", wNode.SelectSingleNode("UT_TPCOND").InnerText)
                                        If Not wNode.SelectSingleNode("UT_ARR") Is Nothing Then wAVDCaptura.Add("UT_ARR", wNode.SelectSingleNode("UT_ARR").InnerText)
                                        If Not wNode.SelectSingleNode("UT_GASFAM") Is Nothing Then wAVDCaptura.Add("UT_GASFAM", wNode.SelectSingleNode("UT_GASFAM").InnerText)
                                        If Not wNode.SelectSingleNode("UT_GASSOL") Is Nothing Then wAVDCaptura.Add("UT_GASSOL", wNode.SelectSingleNode("UT_GASSOL").InnerText)
                                        If Not wNode.SelectSingleNode("UT_GASFIN") Is Nothing Then wAVDCaptura.Add("UT_GASFIN", wNode.SelectSingleNode("UT_GASFIN").InnerText)
                                        If Not wNode.SelectSingleNode("UT_SEVPUB") Is Nothing Then wAVDCaptura.Add("UT_SEVPUB", wNode.SelectSingleNode("UT_SEVPUB").InnerText)
                                        If Not wNode.SelectSingleNode("UT_DESCSLD") Is Nothing Then wAVDCaptura.Add("UT_DESCSLD", wNode.SelectSingleNode("UT_DESCSLD").InnerText)
                                        If Not wNode.SelectSingleNode("UT_GASMNVN") Is Nothing Then wAVDCaptura.Add("UT_GASMNVN", wNode.SelectSingleNode("UT_GASMNVN").InnerText)
                                        If Not wNode.SelectSingleNode("UT_OTROSG") Is Nothing Then wAVDCaptura.Add("UT_OTROSG", wNode.SelectSingleNode("UT_OTROSG").InnerText)
                                        'hacerlo xml
                                        Dim wDomDin As New XmlDocument
                                        wDomDin.LoadXml("<CDINAMICAS/>")
                                        Me.captDinamicas(wAVDCaptura, wDomDin)
                                        Dim wDomResDin As New XmlDocument
                                        wDomResDin = local_ActCDinamicas(Me.gsIdKatios, wNode.SelectSingleNode("TDoc").InnerText, wNode.SelectSingleNode("NDoc").InnerText, wDomDin.OuterXml, Nothing, wNode.SelectSingleNode("PERNombres").InnerText, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If wDomResDin.DocumentElement.SelectSingleNode("ERROR").InnerText = 0 Then
                                            wError = 0
                                        Else
                                            wError = -1
                                            wMError = "Error al Grabar los valores Dinámicos"
                                            we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos" & " NDoc:" & wNDoc & " TDOc:" & wTDoc, "Personas")
                                        End If
                                    Catch ex As Exception
                                        wError = -1
                                        wMError = "Error al Grabar los valores Dinámicos"
                                        we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
                                    End Try

                                    If wError = 0 And Me.Idkatios = "sfd" Then
                                        Try
                                            'armar 
                                            Dim wXML As String = "<RESPUESTA>"
                                            Dim wDom As New XmlDocument
                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Activo1' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[1]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[1]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[1]").InnerText) & "' "
                                            wXML = wXML & " Observacion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Observacion[1]").InnerText) & "' "
                                            wXML = wXML & " />"

                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Activo2' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[2]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[2]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[2]").InnerText) & "' "
                                            wXML = wXML & " Observacion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Observacion[2]").InnerText) & "' "
                                            wXML = wXML & " />"

                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Activo3' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[3]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[3]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[3]").InnerText) & "' "
                                            wXML = wXML & " Observacion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Observacion[3]").InnerText) & "' "
                                            wXML = wXML & " />"

                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Activo4' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[4]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[4]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[4]").InnerText) & "' "
                                            wXML = wXML & " Observacion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Observacion[4]").InnerText) & "' "
                                            wXML = wXML & " />"

                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Pasivo1' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[5]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[5]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[5]").InnerText) & "' "
                                            wXML = wXML & " Observacion='' "
                                            wXML = wXML & " />"

                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Pasivo2' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[6]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[6]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[6]").InnerText) & "' "
                                            wXML = wXML & " Observacion='' "
                                            wXML = wXML & " />"

                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Pasivo3' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[7]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[7]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[7]").InnerText) & "' "
                                            wXML = wXML & " Observacion='' "
                                            wXML = wXML & " />"

                                            wXML = wXML & " <Row "
                                            wXML = wXML & " IdCaptura='Pasivo4' "
                                            wXML = wXML & " Valor='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor[8]").InnerText) & "' "
                                            wXML = wXML & " Descripcion='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Descripcion[8]").InnerText) & "' "
                                            wXML = wXML & " Valor2='" & System.Security.SecurityElement.Escape(wNode.SelectSingleNode("Valor2[8]").InnerText) & "' "
                                            wXML = wXML & " Observacion='' "
                                            wXML = wXML & " />"

                                            wXML = wXML & "</RESPUESTA>"
                                            wDom.LoadXml(wXML)
                                            Dim nn As XmlNode
                                            'hacerlo xml
                                            For Each nn In wDom.SelectNodes("/RESPUESTA/Row")
                                                If wError = 0 Then
                                                    w_Comando.Parameters.Clear()
                                                    w_Comando.CommandType = CommandType.StoredProcedure
                                                    w_Comando.CommandText = "SP_AUDINAMICAS"
                                                    wParam = w_Comando.Parameters.Add("@idKatios", SqlDbType.VarChar)
                                                    wParam.Value = Me.Idkatios
                                                    wParam = w_Comando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                                                    wParam = w_Comando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                                                    wParam = w_Comando.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                                    wParam.Value = nn.Attributes("IdCaptura").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Valor", SqlDbType.VarChar)
                                                    wParam.Value = nn.Attributes("Valor").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                                    wParam.Value = nn.Attributes("Descripcion").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Valor2", SqlDbType.VarChar)
                                                    wParam.Value = nn.Attributes("Valor2").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Observacion", SqlDbType.VarChar)
                                                    wParam.Value = nn.Attributes("Observacion").InnerText

                                                    Dim wDOMD As New XmlDocument
                                                    wDOMD = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                                                Else
                                                    wError = -1
                                                    wMError = "Error al Grabar los valores Dinámicos"
                                                    we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos" & " NDoc:" & wNDoc & " TDOc:" & wTDoc, "Personas")
                                                End If
                                                If wError = 0 AndAlso wNDom.SelectSingleNode("/PERSONA/OCUPACION") Is Nothing Then
                                                    w_Comando.Parameters.Clear()
                                                    w_Comando.CommandType = CommandType.StoredProcedure
                                                    w_Comando.CommandText = "SP_AUOcupacion"
                                                    wParam = w_Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                                    wParam.Value = Me.Idkatios
                                                    wParam = w_Comando.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("TDoc").InnerText
                                                    wParam = w_Comando.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("NDoc").InnerText
                                                    wParam = w_Comando.Parameters.Add("@TipoOcupacion", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("TipoOcupacion").InnerText
                                                    wParam = w_Comando.Parameters.Add("@Actividad", SqlDbType.VarChar)
                                                    wParam.Value = "00"
                                                    wParam = w_Comando.Parameters.Add("@Empresa", SqlDbType.VarChar)
                                                    wParam.Value = ""
                                                    wParam = w_Comando.Parameters.Add("@Cargo", SqlDbType.VarChar)
                                                    wParam.Value = ""
                                                    wParam = w_Comando.Parameters.Add("@FechaIngreso", SqlDbType.Date)
                                                    wParam.Value = DateTime.MinValue
                                                    wParam = w_Comando.Parameters.Add("@EmailEmpresa", SqlDbType.VarChar)
                                                    wParam.Value = ""
                                                    wParam = w_Comando.Parameters.Add("@Profesion", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("Profesion").InnerText
                                                    wParam = w_Comando.Parameters.Add("@NivelEducacion", SqlDbType.VarChar)
                                                    wParam.Value = wNode.SelectSingleNode("NivelEducacion").InnerText
                                                    Dim wDOMO As New XmlDocument
                                                    wDOMO = wSQL1.sql_SeleccionRegistrosXMLExplicitCO(w_Comando, wError, wDescrip)
                                                ElseIf Not wError = 0 Then
                                                    wError = -1
                                                    wMError = "Error al Grabar los valores de PContratos"
                                                    we7Trace.GetInstance.escribir(1, "Error al Grabar los valores de PContratos" & " NDoc:" & wNDoc & " TDOc:" & wTDoc, "Personas")
                                                End If
                                            Next
                                        Catch ex As Exception
                                            wError = -1
                                            wMError = "Error al Grabar los valores Dinámicos"
                                            we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos NDoc:" & wNDoc & " TDOc:" & wTDoc & " Error:" & ex.Message, "Personas")
                                        End Try

                                    End If

                                End If
                            End If

                        End If


                    End If

                End If
            End If
        End If
        If wError = 0 Then
            w_Comando.Transaction.Commit()
            wSQL.closeConnection()
            wResult = New XmlDocument
            wResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TAREA EXITOSA</DESCRIPCION></RESPUESTA>")
            we7Trace.GetInstance.escribir(1, "Termino Migración de: " & wNode.SelectSingleNode("NDoc").InnerText, "Personas")
            we7Trace.GetInstance.escribir(1, "No de Personas migradas: " & noPersonas, "Personas")
        Else
            w_Comando.Transaction.Rollback()
            wSQL.closeConnection()
            wResult = New XmlDocument
            wResult.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE PERSONAS " & wMError & "</DESCRIPCION></RESPUESTA>")
            we7Trace.GetInstance.escribir(1, "Termino con errores ERROR MIGRACIÓN DE PERSONAS " & wNode.SelectSingleNode("NDoc").InnerText, "Personas")
        End If
        Return wResult
    End Function


End Class
