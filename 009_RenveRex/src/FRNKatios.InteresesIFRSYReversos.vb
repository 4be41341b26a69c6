' Runs stored procedures for daily interest processing and for reversing transactions. Results
' come back either as DataSets or as RESPUESTA XML envelopes that carry an ERROR code (0 on
' success) and an optional DESCRIPCION. Most database methods follow one pattern: open a GSql on
' gsConexion, get a transaction-bound SqlCommand from crearTransaccion, return Nothing if that
' fails, fill the parameters, execute, commit or roll back depending on the IdError out value,
' then close the connection. The poblar methods write with CONSULTA 0 and a process id, while
' getTotalInfoIntMora reads the same mora procedure with CONSULTA 1. Reversals flow from
' procesarReversoMasivo into procesarReversoXIDDiario, which turns one diary's attributes into a
' TRXReversoV2 call.
Imports Trace.we7Trace
Imports Microsoft.VisualBasic.DateAndTime
Imports ElraZo
Imports PrisaDex

Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Drawing.Font
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports wnvhtmltopdf.Converters
Imports wnvhtmltopdf.Interop

Partial Public Class FRNKatios

#Region "Modulo Corrientes"
    ''' <summary>
    ''' Calls SP_IMoraXDia in read mode (CONSULTA 1) and returns the result set for the given date
    ''' and libranza list. It is the query counterpart of poblarIntMoratorios, which calls the same
    ''' procedure with CONSULTA 0 and a process id. The DataSet is returned as the select helper
    ''' produced it, because IdError is not consulted. The method returns Nothing if no transaction
    ''' could be created or if an exception occurs.
    ''' </summary>
    Public Function getTotalInfoIntMora(ByVal dFechaGen As Date, ByVal sLibranzas As String) As DataSet
        Dim xmlResponse As New Xml.XmlDocument

        ' The GSql is constructed outside the Try, so a failure in its constructor reaches the
        ' caller instead of producing Nothing.
        Dim oGsql As New GSql(gsConexion)
        Try

            Dim xmlResult As New Xml.XmlDocument
            Dim IdError As Int64
            Dim DescripError As String

            Dim oDs As New DataSet
            Dim oGlobales As Globales = Globales.GetInstance()
            Dim sKatios As String = Nothing

            Dim oParam As New SqlClient.SqlParameter

            ' crearTransaccion fills IdError and DescripError by reference and returns Nothing
            ' when no command is available. In that case the connection is closed and Nothing is
            ' returned before any parameter is added.
            Dim oTrxCommand As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
            If oTrxCommand Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            End If
            oTrxCommand.Parameters.Clear()

            oTrxCommand.CommandType = CommandType.StoredProcedure
            oTrxCommand.CommandText = "SP_IMoraXDia"

            oParam = oTrxCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oTrxCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            ' Only the date part is sent, so a time of day on dFechaGen has no effect on which day
            ' is processed.
            oParam.Value = dFechaGen.Date

            oParam = oTrxCommand.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
            oParam.Value = sLibranzas

            oParam = oTrxCommand.Parameters.Add("@CONSULTA", SqlDbType.Bit)
            ' A CONSULTA bit of 1 selects query behaviour in the procedure. The poblar methods
            ' send 0 to the same or sibling procedures.
            oParam.Value = 1

            oDs = oGsql.sql_SeleccionRegistrosDataSet(oTrxCommand, IdError, DescripError)


            oGsql.closeConnection()

            Return oDs
        Catch ex As Exception
            oGsql.closeConnection()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the day's advance-interest rows through SP_IAnticipadosXDia inside one transaction. It
    ''' returns an XML envelope: ERROR 0 after a commit, or the helper's IdError and escaped
    ''' DescripError after a rollback. ERROR 999 is returned on an exception, and Nothing is
    ''' returned if the transaction could not be created. Callers must therefore handle both Nothing
    ''' and XML.
    ''' </summary>
    Public Function poblarIntAnticipados(ByVal dFechaGen As Date, ByVal sLibranzas As String, ByVal sIDProceso As Integer) As Xml.XmlDocument
        'Subir la info para poblar tablas
        Dim xmlResponse As New Xml.XmlDocument
        ' Unlike the sibling methods, the GSql here is created inside the Try. A constructor
        ' failure then yields the 999 envelope, which is why the Catch checks for Nothing before
        ' closing.
        Dim oGsql As GSql = Nothing

        Try

            Dim xmlResult As New Xml.XmlDocument
            Dim IdError As Int64
            Dim DescripError As String
            Dim sResultado As String

            oGsql = New GSql(gsConexion)
            Dim oGlobales As Globales = Globales.GetInstance()
            Dim sKatios As String = Nothing

            Dim oParam As New SqlClient.SqlParameter

            Dim oTrxCommand As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
            If oTrxCommand Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            End If
            oTrxCommand.Parameters.Clear()

            oTrxCommand.CommandType = CommandType.StoredProcedure
            oTrxCommand.CommandText = "SP_IAnticipadosXDia"

            oParam = oTrxCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oTrxCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            oParam.Value = dFechaGen.Date

            oParam = oTrxCommand.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
            oParam.Value = sLibranzas

            oParam = oTrxCommand.Parameters.Add("@CONSULTA", SqlDbType.Bit)
            oParam.Value = 0

            ' The process id is sent as Decimal although it arrives as an Integer. ADO.NET
            ' converts it when the command runs.
            oParam = oTrxCommand.Parameters.Add("@IdProceso", SqlDbType.Decimal)
            oParam.Value = sIDProceso

            ' The helper reports failure through IdError rather than by throwing. The
            ' commit-or-rollback decision below rests entirely on that value.
            sResultado = oGsql.sql_EjecutarProcedimientoXTransaccion(oTrxCommand, IdError, DescripError)
            If IdError = 0 Then
                oTrxCommand.Transaction.Commit()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oTrxCommand.Transaction.Rollback()
                ' SecurityElement.Escape turns characters such as <, & and quotes into entities.
                ' Without it, a database message like "a < b" would make LoadXml throw and send
                ' control to the 999 branch.
                xmlResponse.LoadXml("<RESPUESTA><ERROR>" & IdError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(DescripError) & "</DESCRIPCION></RESPUESTA>")
            End If
            oGsql.closeConnection()
            Return xmlResponse
        Catch ex As Exception
            If oGsql IsNot Nothing Then oGsql.closeConnection()
            xmlResponse = New Xml.XmlDocument
            xmlResponse.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error: Excepcion no controlada, al agregar la liquidacion</DESCRIPCION></RESPUESTA>")
            Return xmlResponse
        End Try
    End Function
    ''' <summary>
    ''' Same flow as poblarIntAnticipados, but it calls SP_ICorrientesXDia to load current interest
    ''' for the date, libranzas and process id. The GSql is created before the Try, so a constructor
    ''' exception propagates to the caller.
    ''' </summary>
    Public Function poblarIntCorrientes(ByVal dFechaGen As Date, ByVal sLibranzas As String, ByVal sIDProceso As Integer) As Xml.XmlDocument
        'Subir la info para poblar tablas
        Dim xmlResponse As New Xml.XmlDocument

        Dim oGsql As New GSql(gsConexion)
        Try

            Dim xmlResult As New Xml.XmlDocument
            Dim IdError As Int64
            Dim DescripError As String
            Dim sResultado As String

            Dim oGlobales As Globales = Globales.GetInstance()
            Dim sKatios As String = Nothing

            Dim oParam As New SqlClient.SqlParameter

            Dim oTrxCommand As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
            If oTrxCommand Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            End If
            oTrxCommand.Parameters.Clear()

            oTrxCommand.CommandType = CommandType.StoredProcedure
            oTrxCommand.CommandText = "SP_ICorrientesXDia"

            oParam = oTrxCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oTrxCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            oParam.Value = dFechaGen.Date

            oParam = oTrxCommand.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
            oParam.Value = sLibranzas

            oParam = oTrxCommand.Parameters.Add("@CONSULTA", SqlDbType.Bit)
            oParam.Value = 0

            oParam = oTrxCommand.Parameters.Add("@IdProceso", SqlDbType.Decimal)
            oParam.Value = sIDProceso

            sResultado = oGsql.sql_EjecutarProcedimientoXTransaccion(oTrxCommand, IdError, DescripError)
            If IdError = 0 Then
                oTrxCommand.Transaction.Commit()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oTrxCommand.Transaction.Rollback()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>" & IdError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(DescripError) & "</DESCRIPCION></RESPUESTA>")
            End If
            oGsql.closeConnection()
            Return xmlResponse
        Catch ex As Exception
            oGsql.closeConnection()
            xmlResponse = New Xml.XmlDocument
            xmlResponse.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error: Excepcion no controlada, al agregar la liquidacion</DESCRIPCION></RESPUESTA>")
            Return xmlResponse
        End Try
    End Function
    Public Function getIntCorrientesDiario(ByVal dFechaGen As Date, ByVal sLibranzas As String) As DataSet
        Dim xmlResponse As New Xml.XmlDocument

        Dim oGsql As New GSql(gsConexion)
        Try

            Dim xmlResult As New Xml.XmlDocument
            Dim IdError As Int64
            Dim DescripError As String

            Dim oDs As New DataSet
            Dim oGlobales As Globales = Globales.GetInstance()
            Dim sKatios As String = Nothing

            Dim oParam As New SqlClient.SqlParameter

            Dim oTrxCommand As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
            If oTrxCommand Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            End If
            oTrxCommand.Parameters.Clear()

            oTrxCommand.CommandType = CommandType.StoredProcedure
            oTrxCommand.CommandText = "SP_REPORTEINTERESESCORRIENTES"

            oParam = oTrxCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oTrxCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            oParam.Value = dFechaGen.Date

            ' A select runs inside the transaction, so the transaction still has to be committed
            ' or rolled back before the connection is closed.
            oDs = oGsql.sql_SeleccionRegistrosDataSet(oTrxCommand, IdError, DescripError)

            If IdError = 0 Then
                oTrxCommand.Transaction.Commit()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oTrxCommand.Transaction.Rollback()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>" & IdError & "</ERROR><DESCRIPCION>" & DescripError & "</DESCRIPCION></RESPUESTA>")
                ' On error the DataSet is discarded. Callers therefore see Nothing rather than a
                ' partial result, and the envelope built above stays local.
                oDs = Nothing
            End If
            oGsql.closeConnection()
            Return oDs
        Catch ex As Exception
            oGsql.closeConnection()
            xmlResponse = New Xml.XmlDocument
            xmlResponse.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error: Excepcion no controlada, al agregar la liquidacion</DESCRIPCION></RESPUESTA>")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Monthly counterpart of getIntCorrientesDiario, calling SP_REPORTEINTERESESCORRIENTESMENSUAL
    ''' with the same two parameters. It has the same rule of returning Nothing on any failure.
    ''' </summary>
    Public Function getIntCorrientesMensual(ByVal dFechaGen As Date, ByVal sLibranzas As String) As DataSet
        Dim xmlResponse As New Xml.XmlDocument

        Dim oGsql As New GSql(gsConexion)
        Try

            Dim xmlResult As New Xml.XmlDocument
            Dim IdError As Int64
            Dim DescripError As String

            Dim oDs As New DataSet
            Dim oGlobales As Globales = Globales.GetInstance()
            Dim sKatios As String = Nothing

            Dim oParam As New SqlClient.SqlParameter

            Dim oTrxCommand As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
            If oTrxCommand Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            End If
            oTrxCommand.Parameters.Clear()

            oTrxCommand.CommandType = CommandType.StoredProcedure
            oTrxCommand.CommandText = "SP_REPORTEINTERESESCORRIENTESMENSUAL"

            oParam = oTrxCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oTrxCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            oParam.Value = dFechaGen.Date

            oDs = oGsql.sql_SeleccionRegistrosDataSet(oTrxCommand, IdError, DescripError)

            If IdError = 0 Then
                oTrxCommand.Transaction.Commit()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oTrxCommand.Transaction.Rollback()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>" & IdError & "</ERROR><DESCRIPCION>" & DescripError & "</DESCRIPCION></RESPUESTA>")
                oDs = Nothing
            End If
            oGsql.closeConnection()
            Return oDs
        Catch ex As Exception
            oGsql.closeConnection()
            xmlResponse = New Xml.XmlDocument
            xmlResponse.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error: Excepcion no controlada, al agregar la liquidacion</DESCRIPCION></RESPUESTA>")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Modulo Moras"
    ''' <summary>
    ''' Writes the day's default-interest rows with SP_IMoraXDia in write mode (CONSULTA 0) under
    ''' the given process id. It commits or rolls back on IdError and reports the outcome as a
    ''' RESPUESTA envelope, or as Nothing when no transaction is available.
    ''' </summary>
    Public Function poblarIntMoratorios(ByVal dFechaGen As Date, ByVal sLibranzas As String, ByVal sIDProceso As Integer) As Xml.XmlDocument
        'Subir la info para poblar tablas
        Dim xmlResponse As New Xml.XmlDocument

        Dim oGsql As New GSql(gsConexion)
        Try

            Dim xmlResult As New Xml.XmlDocument
            Dim IdError As Int64
            Dim DescripError As String
            Dim sResultado As String

            Dim oGlobales As Globales = Globales.GetInstance()
            Dim sKatios As String = Nothing

            Dim oParam As New SqlClient.SqlParameter

            Dim oTrxCommand As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
            If oTrxCommand Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            End If
            oTrxCommand.Parameters.Clear()

            oTrxCommand.CommandType = CommandType.StoredProcedure
            oTrxCommand.CommandText = "SP_IMoraXDia"

            oParam = oTrxCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oTrxCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            oParam.Value = dFechaGen.Date

            oParam = oTrxCommand.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
            oParam.Value = sLibranzas

            oParam = oTrxCommand.Parameters.Add("@CONSULTA", SqlDbType.Bit)
            oParam.Value = 0

            oParam = oTrxCommand.Parameters.Add("@IdProceso", SqlDbType.Decimal)
            oParam.Value = sIDProceso

            sResultado = oGsql.sql_EjecutarProcedimientoXTransaccion(oTrxCommand, IdError, DescripError)
            If IdError = 0 Then
                oTrxCommand.Transaction.Commit()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oTrxCommand.Transaction.Rollback()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>" & IdError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(DescripError) & "</DESCRIPCION></RESPUESTA>")
            End If
            oGsql.closeConnection()
            Return xmlResponse
        Catch ex As Exception
            oGsql.closeConnection()
            xmlResponse = New Xml.XmlDocument
            xmlResponse.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error: Excepcion no controlada, al agregar la liquidacion</DESCRIPCION></RESPUESTA>")
            Return xmlResponse
        End Try
    End Function

