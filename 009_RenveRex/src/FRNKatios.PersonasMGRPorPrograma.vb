' Migrates one person into the database inside a single transaction; the person arrives as an XML
' string with a PERSONA root. A fixed chain of stored procedures runs in order on one shared
' command: general data, occupation, financial data, natural or juridical data, then each address,
' each contract and each reference. When Idkatios is "sfd", dynamic captures and an
' asset/liability grid follow. The local lError is the gate between steps: each step runs only
' while it is 0, and any step that throws or leaves a nonzero code stops the remaining ones. At
' the end the transaction is committed or rolled back, and a RESPUESTA document carrying ERROR 0
' or 10003 is returned.
Imports System
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports WE7EncCLV
Imports KT7.Negocio.Seguridad.KatiosWS
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Hosting
Imports System.Collections.Generic
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Web.Mail
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO.Path
Imports System.Management
Imports System.Data
Imports Trace
Imports PrisaDex
Imports RenveRex.Fachada

Imports wnvpdfmerge
Imports wnvhtmltopdf
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IDAutomation.LinearBarCode
Imports System.Drawing.Drawing2D


Partial Public Class FRNKatios

#Region "Migración Personas MGR"
    ''' <summary>
    ''' The input must parse as XML and contain /PERSONA/GENERALES with an NDoc child; otherwise an
    ''' exception leaves the method before any transaction is opened. Later failures, such as a
    ''' missing required element, are caught and turned into a rollback with a 10003 response.
    ''' noPersonas only appears in the success trace line and does not affect what is written.
    ''' </summary>
    Public Function personasMGRPorProgramaMGR(ByVal xNodePersonasL As String, ByVal noPersonas As Integer) As XmlDocument
        Dim xRespuesta As New XmlDocument
        ' Both helpers are built from the same connection string. gsql opens the transaction and
        ' is the one closed at the end. gsql1 runs every stored procedure by being handed cmd, so
        ' each call executes on the command, and therefore the transaction, that gsql created.
        Dim gsql As New GSQL(gsConexion)
        Dim gsql1 As New GSQL(gsConexion)
        Dim cmd As SqlCommand
        ' lError is the single status code for the whole run. 0 means carry on; any other value
        ' skips every remaining step and ends in rollback. The catch blocks set it to -1, and it
        ' is also passed to every helper call, so its value after each call decides whether the
        ' next step runs.
        Dim lError As Long
        Dim lDescError As String
        ' sErrDescr holds the short text appended to the failure DESCRIPTION. Only this method's
        ' own catch and Else branches set it, so a failure signalled only through lError by the
        ' last step that ran can leave it empty.
        Dim sErrDescr As String = ""
        Dim param As New SqlParameter
        Dim oXDoc As New XmlDocument
        Dim sDescrError As String
        ' Parsing happens before crearTransaccion is called, so malformed input throws out of the
        ' method with nothing written.
        oXDoc.LoadXml(xNodePersonasL)
        ' GENERALES is the anchor for most reads below: the person's key (TDoc and NDoc, re-read
        ' for every procedure), the financial amounts, the UT_ dynamic fields and the positional
        ' Valor/Descripcion lists. If the node is missing, the trace call on the next line throws
        ' outside any Try.
        Dim xPersonaGeneral As XmlNode = oXDoc.SelectSingleNode("/PERSONA/GENERALES")
        Trace.we7Trace.GetInstance.escribir(1, "Inicio Migración de: " & xPersonaGeneral.SelectSingleNode("NDoc").InnerText, "Personas")
        lError = 0
        ' crearTransaccion returns a command bound to a new transaction. Every later step reuses
        ' this one cmd, so all writes for this person commit or roll back together.
        cmd = gsql.crearTransaccion(lError, lDescError)
        ' Without a command there is no transaction to roll back, so the method closes the
        ' connection and returns the generic 10003 response at once. The lDescError text from
        ' crearTransaccion is not included in the response.
        If cmd Is Nothing Then
            gsql.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE PERSONAS</DESCRIPCION></RESPUESTA>")
            Return xRespuesta
        End If

        'Grabacion Tabla Personas de La información General del Inicial - - - APDATE
        Try
            ' An empty GENERALES element, with no children, is treated as missing fundamental
            ' data. lError becomes -1 and every later step is skipped, ending in rollback.
            If xPersonaGeneral.HasChildNodes Then
                '------ Grabar Tabla Personas 
                cmd.Parameters.Clear()
                ' Every step follows the same pattern: clear the parameters, set the procedure
                ' name, add each parameter in turn, then execute through gsql1. Clearing first
                ' matters because cmd is shared, and leftover parameters from the previous
                ' procedure would otherwise be sent with this one.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "SP_AUPersonasMGR"
                ' Every procedure receives Idkatios, TDoc and NDoc as its first three parameters.
                ' Together they key the person in each table written during this transaction.
                param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                param.Value = Idkatios
                param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText
                param = cmd.Parameters.Add("@Nombres", SqlDbType.VarChar)
                param.Value = xPersonaGeneral.SelectSingleNode("Nombres").InnerText
                param = cmd.Parameters.Add("@Clave", SqlDbType.VarChar)
                ' Clave is the last four characters of TDoc and NDoc joined, after trimming spaces
                ' at the ends of the joined string. Example: TDoc "1" and NDoc "79123456" give
                ' "179123456", so Clave is "3456". When the joined text is shorter than four
                ' characters, all of it is sent.
                param.Value = Right(Trim(xPersonaGeneral.SelectSingleNode("TDoc").InnerText + xPersonaGeneral.SelectSingleNode("NDoc").InnerText), 4)
                param = cmd.Parameters.Add("@Email", SqlDbType.VarChar)
                ' Optional elements follow one rule throughout: if the node is absent the
                ' parameter gets an empty string, and if it is present its text is sent as is,
                ' even when empty. Elements read without this check, such as Nombres above, are
                ' required; if one is missing the step throws into the catch below.
                If xPersonaGeneral.SelectSingleNode("Email") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Email").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@FechaInscripcion", SqlDbType.Date)
                ' FechaInscripcion must exist, because IsDate reads its text directly. Text that
                ' is not a date is not left out; the parameter gets New Date(), which is
                ' DateTime.MinValue.
                If IsDate(xPersonaGeneral.SelectSingleNode("FechaInscripcion").InnerText) Then
                    param.Value = CDate(xPersonaGeneral.SelectSingleNode("FechaInscripcion").InnerText)
                Else
                    param.Value = New Date()
                End If
                param = cmd.Parameters.Add("@IdKey", SqlDbType.VarChar)
                ' Format applies .NET custom date tokens: MM and dd are the two-digit month and
                ' day, while s, m and h are seconds, minutes and 12-hour clock without padding.
                ' Example: NDoc "79123456" in month 03, day 05 at 14:07:09 gives
                ' "7"+"03"+"05"+"9"+"7"+"2" = "70305972". The key's length varies with the time of
                ' day.
                param.Value = Left(xPersonaGeneral.SelectSingleNode("NDoc").InnerText, 1) + Format(Now, "MMddsmh")
                param = cmd.Parameters.Add("@PERDocDane", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("PERDocDane") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("PERDocDane").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@Estado", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Estado") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Estado").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@PERIdUsuarioValidado", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("PERIdUsuarioValidado") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("PERIdUsuarioValidado").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@RecibirInformacion", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("RecibirInformacion") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("RecibirInformacion").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@Perfil", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Perfil") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Perfil").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Tipo") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Tipo").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@IdTercero", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("IdTercero") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("IdTercero").InnerText
                Else
                    param.Value = "" : End If
                param = cmd.Parameters.Add("@Procesos", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Procesos") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Procesos").InnerText
                Else
                    param.Value = "" : End If

                ' PERFechaExpedicion follows the same rule as FechaInscripcion: it must exist, and
                ' text that is not a date becomes DateTime.MinValue.
                param = cmd.Parameters.Add("@PERFechaExpedicion", SqlDbType.Date)
                If IsDate(xPersonaGeneral.SelectSingleNode("PERFechaExpedicion").InnerText) Then
                    param.Value = CDate(xPersonaGeneral.SelectSingleNode("PERFechaExpedicion").InnerText)
                Else
                    param.Value = New Date()
                End If
                param = cmd.Parameters.Add("@CALIFICACION", SqlDbType.VarChar)

                If xPersonaGeneral.SelectSingleNode("CALIFICACION") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("CALIFICACION").InnerText
                Else
                    param.Value = ""
                End If
                param = cmd.Parameters.Add("@Calificacion1", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Calificacion1") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Calificacion1").InnerText
                Else
                    param.Value = "" : End If

                param = cmd.Parameters.Add("@Calificacion2", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Calificacion2") IsNot Nothing Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Calificacion2").InnerText
                Else
                    param.Value = "" : End If

                ' TipoPersona and Celular have no presence check, so they are required. If either
                ' is missing, the step throws and the catch reports the general-table failure.
                param = cmd.Parameters.Add("@TipoPersona", SqlDbType.VarChar)
                param.Value = xPersonaGeneral.SelectSingleNode("TipoPersona").InnerText
                param = cmd.Parameters.Add("@Celular", SqlDbType.VarChar)
                param.Value = xPersonaGeneral.SelectSingleNode("Celular").InnerText

                ' PERCodigoLector is always sent empty here. A value from the NATURAL block
                ' reaches only the natural-person procedure later on.
                param = cmd.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar)
                param.Value = ""

                ' The returned document is not examined. The only outcome the method acts on is
                ' the value lError holds after this call, which decides whether the occupation
                ' step runs.
                Dim xRpta As New XmlDocument
                'ejecutar comando
                xRpta = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)

            Else
                ' This branch writes nothing. Setting lError to -1 skips every later step, and the
                ' final block rolls back the transaction that was opened.
                lError = -1
                sErrDescr = "Error al Grabar el tabla Personas, No tiene información Fundamental"
                Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Personas, No tiene información Fundamental", "Personas")
            End If


        Catch pEx As Exception
            ' Any exception while the general step is built or run ends up here, most often a
            ' required element missing from GENERALES. The exception itself is discarded; only the
            ' fixed description reaches the response.
            lError = -1
            sErrDescr = "Error al Grabar el tabla Personas"
            Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Personas, No tiene información Fundamental", "Personas")
        End Try

        '------ Grabar Tabla Ocupación
        If lError = 0 Then
            'información de Ocupación
            Try
                ' OCUPACION is optional. When the element is absent no procedure runs and lError
                ' stays 0, so the migration continues with the financial step.
                Dim xOcupacion As XmlNode = oXDoc.SelectSingleNode("/PERSONA/OCUPACION")
                If xOcupacion IsNot Nothing Then
                    'Agregar Ocupación
                    cmd.Parameters.Clear()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "SP_AUOcupacion"
                    param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    param.Value = Idkatios
                    param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                    param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                    param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                    param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText
                    ' Once OCUPACION exists, TipoOcupacion, Empresa, Cargo, FechaIngreso,
                    ' EmailEmpresa, Profesion and NivelEducacion are all required, since none of
                    ' them is checked. Only Actividad is optional, and it defaults to "00".
                    param = cmd.Parameters.Add("@TipoOcupacion", SqlDbType.VarChar)
                    param.Value = xOcupacion.SelectSingleNode("TipoOcupacion").InnerText
                    param = cmd.Parameters.Add("@Actividad", SqlDbType.VarChar)
                    If xOcupacion.SelectSingleNode("Actividad") IsNot Nothing Then
                        param.Value = xOcupacion.SelectSingleNode("Actividad").InnerText
                    Else
                        param.Value = "00" : End If
                    param = cmd.Parameters.Add("@Empresa", SqlDbType.VarChar)
                    param.Value = xOcupacion.SelectSingleNode("Empresa").InnerText
                    param = cmd.Parameters.Add("@Cargo", SqlDbType.VarChar)

                    param.Value = xOcupacion.SelectSingleNode("Cargo").InnerText
                    param = cmd.Parameters.Add("@FechaIngreso", SqlDbType.Date)
                    ' Unlike the general dates, a valid FechaIngreso is assigned as its raw text,
                    ' not passed through CDate. Invalid text becomes DateTime.MinValue.
                    If IsDate(xOcupacion.SelectSingleNode("FechaIngreso").InnerText) Then
                        param.Value = xOcupacion.SelectSingleNode("FechaIngreso").InnerText
                    Else
                        param.Value = New Date()
                    End If
                    param = cmd.Parameters.Add("@EmailEmpresa", SqlDbType.VarChar)
                    param.Value = xOcupacion.SelectSingleNode("EmailEmpresa").InnerText
                    param = cmd.Parameters.Add("@Profesion", SqlDbType.VarChar)
                    param.Value = xOcupacion.SelectSingleNode("Profesion").InnerText
                    param = cmd.Parameters.Add("@NivelEducacion", SqlDbType.VarChar)
                    param.Value = xOcupacion.SelectSingleNode("NivelEducacion").InnerText

                    Dim xRpta As New XmlDocument
                    'ejecutar comando
                    xRpta = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)
                End If
            Catch pEx As Exception
                lError = -1
                sErrDescr = "Error al Grabar el tabla Contratos"
                Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Contratos", "Personas")
            End Try
        End If

        '------ Grabar Tabla Financiera

        If lError = 0 Then
            'información de información financiera
            Try
                'Grabacion Tabla Financiera de La información Transaccional del Inicial - - - APDATE
                cmd.Parameters.Clear()
                ' The financial step has no element of its own to check for, so it always runs
                ' while lError is 0. Its four amounts are read from GENERALES.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "SP_AUFinanciero"
                param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                param.Value = Idkatios
                param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText
                param = cmd.Parameters.Add("@Ingresos", SqlDbType.VarChar)
                ' Each amount is sent as its text only when the node exists and IsNumeric accepts
                ' it; otherwise 0 is sent. Example: Ingresos "1500000" is sent as written, while
                ' "abc" or a missing Ingresos becomes 0. The same rule applies to Gastos, Activos
                ' and Pasivos.
                If xPersonaGeneral.SelectSingleNode("Ingresos") IsNot Nothing AndAlso IsNumeric(xPersonaGeneral.SelectSingleNode("Ingresos").InnerText) Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Ingresos").InnerText
                Else
                    param.Value = 0 : End If
                param = cmd.Parameters.Add("@Gastos", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Gastos") IsNot Nothing AndAlso IsNumeric(xPersonaGeneral.SelectSingleNode("Gastos").InnerText) Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Gastos").InnerText
                Else
                    param.Value = 0 : End If
                param = cmd.Parameters.Add("@Activos", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Activos") IsNot Nothing AndAlso IsNumeric(xPersonaGeneral.SelectSingleNode("Activos").InnerText) Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Activos").InnerText
                Else
                    param.Value = 0 : End If
                param = cmd.Parameters.Add("@Pasivos", SqlDbType.VarChar)
                If xPersonaGeneral.SelectSingleNode("Pasivos") IsNot Nothing AndAlso IsNumeric(xPersonaGeneral.SelectSingleNode("Pasivos").InnerText) Then
                    param.Value = xPersonaGeneral.SelectSingleNode("Pasivos").InnerText
                Else
                    param.Value = 0 : End If


                Dim xRpta As New XmlDocument
                'ejecutar comando
                xRpta = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)
            Catch ex As Exception
                lError = -1
                sErrDescr = "Error al Grabar el tabla Financiera"
                Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Financiera", "Personas")
            End Try

            '-----------Grabar Tabla Natural o Juridica
            If lError = 0 Then
                ' Document type "3" selects the juridical procedure. Every other TDoc value,
                ' including an empty one, goes to the natural-person procedure. The comparison is
                ' an exact string match, so "03" or " 3" also take the natural branch.
                If xPersonaGeneral.SelectSingleNode("TDoc").InnerText <> "3" Then
                    'Persona Natural
                    Try
                        '------Grabar Tabla Persona Natural
                        Dim xNat As New XmlDocument
                        ' The path begins with '/', so it is evaluated from the document root even
                        ' though it is called on GENERALES. NATURAL is required on this branch: if
                        ' it is absent, SelectSingleNode returns Nothing and reading OuterXml
                        ' throws into the catch. Because NATURAL is copied into its own document,
                        ' the later paths begin with NATURAL/.
                        xNat.LoadXml(xPersonaGeneral.SelectSingleNode("/PERSONA/NATURAL").OuterXml)
                        cmd.Parameters.Clear()
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "SP_AUPNGeneral"
                        param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                        param.Value = Idkatios
                        param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                        param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                        param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                        param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText

                        ' PERNombres, PERApellidos, PEREstadoCivil, PERFechaNacimiento, PERSexo,
                        ' PERNacionalidad, PERLugarNacimiento, PEREmailConyige, PERTVivienda,
                        ' PERNTdocCYG, PERDocCiudad and PEREstrato are read without checks. All of
                        ' them must be present in NATURAL.
                        param = cmd.Parameters.Add("@PERNombres", SqlDbType.VarChar)
                        param.Value = xNat.SelectSingleNode("NATURAL/PERNombres").InnerText
                        param = cmd.Parameters.Add("@PERApellidos", SqlDbType.VarChar)
                        param.Value = xNat.SelectSingleNode("NATURAL/PERApellidos").InnerText
                        param = cmd.Parameters.Add("@PEREstadoCivil", SqlDbType.VarChar)
                        param.Value = xNat.SelectSingleNode("NATURAL/PEREstadoCivil").InnerText
                        param = cmd.Parameters.Add("@PERFechaNacimiento", SqlDbType.Date)
                        ' A valid birth date is assigned as raw text, as with the occupation date,
                        ' and text that is not a date becomes DateTime.MinValue.
                        If IsDate(xNat.SelectSingleNode("NATURAL/PERFechaNacimiento").InnerText) Then
                            param.Value = xNat.SelectSingleNode("NATURAL/PERFechaNacimiento").InnerText
                        Else
                            param.Value = New Date()
                        End If
                        param = cmd.Parameters.Add("@PERSexo", SqlDbType.VarChar)
                        param.Value = xNat.SelectSingleNode("NATURAL/PERSexo").InnerText
                        param = cmd.Parameters.Add("@PERNacionalidad", SqlDbType.VarChar)
                        param.Value = xNat.SelectSingleNode("NATURAL/PERNacionalidad").InnerText
                        param = cmd.Parameters.Add("@PERLugarNacimiento", SqlDbType.VarChar)

                        param.Value = xNat.SelectSingleNode("NATURAL/PERLugarNacimiento").InnerText
                        param = cmd.Parameters.Add("@PEREmailConyige", SqlDbType.VarChar)

                        param.Value = xNat.SelectSingleNode("NATURAL/PEREmailConyige").InnerText
                        param = cmd.Parameters.Add("@PERNdocCYG", SqlDbType.VarChar)

                        If xNat.SelectSingleNode("NATURAL/PERNdocCYG") IsNot Nothing Then
                            param.Value = xNat.SelectSingleNode("NATURAL/PERNdocCYG").InnerText
                        Else
                            param.Value = "" : End If

                        param = cmd.Parameters.Add("@PERTVivienda", SqlDbType.VarChar)

                        param.Value = xNat.SelectSingleNode("NATURAL/PERTVivienda").InnerText
                        param = cmd.Parameters.Add("@PERNTdocCYG", SqlDbType.VarChar)

                        param.Value = xNat.SelectSingleNode("NATURAL/PERNTdocCYG").InnerText
                        param = cmd.Parameters.Add("@PERDocCiudad", SqlDbType.VarChar)

                        param.Value = xNat.SelectSingleNode("NATURAL/PERDocCiudad").InnerText
                        param = cmd.Parameters.Add("@PEREstrato", SqlDbType.VarChar)

                        param.Value = xNat.SelectSingleNode("NATURAL/PEREstrato").InnerText
                        param = cmd.Parameters.Add("@PERNombre1", SqlDbType.VarChar)

                        If xNat.SelectSingleNode("NATURAL/PERNombre1") IsNot Nothing Then
                            param.Value = xNat.SelectSingleNode("NATURAL/PERNombre1").InnerText
                        Else
                            param.Value = "" : End If
                        param = cmd.Parameters.Add("@PERNombre2", SqlDbType.VarChar)

                        If xNat.SelectSingleNode("NATURAL/PERNombre2") IsNot Nothing Then
                            param.Value = xNat.SelectSingleNode("NATURAL/PERNombre2").InnerText
                        Else
                            param.Value = "" : End If
                        param = cmd.Parameters.Add("@PERApellido1", SqlDbType.VarChar)

                        If xNat.SelectSingleNode("NATURAL/PERApellido1") IsNot Nothing Then
                            param.Value = xNat.SelectSingleNode("NATURAL/PERApellido1").InnerText
                        Else
                            param.Value = "" : End If
                        param = cmd.Parameters.Add("@PERApellido2", SqlDbType.VarChar)

                        If xNat.SelectSingleNode("NATURAL/PERApellido2") IsNot Nothing Then
                            param.Value = xNat.SelectSingleNode("NATURAL/PERApellido2").InnerText
                        Else
                            param.Value = "" : End If

                        ' Unlike the general step, which always sends PERCodigoLector empty, this
                        ' procedure receives the NATURAL value when the element is present.
                        param = cmd.Parameters.Add("@PERCodigoLector", SqlDbType.VarChar)
                        If xNat.SelectSingleNode("NATURAL/PERCodigoLector") IsNot Nothing Then
                            param.Value = xNat.SelectSingleNode("NATURAL/PERCodigoLector").InnerText
                        Else
                            param.Value = ""
                        End If

                        Dim xRpta As New XmlDocument
                        'ejecutar comando
                        xRpta = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)

                    Catch ex As Exception
                        lError = -1
                        sErrDescr = "Error al Grabar el tabla Persona Natural"
                        Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Persona Natural", "Personas")
                    End Try
                Else
                    '------Grabar Tabla Juridica Cuando el Tipo Documento sea 3(NIT)
                    Try
                        Dim xGeneralPJ As New XmlDocument
                        ' JURIDICA is loaded only when present, so a NIT person without that
                        ' element does not fail this branch.
                        If xPersonaGeneral.SelectSingleNode("/PERSONA/JURIDICA") IsNot Nothing Then
                            xGeneralPJ.LoadXml(xPersonaGeneral.SelectSingleNode("/PERSONA/JURIDICA").OuterXml)
                        End If

                        cmd.Parameters.Clear()
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "SP_AUPJGeneral"
                        param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                        param.Value = Idkatios
                        param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                        param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                        param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                        param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText

                        ' The juridical procedure receives fixed empty strings for its descriptive
                        ' fields and 0 for @CodigoEscalafon. Only Idkatios, TDoc and NDoc vary
                        ' with the input.
                        param = cmd.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
                        param.Value = ""
                        param = cmd.Parameters.Add("@ActividadEconomica", SqlDbType.VarChar)
                        param.Value = ""
                        param = cmd.Parameters.Add("@TDocRL", SqlDbType.VarChar)

                        param.Value = ""
                        param = cmd.Parameters.Add("@NDocRL", SqlDbType.VarChar)

                        param.Value = ""
                        param = cmd.Parameters.Add("@InfTributaria", SqlDbType.VarChar)

                        param.Value = ""
                        param = cmd.Parameters.Add("@CodigoEscalafon", SqlDbType.Decimal)

                        param.Value = 0

                        Dim xRpta As New XmlDocument
                        'ejecutar comando
                        xRpta = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)

                    Catch ex As Exception
                        lError = -1
                        sErrDescr = "Error al Grabar el tabla Persona Juridica"
                        Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Persona Juridica", "Personas")
                    End Try
                End If

                '-------------Grabar Tabla Direcciones
                If lError = 0 Then
                    Try
                        If oXDoc.SelectNodes("/PERSONA/DIRECCIONES") IsNot Nothing Then
                            ' With no DIRECCION elements the loop body never runs and lError stays
                            ' 0, so addresses are optional as a whole. DIRECCION elements with no
                            ' children are skipped without failing.
                            For Each direg As XmlNode In oXDoc.SelectNodes("/PERSONA/DIRECCIONES/DIRECCION")
                                If direg IsNot Nothing AndAlso direg.HasChildNodes Then
                                    ' Each address re-checks lError because the previous address's
                                    ' call may have changed it. Once lError is nonzero, every
                                    ' remaining address takes the Else branch, which keeps lError
                                    ' at -1, sets the description and logs, without calling the
                                    ' procedure.
                                    If lError = 0 Then
                                        cmd.Parameters.Clear()
                                        cmd.CommandType = CommandType.StoredProcedure
                                        cmd.CommandText = "SP_AUDirecciones"

                                        param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                        param.Value = Idkatios
                                        param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                                        param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText

                                        param = cmd.Parameters.Add("@TDIRECCION", SqlDbType.VarChar)
                                        ' Each address must contain TDireccion, Linea1, Linea2,
                                        ' CodPais, CodDane, Telefono and PCNoContrato. CODCIUDAD
                                        ' and CODESTADO are optional and default to empty. XPath
                                        ' names are case-sensitive, so those two must be written
                                        ' in capitals in the input.
                                        param.Value = direg.SelectSingleNode("TDireccion").InnerText
                                        param = cmd.Parameters.Add("@LINEA1", SqlDbType.VarChar)
                                        param.Value = direg.SelectSingleNode("Linea1").InnerText
                                        param = cmd.Parameters.Add("@LINEA2", SqlDbType.VarChar)
                                        param.Value = direg.SelectSingleNode("Linea2").InnerText
                                        param = cmd.Parameters.Add("@CODPAIS", SqlDbType.VarChar)
                                        param.Value = direg.SelectSingleNode("CodPais").InnerText
                                        param = cmd.Parameters.Add("@CODCIUDAD", SqlDbType.VarChar)
                                        If direg.SelectSingleNode("CODCIUDAD") IsNot Nothing Then
                                            param.Value = direg.SelectSingleNode("CODCIUDAD").InnerText
                                        Else
                                            param.Value = ""
                                        End If
                                        param = cmd.Parameters.Add("@CODDANE", SqlDbType.VarChar)
                                        param.Value = direg.SelectSingleNode("CodDane").InnerText
                                        param = cmd.Parameters.Add("@CODESTADO", SqlDbType.VarChar)
                                        If direg.SelectSingleNode("CODESTADO") IsNot Nothing Then
                                            param.Value = direg.SelectSingleNode("CODESTADO").InnerText
                                        Else
                                            param.Value = ""
                                        End If
                                        param = cmd.Parameters.Add("@TELEFONO", SqlDbType.VarChar)
                                        param.Value = direg.SelectSingleNode("Telefono").InnerText
                                        param = cmd.Parameters.Add("@CONTRATO", SqlDbType.Int)
                                        ' @CONTRATO is an Int parameter. It gets the PCNoContrato
                                        ' text when IsNumeric accepts it, and 0 otherwise.
                                        ' Example: "125" is sent as that string, while "12A"
                                        ' becomes 0.
                                        If IsNumeric(direg.SelectSingleNode("PCNoContrato").InnerText) Then
                                            param.Value = direg.SelectSingleNode("PCNoContrato").InnerText
                                        Else
                                            param.Value = 0 : End If
                                        ' @Barrio receives Linea2 again, the same text sent as
                                        ' @LINEA2.
                                        param = cmd.Parameters.Add("@Barrio", SqlDbType.VarChar)
                                        param.Value = direg.SelectSingleNode("Linea2").InnerText

                                        Dim xRpta As New XmlDocument
                                        'ejecutar comando
                                        xRpta = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)
                                    Else
                                        lError = -1
                                        sErrDescr = "Error al Grabar el tabla Direcciones"
                                        Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Direcciones", "Personas")
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' An exception stops the loop at the failing address. Addresses already
                        ' written stay in the transaction until the final rollback. Unlike most
                        ' catches here, this one writes no trace entry.
                        lError = -1
                        sErrDescr = "Error al Grabar el tabla Direcciones"
                    End Try
                    '--------------- Grabar Tabla Contratos
                    If lError = 0 Then
                        Try
                            If oXDoc.SelectNodes("/PERSONA/CONTRATOS") IsNot Nothing Then
                                ' Contracts follow the same rules as addresses: zero CONTRATO
                                ' elements is fine, and elements with no children are skipped.
                                ' Every child element of a contract is optional, so any CONTRATO
                                ' with at least one child produces a call.
                                For Each conto As XmlNode In oXDoc.SelectNodes("/PERSONA/CONTRATOS/CONTRATO")
                                    If conto IsNot Nothing AndAlso conto.HasChildNodes Then
                                        If lError = 0 Then
                                            cmd.Parameters.Clear()
                                            cmd.CommandType = CommandType.StoredProcedure
                                            cmd.CommandText = "SP_AUcontratos"
                                            param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                            param.Value = Idkatios
                                            param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                            param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                                            param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                            param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText
                                            ' @PCmAIL is filled from the PCEmail element. The
                                            ' parameter name must match the procedure and the
                                            ' element name must match the input, independently of
                                            ' each other.
                                            param = cmd.Parameters.Add("@PCmAIL", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCEmail") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCEmail").InnerText
                                            Else
                                                param.Value = "" : End If
                                            ' The numeric contract fields (PCNoContrato,
                                            ' PCTipoContrato, PCTotalIngresos, PCTotalDeducciones
                                            ' and PCPagaduria) share one rule. If the node is
                                            ' present and IsNumeric accepts its text, that text is
                                            ' sent; anything else sends 0.
                                            param = cmd.Parameters.Add("@PCNoContrato", SqlDbType.Decimal)
                                            If conto.SelectSingleNode("PCNoContrato") IsNot Nothing AndAlso IsNumeric(conto.SelectSingleNode("PCNoContrato").InnerText) Then
                                                param.Value = conto.SelectSingleNode("PCNoContrato").InnerText
                                            Else
                                                param.Value = 0 : End If
                                            param = cmd.Parameters.Add("@PCTDocEmpresa", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCTDocEmpresa") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCTDocEmpresa").InnerText
                                            Else
                                                param.Value = "" : End If

                                            param = cmd.Parameters.Add("@PCNDocEmpresa", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCNDocEmpresa") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCNDocEmpresa").InnerText
                                            Else
                                                param.Value = "" : End If
                                            param = cmd.Parameters.Add("@PCNombreEmpresa", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCNombreEmpresa") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCNombreEmpresa").InnerText
                                            Else
                                                param.Value = "" : End If
                                            param = cmd.Parameters.Add("@PCTipoContrato", SqlDbType.Int)
                                            If conto.SelectSingleNode("PCTipoContrato") IsNot Nothing AndAlso IsNumeric(conto.SelectSingleNode("PCTipoContrato").InnerText) Then
                                                param.Value = conto.SelectSingleNode("PCTipoContrato").InnerText
                                            Else
                                                param.Value = 0 : End If
                                            param = cmd.Parameters.Add("@PCCargo", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCCargo") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCCargo").InnerText
                                            Else
                                                param.Value = "" : End If

                                            ' Unlike the other dates, a missing or non-date
                                            ' PCFechaIngreso is not replaced by DateTime.MinValue.
                                            ' The parameter is left out of the call altogether, so
                                            ' the procedure receives one parameter fewer in that
                                            ' case.
                                            If conto.SelectSingleNode("PCFechaIngreso") IsNot Nothing AndAlso IsDate(conto.SelectSingleNode("PCFechaIngreso").InnerText) Then
                                                param = cmd.Parameters.Add("@PCFechaIngreso", SqlDbType.Date)
                                                param.Value = conto.SelectSingleNode("PCFechaIngreso").InnerText
                                            End If
                                            param = cmd.Parameters.Add("@PCEscalafonNivel1", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCEscalafonNivel1") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCEscalafonNivel1").InnerText
                                            Else
                                                param.Value = "" : End If
                                            param = cmd.Parameters.Add("@PCEscalafonNivel2", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCEscalafonNivel2") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCEscalafonNivel2").InnerText
                                            Else
                                                param.Value = "" : End If
                                            param = cmd.Parameters.Add("@PCTotalIngresos", SqlDbType.Decimal)
                                            If conto.SelectSingleNode("PCTotalIngresos") IsNot Nothing AndAlso IsNumeric(conto.SelectSingleNode("PCTotalIngresos").InnerText) Then
                                                param.Value = conto.SelectSingleNode("PCTotalIngresos").InnerText
                                            Else
                                                param.Value = 0 : End If

                                            param = cmd.Parameters.Add("@PCTotalDeducciones", SqlDbType.Decimal)
                                            If conto.SelectSingleNode("PCTotalDeducciones") IsNot Nothing AndAlso IsNumeric(conto.SelectSingleNode("PCTotalDeducciones").InnerText) Then
                                                param.Value = conto.SelectSingleNode("PCTotalDeducciones").InnerText
                                            Else
                                                param.Value = 0 : End If
                                            param = cmd.Parameters.Add("@PCEstado", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCEstado") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCEstado").InnerText
                                            Else
                                                param.Value = "" : End If

                                            param = cmd.Parameters.Add("@PCTipo1", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCTipo1") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCTipo1").InnerText
                                            Else
                                                param.Value = "" : End If
                                            param = cmd.Parameters.Add("@PCTipo2", SqlDbType.VarChar)
                                            If conto.SelectSingleNode("PCTipo2") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCTipo2").InnerText
                                            Else
                                                param.Value = "" : End If
                                            param = cmd.Parameters.Add("@PCObservacion", SqlDbType.VarChar)
                                            ' The value is read from the element PCObservaciones,
                                            ' plural, and sent as @PCObservacion, singular.
                                            If conto.SelectSingleNode("PCObservaciones") IsNot Nothing Then
                                                param.Value = conto.SelectSingleNode("PCObservaciones").InnerText
                                            Else
                                                param.Value = "" : End If
                                            param = cmd.Parameters.Add("@PCPagaduria", SqlDbType.Int)
                                            If conto.SelectSingleNode("PCPagaduria") IsNot Nothing AndAlso IsNumeric(conto.SelectSingleNode("PCPagaduria").InnerText) Then
                                                param.Value = conto.SelectSingleNode("PCPagaduria").InnerText
                                            Else
                                                param.Value = 0 : End If

                                            Dim xRpta3 As New XmlDocument
                                            'ejecutar comando
                                            xRpta3 = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)
                                        Else
                                            ' As with addresses, once a contract call leaves
                                            ' lError nonzero, each later contract only sets lError
                                            ' to -1, sets the description and logs.
                                            lError = -1
                                            sErrDescr = "Error al Grabar el tabla Contratos"
                                            Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Contratos", "Personas")
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            ' This catch records the contract description for the response but
                            ' writes no trace entry.
                            lError = -1
                            sErrDescr = "Error al Grabar el tabla Contratos"
                        End Try
                    End If

                    '-------------- Grabar Tabla Referencias
                    If lError = 0 Then
                        Try
                            If oXDoc.SelectNodes("/PERSONA/REFERENCIAS") IsNot Nothing Then
                                ' References are optional in the same way as addresses: zero
                                ' REFERENCIA elements leave lError at 0, and elements with no
                                ' children are skipped.
                                For Each refie As XmlNode In oXDoc.SelectNodes("/PERSONA/REFERENCIAS/REFERENCIA")
                                    If refie IsNot Nothing AndAlso refie.HasChildNodes Then
                                        ' No Else follows this check. Once lError is nonzero, the
                                        ' remaining references are skipped without logging or
                                        ' changing sErrDescr.
                                        If lError = 0 Then
                                            cmd.Parameters.Clear()
                                            cmd.CommandType = CommandType.StoredProcedure
                                            cmd.CommandText = "SP_AUReferencia"
                                            param = cmd.Parameters.Add("@idKatios", SqlDbType.VarChar)
                                            param.Value = Idkatios
                                            param = cmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
                                            param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                                            param = cmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
                                            param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText
                                            param = cmd.Parameters.Add("@IdKey", SqlDbType.VarChar)
                                            ' The reference key is built like the general IdKey,
                                            ' from the first character of CelularReferencia plus
                                            ' the formatted clock. Example: "3001234567" in month
                                            ' 11, day 02 at 09:30:15 gives
                                            ' "3"+"11"+"02"+"15"+"30"+"9" = "3110215309". Now is
                                            ' read again here, so this key and the general one
                                            ' differ whenever the clock has moved on.
                                            param.Value = Left(refie.SelectSingleNode("CelularReferencia").InnerText, 1) + Format(Now, "MMddsmh")
                                            param = cmd.Parameters.Add("@CelularReferencia", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("CelularReferencia").InnerText

                                            param = cmd.Parameters.Add("@FechaSolicitud", SqlDbType.Date)
                                            ' @FechaSolicitud is always DateTime.MinValue; no
                                            ' input element feeds it.
                                            param.Value = New Date()

                                            param = cmd.Parameters.Add("@Nombre", SqlDbType.VarChar)
                                            ' Each reference must contain CelularReferencia,
                                            ' Nombre, Obsv1, Obsv2, Telefono, Parentezco,
                                            ' TiempoConocer, Actividad, EMail, Ciudad,
                                            ' TipoReferencia and Direccion. A missing one throws
                                            ' into the catch and fails the migration.
                                            param.Value = refie.SelectSingleNode("Nombre").InnerText
                                            param = cmd.Parameters.Add("@Obsv1", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("Obsv1").InnerText
                                            param = cmd.Parameters.Add("@Obsv2", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("Obsv2").InnerText
                                            param = cmd.Parameters.Add("@Telefono", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("Telefono").InnerText
                                            param = cmd.Parameters.Add("@Parentezco", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("Parentezco").InnerText
                                            param = cmd.Parameters.Add("@TiempoConocer", SqlDbType.Int)
                                            ' TiempoConocer and TipoReferencia go to Int
                                            ' parameters. Their text is sent when IsNumeric
                                            ' accepts it, otherwise 0; the element itself must
                                            ' exist.
                                            If IsNumeric(refie.SelectSingleNode("TiempoConocer").InnerText) Then
                                                param.Value = refie.SelectSingleNode("TiempoConocer").InnerText
                                            Else
                                                param.Value = 0 : End If

                                            param = cmd.Parameters.Add("@Actividad", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("Actividad").InnerText
                                            param = cmd.Parameters.Add("@Email", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("EMail").InnerText
                                            param = cmd.Parameters.Add("@Ciudad", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("Ciudad").InnerText
                                            param = cmd.Parameters.Add("@TipoReferencia", SqlDbType.Int)
                                            If IsNumeric(refie.SelectSingleNode("TipoReferencia").InnerText) Then
                                                param.Value = refie.SelectSingleNode("TipoReferencia").InnerText
                                            Else
                                                param.Value = 0 : End If
                                            param = cmd.Parameters.Add("@Direccion", SqlDbType.VarChar)
                                            param.Value = refie.SelectSingleNode("Direccion").InnerText
                                            Dim xRpta3 As New XmlDocument
                                            'ejecutar comando
                                            xRpta3 = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            ' Unlike the address and contract catches, this one also writes the
                            ' failure to the trace.
                            lError = -1
                            sErrDescr = "Error al Grabar el tabla Referencias"
                            Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar el tabla Referencias", "Personas")
                        End Try
                    End If

                    '-------------- Grabar Dinamicas
                    If lError = 0 And Idkatios = "sfd" Then
                        ' The dynamic section runs only when Idkatios is "sfd". For any other
                        ' value, the method goes straight from references to the commit decision.
                        Try

                            'GRABAMOS Estrato y Vivienda
                            Dim elementos As New Dictionary(Of String, String)

                            ' Each UT_ field, and PEREstrato, is taken from GENERALES only when
                            ' present; absent ones are left out of the dictionary.
                            ' SelectSingleNode returns the first match, and the keys are distinct
                            ' literals, so no Add can raise a duplicate-key error.
                            If xPersonaGeneral.SelectSingleNode("PEREstrato") IsNot Nothing Then elementos.Add("PEREstrato", xPersonaGeneral.SelectSingleNode("PEREstrato").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_CTipoCasa2") IsNot Nothing Then elementos.Add("UT_CTipoCasa2", xPersonaGeneral.SelectSingleNode("UT_CTipoCasa2").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_SAfectacionF") IsNot Nothing Then elementos.Add("UT_SAfectacionF", xPersonaGeneral.SelectSingleNode("UT_SAfectacionF").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_THipotecaFavor") IsNot Nothing Then elementos.Add("UT_THipotecaFavor", xPersonaGeneral.SelectSingleNode("UT_THipotecaFavor").InnerText)

                            If xPersonaGeneral.SelectSingleNode("UT_ARRGAS") IsNot Nothing Then elementos.Add("UT_ARRGAS", xPersonaGeneral.SelectSingleNode("UT_ARRGAS").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_NHij") IsNot Nothing Then elementos.Add("UT_NHij", xPersonaGeneral.SelectSingleNode("UT_NHij").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_PersonasCargo") IsNot Nothing Then elementos.Add("UT_PersonasCargo", xPersonaGeneral.SelectSingleNode("UT_PersonasCargo").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_CTipo") IsNot Nothing Then elementos.Add("UT_CTipo", xPersonaGeneral.SelectSingleNode("UT_CTipo").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_EXPATaxis") IsNot Nothing Then elementos.Add("UT_EXPATaxis", xPersonaGeneral.SelectSingleNode("UT_EXPATaxis").InnerText)

                            If xPersonaGeneral.SelectSingleNode("UT_SUELDO") IsNot Nothing Then elementos.Add("UT_SUELDO", xPersonaGeneral.SelectSingleNode("UT_SUELDO").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_HON") IsNot Nothing Then elementos.Add("UT_HON", xPersonaGeneral.SelectSingleNode("UT_HON").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_INGFUT") IsNot Nothing Then elementos.Add("UT_INGFUT", xPersonaGeneral.SelectSingleNode("UT_INGFUT").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_OTROSING") IsNot Nothing Then elementos.Add("UT_OTROSING", xPersonaGeneral.SelectSingleNode("UT_OTROSING").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_CALIFCR") IsNot Nothing Then elementos.Add("UT_CALIFCR", xPersonaGeneral.SelectSingleNode("UT_CALIFCR").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_NMORAS") IsNot Nothing Then elementos.Add("UT_NMORAS", xPersonaGeneral.SelectSingleNode("UT_NMORAS").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_DMORA") IsNot Nothing Then elementos.Add("UT_DMORA", xPersonaGeneral.SelectSingleNode("UT_DMORA").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_OCActSector") IsNot Nothing Then elementos.Add("UT_OCActSector", xPersonaGeneral.SelectSingleNode("UT_OCActSector").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_SCR") IsNot Nothing Then elementos.Add("UT_SCR", xPersonaGeneral.SelectSingleNode("UT_SCR").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_PPE") IsNot Nothing Then elementos.Add("UT_PPE", xPersonaGeneral.SelectSingleNode("UT_PPE").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_PPI") IsNot Nothing Then elementos.Add("UT_PPI", xPersonaGeneral.SelectSingleNode("UT_PPI").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_PDI") IsNot Nothing Then elementos.Add("UT_PDI", xPersonaGeneral.SelectSingleNode("UT_PDI").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_TConyu") IsNot Nothing Then elementos.Add("UT_TConyu", xPersonaGeneral.SelectSingleNode("UT_TConyu").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_NTiempoVivienda") IsNot Nothing Then elementos.Add("UT_NTiempoVivienda", xPersonaGeneral.SelectSingleNode("UT_NTiempoVivienda").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_TNMatricula") IsNot Nothing Then elementos.Add("UT_TNMatricula", xPersonaGeneral.SelectSingleNode("UT_TNMatricula").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_CLF") IsNot Nothing Then elementos.Add("UT_CLF", xPersonaGeneral.SelectSingleNode("UT_CLF").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_EXPTaxis") IsNot Nothing Then elementos.Add("UT_EXPTaxis", xPersonaGeneral.SelectSingleNode("UT_EXPTaxis").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_EXPActividad") IsNot Nothing Then elementos.Add("UT_EXPActividad", xPersonaGeneral.SelectSingleNode("UT_EXPActividad").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_OCTipoExp") IsNot Nothing Then elementos.Add("UT_OCTipoExp", xPersonaGeneral.SelectSingleNode("UT_OCTipoExp").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_NTiempoSector") IsNot Nothing Then elementos.Add("UT_NTiempoSector", xPersonaGeneral.SelectSingleNode("UT_NTiempoSector").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_OCQuienM") IsNot Nothing Then elementos.Add("UT_OCQuienM", xPersonaGeneral.SelectSingleNode("UT_OCQuienM").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_TPRT") IsNot Nothing Then elementos.Add("UT_TPRT", xPersonaGeneral.SelectSingleNode("UT_TPRT").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_TCOND") IsNot Nothing Then elementos.Add("UT_TCOND", xPersonaGeneral.SelectSingleNode("UT_TCOND").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_TPCOND") IsNot Nothing Then elementos.Add("UT_TPCOND", xPersonaGeneral.SelectSingleNode("UT_TPCOND").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_ARR") IsNot Nothing Then elementos.Add("UT_ARR", xPersonaGeneral.SelectSingleNode("UT_ARR").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_GASFAM") IsNot Nothing Then elementos.Add("UT_GASFAM", xPersonaGeneral.SelectSingleNode("UT_GASFAM").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_GASSOL") IsNot Nothing Then elementos.Add("UT_GASSOL", xPersonaGeneral.SelectSingleNode("UT_GASSOL").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_GASFIN") IsNot Nothing Then elementos.Add("UT_GASFIN", xPersonaGeneral.SelectSingleNode("UT_GASFIN").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_SEVPUB") IsNot Nothing Then elementos.Add("UT_SEVPUB", xPersonaGeneral.SelectSingleNode("UT_SEVPUB").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_DESCSLD") IsNot Nothing Then elementos.Add("UT_DESCSLD", xPersonaGeneral.SelectSingleNode("UT_DESCSLD").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_GASMNVN") IsNot Nothing Then elementos.Add("UT_GASMNVN", xPersonaGeneral.SelectSingleNode("UT_GASMNVN").InnerText)
                            If xPersonaGeneral.SelectSingleNode("UT_OTROSG") IsNot Nothing Then elementos.Add("UT_OTROSG", xPersonaGeneral.SelectSingleNode("UT_OTROSG").InnerText)


                            ' The dictionary and an empty CDINAMICAS document go to captDinamicas.
                            ' The OuterXml sent on the next call is read from this same object
                            ' after captDinamicas returns, so whatever it writes into xmlDoc is
                            ' what gets stored.
                            Dim xmlDoc As New XmlDocument
                            xmlDoc.LoadXml("<CDINAMICAS/>")
                            Me.captDinamicas(elementos, xmlDoc)

                            Dim xReplace As New XmlDocument
                            ' Any exception from here to the end of this Try is caught below and
                            ' fails the migration. That includes a missing PERNombres in GENERALES
                            ' or a missing ERROR node in the reply. This call receives gsIdKatios, not
                            ' Idkatios, and is not given cmd.
                            xReplace = Me.local_ActCDinamicas(gsIdKatios, xPersonaGeneral.SelectSingleNode("TDoc").InnerText, xPersonaGeneral.SelectSingleNode("NDoc").InnerText,
                                                              xmlDoc.OuterXml, Nothing, xPersonaGeneral.SelectSingleNode("PERNombres").InnerText, Nothing, Nothing, Nothing, Nothing, Nothing)

                            ' The ERROR text is compared with the number 0, so VB converts it to a
                            ' number. "0" counts as success and any other number fails.
                            ' Non-numeric text throws into the catch, which fails the migration.
                            If xReplace.DocumentElement.SelectSingleNode("ERROR").InnerText = 0 Then
                                lError = 0
                            Else
                                lError = -1
                                sErrDescr = "Error al Grabar los valores Dinámicos"
                                Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos", "Personas")
                            End If
                        Catch ex As Exception
                            lError = -1
                            sErrDescr = "Error al Grabar los valores Dinámicos"
                            Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos", "Personas")
                        End Try

                        ' This block runs only while lError is still 0.
                        If lError = 0 And Idkatios = "sfd" Then

                            ' The asset/liability grid needs GENERALES to carry at least eight
                            ' Valor, eight Descripcion and eight Valor2 children, plus four
                            ' Observacion children. If the list is shorter, a positional
                            ' SelectSingleNode returns Nothing and the read throws into the catch.
                            Try
                                'Tablero activo Pasivo
                                Dim strXML As String = "<RESPUESTA>"
                                Dim xRptaxmlCDinamicas As New XmlDocument

                                strXML += " <Row "
                                strXML += " IdCaptura='Activo1' "
                                ' Valor[n] selects by position among the Valor children of
                                ' GENERALES. Positions 1 to 4 become rows Activo1 to Activo4, and
                                ' positions 5 to 8 become Pasivo1 to Pasivo4. Example: the third
                                ' Valor, Descripcion and Valor2 elements fill the Activo3 row.
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[1]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[1]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[1]").InnerText) & "' "
                                strXML += " Observacion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Observacion[1]").InnerText) & "' "
                                strXML += " />"



                                strXML += " <Row "
                                strXML += " IdCaptura='Activo2' "
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[2]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[2]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[2]").InnerText) & "' "
                                strXML += " Observacion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Observacion[2]").InnerText) & "' "
                                strXML += " />"


                                strXML += " <Row "
                                strXML += " IdCaptura='Activo3' "
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[3]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[3]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[3]").InnerText) & "' "
                                strXML += " Observacion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Observacion[3]").InnerText) & "' "
                                strXML += " />"


                                strXML += " <Row "
                                strXML += " IdCaptura='Activo4' "
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[4]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[4]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[4]").InnerText) & "' "
                                strXML += " Observacion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Observacion[4]").InnerText) & "' "
                                strXML += " />"


                                ' Liability rows always carry an empty Observacion, so only the
                                ' first four Observacion elements are ever read.
                                strXML += " <Row "
                                strXML += " IdCaptura='Pasivo1' "
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[5]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[5]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[5]").InnerText) & "' "
                                strXML += " Observacion='' "
                                strXML += " />"


                                strXML += " <Row "
                                strXML += " IdCaptura='Pasivo2' "
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[6]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[6]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[6]").InnerText) & "' "
                                strXML += " Observacion='' "
                                strXML += " />"


                                strXML += " <Row "
                                strXML += " IdCaptura='Pasivo3' "
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[7]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[7]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[7]").InnerText) & "' "
                                strXML += " Observacion='' "
                                strXML += " />"


                                strXML += " <Row "
                                strXML += " IdCaptura='Pasivo4' "
                                strXML += " Valor='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor[8]").InnerText) & "' "
                                strXML += " Descripcion='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Descripcion[8]").InnerText) & "' "
                                strXML += " Valor2='" & System.Security.SecurityElement.Escape(xPersonaGeneral.SelectSingleNode("Valor2[8]").InnerText) & "' "
                                strXML += " Observacion='' "
                                strXML += " />"

                                strXML += "</RESPUESTA>"


                                ' The values are escaped before being placed between single
                                ' quotes, so this always yields exactly eight Row elements.
                                xRptaxmlCDinamicas.LoadXml(strXML)
                                ' Rows are processed in document order, Activo1 first and Pasivo4
                                ' last. Each iteration makes up to two calls, one dynamic and one
                                ' occupation.
                                For Each elmNode As XmlNode In xRptaxmlCDinamicas.SelectNodes("/RESPUESTA/Row")
                                    If lError = 0 Then

                                        cmd.Parameters.Clear()
                                        cmd.CommandType = CommandType.StoredProcedure
                                        cmd.CommandText = "SP_AUDINAMICAS"
                                        param = cmd.Parameters.Add("@idKatios", SqlDbType.VarChar)
                                        param.Value = Idkatios
                                        param = cmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                                        param = cmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText
                                        param = cmd.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                        ' Attribute values read back from the parsed document are
                                        ' unescaped, so the procedure receives the original text
                                        ' even where Escape replaced quotes or ampersands.
                                        param.Value = elmNode.Attributes("IdCaptura").InnerText
                                        param = cmd.Parameters.Add("@Valor", SqlDbType.VarChar)
                                        param.Value = elmNode.Attributes("Valor").InnerText
                                        param = cmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                                        param.Value = elmNode.Attributes("Descripcion").InnerText
                                        param = cmd.Parameters.Add("@Valor2", SqlDbType.VarChar)
                                        param.Value = elmNode.Attributes("Valor2").InnerText
                                        param = cmd.Parameters.Add("@Observacion", SqlDbType.VarChar)
                                        param.Value = elmNode.Attributes("Observacion").InnerText
                                        Dim xRptaxmlCDinamicas2 As New XmlDocument

                                        'ejecutar comando
                                        xRptaxmlCDinamicas2 = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)
                                    Else
                                        ' After a failure, each remaining row keeps lError at -1
                                        ' and logs again instead of calling the procedure.
                                        lError = -1
                                        sErrDescr = "Error al Grabar los valores Dinámicos"
                                        Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos", "Personas")
                                    End If


                                    ' This occupation write is inside the row loop, so it follows
                                    ' each SP_AUDINAMICAS call, up to eight times per person, with
                                    ' the same values each time. It re-checks lError because the
                                    ' dynamic call just before may have changed it.
                                    If lError = 0 Then
                                        cmd.Parameters.Clear()
                                        cmd.CommandType = CommandType.StoredProcedure
                                        cmd.CommandText = "SP_AUOcupacion"
                                        param = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                                        param.Value = Idkatios
                                        param = cmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("TDoc").InnerText
                                        param = cmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("NDoc").InnerText
                                        param = cmd.Parameters.Add("@TipoOcupacion", SqlDbType.VarChar)
                                        ' Here TipoOcupacion, Profesion and NivelEducacion are
                                        ' read from GENERALES, not from OCUPACION, and are
                                        ' required. Actividad is fixed to "00", Empresa, Cargo and
                                        ' EmailEmpresa to empty, and FechaIngreso to
                                        ' DateTime.MinValue.
                                        param.Value = xPersonaGeneral.SelectSingleNode("TipoOcupacion").InnerText
                                        param = cmd.Parameters.Add("@Actividad", SqlDbType.VarChar)
                                        param.Value = "00"

                                        param = cmd.Parameters.Add("@Empresa", SqlDbType.VarChar)
                                        param.Value = ""
                                        param = cmd.Parameters.Add("@Cargo", SqlDbType.VarChar)
                                        param.Value = ""
                                        param = cmd.Parameters.Add("@FechaIngreso", SqlDbType.Date)
                                        param.Value = New Date()

                                        param = cmd.Parameters.Add("@EmailEmpresa", SqlDbType.VarChar)
                                        param.Value = ""
                                        param = cmd.Parameters.Add("@Profesion", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("Profesion").InnerText
                                        param = cmd.Parameters.Add("@NivelEducacion", SqlDbType.VarChar)
                                        param.Value = xPersonaGeneral.SelectSingleNode("NivelEducacion").InnerText
                                        Dim xRpta3 As New XmlDocument
                                        'ejecutar comando
                                        xRpta3 = gsql1.sql_SeleccionRegistrosXMLExplicitCO(cmd, lError, lDescError)
                                    Else
                                        ' This branch is reached when the dynamic call in the same
                                        ' iteration left lError nonzero. Its description
                                        ' overwrites the one set for the dynamic values.
                                        lError = -1
                                        sErrDescr = "Error al Grabar los valores de PContratos"
                                        Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar los valores de PContratos", "Personas")
                                    End If
                                Next
                            Catch ex As Exception
                                ' An exception here, for example from a missing positional element
                                ' while the grid is being built, fails the migration before any
                                ' grid row is written.
                                lError = -1
                                sErrDescr = "Error al Grabar los valores Dinámicos"
                                Trace.we7Trace.GetInstance.escribir(1, "Error al Grabar los valores Dinámicos", "Personas")
                            End Try
                        End If

                    End If
                End If





            End If
        End If

        ' This is the single commit-or-rollback decision. lError equal to 0 after all steps
        ' commits. Any other value, whether -1 from a catch or a nonzero code left by a helper,
        ' rolls back everything written for this person.
        If lError = 0 Then
            ' The commit runs before closeConnection, because the transaction needs its connection
            ' open. The success trace lines run only after the commit returns.
            cmd.Transaction.Commit()
            gsql.closeConnection()
            xRespuesta = New XmlDocument
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TAREA EXITOSA</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(1, "Termino Migración de: " & xPersonaGeneral.SelectSingleNode("NDoc").InnerText, "Personas")
            Trace.we7Trace.GetInstance.escribir(1, "No de Personas migradas: " & noPersonas, "Personas")

        Else
            ' The rollback undoes every procedure executed on cmd for this person, including
            ' addresses, contracts or rows written before the failing one.
            cmd.Transaction.Rollback()
            gsql.closeConnection()
            xRespuesta = New XmlDocument
            ' The description is the fixed prefix followed by sErrDescr. lDescError is not
            ' included, so a failure signalled only through lError yields the prefix with a
            ' trailing space and nothing after it.
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE PERSONAS " & sErrDescr & "</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(1, "Termino con errores ERROR MIGRACIÓN DE PERSONAS " & xPersonaGeneral.SelectSingleNode("NDoc").InnerText, "Personas")
        End If
        ' Apart from the exceptions thrown before the transaction exists, every path returns a
        ' RESPUESTA document whose ERROR is either 0 or 10003.
        Return xRespuesta
    End Function
#End Region


End Class
