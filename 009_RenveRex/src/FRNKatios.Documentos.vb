Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports OfficeOpenXml
Imports PrisaDex

''' <summary>
''' Members that Documentos calls on FRNKatios and that no other piece holds.
''' </summary>
Partial Public Class FRNKatios

    ''' <summary>
    ''' The loan isCtivo, read on the caller's transaction when oCmdEjecutar is given, else on a
    ''' connection of its own. oSQL, the caller's connection, is not needed to read it.
    ''' </summary>
    Public Function get_OPrestamo(ByVal isCtivo As String, ByVal tipo As String, ByVal oCmdEjecutar As SqlCommand, ByVal oSQL As WE8Persistencia.GSQL) As PRSTSM
        Dim lError As Long = 0
        If oCmdEjecutar Is Nothing Then
            Return get_OPrestamo(isCtivo, lError, tipo)
        End If
        Return get_OPrestamo(isCtivo, oCmdEjecutar, lError, tipo)
    End Function

    ''' <summary>
    ''' insertUpdateArchivo on the caller's transaction: the FileSystem row of the file is updated
    ''' when one stands at the same path, name and kind, else it is inserted. Without a command it
    ''' is the plain insertUpdateArchivo.
    ''' </summary>
    Public Function insertUpdateArchivo(ByVal isNDoc As String, ByVal isIdKatios As String, ByVal isTipo As String,
                                        ByVal isMemo As String, ByVal isFecha As String, ByVal isPath As String,
                                        ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String,
                                        ByVal isFechaMod As String, ByVal isNombre As String, ByVal isTag As String,
                                        ByVal isTipoProd As String, ByVal isIdProducto As String, ByVal isOrigen As String,
                                        ByVal isTipoEjecucion As String, ByVal isKAsociada As String, ByVal ilFileSize As Long,
                                        ByVal oCmdEjecutar As SqlCommand, Optional ByVal oSql As WE8Persistencia.GSQL = Nothing) As XmlDocument
        If oCmdEjecutar Is Nothing Then
            Return insertUpdateArchivo(isNDoc, isIdKatios, isTipo, isMemo, isFecha, isPath, isNInterno, isExtension, isTDoc,
                                       isFechaMod, isNombre, isTag, isTipoProd, isIdProducto, isOrigen, isTipoEjecucion,
                                       isKAsociada, ilFileSize)
        End If
        Dim olRta As New XmlDocument
        isPath = isPath.Replace("\\", "\").Replace(" \", "\")
        Try
            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = "UPDATE FileSystem SET Tipo=@Tipo, Memo=@Memo, Fecha=@Fecha, FechaSubida=@FechaSubida, NInterno=@NInterno, " &
                "FechaMod=@FechaMod, Tag=@Tag, Origen=@Origen, KASOCIADA=@KAsociada WHERE Path=@Path AND Nombre=@Nombre AND IdKatios=@IdKatios AND TipoEjecucion=@TipoEjecucion"
            agregarParametrosArchivo(oCmdEjecutar, isNDoc, isIdKatios, isTipo, isMemo, isFecha, isPath, isNInterno, isExtension, isTDoc,
                                     isFechaMod, isNombre, isTag, isTipoProd, isIdProducto, isOrigen, isTipoEjecucion, isKAsociada)
            If oCmdEjecutar.ExecuteNonQuery() = 0 Then
                ' A new file: its Codigo is the next fund consecutive and Cons the number closing a
                ' name such as Carpeta_NDoc_3.
                Dim sFondeador As String = get_CtivoFondondeador(21, oCmdEjecutar).Split("-").GetValue(1)
                Dim iCons As Integer = 0
                Dim sNombreSinExt As String = isNombre.Split(".")(0)
                If sNombreSinExt.Split("_").Length = 3 AndAlso IsNumeric(sNombreSinExt.Split("_")(2)) Then iCons = CInt(sNombreSinExt.Split("_")(2))
                oCmdEjecutar.CommandType = CommandType.Text
                oCmdEjecutar.Parameters.Clear()
                oCmdEjecutar.CommandText = "SET IDENTITY_INSERT FileSystem ON INSERT INTO FileSystem(NDoc,IdKatios,Tipo,Memo,Fecha,FechaSubida,Path,NInterno,Extension,TDoc,FechaMod,Nombre,Tag,TipoProd,IdProducto,Origen,Codigo,TipoEjecucion,KASOCIADA,fileSize,Cons) " &
                    "VALUES(@NDoc,@IdKatios,@Tipo,@Memo,@Fecha,@FechaSubida,@Path,@NInterno,@Extension,@TDoc,@FechaMod,@Nombre,@Tag,@TipoProd,@IdProducto,@Origen,@Codigo,@TipoEjecucion,@KAsociada,@FileSize,@Cons) SET IDENTITY_INSERT FileSystem OFF"
                agregarParametrosArchivo(oCmdEjecutar, isNDoc, isIdKatios, isTipo, isMemo, isFecha, isPath, isNInterno, isExtension, isTDoc,
                                         isFechaMod, isNombre, isTag, isTipoProd, isIdProducto, isOrigen, isTipoEjecucion, isKAsociada)
                oCmdEjecutar.Parameters.AddWithValue("@Codigo", sFondeador)
                oCmdEjecutar.Parameters.AddWithValue("@FileSize", ilFileSize)
                oCmdEjecutar.Parameters.AddWithValue("@Cons", iCons)
                oCmdEjecutar.ExecuteNonQuery()
            End If
            olRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Catch ex As Exception
            olRta = Globales.GetInstance.ArmarRtaError("10003", ex.Message)
        End Try
        Return olRta
    End Function

    Private Sub agregarParametrosArchivo(ByVal oCmd As SqlCommand, ByVal isNDoc As String, ByVal isIdKatios As String, ByVal isTipo As String,
                                         ByVal isMemo As String, ByVal isFecha As String, ByVal isPath As String,
                                         ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String,
                                         ByVal isFechaMod As String, ByVal isNombre As String, ByVal isTag As String,
                                         ByVal isTipoProd As String, ByVal isIdProducto As String, ByVal isOrigen As String,
                                         ByVal isTipoEjecucion As String, ByVal isKAsociada As String)
        oCmd.Parameters.AddWithValue("@NDoc", isNDoc)
        oCmd.Parameters.AddWithValue("@IdKatios", isIdKatios)
        oCmd.Parameters.AddWithValue("@Tipo", isTipo)
        oCmd.Parameters.AddWithValue("@Memo", isMemo)
        oCmd.Parameters.AddWithValue("@Fecha", isFecha)
        oCmd.Parameters.AddWithValue("@FechaSubida", Format(Now, "yyyy/MM/dd HH:mm:ss.ff"))
        oCmd.Parameters.AddWithValue("@Path", isPath)
        oCmd.Parameters.AddWithValue("@NInterno", isNInterno)
        oCmd.Parameters.AddWithValue("@Extension", isExtension)
        oCmd.Parameters.AddWithValue("@TDoc", isTDoc)
        oCmd.Parameters.AddWithValue("@FechaMod", isFechaMod)
        oCmd.Parameters.AddWithValue("@Nombre", isNombre)
        oCmd.Parameters.AddWithValue("@Tag", isTag)
        oCmd.Parameters.AddWithValue("@TipoProd", isTipoProd)
        oCmd.Parameters.AddWithValue("@IdProducto", isIdProducto)
        oCmd.Parameters.AddWithValue("@Origen", isOrigen)
        oCmd.Parameters.AddWithValue("@TipoEjecucion", isTipoEjecucion)
        oCmd.Parameters.AddWithValue("@KAsociada", isKAsociada)
    End Sub

    ''' <summary>
    ''' Writes the rows of an XML report (the first table that a DataSet reads from it) to the
    ''' Excel book sUrlResult, as the template reports do. Answers RESPUESTA/LISTA with the file,
    ''' or ERROR 1 when the report has no rows.
    ''' </summary>
    Public Function generarReportefromXML(ByVal oXmlInforme As XmlDocument, ByVal sUrlResult As String) As XmlDocument
        Dim ixRetorno As New XmlDocument
        Dim ds As New DataSet
        ds.ReadXml(New XmlTextReader(New StringReader(oXmlInforme.OuterXml)))
        If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            ixRetorno.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>El informe no tiene registros</DESCRIPCION></RESPUESTA>")
            Return ixRetorno
        End If
        Using pck As New ExcelPackage(New FileInfo(sUrlResult))
            Dim ws As ExcelWorksheet = pck.Workbook.Worksheets.Add("Informe")
            ws.Cells("A1").LoadFromDataTable(ds.Tables(0), True)
            pck.Save()
        End Using
        ixRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA/></RESPUESTA>")
        ixRetorno.SelectSingleNode("/RESPUESTA/LISTA").InnerText = sUrlResult
        Return ixRetorno
    End Function

    ''' <summary>
    ''' Prints one administrative format: the XML oImpRep.Datos through the template
    ''' Docs\Tipo\Plantilla.xsl (Docs\REP when no Tipo is given) into the PDF
    ''' LocalStorage\Carpeta\Archivo.pdf, whose path it answers ("" when no Archivo is named).
    ''' </summary>
    Public Function generarReporte(ByVal oImpRep As ImpRep) As String
        Dim xDocumentos As New Xml.XmlDocument
        xDocumentos.LoadXml("<RESPUESTA/>")
        Dim sPathXSL As String = getXSLPath(If(oImpRep.Tipo, ""), oImpRep.Plantilla, xDocumentos)
        Return imprimir("", "", False, False, If(oImpRep.Archivo, ""), If(oImpRep.Carpeta, ""), sPathXSL, oImpRep.Datos)
    End Function

End Class