#End Region


#Region "Reversos"

    ''' <summary>
    ''' Returns, as XML, the rows produced by SP_GetAllKasociadasParametros, which takes no
    ''' parameters. The command is created before the Try, so a creation failure returns Nothing.
    ''' Later failures come back as ERROR 1, taken from the helper's DescripError, or as ERROR 1004
    ''' carrying the exception message.
    ''' </summary>
    Public Function get_AllKAsociadas() As Xml.XmlDocument
        Dim xmlResponse As New Xml.XmlDocument
        Dim IdError As Int64
        Dim DescripError As String
        Dim oGsql As New GSql(gsConexion)
        Dim sqlComando As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
        If sqlComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If
        Dim oParam As SqlParameter
        Try
            sqlComando.Parameters.Clear()
            sqlComando.CommandType = CommandType.StoredProcedure
            sqlComando.CommandText = "SP_GetAllKasociadasParametros"
            ' The helper returns a new XmlDocument, replacing the one created at the start. The
            ' error branches below overwrite its content with LoadXml.
            xmlResponse = oGsql.sql_SeleccionRegistrosXMLExplicit(sqlComando, IdError, DescripError, False)
            If IdError = 0 Then
                sqlComando.Transaction.Commit()
            Else
                sqlComando.Transaction.Rollback()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & DescripError & "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            xmlResponse.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>")
        Finally
            ' Finally closes the connection on every path after the Try begins, including the
            ' exception path.
            oGsql.closeConnection()
        End Try
        Return xmlResponse
    End Function

    ''' <summary>
    ''' This filters by the sIdkatios argument, not gsIdKatios. It has no Catch block, so exceptions
    ''' from the query reach the caller.
    ''' </summary>
    Public Function get_CreditosActivos(sIdkatios As String) As Xml.XmlDocument
        Dim xmlResponse As New Xml.XmlDocument
        Dim IdError As Int64
        Dim DescripError As String
        Dim oParam As SqlParameter
        Dim oGsql As New GSql(gsConexion)
        Dim sqlComando As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
        If sqlComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If
        sqlComando.Parameters.Clear()
        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_GetCreditosActivos"
        ' The parameter name's casing differs from the other methods (@IDKatios). SQL Server
        ' parameter names are normally matched without regard to case.
        oParam = sqlComando.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = sIdkatios

        oParam = sqlComando.Parameters.Add("@IDEstado", SqlDbType.Char)
        ' The state filter is fixed, so this method can only return credits in the ACTIVO state.
        oParam.Value = "ACTIVO"


        Try
            xmlResponse = oGsql.sql_SeleccionRegistrosXMLExplicit(sqlComando, IdError, DescripError, False)
            If IdError = 0 Then
                sqlComando.Transaction.Commit()
            Else
                sqlComando.Transaction.Rollback()
                xmlResponse.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & DescripError & "</DESCRIPCION></RESPUESTA>")
            End If
        Finally
            ' Even though exceptions are not caught, Finally still closes the connection before
            ' they reach the caller.
            oGsql.closeConnection()
        End Try

        Return xmlResponse
    End Function

    ''' <summary>
    ''' Looks up reversal information for one voucher, associated K and payment type through
    ''' SP_GET_INFOREVERSO. It uses the Idkatios property rather than gsIdKatios. There is no Try,
    ''' so exceptions from the command or the query reach the caller.
    ''' </summary>
    Public Function getInforReversoXComprobante(sComprobante As String, sKAsociada As String, sTipoPago As String) As Xml.XmlDocument
        Dim xmlResponse As New Xml.XmlDocument
        Dim IdError As Int64
        Dim DescripError As String
        Dim oParam As SqlParameter
        Dim oGsql As New GSql(gsConexion)
        Dim sqlComando As SqlCommand = oGsql.crearTransaccion(IdError, DescripError)
        If sqlComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If
        sqlComando.Parameters.Clear()
        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_GET_INFOREVERSO"
        oParam = sqlComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParam.Value = Me.Idkatios

        oParam = sqlComando.Parameters.Add("@COMPROBANTE", SqlDbType.VarChar)
        oParam.Value = sComprobante

        oParam = sqlComando.Parameters.Add("@KASOCIADA", SqlDbType.VarChar)
        oParam.Value = sKAsociada

        oParam = sqlComando.Parameters.Add("@TIPOPAGO", SqlDbType.VarChar)
        oParam.Value = sTipoPago

        xmlResponse = oGsql.sql_SeleccionRegistrosXMLExplicit(sqlComando, IdError, DescripError, False)
        If IdError = 0 Then
            sqlComando.Transaction.Commit()
        Else
            sqlComando.Transaction.Rollback()
            ' ERROR 1 with the raw DescripError replaces whatever the helper returned, so callers
            ' test only the ERROR node.
            xmlResponse.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & DescripError & "</DESCRIPCION></RESPUESTA>")
        End If
        oGsql.closeConnection()

        Return xmlResponse
    End Function

    ''' <summary>
    ''' Reverses a single diary entry. It reads the entry's detail and then, only for an entry that
    ''' is not itself a reversal, gathers its attributes and delegates to TRXReversoV2. The return
    ''' value is TRXReversoV2's result. Nothing is returned when the detail contains an ERROR
    ''' element, when the TipoTrx attribute is absent, or when the attribute equals "RV".
    ''' </summary>
    Public Function procesarReversoXIDDiario(iIdDiairio As String) As Xml.XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "procesarReverso", "Inicio")

        Dim oDRXml As New Xml.XmlDocument

        ' The same id is passed as both the start and end of the range, so the detail covers
        ' exactly this one diary entry.
        oDRXml = Me.empresa_DetalleTrxV3(iIdDiairio, iIdDiairio, "PRINCIPAL")
        ' The XPath //ERROR matches an ERROR element at any depth, so any error reported by the
        ' detail call stops processing.
        If oDRXml.SelectSingleNode("//ERROR") Is Nothing Then

            Dim ibReversoDesembolso As Boolean
            Dim fechaProceso As Date
            'Obtener Info del Diario
            Dim amontoDesembolso As Double

            Dim skKasociadas, stcodctivo, stCtivos As String
            Dim sIdReversado As String = ""
            ' GetNamedItem is case-sensitive, so the attribute is checked under both TipoTrx and
            ' TIPOTRX. The flag becomes True if either spelling is present with a value other than
            ' "RV". A value of "RV" or " RV " (after Trim) keeps the flag False, while "rv" sets
            ' it True because Equals is case-sensitive.
            If Not (oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("TipoTrx") Is Nothing OrElse oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("TipoTrx").Value.Trim().Equals("RV")) Then
                ibReversoDesembolso = True
            Else
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("IdReverso") Is Nothing Then
                    sIdReversado = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("IdReverso").InnerText.Trim
                End If
            End If
            If Not (oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("TIPOTRX") Is Nothing OrElse oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("TIPOTRX").Value.Trim().Equals("RV")) Then
                ibReversoDesembolso = True
            Else
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("IdReverso") Is Nothing Then
                    sIdReversado = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("IdReverso").InnerText.Trim
                End If
            End If


            If ibReversoDesembolso = True Then
                Dim sMemo As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Memo") Is Nothing Then
                    sMemo = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Memo").Value.Trim
                End If

                ' The amount defaults to 0 when Valor is missing or not numeric. Otherwise the
                ' trimmed text is converted implicitly to Double, so "1500.50" becomes 1500.5
                ' under the current culture.
                amontoDesembolso = 0

                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Valor") Is Nothing AndAlso _
                                        IsNumeric(oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Valor").Value) Then
                    amontoDesembolso = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Valor").Value.Trim()
                End If

                Dim stDato1 As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Dato1") Is Nothing Then
                    stDato1 = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Dato1").Value.Trim()
                End If

                Dim stDato2 As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Dato2") Is Nothing Then
                    stDato2 = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Dato2").Value.Trim()
                End If

                stCtivos = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Ctivo") Is Nothing Then
                    stCtivos = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Ctivo").Value.Trim()
                End If

                stcodctivo = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("CodCtivo") Is Nothing Then
                    stcodctivo = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("CodCtivo").Value.Trim()
                End If

                skKasociadas = String.Empty
                ' The associated key is built as Ctivo@CodCtivo. For example, Ctivo "K01" and
                ' CodCtivo "7" give "K01@7", and when both attributes are missing the value is
                ' just "@".
                skKasociadas = stCtivos & "@" & stcodctivo

                Dim sNombre As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Nombre") Is Nothing Then
                    sNombre = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Nombre").Value.Trim
                End If

                Dim sCuenta As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Cuenta") Is Nothing Then
                    sCuenta = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Cuenta").Value.Trim()
                End If


                Dim sIdTrx As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("IdTrx") Is Nothing Then
                    sIdTrx = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("IdTrx").Value.Trim
                End If

                Dim sRef2 As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Ref2") Is Nothing Then
                    sRef2 = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Ref2").Value.Trim
                End If

                Dim ssobservacion As String = String.Empty
                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Observacion") Is Nothing Then
                    ssobservacion = oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("Observacion").Value.Trim
                End If

                ' The process date falls back to the current date and time. It is replaced by
                ' FechaEfectiva only when that attribute exists and IsDate accepts it.
                fechaProceso = Now()

                If Not oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("FechaEfectiva") Is Nothing AndAlso _
                        IsDate(oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("FechaEfectiva").Value) Then
                    fechaProceso = CDate(oDRXml.SelectSingleNode("//Diario").Attributes.GetNamedItem("FechaEfectiva").Value.Trim())
                End If

                'Construir la transaccion

                Return Me.TRXReversoV2(fechaProceso, sNombre, "RV " + sMemo, oDRXml, amontoDesembolso, stDato1, stDato2, sRef2, sIdTrx, skKasociadas, iIdDiairio, sCuenta, ssobservacion, "P", "")
            End If
        End If
        ' Reached when the detail had an ERROR element or the entry was not eligible for reversal.
        ' Both cases are logged the same way and return Nothing.
        Trace.we7Trace.GetInstance.escribir(0, "procesarReverso", "Salio Error")
        Return Nothing
    End Function

    ''' <summary>
    ''' Reverses each id in a comma-separated list in order, updating oProceso.Avance after every
    ''' id. It returns one envelope: ERROR 0 if every id succeeded or 999 otherwise, DESCRIPCION
    ''' with the collected messages, and DIARIO with one "id - OK" or "id - Error" line per id. Any
    ''' exception replaces all of this with ERROR 1.
    ''' </summary>
    Public Function procesarReversoMasivo(oProceso As ProcesosEA, sIDDiario As String) As Xml.XmlDocument
        Dim xmlResponse As New Xml.XmlDocument
        Try
            Dim arrTmp() As String
            Dim xmlError As Xml.XmlNode
            Dim ierrores, icont As Integer
            Dim sError As String
            Dim sDiario As String
            Dim oDiarioProcesado As Xml.XmlDocument
            icont = 0
            ierrores = 0
            oDiarioProcesado = New Xml.XmlDocument

            sError = String.Empty
            ' Items are not trimmed or filtered. "5, 6" yields "5" and " 6", and an empty input
            ' still yields one empty item that gets processed.
            arrTmp = sIDDiario.Split(",")
            icont = arrTmp.Length
            sDiario = String.Empty
            xmlResponse.LoadXml("<RESPUESTA/>")
            For Each sItemel As String In arrTmp
                sDiario = sDiario & sItemel & " - "
                oDiarioProcesado = Me.procesarReversoXIDDiario(sItemel)

                ' An id counts as failed when no document comes back, or when /RESPUESTA/ERROR
                ' exists with text other than "0". A response without that node counts as success.
                If oDiarioProcesado Is Nothing OrElse (Not (oDiarioProcesado.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing) AndAlso (oDiarioProcesado.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0")) Then
                    If Not oDiarioProcesado Is Nothing AndAlso Not oDiarioProcesado.SelectSingleNode("/RESPUESTA/TECNICA") Is Nothing Then
                        ' A TECNICA element in the failed response supplies the message. Otherwise
                        ' a generic line naming the id is used.
                        sError = sError + oDiarioProcesado.SelectSingleNode("/RESPUESTA/TECNICA").InnerText + " En Diario: " + sItemel + vbCrLf
                    Else
                        sError = sError + " Error al procesar el reverso con IDDiario: " + sItemel + vbCrLf
                    End If
                    sDiario = sDiario & "Error"
                Else
                    sDiario = sDiario & "OK"
                End If
                ' Despite its name, this counter counts processed ids, successful or not. The
                ' progress percentage is derived from it.
                ierrores += 1
                ' With 4 ids, Avance goes 25, 50, 75 and 100. With 3 ids, the / operator gives
                ' 33.33… and 66.66… before the assignment to Avance.
                oProceso.Avance = (((ierrores) * 100) / icont)
                Me.updateProceso(oProceso)
                sDiario = sDiario & vbCrLf
            Next sItemel

            xmlError = xmlResponse.CreateElement("ERROR")
            If sError = String.Empty Then
                ' The numbers are converted to the text "0" or "999". Only an empty message string
                ' counts as overall success.
                xmlError.InnerText = 0
            Else
                xmlError.InnerText = 999
            End If
            xmlResponse.DocumentElement.AppendChild(xmlResponse.ImportNode(xmlError, True))

            xmlError = xmlResponse.CreateElement("DESCRIPCION")
            xmlError.InnerText = sError
            xmlResponse.DocumentElement.AppendChild(xmlResponse.ImportNode(xmlError, True))

            xmlError = xmlResponse.CreateElement("DIARIO")
            xmlError.InnerText = sDiario
            xmlResponse.DocumentElement.AppendChild(xmlResponse.ImportNode(xmlError, True))
            ' Progress is forced to 100 and saved once more after the loop, even when the loop
            ' already reached 100.
            oProceso.Avance = 100
            Me.updateProceso(oProceso)
            Return xmlResponse
        Catch ex As Exception
            xmlResponse = New Xml.XmlDocument
            xmlResponse.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error no controlado en negocio</DESCRIPCION></RESPUESTA>")
            Return xmlResponse
        End Try
    End Function


#End Region

End Class
