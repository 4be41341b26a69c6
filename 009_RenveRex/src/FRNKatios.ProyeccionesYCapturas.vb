' Reads projection results and dynamic-capture settings from SQL Server and inserts new capture
' structures and definitions, each call scoped to gsIdKatios (Idkatios in the state-time query).
' The projection readers share one flow: build a command through GSQL.crearComando, call a stored
' procedure with named parameters, get the rows back as XML from
' sql_SeleccionRegistrosXMLExplicit, and either return that XmlDocument or deserialize its child
' nodes into a PrisaDex object. The parameter methods mostly build SQL text by concatenation,
' doubling each single quote in the values. They report failure through Globales.ArmarRtaError
' with code "10003", or through an XML error reply.
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports PrisaDex

Partial Public Class FRNKatios


#Region "Repositories"

#Region "Proyecciones"

    ''' <summary>
    ''' Runs SP_GETProyEndosos with gsIdKatios, isCtivo, iResumen and isIdPrestamo and turns the XML
    ''' result into a ProyEndoso. When the caller omits the optional arguments, 0 and -1 are sent as
    ''' they stand, and -1 goes into a Decimal parameter. If no command can be created, the
    ''' connection is closed and Nothing is returned.
    ''' </summary>
    Public Function get_ProYEndoso(isCtivo As String, Optional iResumen As Integer = 0, Optional isIdPrestamo As Double = -1) As PrisaDex.ProyEndoso
        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        ' lnCodigo and lcMensld go into the command factory, but only the returned command is
        ' checked here; a Nothing command is the only early exit.
        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProyEndosos"
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Ctivo", SqlDbType.VarChar)
            loParameter.Value = isCtivo
            loParameter = .Parameters.Add("@Resumen", SqlDbType.Int)
            loParameter.Value = iResumen
            loParameter = .Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            loParameter.Value = isIdPrestamo

            loListado = New XmlDocument
            ' The XmlDocument created on the line above is replaced by the document the query
            ' returns.
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Dim objeto As New PrisaDex.ProyEndoso
            ' Each child of the root is deserialized into objeto, so the returned value is the one
            ' built from the last child. With no children, the caller gets the empty instance
            ' created just above.
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                ' The serializer is built for the runtime type of objeto. Each child element's
                ' name and content must match what XmlSerializer expects for that type, or
                ' Deserialize throws.
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                ' OuterXml wraps the single node as its own XML text, so the serializer reads it
                ' as a standalone document with that node as root.
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyEndoso)
            Next
            Return objeto
        End With

    End Function
    ''' <summary>
    ''' Follows the same command, XML and deserialize-last-node flow as get_ProYEndoso, but calls
    ''' SP_GETProYCustodioC and builds a ProyCustodio. It sends the same four parameters with the
    ''' same defaults.
    ''' </summary>
    Public Function get_ProYCustodioC(isCtivo As String, Optional iResumen As Integer = 0, Optional isIdPrestamo As Double = -1) As PrisaDex.ProyCustodio
        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYCustodioC"
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Ctivo", SqlDbType.VarChar)
            loParameter.Value = isCtivo
            loParameter = .Parameters.Add("@Resumen", SqlDbType.Int)
            loParameter.Value = iResumen
            loParameter = .Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            loParameter.Value = isIdPrestamo

            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Dim objeto As New PrisaDex.ProyCustodio
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyCustodio)
            Next
            Return objeto
        End With

    End Function
    ''' <summary>
    ''' Calls SP_GETProYPagosF with gsIdKatios and isProyecto and deserializes the result into a
    ''' ProyPagosF. Its body matches get_ProYPagosF, and get_ProYPagosFXml returns the same result
    ''' as raw XML.
    ''' </summary>
    Public Function get_ProyPagosFC(isCtivo As String, isCodCtivo As String, isProyecto As String) As PrisaDex.ProyPagosF
        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYPagosF"
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Proyecto", SqlDbType.VarChar)
            loParameter.Value = isProyecto
            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Dim objeto As New PrisaDex.ProyPagosF
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyPagosF)
            Next
            Return objeto
        End With

    End Function
    ''' <summary>
    ''' Calls SP_GETProYNovedadC with gsIdKatios and isCtivo and builds a ProyNovedadV2 from the
    ''' last child node of the result.
    ''' </summary>
    Public Function get_ProYNovedadC(isCtivo As String, Optional iResumen As Integer = 0) As PrisaDex.ProyNovedadV2
        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYNovedadC"
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Ctivo", SqlDbType.VarChar)
            loParameter.Value = isCtivo
            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Dim objeto As New PrisaDex.ProyNovedadV2
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyNovedadV2)
            Next
            Return objeto
        End With

    End Function

    ''' <summary>
    ''' Calls SP_GETProYVentasC with the same four parameters and defaults as get_ProYEndoso and
    ''' returns a ProyVentas. Unlike the other readers, it passes True as a fourth argument to the
    ''' XML select.
    ''' </summary>
    Public Function get_ProYVentasC(isCtivo As String, Optional iResumen As Integer = 0, Optional isIdPrestamo As Double = -1) As PrisaDex.ProyVentas
        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim loVentaCargos As PrisaDex.ventaCargos
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYVentasC"
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Ctivo", SqlDbType.VarChar)
            loParameter.Value = isCtivo
            loParameter = .Parameters.Add("@Resumen", SqlDbType.Int)
            loParameter.Value = iResumen
            loParameter = .Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            loParameter.Value = isIdPrestamo
            loListado = New XmlDocument
            ' The extra True argument is the only difference from the other selects' calls; the
            ' deserialization below is unchanged.
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld, True)
            Dim objeto As New PrisaDex.ProyVentas
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyVentas)
            Next
            Return objeto
        End With
    End Function
    ''' <summary>
    ''' Calls SP_GETProYVentas with gsIdKatios and isCtivo alone and returns a ProyVentas built from
    ''' the last child node. For the summary and loan parameters, use get_ProYVentasC.
    ''' </summary>
    Public Function get_ProYVentas(isCtivo As String) As PrisaDex.ProyVentas
        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim loVentaCargos As PrisaDex.ventaCargos
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYVentas"
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Ctivo", SqlDbType.VarChar)
            loParameter.Value = isCtivo
            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Dim objeto As New PrisaDex.ProyVentas
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyVentas)
            Next
            Return objeto
        End With
    End Function
    ''' <summary>
    ''' Runs the same SP_GETProYPagosF call as get_ProYPagosF but returns the XmlDocument unchanged.
    ''' Callers get every row instead of one deserialized object.
    ''' </summary>
    Public Function get_ProYPagosFXml(isCtivo As String, isCodCtivo As String, isProyecto As String) As XmlDocument

        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYPagosF"

            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Proyecto", SqlDbType.VarChar)
            loParameter.Value = isProyecto
            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            ' Nothing is deserialized here, so an empty or multi-row result reaches the caller as
            ' it is.
            Return loListado
        End With

    End Function
    ''' <summary>
    ''' Calls SP_GETProYPagosF with gsIdKatios and isProyecto and deserializes the returned nodes
    ''' into a ProyPagosF, keeping the last one.
    ''' </summary>
    Public Function get_ProYPagosF(isCtivo As String, isCodCtivo As String, isProyecto As String) As PrisaDex.ProyPagosF

        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYPagosF"

            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Proyecto", SqlDbType.VarChar)
            loParameter.Value = isProyecto
            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Dim objeto As New PrisaDex.ProyPagosF
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyPagosF)
            Next
            Return objeto
        End With

    End Function
    ''' <summary>
    ''' Calls SP_GETProYVentasDetalle with gsIdKatios, isCtivo and isIdPrestamo and returns a
    ''' ProyVentasDetalle from the last child node.
    ''' </summary>
    Public Function get_ProYVentasDetalle(isCtivo As String, isIdPrestamo As String) As PrisaDex.ProyVentasDetalle

        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long
        Dim reader As XmlTextReader
        Dim stream As StringReader

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then
            loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETProYVentasDetalle"
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Ctivo", SqlDbType.VarChar)
            loParameter.Value = isCtivo
            ' The string isIdPrestamo is bound to a BigInt parameter, so it must convert to a
            ' 64-bit integer when the command runs. For example, "12345" works and "12A" fails on
            ' execution.
            loParameter = .Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            loParameter.Value = isIdPrestamo
            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Dim objeto As New PrisaDex.ProyVentasDetalle
            For Each rNodo As XmlNode In loListado.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(objeto.GetType)
                stream = New StringReader(rNodo.OuterXml)
                reader = New XmlTextReader(stream)
                objeto = CType(serializer.Deserialize(reader), PrisaDex.ProyVentasDetalle)
            Next
            Return objeto
        End With

    End Function

#End Region

#Region "Parámetros"

    ''' <summary>
    ''' Inserts one EstructuraXCapturas row for gsIdKatios from literal SQL text. On success it
    ''' returns &lt;RESPUESTA&gt;&lt;ERROR&gt;0&lt;/ERROR&gt;&lt;/RESPUESTA&gt;; on failure it
    ''' returns the ArmarRtaError reply built from code "10003" and the error number joined to the
    ''' message.
    ''' </summary>
    Public Function empresa_insertEstructura(sCodigo As String, sDesc As String, sLabel As String, sMaxReg As String) As XmlDocument
        Dim loXmlRtaLog As New XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim loLogueo As New GSQL(gsConexion)
        Dim sqlQuery As String = ""
        Dim lcMensaje As String = ""
        Dim lnCodError As Long
        Dim glob As Globales = Globales.GetInstance()
        sqlQuery = "INSERT INTO EstructuraXCapturas(ESCodigo, ESDescripcion, ESLabel, ESMaxRegistros, IDKatios) values ("
        ' Each value goes inside single quotes with its own quotes doubled, so the SQL text stays
        ' well formed. For example, O'Neil becomes 'O''Neil'. sMaxReg is quoted like text as well,
        ' so the database converts it for ESMaxRegistros.
        sqlQuery += "'" + Replace(sCodigo, "'", "''") + "',"
        sqlQuery += "'" + Replace(sDesc, "'", "''") + "',"
        sqlQuery += "'" + Replace(sLabel, "'", "''") + "',"
        sqlQuery += "'" + Replace(sMaxReg, "'", "''") + "',"
        sqlQuery += "'" + Replace(gsIdKatios, "'", "''") + "')"

        ' The success test uses the Boolean returned by SQL_EjecutaSentencia; lnCodError and
        ' lcMensaje are read only to build the error reply.
        If loLogueo.SQL_EjecutaSentencia(sqlQuery, lnCodError, lcMensaje) Then
            loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return loXmlRta
        Else
            Return glob.ArmarRtaError("10003", lnCodError & lcMensaje)
        End If
    End Function

    ''' <summary>
    ''' Inserts one CaptDinamicasXFondo row for gsIdKatios, with every argument quoted as text.
    ''' Success and failure replies match those of empresa_insertEstructura.
    ''' </summary>
    Public Function empresa_insertCaptDinamicas(sTipo As String, sNombre As String, sDesc As String, sTDato As String, sOpciones As String, sOrden As String, sGrupo As String, sEstructura As String) As XmlDocument
        Dim loXmlRtaLog As New XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim loLogueo As New GSQL(gsConexion)
        Dim sqlQuery As String = ""
        Dim lcMensaje As String = ""
        Dim lnCodError As Long
        Dim glob As Globales = Globales.GetInstance()
        ' The VALUES order follows this column list, not the parameter list: sGrupo fills
        ' CDGrupos, sEstructura fills ESCodigo, and sOrden comes last for Orden. Adding a column
        ' means editing both lists in step.
        sqlQuery = "INSERT INTO CaptDinamicasXFondo(Tipo, Nombre, Descripcion, TipoDato, Opciones, IdKatios, CDGrupos, ESCodigo, Orden) values ("
        sqlQuery += "'" + Replace(sTipo, "'", "''") + "',"
        sqlQuery += "'" + Replace(sNombre, "'", "''") + "',"
        sqlQuery += "'" + Replace(sDesc, "'", "''") + "',"
        sqlQuery += "'" + Replace(sTDato, "'", "''") + "',"
        sqlQuery += "'" + Replace(sOpciones, "'", "''") + "',"
        sqlQuery += "'" + Replace(gsIdKatios, "'", "''") + "',"
        sqlQuery += "'" + Replace(sGrupo, "'", "''") + "',"
        sqlQuery += "'" + Replace(sEstructura, "'", "''") + "',"
        sqlQuery += "'" + Replace(sOrden, "'", "''") + "')"
        If loLogueo.SQL_EjecutaSentencia(sqlQuery, lnCodError, lcMensaje) Then
            loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return loXmlRta
        Else
            Return glob.ArmarRtaError("10003", lnCodError & lcMensaje)
        End If
    End Function

    ''' <summary>
    ''' Returns one of three XML lists for gsIdKatios, picked by isTipo. Mode 1 lists the captures
    ''' of type tipoCapt with their structure description. Mode 2 lists the distinct non-null
    ''' CDGrupos, and mode 3 lists the distinct structures. Any other value reaches
    ''' sql_SeleccionRegistrosXML with lcQuery still an empty string.
    ''' </summary>
    Public Function empresa_MantCaptDinam(isTipo As String, tipoCapt As String) As XmlDocument
        Dim loEmpresas As New XmlDocument
        Dim loLogueo As New GSQL(gsConexion)
        Dim lcQuery As String = ""
        Dim lnCodError As Long
        Dim lcMenError As String
        Dim glob As Globales = Globales.GetInstance()
        ' isTipo is a String compared with Integer literals, so Visual Basic converts it to a
        ' number first. "1" selects this branch, and a non-numeric text raises
        ' InvalidCastException.
        If isTipo = 1 Then
            lcQuery = "SELECT isnull(Nombre, '') as Nombre ,isnull(Descripcion, '') as Descripcion, isnull(TipoDato, '') as TipoDato,isnull(Opciones, '') as Opciones,isnull(Tipo, '') "
            lcQuery += "as Tipo, isnull(Orden, '') as Orden, isnull(EstructuraXCapturas.ESDescripcion, '') as  ESDescripcion   FROM CaptDinamicasXFondo "
            ' The LEFT JOIN matches on both ESCodigo and the Katios id, so a capture with no
            ' matching structure still appears, with ESDescripcion turned into '' by isnull.
            lcQuery += "LEFT JOIN EstructuraXCapturas ON  CaptDinamicasXFondo.ESCodigo = EstructuraXCapturas.ESCodigo and CaptDinamicasXFondo.IdKatios  = EstructuraXCapturas.IDKatios  "
            lcQuery += "WHERE  CaptDinamicasXFondo.Tipo = '" & Replace(tipoCapt, "'", "''") & "' and CaptDinamicasXFondo.IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' ORDER BY Tipo,Orden "
            lcQuery += " FOR XML RAW,TYPE"
        ElseIf isTipo = 2 Then
            lcQuery = "select distinct(CDGrupos) from CaptDinamicasXFondo "
            lcQuery += "where CDGrupos is not null AND IdKatios = '" + Replace(gsIdKatios, "'", "''") + "' FOR XML RAW,TYPE "
        ElseIf isTipo = 3 Then
            lcQuery = "select distinct(ESDescripcion), ESCodigo  from EstructuraXCapturas  "
            lcQuery += "where ESDescripcion is not null AND IDKatios = '" + Replace(gsIdKatios, "'", "''") + "' FOR XML RAW,TYPE "
        End If
        ' Success is decided by lnCodError after the call. Zero returns the query XML, and
        ' anything else returns the "10003" error reply.
        loEmpresas = loLogueo.sql_SeleccionRegistrosXML(lcQuery, lnCodError, lcMenError)
        If lnCodError = 0 Then
            Return loEmpresas
        Else
            Return glob.ArmarRtaError("10003", lnCodError & lcMenError)
        End If
    End Function

    ''' <summary>
    ''' Lists the captures whose Tipo is in a comma-separated isTipo list for gsIdKatios. Rows with
    ''' an empty Producto, or a Producto in that same list, are kept, ordered by Tipo then Orden.
    ''' </summary>
    Public Function empresa_DinamicasXContrato(isTipo As String) As XmlDocument
        Dim loEmpresas As New XmlDocument
        Dim loLogueo As New GSQL(gsConexion)
        Dim lcQuery As String = ""
        Dim lnCodError As Long
        Dim lcMenError As String
        Dim glob As Globales = Globales.GetInstance()
        Dim tiposLista As String = String.Empty
        ' Each piece is quoted and has its quotes doubled, then the trailing comma is removed. For
        ' example, "A,B" becomes 'A','B'. An empty isTipo yields one piece and so the list ''
        ' instead of an empty IN ().
        For Each tipo As String In isTipo.Split(",")
            tiposLista += "'" & Replace(tipo, "'", "''") & "',"
        Next
        tiposLista = tiposLista.TrimEnd(",")

        lcQuery = ""
        ' tiposLista appears twice, in the Tipo filter and in the Producto filter, so the same
        ' values drive both conditions.
        lcQuery += " SELECT isnull(Nombre, '') as Nombre ,isnull(Descripcion, '') as Descripcion, isnull(TipoDato, '') as TipoDato,isnull(Opciones, '') as Opciones,isnull(Tipo, '') as Tipo, isnull(Orden, '') as Orden FROM CaptDinamicasXFondo WHERE TIPO IN (" & tiposLista & ") AND IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND (Producto='' OR Producto IN (" & tiposLista & ")) ORDER BY Tipo,Orden"
        lcQuery += " FOR XML RAW,TYPE"

        loEmpresas = loLogueo.sql_SeleccionRegistrosXML(lcQuery, lnCodError, lcMenError)
        If lnCodError = 0 Then
            Return loEmpresas
        Else
            Return glob.ArmarRtaError("10003", lnCodError & lcMenError)
        End If
    End Function

    ''' <summary>
    ''' This overload goes through the stored procedure SP_DinamicasXContratoXProducto with
    ''' gsIdKatios, isTipo, isSolicitud and isProducto, which is '' when omitted. lnCodigo decides
    ''' between the result XML and the "10003" error reply, and a missing command returns Nothing.
    ''' </summary>
    Public Function empresa_DinamicasXContrato(isSolicitud As String, isTipo As String, Optional isProducto As String = "") As XmlDocument

        Dim loXmlRtaLog As New XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim loLogueo As New GSQL(gsConexion)
        Dim sqlQuery As String
        Dim glob As Globales = Globales.GetInstance()
        Dim loComando As SqlCommand
        Dim lcMensaje As String
        Dim lnCodigo As Long
        Dim loParameter As New SqlParameter
        Dim lcresultado As String = String.Empty

        loComando = loLogueo.crearComando(lnCodigo, lcMensaje)

        If loComando Is Nothing Then
            loLogueo.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_DinamicasXContratoXProducto"

            loParameter = .Parameters.Add("@IdKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@Tipo", SqlDbType.VarChar)
            loParameter.Value = isTipo
            loParameter = .Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            loParameter.Value = isSolicitud
            loParameter = .Parameters.Add("@Producto", SqlDbType.VarChar)
            loParameter.Value = isProducto

            loXmlRta = loLogueo.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensaje)

            If lnCodigo = 0 Then

                Return loXmlRta

            Else
                Return glob.ArmarRtaError("10003", lnCodigo & lcMensaje)
            End If
        End With

    End Function
    ''' <summary>
    ''' Returns the raw XML from SP_GetContratosxPersonas for document type sTDoc and number sNDoc
    ''' within gsIdKatios. No error code is checked, and a missing command returns Nothing.
    ''' </summary>
    Public Function get_ContratosxPersona(sTDoc As String, sNDoc As String) As XmlDocument

        Dim loCon As New GSQL(gsConexion)
        Dim loListado As XmlDocument
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim lcMensld As String
        Dim lnCodigo As Long

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        ' The colon puts the close call on the If line; the Return on the next line is still
        ' inside the block.
        If loComando Is Nothing Then : loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GetContratosxPersonas"
            loParameter = .Parameters.Add("@Tdoc", SqlDbType.VarChar)
            loParameter.Value = sTDoc
            loParameter = .Parameters.Add("@Ndoc", SqlDbType.VarChar)
            loParameter.Value = sNDoc
            loParameter = .Parameters.Add("@IDKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loListado = New XmlDocument
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Return loListado
        End With

    End Function

    ''' <summary>
    ''' Returns the raw XML from SP_GETDetalleProcesosxTipoMes for gsIdKatios and process
    ''' isProcesos, filtered by tipo and tiempo. The parameters are bound by name, so their order
    ''' here need not follow the signature order (tiempo before tipo).
    ''' </summary>
    Public Function empresa_GETDetallexNombre(isProcesos As String, tiempo As String, tipo As String) As XmlDocument
        Dim loCon As New GSQL(gsConexion)
        Dim loComando As SqlCommand = Nothing
        Dim loParameter As New SqlParameter
        Dim loListado As New XmlDocument
        Dim lcMensld As String
        Dim lnCodigo As Long

        loComando = loCon.crearComando(lnCodigo, lcMensld)

        If loComando Is Nothing Then : loCon.closeConnection()
            Return Nothing
        End If

        With loComando
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GETDetalleProcesosxTipoMes"
            loParameter = .Parameters.Add("@IdKatios", SqlDbType.VarChar)
            loParameter.Value = gsIdKatios
            loParameter = .Parameters.Add("@IDPROCESO", SqlDbType.VarChar)
            loParameter.Value = isProcesos
            loParameter = .Parameters.Add("@TIPO", SqlDbType.VarChar)
            loParameter.Value = tipo
            loParameter = .Parameters.Add("@TIEMPO", SqlDbType.VarChar)
            loParameter.Value = tiempo
            loListado = loCon.sql_SeleccionRegistrosXMLExplicit(loComando, lnCodigo, lcMensld)
            Return loListado
        End With

    End Function

    ''' <summary>
    ''' Reads Actividad, TiempoOK and TiempoAdvertencia from TActividadesProcesos for Idkatios and
    ''' renames the XML so callers get Tiempos/Tiempo elements with idEstado, t1 and t2. On a query
    ''' error it returns an empty RESPUESTA document instead.
    ''' </summary>
    Public Function empresa_GETTEstadoTiempo() As XmlDocument
        Dim eeValidacion As New GSQL(gsConexion)
        Dim eeTiempos As New XmlDocument
        Dim glob As Globales
        Dim lnCodError As Long
        Dim lcMenError As String

        Dim lcQuery As String
        lcQuery = "select Actividad as Subestado, TiempoOK, TiempoAdvertencia from TActividadesProcesos "
        ' FOR XML AUTO names each row element after the table, which is why the renames below look
        ' for TActividadesProcesos.
        lcQuery += " where IDKatios ='" & Replace(Idkatios, "'", "''") & "' for xml auto, type"
        eeTiempos = eeValidacion.sql_SeleccionRegistrosXML(lcQuery, lnCodError, lcMenError)

        Dim lcResulta As String
        ' The renames are plain text replacements over the whole XML, so they also change matching
        ' text inside attribute values. For example, <RESPUESTA><TActividadesProcesos
        ' Subestado="X" TiempoOK="5" TiempoAdvertencia="9"/></RESPUESTA> becomes <Tiempos><Tiempo
        ' idEstado="X" t1="5" t2="9"/></Tiempos>.
        lcResulta = eeTiempos.InnerXml
        lcResulta = lcResulta.Replace("RESPUESTA", "Tiempos")
        lcResulta = lcResulta.Replace("TActividadesProcesos", "Tiempo")
        lcResulta = lcResulta.Replace("Subestado", "idEstado")

        ' These two run after TActividadesProcesos has become Tiempo. That step leaves TiempoOK
        ' and TiempoAdvertencia untouched, so they can still be found here.
        lcResulta = lcResulta.Replace("TiempoOK", "t1")
        lcResulta = lcResulta.Replace("TiempoAdvertencia", "t2")
        eeTiempos = New XmlDocument
        eeTiempos.LoadXml(lcResulta)

        ' The error code is checked only after the renamed text has been reloaded, so the reload
        ' must succeed before the error branch can swap in the empty RESPUESTA document.
        If lnCodError = 0 Then

            Return eeTiempos
        Else

            eeTiempos.LoadXml("<RESPUESTA></RESPUESTA>")
            Return eeTiempos

        End If

    End Function


#End Region

#End Region

End Class
