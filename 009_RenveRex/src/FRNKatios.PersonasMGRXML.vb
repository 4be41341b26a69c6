Imports System.Data.SqlClient
Imports System.Xml
Imports PrisaDex
Imports Trace
Partial Public Class FRNKatios
    Public Function personasMGRXML(ByVal xNodePersonasL As String, ByVal noPersonas As Integer) As XmlDocument
        Dim mRta As Long
        Dim mMsg As String
        Dim mXMLProcesa As New XmlDocument

        Dim mGSQL As New GSQL(gsConexion)

        Dim mGSQLc As New GSQL(gsConexion)

        Dim mSqlCmd As SqlCommand
        Dim xCampos As SqlParameter = New SqlParameter
        Dim msError As String = ""
        Dim mXMLPersona As New XmlDocument
        mXMLPersona.LoadXml(xNodePersonasL)
        Dim NodoDatosGeneral As XmlNode = mXMLPersona.SelectSingleNode("/PERSONA/GENERALES")

        we7Trace.GetInstance.escribir(
               we7Trace.Nivel.Informacion,
               "Inicio Migración de: " & NodoDatosGeneral.SelectSingleNode("NDoc").InnerText,
                "Personas")
        mSqlCmd = mGSQL.crearTransaccion(mRta, mMsg)
        If mSqlCmd Is Nothing Then
            mGSQL.closeConnection()
            mXMLProcesa.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE PERSONAS Error al crear la transacción</DESCRIPCION></RESPUESTA>")
            Return mXMLProcesa
        End If
        Try
            If NodoDatosGeneral.HasChildNodes Then
                mSqlCmd.Parameters.Clear()
                mSqlCmd.CommandType = CommandType.StoredProcedure
                mSqlCmd.CommandText = "SP_AUPersonasMGR"
                xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                xCampos.Value = Idkatios

                xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                xCampos = mSqlCmd.Parameters.Add("@Nombres", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("Nombres").InnerText
                xCampos = mSqlCmd.Parameters.Add("@Clave", SqlDbType.VarChar)
                xCampos.Value = Right(Trim(NodoDatosGeneral.SelectSingleNode("TDoc").InnerText + NodoDatosGeneral.SelectSingleNode("NDoc").InnerText), 4)
                xCampos = mSqlCmd.Parameters.Add("@Email", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("Email").InnerText
                xCampos = mSqlCmd.Parameters.Add("@FechaInscripcion", SqlDbType.Date)
                If IsDate(NodoDatosGeneral.SelectSingleNode("FechaInscripcion").InnerText) Then
                    xCampos.Value = CDate(NodoDatosGeneral.SelectSingleNode("FechaInscripcion").InnerText)
                Else
                    xCampos.Value = Date.MinValue
                End If

                xCampos = mSqlCmd.Parameters.Add("@IdKey", SqlDbType.VarChar)
                xCampos.Value = Left(NodoDatosGeneral.SelectSingleNode("NDoc").InnerText, 1) & Format(Now, "MMddsmh")

                xCampos = mSqlCmd.Parameters.Add("@PERDocDane", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("PERDocDane") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERDocDane").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@Estado", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Estado") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Estado").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@PERIdUsuarioValidado", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("PERIdUsuarioValidado") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERIdUsuarioValidado").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@RecibirInformacion", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("RecibirInformacion") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("RecibirInformacion").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@Perfil", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Perfil") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Perfil").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Tipo") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Tipo").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@IdTercero", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("IdTercero") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("IdTercero").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@Procesos", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Procesos") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Procesos").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@PERFechaExpedicion", SqlDbType.Date)
                If IsDate(NodoDatosGeneral.SelectSingleNode("PERFechaExpedicion").InnerText) Then
                    xCampos.Value = CDate(NodoDatosGeneral.SelectSingleNode("PERFechaExpedicion").InnerText)
                Else
                    xCampos.Value = Date.MinValue
                End If

                xCampos = mSqlCmd.Parameters.Add("@CALIFICACION", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("CALIFICACION") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("CALIFICACION").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@Calificacion1", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Calificacion1") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Calificacion1").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@Calificacion2", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Calificacion2") Is Nothing Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Calificacion2").InnerText
                Else
                    xCampos.Value = ""
                End If

                xCampos = mSqlCmd.Parameters.Add("@TipoPersona", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("TipoPersona").InnerText

                xCampos = mSqlCmd.Parameters.Add("@Celular", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("Celular").InnerText

                xCampos = mSqlCmd.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar)
                xCampos.Value = ""


                Dim mXMLPersonas As New XmlDocument
                mXMLPersonas = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)

            Else
                mRta = -1
                msError = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                we7Trace.GetInstance.escribir(
              we7Trace.Nivel.Informacion,
               "Error al Grabar el tabla Personas, No tiene información Fundamental",
                "Personas")
            End If
        Catch ex As Exception
            mRta = -1
            msError = "Error al Grabar el tabla Personas"
            we7Trace.GetInstance.escribir(
             we7Trace.Nivel.Informacion,
              "Error al Grabar el tabla Personas, No tiene información Fundamental",
               "Personas")
        End Try
        If mRta = 0 Then
            Dim NodoContratos As XmlNode = mXMLPersona.SelectSingleNode("/PERSONA/CONTRATOS")
            Try
                If Not NodoContratos Is Nothing AndAlso NodoContratos.HasChildNodes Then

                    mSqlCmd.Parameters.Clear()
                    mSqlCmd.CommandType = CommandType.StoredProcedure
                    mSqlCmd.CommandText = "SP_AUOcupacion"
                    xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    xCampos.Value = Idkatios

                    xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@TipoOcupacion", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("TipoOcupacion").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@Actividad", SqlDbType.VarChar)
                    xCampos.Value = "00"
                    xCampos = mSqlCmd.Parameters.Add("@Empresa", SqlDbType.VarChar)
                    xCampos.Value = NodoContratos.SelectSingleNode("PCNombreEmpresa").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@Cargo", SqlDbType.VarChar)
                    xCampos.Value = NodoContratos.SelectSingleNode("PCCargo").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@FechaIngreso", SqlDbType.Date)
                    If IsDate(NodoContratos.SelectSingleNode("PCFechaIngreso").InnerText) Then
                        xCampos.Value = NodoContratos.SelectSingleNode("PCFechaIngreso").InnerText
                    Else
                        xCampos.Value = Date.MinValue
                    End If


                    xCampos = mSqlCmd.Parameters.Add("@EmailEmpresa", SqlDbType.VarChar)
                    xCampos.Value = NodoContratos.SelectSingleNode("PCEmail").InnerText

                    xCampos = mSqlCmd.Parameters.Add("@Profesion", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Profesion").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@NivelEducacion", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("NivelEducacion").InnerText
                    Dim mXMLContrato1 As New XmlDocument
                    mXMLContrato1 = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)


                End If
            Catch ex As Exception
                mRta = -1
                msError = "Error al Grabar el tabla Contratos"
                we7Trace.GetInstance.escribir(
                    we7Trace.Nivel.Informacion,
                    "Error al Grabar el tabla Contratos",
                    "Personas")

            End Try
        End If

        If mRta = 0 Then
            'Ingresar la información financiera
            Try
                mSqlCmd.Parameters.Clear()
                mSqlCmd.CommandType = CommandType.StoredProcedure
                mSqlCmd.CommandText = "SP_AUFinanciero"
                xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                xCampos.Value = Idkatios

                xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                xCampos = mSqlCmd.Parameters.Add("@Ingresos", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Ingresos") Is Nothing AndAlso IsNumeric(NodoDatosGeneral.SelectSingleNode("Ingresos").InnerText) Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Ingresos").InnerText
                Else
                    xCampos.Value = 0
                End If

                xCampos = mSqlCmd.Parameters.Add("@Gastos", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Gastos") Is Nothing AndAlso IsNumeric(NodoDatosGeneral.SelectSingleNode("Gastos").InnerText) Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Gastos").InnerText
                Else
                    xCampos.Value = 0
                End If

                xCampos = mSqlCmd.Parameters.Add("@Activos", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Activos") Is Nothing AndAlso IsNumeric(NodoDatosGeneral.SelectSingleNode("Activos").InnerText) Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Activos").InnerText
                Else
                    xCampos.Value = 0
                End If

                xCampos = mSqlCmd.Parameters.Add("@Pasivos", SqlDbType.VarChar)
                If Not NodoDatosGeneral.SelectSingleNode("Pasivos") Is Nothing AndAlso IsNumeric(NodoDatosGeneral.SelectSingleNode("Pasivos").InnerText) Then
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("Pasivos").InnerText
                Else
                    xCampos.Value = 0
                End If

                Dim mXMLFinan As New XmlDocument
                mXMLFinan = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)
            Catch ex As Exception
                mRta = -1
                msError = "Error al Grabar el tabla Financiera"
                we7Trace.GetInstance.escribir(
                    we7Trace.Nivel.Informacion,
                    "Error al Grabar el tabla Financiera",
                      "Personas")
            End Try

        End If
        If mRta = 0 Then
            If NodoDatosGeneral.SelectSingleNode("TDoc").InnerText = "1" Or NodoDatosGeneral.SelectSingleNode("TDoc").InnerText = "2" Then
                Dim mXMLPNatural As XmlDocument
                Try
                    mSqlCmd.Parameters.Clear()
                    mSqlCmd.CommandType = CommandType.StoredProcedure
                    mSqlCmd.CommandText = "SP_AUPNGeneral"
                    xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    xCampos.Value = Idkatios
                    xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERNombres", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERNombres").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERApellidos", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERApellidos").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PEREstadoCivil", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PEREstadoCivil").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERFechaNacimiento", SqlDbType.Date)
                    If IsDate(NodoDatosGeneral.SelectSingleNode("PERFechaNacimiento").InnerText) Then
                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERFechaNacimiento").InnerText
                    Else : xCampos.Value = Date.MinValue
                    End If

                    xCampos = mSqlCmd.Parameters.Add("@PERSexo", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERSexo").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERNacionalidad", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERNacionalidad").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERLugarNacimiento", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERLugarNacimiento").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PEREmailConyige", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PEREmailConyige").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERNdocCYG", SqlDbType.VarChar)
                    If Not NodoDatosGeneral.SelectSingleNode("PERNdocCYG") Is Nothing Then
                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERNdocCYG").InnerText
                    Else : xCampos.Value = ""
                    End If

                    xCampos = mSqlCmd.Parameters.Add("@PERTVivienda", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERTVivienda").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERNTdocCYG", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERNTdocCYG").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERDocCiudad", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERDocCiudad").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PEREstrato", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("PEREstrato").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@PERNombre1", SqlDbType.VarChar)
                    If Not NodoDatosGeneral.SelectSingleNode("PERNombre1") Is Nothing Then
                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERNombre1").InnerText
                    Else : xCampos.Value = ""
                    End If

                    xCampos = mSqlCmd.Parameters.Add("@PERNombre2", SqlDbType.VarChar)
                    If Not NodoDatosGeneral.SelectSingleNode("PERNombre2") Is Nothing Then
                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERNombre2").InnerText
                    Else : xCampos.Value = ""
                    End If
                    xCampos = mSqlCmd.Parameters.Add("@PERApellido1", SqlDbType.VarChar)
                    If Not NodoDatosGeneral.SelectSingleNode("PERApellido1") Is Nothing Then
                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERApellido1").InnerText
                    Else : xCampos.Value = ""
                    End If
                    xCampos = mSqlCmd.Parameters.Add("@PERApellido2", SqlDbType.VarChar)
                    If Not NodoDatosGeneral.SelectSingleNode("PERApellido2") Is Nothing Then
                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("PERApellido2").InnerText
                    Else : xCampos.Value = ""
                    End If
                    xCampos = mSqlCmd.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar)
                    xCampos.Value = ""

                    mXMLPNatural = New XmlDocument
                    mXMLPNatural = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)
                Catch ex As Exception
                    mRta = -1
                    msError = "Error al Grabar el tabla Persona Natural"
                    we7Trace.GetInstance.escribir(
                         we7Trace.Nivel.Informacion,
                        "Error al Grabar el tabla Persona Natural",
                        "Personas")
                End Try

            Else
                Dim mXMLPJuridica As XmlDocument
                Try
                    mSqlCmd.Parameters.Clear()
                    mSqlCmd.CommandType = CommandType.StoredProcedure
                    mSqlCmd.CommandText = "SP_AUPJGeneral"
                    xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    xCampos.Value = Idkatios

                    xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                    xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText

                    mXMLPJuridica = New XmlDocument
                    mXMLPJuridica = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)
                Catch ex As Exception
                    mRta = -1
                    msError = "Error al Grabar el tabla Persona Juridica"
                    we7Trace.GetInstance.escribir(
                         we7Trace.Nivel.Informacion,
                        "Error al Grabar el tabla Persona Juridica",
                        "Personas")

                End Try
            End If
            If mRta = 0 Then
                Try
                    If Not mXMLPersona.SelectNodes("/PERSONA/DIRECCIONES") Is Nothing Then
                        For Each NodoDirecciones As XmlNode In mXMLPersona.SelectNodes("/PERSONA/DIRECCIONES")
                            If Not NodoDirecciones Is Nothing AndAlso NodoDirecciones.HasChildNodes Then
                                If mRta = 0 Then
                                    mSqlCmd.Parameters.Clear()
                                    mSqlCmd.CommandType = CommandType.StoredProcedure
                                    mSqlCmd.CommandText = "SP_AUDirecciones"
                                    xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                    xCampos.Value = Idkatios

                                    xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                    xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@TDIRECCION", SqlDbType.VarChar)
                                    xCampos.Value = NodoDirecciones.SelectSingleNode("TDireccion").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@LINEA1", SqlDbType.VarChar)
                                    xCampos.Value = NodoDirecciones.SelectSingleNode("Linea1").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@LINEA2", SqlDbType.VarChar)
                                    xCampos.Value = NodoDirecciones.SelectSingleNode("Linea2").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@CODPAIS", SqlDbType.VarChar)
                                    xCampos.Value = NodoDirecciones.SelectSingleNode("CodPais").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@CODCIUDAD", SqlDbType.VarChar)
                                    xCampos.Value = ""
                                    xCampos = mSqlCmd.Parameters.Add("@CODDANE", SqlDbType.VarChar)
                                    xCampos.Value = NodoDirecciones.SelectSingleNode("CodDane").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@CODESTADO", SqlDbType.VarChar)
                                    xCampos.Value = ""
                                    xCampos = mSqlCmd.Parameters.Add("@TELEFONO", SqlDbType.VarChar)
                                    xCampos.Value = NodoDirecciones.SelectSingleNode("Telefono").InnerText
                                    xCampos = mSqlCmd.Parameters.Add("@CONTRATO", SqlDbType.Int)
                                    xCampos.Value = 1
                                    xCampos = mSqlCmd.Parameters.Add("@Barrio", SqlDbType.VarChar)
                                    xCampos.Value = NodoDirecciones.SelectSingleNode("Linea2").InnerText
                                    Dim mXMLDirecciones As New XmlDocument
                                    mXMLDirecciones = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)
                                Else
                                    mRta = -1
                                    msError = "Error al Grabar el tabla Direcciones"
                                    we7Trace.GetInstance.escribir(
                                       we7Trace.Nivel.Informacion,
                                       "Error al Grabar el tabla Direcciones",
                                      "Personas")
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    mRta = -1
                    msError = "Error al Grabar el tabla Direcciones"
                End Try

                If mRta = 0 Then
                    Try
                        If Not mXMLPersona.SelectNodes("/PERSONA/PCCONTRATOS") Is Nothing Then

                            For Each NodoPCContratos As XmlNode In mXMLPersona.SelectNodes("/PERSONA/PCCONTRATOS/PCCONTRATO")
                                If Not NodoPCContratos Is Nothing AndAlso NodoPCContratos.HasChildNodes Then
                                    If mRta = 0 Then
                                        mSqlCmd.Parameters.Clear()
                                        mSqlCmd.CommandType = CommandType.StoredProcedure
                                        mSqlCmd.CommandText = "SP_AUcontratos"
                                        xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                        xCampos.Value = Idkatios

                                        xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@PCmAIL", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCEmail") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCEmail").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCNoContrato", SqlDbType.Decimal)
                                        If Not NodoPCContratos.SelectSingleNode("PCNoContrato") Is Nothing AndAlso IsNumeric(NodoPCContratos.SelectSingleNode("PCNoContrato").InnerText) Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCNoContrato").InnerText
                                        Else : xCampos.Value = 0
                                        End If

                                        xCampos = mSqlCmd.Parameters.Add("@PCTDocEmpresa", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCTDocEmpresa") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCTDocEmpresa").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCNDocEmpresa", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCNDocEmpresa") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCNDocEmpresa").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCNombreEmpresa", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCNombreEmpresa") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCNombreEmpresa").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCTipoContrato", SqlDbType.Int)
                                        If Not NodoPCContratos.SelectSingleNode("PCTipoContrato") Is Nothing AndAlso IsNumeric(NodoPCContratos.SelectSingleNode("PCTipoContrato").InnerText) Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCTipoContrato").InnerText
                                        Else : xCampos.Value = 0
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCCargo", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCCargo") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCCargo").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        If Not NodoPCContratos.SelectSingleNode("PCFechaIngreso") Is Nothing AndAlso IsDate(NodoPCContratos.SelectSingleNode("PCFechaIngreso").InnerText) Then
                                            xCampos = mSqlCmd.Parameters.Add("@PCFechaIngreso", SqlDbType.Date)
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCFechaIngreso").InnerText
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCEscalafonNivel1", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCEscalafonNivel1") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCEscalafonNivel1").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCEscalafonNivel2", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCEscalafonNivel2") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCEscalafonNivel2").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCTotalIngresos", SqlDbType.Decimal)
                                        If Not NodoPCContratos.SelectSingleNode("PCTotalIngresos") Is Nothing AndAlso IsNumeric(NodoPCContratos.SelectSingleNode("PCTotalIngresos").InnerText) Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCTotalIngresos").InnerText
                                        Else : xCampos.Value = 0
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCTotalDeducciones", SqlDbType.Decimal)
                                        If Not NodoPCContratos.SelectSingleNode("PCTotalDeducciones") Is Nothing AndAlso IsNumeric(NodoPCContratos.SelectSingleNode("PCTotalDeducciones").InnerText) Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCTotalDeducciones").InnerText
                                        Else : xCampos.Value = 0
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCEstado", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCEstado") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCEstado").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCTipo1", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCTipo1") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCTipo1").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCTipo2", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCTipo2") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCTipo2").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCObservacion", SqlDbType.VarChar)
                                        If Not NodoPCContratos.SelectSingleNode("PCObservaciones") Is Nothing Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCObservaciones").InnerText
                                        Else : xCampos.Value = ""
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@PCPagaduria", SqlDbType.Int)
                                        If Not NodoPCContratos.SelectSingleNode("PCPagaduria") Is Nothing AndAlso IsNumeric(NodoPCContratos.SelectSingleNode("PCPagaduria").InnerText) Then
                                            xCampos.Value = NodoPCContratos.SelectSingleNode("PCPagaduria").InnerText
                                        Else : xCampos.Value = 0
                                        End If

                                        Dim mXMLContratos As New XmlDocument

                                        mXMLContratos = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)

                                    Else
                                        mRta = -1
                                        msError = "Error al Grabar el tabla Contratos"
                                        we7Trace.GetInstance.escribir(
                                            we7Trace.Nivel.Informacion,
                                            "Error al Grabar el tabla Contratos",
                                             "Personas")
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        mRta = -1
                        msError = "Error al Grabar el tabla Contratos"
                    End Try
                End If
                If mRta = 0 Then
                    Try
                        If Not mXMLPersona.SelectNodes("/PERSONA/REFERENCIAS") Is Nothing Then
                            For Each NodoReferencia As XmlNode In mXMLPersona.SelectNodes("/PERSONA/REFERENCIAS")

                                If Not NodoReferencia Is Nothing AndAlso NodoReferencia.HasChildNodes Then
                                    If mRta = 0 Then
                                        mSqlCmd.Parameters.Clear()
                                        mSqlCmd.CommandType = CommandType.StoredProcedure
                                        mSqlCmd.CommandText = "SP_AUReferencia"
                                        xCampos = mSqlCmd.Parameters.Add("@idKatios", SqlDbType.VarChar)
                                        xCampos.Value = Idkatios

                                        xCampos = mSqlCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@IdKey", SqlDbType.VarChar)
                                        xCampos.Value = Left(NodoReferencia.SelectSingleNode("NDoc").InnerText, 1) & Format(Now, "MMddsmh")

                                        xCampos = mSqlCmd.Parameters.Add("@CelularReferencia", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("CelularReferencia").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@FechaSolicitud", SqlDbType.Date)
                                        xCampos.Value = Date.MinValue
                                        xCampos = mSqlCmd.Parameters.Add("@Nombre", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Nombre").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Obsv1", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Obsv1").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Obsv2", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Obsv2").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Telefono", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Telefono").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Parentezco", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Parentezco").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@TiempoConocer", SqlDbType.Int)
                                        If IsNumeric(NodoReferencia.SelectSingleNode("TiempoConocer").InnerText) Then
                                            xCampos.Value = NodoReferencia.SelectSingleNode("TiempoConocer").InnerText
                                        Else : xCampos.Value = 0
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@Actividad", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Actividad").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Email", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("EMail").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Ciudad", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Ciudad").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@TipoReferencia", SqlDbType.Int)
                                        If IsNumeric(NodoReferencia.SelectSingleNode("TipoReferencia").InnerText) Then
                                            xCampos.Value = NodoReferencia.SelectSingleNode("TipoReferencia").InnerText
                                        Else : xCampos.Value = 0
                                        End If
                                        xCampos = mSqlCmd.Parameters.Add("@Direccion", SqlDbType.VarChar)
                                        xCampos.Value = NodoReferencia.SelectSingleNode("Direccion").InnerText

                                        Dim mXMLReferencia As New XmlDocument
                                        mXMLReferencia = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)


                                    End If
                                End If
                            Next
                        End If

                    Catch ex As Exception
                        mRta = -1
                        msError = "Error al Grabar el tabla Referencias"
                        we7Trace.GetInstance.escribir(
                            we7Trace.Nivel.Informacion,
                            "Error al Grabar el tabla Referencias",
                              "Personas")
                    End Try
                    If mRta = 0 And Idkatios = "sfd" Then 'Zona Niveles Dinámicos
                        Try
                            Dim dictCapturas As New Dictionary(Of String, String)
                            dictCapturas.Add("PEREstrato", NodoDatosGeneral.SelectSingleNode("PEREstrato").InnerText)
                            dictCapturas.Add("UT_CTipoCasa2", NodoDatosGeneral.SelectSingleNode("UT_CTipoCasa2").InnerText)  'Tematica de la Casa
                            dictCapturas.Add("UT_SAfectacionF", NodoDatosGeneral.SelectSingleNode("UT_SAfectacionF").InnerText) 'Afectada por patrimonio de familia si no
                            dictCapturas.Add("UT_THipotecaFavor", NodoDatosGeneral.SelectSingleNode("UT_THipotecaFavor").InnerText) 'Tematica de la Casa
                            dictCapturas.Add("UT_ARRGAS", NodoDatosGeneral.SelectSingleNode("UT_ARRGAS").InnerText) 'Arrendamiento solo si
                            dictCapturas.Add("UT_NHij", NodoDatosGeneral.SelectSingleNode("UT_NHij").InnerText) 'No de Hjos del Cliente
                            dictCapturas.Add("UT_PersonasCargo", NodoDatosGeneral.SelectSingleNode("UT_PersonasCargo").InnerText) 'No de Personas a Cargo
                            dictCapturas.Add("UT_CTipo", NodoDatosGeneral.SelectSingleNode("UT_CTipo").InnerText) 'Tipo de Contrato
                            dictCapturas.Add("UT_EXPATaxis", NodoDatosGeneral.SelectSingleNode("UT_EXPATaxis").InnerText) 'Años en la taxis
                            dictCapturas.Add("UT_SUELDO", NodoDatosGeneral.SelectSingleNode("UT_SUELDO").InnerText) 'Sueldo
                            dictCapturas.Add("UT_HON", NodoDatosGeneral.SelectSingleNode("UT_HON").InnerText) 'Honorario Profesional
                            dictCapturas.Add("UT_INGFUT", NodoDatosGeneral.SelectSingleNode("UT_INGFUT").InnerText) ''Ingreso Futuro Proveniente
                            dictCapturas.Add("UT_OTROSING", NodoDatosGeneral.SelectSingleNode("UT_OTROSING").InnerText) 'Otros ingresos
                            dictCapturas.Add("UT_CALIFCR", NodoDatosGeneral.SelectSingleNode("UT_CALIFCR").InnerText) 'California Crediticia
                            dictCapturas.Add("UT_NMORAS", NodoDatosGeneral.SelectSingleNode("UT_NMORAS").InnerText) 'Numeros de Moas obligaciones pendientes
                            dictCapturas.Add("UT_DMORA", NodoDatosGeneral.SelectSingleNode("UT_DMORA").InnerText) 'Descripcion de mora en obligaciones
                            dictCapturas.Add("UT_OCActSector", NodoDatosGeneral.SelectSingleNode("UT_OCActSector").InnerText) 'Tiempo de Actividad Sector Minero
                            dictCapturas.Add("UT_SCR", NodoDatosGeneral.SelectSingleNode("UT_SCR").InnerText) 'Sin Centrales de Riesgo
                            dictCapturas.Add("UT_PPE", NodoDatosGeneral.SelectSingleNode("UT_PPE").InnerText) 'PPE
                            dictCapturas.Add("UT_PPI", NodoDatosGeneral.SelectSingleNode("UT_PPI").InnerText) 'PPI
                            dictCapturas.Add("UT_PDI", NodoDatosGeneral.SelectSingleNode("UT_PDI").InnerText) 'PDI
                            dictCapturas.Add("UT_TConyu", NodoDatosGeneral.SelectSingleNode("UT_TConyu").InnerText) 'Tematicas de la conyugue
                            dictCapturas.Add("UT_NTiempoVivienda", NodoDatosGeneral.SelectSingleNode("UT_NTiempoVivienda").InnerText) 'Años de Vivencia
                            dictCapturas.Add("UT_TNMatricula", NodoDatosGeneral.SelectSingleNode("UT_TNMatricula").InnerText) 'Taxis a nombre de quien esta la matricula
                            dictCapturas.Add("UT_CLF", NodoDatosGeneral.SelectSingleNode("UT_CLF").InnerText) 'CLF Carta laboral de Vicepresidencia 
                            dictCapturas.Add("UT_EXPTaxis", NodoDatosGeneral.SelectSingleNode("UT_EXPTaxis").InnerText) ' Tiene Experiencia Taxis
                            dictCapturas.Add("UT_EXPActividad", NodoDatosGeneral.SelectSingleNode("UT_EXPActividad").InnerText) 'Tiene Experiencia en la actividad
                            dictCapturas.Add("UT_OCTipoExp", NodoDatosGeneral.SelectSingleNode("UT_OCTipoExp").InnerText) 'Experiencia  casa propia de experiencia
                            dictCapturas.Add("UT_NTiempoSector", NodoDatosGeneral.SelectSingleNode("UT_NTiempoSector").InnerText) 'Años de Trtabajo Estable
                            dictCapturas.Add("UT_OCQuienM", NodoDatosGeneral.SelectSingleNode("UT_OCQuienM").InnerText) 'Quien Maneja el vehiculo
                            dictCapturas.Add("UT_TPRT", NodoDatosGeneral.SelectSingleNode("UT_TPRT").InnerText) 'Se encuentra pensionado revise el tipo de carta
                            dictCapturas.Add("UT_TCOND", NodoDatosGeneral.SelectSingleNode("UT_TCOND").InnerText) 'Cuenta Conduce
                            dictCapturas.Add("UT_TPCOND", NodoDatosGeneral.SelectSingleNode("UT_TPCOND").InnerText) 'Cuenta Pareja conduce
                            dictCapturas.Add("UT_ARR", NodoDatosGeneral.SelectSingleNode("UT_ARR").InnerText) 'Arrendamiento
                            dictCapturas.Add("UT_GASFAM", NodoDatosGeneral.SelectSingleNode("UT_GASFAM").InnerText) 'Gastos Familiares
                            dictCapturas.Add("UT_GASSOL", NodoDatosGeneral.SelectSingleNode("UT_GASSOL").InnerText) 'Gastos Sostenimiento
                            dictCapturas.Add("UT_GASFIN", NodoDatosGeneral.SelectSingleNode("UT_GASFIN").InnerText) 'Gastos Financieros
                            dictCapturas.Add("UT_SEVPUB", NodoDatosGeneral.SelectSingleNode("UT_SEVPUB").InnerText) 'Servicios Publicos
                            dictCapturas.Add("UT_DESCSLD", NodoDatosGeneral.SelectSingleNode("UT_DESCSLD").InnerText) 'Descuentos de Sueldo
                            dictCapturas.Add("UT_GASMNVN", NodoDatosGeneral.SelectSingleNode("UT_GASMNVN").InnerText) 'Gastos de Manutencion No vigencia Noazon
                            dictCapturas.Add("UT_OTROSG", NodoDatosGeneral.SelectSingleNode("UT_OTROSG").InnerText) 'Otros Gastos

                            Dim strCaptura As String = "<CDINAMICAS/>"
                            Dim pXMLCDinamicas As New Xml.XmlDocument
                            pXMLCDinamicas.LoadXml(strCaptura)
                            captDinamicas(dictCapturas, pXMLCDinamicas)
                            Dim mXMLCDRespuesta As New Xml.XmlDocument

                            mXMLCDRespuesta = local_ActCDinamicas(gsIdKatios,
                            NodoDatosGeneral.SelectSingleNode("TDoc").InnerText,
                            NodoDatosGeneral.SelectSingleNode("NDoc").InnerText,
                            pXMLCDinamicas.OuterXml,
                            Nothing,
                            NodoDatosGeneral.SelectSingleNode("PERNombres").InnerText,
                            Nothing, Nothing, Nothing, Nothing, Nothing)

                            If CDbl(mXMLCDRespuesta.DocumentElement.SelectSingleNode("ERROR").InnerText) = 0 Then
                                mRta = 0
                            Else
                                mRta = -1
                                msError = "Error al Grabar los valores Dinámicos"
                                we7Trace.GetInstance.escribir(
                                  we7Trace.Nivel.Informacion,
                                  "Error al Grabar los valores Dinámicos",
                                  "Personas")
                            End If
                        Catch ex As Exception
                            mRta = -1
                            msError = "Error al Grabar los valores Dinámicos"
                        End Try
                        If mRta = 0 And Idkatios = "sfd" Then 'Zona Niveles Dinámicos
                            Try
                                Dim msCapturas As String = "<RESPUESTA>"
                                Dim pXMLCD As New Xml.XmlDocument

                                'ACTIVOS
                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Activo1' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[1]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[1]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[1]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Observacion[1]").InnerText) & "' "
                                msCapturas = msCapturas & " />"

                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Activo2' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[2]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[2]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[2]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Observacion[2]").InnerText) & "' "
                                msCapturas = msCapturas & " />"

                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Activo3' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[3]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[3]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[3]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Observacion[3]").InnerText) & "' "
                                msCapturas = msCapturas & " />"

                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Activo4' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[4]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[4]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[4]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Observacion[4]").InnerText) & "' "
                                msCapturas = msCapturas & " />"


                                'PASIVOS
                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Pasivo1' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[5]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[5]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[5]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='' "
                                msCapturas = msCapturas & " />"

                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Pasivo2' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[6]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[6]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[6]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='' "
                                msCapturas = msCapturas & " />"

                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Pasivo3' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[7]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[7]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[7]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='' "
                                msCapturas = msCapturas & " />"

                                msCapturas = msCapturas & " <Row "
                                msCapturas = msCapturas & " IdCaptura='Pasivo4' "
                                msCapturas = msCapturas & " Valor='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor[8]").InnerText) & "' "
                                msCapturas = msCapturas & " Descripcion='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Descripcion[8]").InnerText) & "' "
                                msCapturas = msCapturas & " Valor2='" & System.Security.SecurityElement.Escape(NodoDatosGeneral.SelectSingleNode("Valor2[8]").InnerText) & "' "
                                msCapturas = msCapturas & " Observacion='' "
                                msCapturas = msCapturas & " />"


                                msCapturas = msCapturas & "</RESPUESTA>"
                                pXMLCD.LoadXml(msCapturas)
                                Dim bOcupacion As Boolean = mXMLPersona.SelectSingleNode("/PERSONA/CONTRATOS") Is Nothing OrElse Not mXMLPersona.SelectSingleNode("/PERSONA/CONTRATOS").HasChildNodes

                                For Each NodoDinamicas As XmlNode In pXMLCD.SelectNodes("/RESPUESTA/Row")
                                    If mRta = 0 Then
                                        mSqlCmd.Parameters.Clear()
                                        mSqlCmd.CommandType = CommandType.StoredProcedure
                                        mSqlCmd.CommandText = "SP_AUDINAMICAS"

                                        xCampos = mSqlCmd.Parameters.Add("@idKatios", SqlDbType.VarChar)
                                        xCampos.Value = Idkatios

                                        xCampos = mSqlCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                        xCampos.Value = NodoDinamicas.Attributes("IdCaptura").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Valor", SqlDbType.VarChar)
                                        xCampos.Value = NodoDinamicas.Attributes("Valor").InnerText

                                        xCampos = mSqlCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                        xCampos.Value = NodoDinamicas.Attributes("Descripcion").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Valor2", SqlDbType.VarChar)
                                        xCampos.Value = NodoDinamicas.Attributes("Valor2").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Observacion", SqlDbType.VarChar)
                                        xCampos.Value = NodoDinamicas.Attributes("Observacion").InnerText

                                        Dim mXMLDinamicas As New XmlDocument
                                        mXMLDinamicas = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)
                                    Else
                                        mRta = -1
                                        msError = "Error al Grabar los valores Dinámicos"
                                        we7Trace.GetInstance.escribir(
                                           we7Trace.Nivel.Informacion,
                                           "Error al Grabar los valores Dinámicos",
                                           "Personas")
                                    End If
                                    If mRta = 0 AndAlso bOcupacion Then
                                        mSqlCmd.Parameters.Clear()
                                        mSqlCmd.CommandType = CommandType.StoredProcedure
                                        mSqlCmd.CommandText = "SP_AUOcupacion"
                                        xCampos = mSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                        xCampos.Value = Idkatios

                                        xCampos = mSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("TDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("NDoc").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@TipoOcupacion", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("TipoOcupacion").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@Actividad", SqlDbType.VarChar)
                                        xCampos.Value = "00"
                                        xCampos = mSqlCmd.Parameters.Add("@Empresa", SqlDbType.VarChar)
                                        xCampos.Value = ""
                                        xCampos = mSqlCmd.Parameters.Add("@Cargo", SqlDbType.VarChar)
                                        xCampos.Value = ""
                                        xCampos = mSqlCmd.Parameters.Add("@FechaIngreso", SqlDbType.Date)
                                        xCampos.Value = Date.MinValue
                                        xCampos = mSqlCmd.Parameters.Add("@EmailEmpresa", SqlDbType.VarChar)
                                        xCampos.Value = ""
                                        xCampos = mSqlCmd.Parameters.Add("@Profesion", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("Profesion").InnerText
                                        xCampos = mSqlCmd.Parameters.Add("@NivelEducacion", SqlDbType.VarChar)
                                        xCampos.Value = NodoDatosGeneral.SelectSingleNode("NivelEducacion").InnerText

                                        Dim mXMLContrato2 As New XmlDocument
                                        mXMLContrato2 = mGSQLc.sql_SeleccionRegistrosXMLExplicitCO(mSqlCmd, mRta, mMsg)
                                        bOcupacion = False
                                    ElseIf mRta <> 0 Then
                                        mRta = -1
                                        msError = "Error al Grabar los valores de PContratos"
                                        we7Trace.GetInstance.escribir(
                                          we7Trace.Nivel.Informacion,
                                          "Error al Grabar los valores de PContratos",
                                          "Personas")
                                    End If
                                Next
                            Catch ex As Exception
                                mRta = -1
                                msError = "Error al Grabar los valores Dinámicos"
                                we7Trace.GetInstance.escribir(
                                   we7Trace.Nivel.Informacion,
                                   "Error al Grabar los valores Dinámicos",
                                    "Personas")
                            End Try

                        End If
                    End If
                End If

            End If
        End If
        If mRta = 0 Then
            mSqlCmd.Transaction.Commit()
            mGSQL.closeConnection()
            mXMLProcesa = New XmlDocument
            mXMLProcesa.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TAREA EXITOSA</DESCRIPCION></RESPUESTA>")
            we7Trace.GetInstance.escribir(
                       we7Trace.Nivel.Informacion,
                       "Termino Migración de: " & NodoDatosGeneral.SelectSingleNode("NDoc").InnerText,
                        "Personas")
            we7Trace.GetInstance.escribir(
                  we7Trace.Nivel.Informacion,
                  "No de Personas migradas: " & noPersonas,
                   "Personas")
        Else
            mSqlCmd.Transaction.Rollback()
            mGSQL.closeConnection()
            mXMLProcesa = New XmlDocument
            mXMLProcesa.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE PERSONAS " & msError & "</DESCRIPCION></RESPUESTA>")
            we7Trace.GetInstance.escribir(
                       we7Trace.Nivel.Informacion,
                       "Termino con errores ERROR MIGRACIÓN DE PERSONAS " & NodoDatosGeneral.SelectSingleNode("NDoc").InnerText,
                        "Personas")
        End If
        Return mXMLProcesa
    End Function

End Class
