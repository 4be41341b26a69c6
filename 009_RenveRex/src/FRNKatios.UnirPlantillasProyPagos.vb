' Merges delimited files listed for a pagaduria into one CSV of per-key totals, and registers
' payment and accrual projection records through stored procedures inside database transactions.
' MergePlantillas reads the pagaduria's template configuration XML and uses RutaDentroDeBase to
' keep each input path inside the storage base before opening it. It sums numeric columns per key
' value and writes the totals to a new, uniquely named file whose name it returns. proyPagos_add
' and crearProYCausar each open a transaction through GSQL, bind their object's fields as
' parameters, commit or roll back on the returned error code, close the connection and answer with
' a RESPUESTA XML carrying ERROR 0 or 10004.
Imports System.Xml
Imports PrisaDex
Imports ElraZo
Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports WnvPdfMerge
Imports WnvHtmlToPdf
Imports System.Management
Imports EvoPdf
Imports we7EncCLV
Imports System.Math
Imports System.Security.Cryptography
Imports RenveRex.FRNKatios.Cteantastd_VO
Imports RenveRex.FRNKatios.ProyAportes
Imports RenveRex.FRNKatios.AportesExt_VO
Imports RenveRex.FRNKatios.Fdosdestinos_VO
Imports RenveRex.FRNKatios.CuotasPagadas_VO
Imports RenveRex.FRNKatios.ProyPerSeguros_VO
Imports RenveRex.FRNKatios.ProyLibLibranza_VO

Partial Public Class FRNKatios
#Region "Atributos"
#End Region

#Region "Propiedades"
#End Region

    ''' <summary>
    ''' sPath is a comma-separated list of entries of the form fileKey*templateId, and codPlantilla
    ''' selects the merge type after upper-casing. Returns the created file name, which starts with
    ''' a slash and is relative to aoStorage.PathBase. Returns an empty string when the type is not
    ''' "3", when the pagaduria is not found, or when it has no XMLPlantillas attribute.
    ''' </summary>
    Public Function MergePlantillas(ByVal sPath As String, ByVal sPagaduria As String, ByVal codPlantilla As String) As String
        Dim TipoMerge As String = codPlantilla.ToUpper()
        Dim pagaduriaX As New XmlDocument
        Dim plantillasX As New XmlDocument
        Dim existeArchivo As String
        ' Maps each key value to the running total of the non-key output fields from every input
        ' line, across all files, that carried that key.
        Dim diccionarioDocumentos As New Dictionary(Of String, Decimal)
        Dim linea As String
        Dim nombreArchivo As String = ""
        Dim sArch As String
        Dim line As String
        Dim sCamposCsv As String
        Dim sLlaveGen As String
        Dim sSeparadorGen As String
        Dim oPlantillaG As XmlNode
        Dim ind As Integer
        Dim codRef As String
        Dim llaveRef As String
        Dim aDatos As String
        Dim sseparadorRef As String
        Dim oPlantilla As XmlNode
        Dim columnasRef As String
        Dim SWCP As StreamReader
        Dim linea_CampoPlantilla As String
        Dim item As Integer
        Dim consecutivo As Integer
        Dim indiceItem As String
        Dim ofile As StreamWriter


        ' Case "2" matches but does nothing, so it returns an empty string like any unmatched
        ' type.
        Select Case TipoMerge
            Case "2"

            Case "3"
                'Toma las plantillas que se le configuraron a la pagaduria para realizar el merge de la informacion. Donde el archivo tiene columnas separadas por comas (.csv)

                pagaduriaX = get_PagaduriaBusqueda(sPagaduria, gsIdKatios)
                If Not (pagaduriaX Is Nothing) Then
                    If Not (pagaduriaX.SelectSingleNode("RESPUESTA/Pagaduria").Attributes("XMLPlantillas") Is Nothing) Then
                        ' Si hay plantillas configuradas en la tabla de la pagaduria 
                        plantillasX.LoadXml(pagaduriaX.SelectSingleNode("RESPUESTA/Pagaduria").Attributes("XMLPlantillas").Value) ' Se cargan las plantillas xml

                        'Toma la configuracion general para realizar merge
                        oPlantillaG = plantillasX.SelectSingleNode("XMLPLANTILLAS/PLANTILLAG")
                        ' PLANTILLAG holds the general settings. SALIDA is the comma-separated
                        ' list of output fields in processing order, SEPARADOR joins values in
                        ' aDatos and in the output lines, and LLAVE names the field whose value
                        ' groups the totals.
                        If Not (oPlantillaG.Attributes("SALIDA") Is Nothing) Then
                            sCamposCsv = oPlantillaG.Attributes("SALIDA").Value
                        End If
                        If Not (oPlantillaG.Attributes("SEPARADOR") Is Nothing) Then
                            sSeparadorGen = oPlantillaG.Attributes("SEPARADOR").Value
                        End If
                        If Not (oPlantillaG.Attributes("LLAVE") Is Nothing) Then
                            sLlaveGen = oPlantillaG.Attributes("LLAVE").Value
                        End If


                        'recorre el arreglo con las plantillas a las que le va a realizar un merge 
                        For ind = 0 To sPath.Split(",").Count - 1

                            ' An entry such as "datos/pagos.txt*P1" yields codRef P1 and llaveRef
                            ' datos/pagos.txt; an entry without an asterisk has no index 1, and
                            ' the split throws.
                            codRef = sPath.Split(",")(ind).Split("*")(1)
                            llaveRef = sPath.Split(",")(ind).Split("*")(0) 'Nombres del archivo
                            sseparadorRef = String.Empty ' Separador Plantilla
                            columnasRef = String.Empty ' Columnas de la Plantilla
                            aDatos = String.Empty

                            ' Only PLANTILLA nodes under PLANTILLAG whose IDPLANTILLA equals
                            ' codRef are found.
                            oPlantilla = plantillasX.SelectSingleNode("XMLPLANTILLAS/PLANTILLAG/PLANTILLA[@IDPLANTILLA='" & codRef & "']")

                            ' An entry is skipped without error if its template is missing, its
                            ' path resolves outside the storage base, or its file does not exist.
                            If Not oPlantilla Is Nothing Then

                                ' se valida que el archivo exista en el almacenamiento
                                If RutaDentroDeBase(aoStorage.PathBase, llaveRef) AndAlso aoStorage.existeFisico(llaveRef, existeArchivo) Then

                                    If Not (oPlantilla.Attributes("SEPARADOR") Is Nothing) Then
                                        sseparadorRef = oPlantilla.Attributes("SEPARADOR").Value
                                    End If

                                    ' COLUMNAS lists this file's column names in positional order.
                                    ' An output field's position in this list is the index used to
                                    ' pick its value from each split line.
                                    If Not (oPlantilla.Attributes("COLUMNAS") Is Nothing) Then
                                        columnasRef = oPlantilla.Attributes("COLUMNAS").Value
                                    End If

                                    'abre el archivo a leerlo
                                    SWCP = New StreamReader(aoStorage.PathBase & "/" & llaveRef)
                                    ' The Finally closes the reader even when a line fails, for
                                    ' example when CDec meets a non-numeric value or a line has
                                    ' fewer columns than COLUMNAS.
                                    Try

                                    'leer la plantilla 
                                    While SWCP.Peek() >= 0 ' Leer toda la plantilla hasta que termine
                                        linea_CampoPlantilla = SWCP.ReadLine()

                                        ' Output fields are visited in SALIDA order, and only
                                        ' those present in this file's COLUMNAS are used. aDatos
                                        ' collects the values already taken from the current line,
                                        ' so the key field must come before the value fields in
                                        ' SALIDA for aDatos's first segment to be the key.
                                        For item = 0 To sCamposCsv.Split(",").Count() - 1
                                            If columnasRef.Split(",").Contains(sCamposCsv.Split(",")(item)) Then ' se esta validando si esta el campo que estamos buscando
                                                If sLlaveGen = sCamposCsv.Split(",")(item) Then 'aqui se valida que la columna que viene en el archivo nos sirve como llave

                                                    ' The key field only registers its value with a
                                                    ' total of 0 if it is new, so later lines and other
                                                    ' files add to the same entry.
                                                    If Not diccionarioDocumentos.Keys.Contains(linea_CampoPlantilla.Split(sseparadorRef)(columnasRef.Split(",").ToList.IndexOf(sCamposCsv.Split(",")(item)))) Then
                                                        diccionarioDocumentos.Add(linea_CampoPlantilla.Split(sseparadorRef)(columnasRef.Split(",").ToList.IndexOf(sCamposCsv.Split(",")(item))), 0)
                                                    End If

                                                Else

                                                    ' Validar a que diccionario se le esta manferiando el dato
                                                    If diccionarioDocumentos.Keys.Contains(aDatos.Split(sSeparadorGen)(0)) Then
                                                        ' Example: SALIDA "CEDULA,VALOR", LLAVE "CEDULA",
                                                        ' COLUMNAS "VALOR,X,CEDULA", file separator ";" and
                                                        ' general separator "|". Line "150;a;123" first adds
                                                        ' key 123 with 0 and sets aDatos to "123|", then
                                                        ' VALOR at index 0 adds 150, giving 150. A later
                                                        ' line "50;b;123" brings the total to 200.
                                                        diccionarioDocumentos.Item(aDatos.Split(sSeparadorGen)(0)) = diccionarioDocumentos.Item(aDatos.Split(sSeparadorGen)(0)) + CDec(linea_CampoPlantilla.Split(sseparadorRef)(columnasRef.Split(",").ToList.IndexOf(sCamposCsv.Split(",")(item))))

                                                    Else
                                                        ' When the first segment of aDatos is not yet a key,
                                                        ' the text value is converted implicitly to Decimal
                                                        ' as the starting total.
                                                        diccionarioDocumentos.Add(aDatos.Split(sSeparadorGen)(0), linea_CampoPlantilla.Split(sseparadorRef)(columnasRef.Split(",").ToList.IndexOf(sCamposCsv.Split(",")(item))))

                                                    End If

                                                End If

                                                ' Appends every used value, key or not, so the first
                                                ' segment of aDatos holds the first field taken from
                                                ' this line.
                                                aDatos = aDatos & linea_CampoPlantilla.Split(sseparadorRef)(columnasRef.Split(",").ToList.IndexOf(sCamposCsv.Split(",")(item))) & sSeparadorGen

                                            End If
                                        Next
                                        ' Cleared per line so the next line starts with a fresh
                                        ' key.
                                        aDatos = ""

                                    End While
                                    Finally
                                        SWCP.Close()
                                    End Try

                                End If

                            End If

                        Next

                        consecutivo = 1

                        ' If /PlantillaTemp<yyyyMMdd>.csv exists, the loop tries
                        ' /PlantillaTemp1<yyyyMMdd>.csv, then /PlantillaTemp2<yyyyMMdd>.csv, and
                        ' so on, stopping at the first name not present in storage.
                        nombreArchivo = "/PlantillaTemp" & Format(Now, "yyyyMMdd") & ".csv"

                        'crea un documento nuevo con el resultado del merge de documento 
                        While aoStorage.existeFisico(nombreArchivo, existeArchivo)
                            nombreArchivo = "/PlantillaTemp" & consecutivo & Format(Now, "yyyyMMdd") & ".csv"
                            consecutivo = consecutivo + 1
                        End While


                        If Not File.Exists(aoStorage.PathBase & "/" & nombreArchivo) Then
                            ' Create a file to write to.
                            ofile = New StreamWriter(aoStorage.PathBase & "/" & nombreArchivo)
                            ofile.Close()
                        End If

                        ' Appends to the file just ensured above; any existing content would be
                        ' kept.
                        ofile = IO.File.AppendText(aoStorage.PathBase & "/" & nombreArchivo)

                        For Each indiceItem In diccionarioDocumentos.Keys

                            ' Each output line is the key, the general separator and the summed
                            ' Decimal total, for example 123|200 from the trace above.
                            ofile.WriteLine(indiceItem & sSeparadorGen & diccionarioDocumentos.Item(indiceItem))

                        Next

                        ofile.Close()

                    End If
                End If
        End Select

        ' Is still an empty string on every path that skipped the merge.
        Return nombreArchivo

    End Function

    ''' <summary>
    ''' Resolves the base and the base plus relative path to absolute paths, which collapses any ..
    ''' segments. Accepts the relative path only if its full form starts with the base followed by a
    ''' separator, compared case-insensitively. Example: base C:\data with relative ..\etc\x
    ''' resolves to C:\etc\x and is rejected; the trailing separator also stops C:\data2\x from
    ''' matching C:\data.
    ''' </summary>
    Private Shared Function RutaDentroDeBase(ByVal sBase As String, ByVal sRelativa As String) As Boolean
        Dim sBaseCompleta As String = Path.GetFullPath(sBase & "/")
        If Not sBaseCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBaseCompleta = sBaseCompleta & Path.DirectorySeparatorChar
        End If
        Dim sCompleta As String = Path.GetFullPath(sBase & "/" & sRelativa)
        Return sCompleta.StartsWith(sBaseCompleta, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Inserts one ProyPagos row through SP_ADDProYPagos in its own transaction, tagged with the
    ''' instance's gsIdKatios. Returns Nothing when the transaction cannot be opened. Otherwise
    ''' returns ERROR 0 after commit, or ERROR 10004 after rollback, with idError followed directly
    ''' by the escaped message.
    ''' </summary>
    Public Function proyPagos_add(ByVal proyPagos As ProyPagos) As XmlDocument
        Dim ret As String
        Dim idError As Long
        Dim mensaje As String
        Dim g As Globales
        Dim xmlResult As New XmlDocument
        Dim xmlAuxiliar As New XmlDocument
        Dim cmd As SqlCommand
        Dim gsql As GSQL = New GSQL(gsConexion)
        g = Globales.GetInstance

        Dim param As New SqlParameter
        cmd = gsql.crearTransaccion(idError, mensaje)
        ' The connection is closed even when no transaction could be created, and callers must
        ' handle a Nothing result.
        If cmd Is Nothing Then
            gsql.closeConnection()
            Return Nothing
        Else
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SP_ADDProYPagos"

            param = cmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            param.Value = gsIdKatios

            param = cmd.Parameters.Add("@TDocPag", System.Data.SqlDbType.VarChar)
            param.Value = proyPagos.TDocPagaduria

            param = cmd.Parameters.Add("@NDocPag", System.Data.SqlDbType.VarChar)
            param.Value = proyPagos.NDocPagaduria

            param = cmd.Parameters.Add("@Ctivo", System.Data.SqlDbType.VarChar)
            param.Value = proyPagos.Ctivo

            param = cmd.Parameters.Add("@FProceso", System.Data.SqlDbType.Date)
            param.Value = proyPagos.FProceso


            param = cmd.Parameters.Add("@FCreacion", System.Data.SqlDbType.Date)
            param.Value = proyPagos.FCreacion

            param = cmd.Parameters.Add("@NoOperaciones", System.Data.SqlDbType.Int)
            param.Value = proyPagos.NoOperaciones

            param = cmd.Parameters.Add("@ValorPago", System.Data.SqlDbType.Decimal)
            param.Value = proyPagos.ValorPago

            param = cmd.Parameters.Add("@ValorPagaduria", System.Data.SqlDbType.Decimal)
            param.Value = proyPagos.ValorPagaduria

            param = cmd.Parameters.Add("@Estado", System.Data.SqlDbType.VarChar)
            param.Value = proyPagos.Estado

            param = cmd.Parameters.Add("@EstadoP", System.Data.SqlDbType.VarChar)
            param.Value = proyPagos.EstadoP

            param = cmd.Parameters.Add("@Nombre", System.Data.SqlDbType.VarChar)
            param.Value = proyPagos.Nombre

            param = cmd.Parameters.Add("@CodCtivo", System.Data.SqlDbType.Decimal)
            param.Value = proyPagos.CodCtivo

            param = cmd.Parameters.Add("@RCaja", System.Data.SqlDbType.Decimal)
            param.Value = proyPagos.RCaja

            ret = gsql.sql_EjecutarProcedimientoXTransaccion(cmd, idError, mensaje)
            ' idError, as filled by the execution call, alone decides commit or rollback; the
            ' connection is closed in both branches before the result XML is built.
            If idError = 0 Then
                cmd.Transaction.Commit()
                gsql.closeConnection()
                xmlResult.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                cmd.Transaction.Rollback()
                gsql.closeConnection()
                ' SecurityElement.Escape keeps characters such as < and & in the database message
                ' from breaking the XML being loaded.
                xmlResult.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(idError) & System.Security.SecurityElement.Escape(mensaje) & "</DESCRIPCION></RESPUESTA>")
            End If

        End If

        Return xmlResult
    End Function

    ''' <summary>
    ''' Registers an accrual projection through SP_ADDProYCausar and commits it, then posts a
    ''' movement through caja_AdministrativoProyectos with type CAUSAR and code 6909. Any exception
    ''' is logged, rolled back if the transaction is still open, and returned as ERROR 10004. The
    ''' trace named Trace-Causar is ended on both return paths.
    ''' </summary>
    Public Function crearProYCausar(ByVal iProYCausar As ProyCausar, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        Dim ret As String
        Dim xmlAud As New XmlDocument
        Dim xmlResult As New XmlDocument
        Dim xmlAuxiliar As XmlDocument
        Dim idError As Long
        Dim mensaje As String
        Dim g As Globales
        Dim cmd As SqlCommand
        Dim gsql As GSQL = New GSQL(gsConexion)
        g = Globales.GetInstance
        Dim param As New SqlParameter
        Dim sRuta As String = "Trace-Causar"
        Dim codRet As Long
        Dim xmlRet As New XmlDocument
        ' The trace name is set first so the escribir calls below write to Trace-Causar.
        Trace.we7Trace.GetInstance.setsNTrace(sRuta)
        Dim totCuota As Decimal

        Dim totCapital As Decimal
        Dim totInteres As Decimal
        Dim pagados As Decimal
        Dim pagadosT As Decimal
        Dim Inx As Integer
        Dim ruta As String
        Dim codProyecto As String
        Dim ctivoRuta As XmlNode
        Dim totOperaciones As Decimal
        Dim xmlAuxiliar2 As XmlDocument
        Dim xmlAuxiliar3 As XmlDocument

        cmd = gsql.crearTransaccion(idError, mensaje)
        If cmd Is Nothing Then
            gsql.closeConnection()
            Trace.we7Trace.GetInstance.endTrace()
            Return Nothing
        Else
            Try

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "SP_ADDProYCausar"

                param = cmd.Parameters.Add("@IdKatios", System.Data.SqlDbType.VarChar)
                param.Value = gsIdKatios

                param = cmd.Parameters.Add("@FCausar", SqlDbType.Date)
                param.Value = iProYCausar.FCausar

                param = cmd.Parameters.Add("@Nombre", System.Data.SqlDbType.VarChar)
                param.Value = iProYCausar.Nombre

                param = cmd.Parameters.Add("@NoOperaciones", System.Data.SqlDbType.Int)
                param.Value = iProYCausar.NoOperaciones

                param = cmd.Parameters.Add("@TotalCuota", System.Data.SqlDbType.Decimal)
                param.Value = iProYCausar.ValorCuota

                param = cmd.Parameters.Add("@TotalCapital", System.Data.SqlDbType.Decimal)
                param.Value = iProYCausar.ValorCapital

                param = cmd.Parameters.Add("@TotalInteres", System.Data.SqlDbType.Decimal)
                param.Value = iProYCausar.ValorInteres

                param = cmd.Parameters.Add("@CodCtivo", System.Data.SqlDbType.Decimal)
                param.Value = iProYCausar.CodCtivo

                param = cmd.Parameters.Add("@Ctivo", System.Data.SqlDbType.VarChar)
                param.Value = iProYCausar.Ctivo

                param = cmd.Parameters.Add("@Proyecto", System.Data.SqlDbType.VarChar)
                param.Value = iProYCausar.Proyecto

                cmd.CommandType = CommandType.StoredProcedure

                ' Runs the procedure through the XML selection call, which returns its rows as a
                ' RESPUESTA document with AUD nodes counted below.
                xmlAud = gsql.sql_SeleccionRegistrosXMLExplicit(cmd, idError, mensaje, True)

                If idError = 0 Then

                    pagadosT = 0
                    codRet = 0
                    pagados = 0
                    totOperaciones = xmlAud.SelectNodes("RESPUESTA/AUD").Count

                    If codRet = 0 Then
                        ' Commit happens before the caja call, so whatever that call writes is not
                        ' part of this transaction.
                        cmd.Transaction.Commit()
                        gsql.closeConnection()
                        xmlResult.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & "<DESCRIPCION>" & "OK" & "</DESCRIPCION></RESPUESTA>")


                        xmlAuxiliar3 = New XmlDocument

                        ' Passes the created projection, the type CAUSAR and pagados, which is 0
                        ' here, together with a fresh XmlDocument.
                        caja_AdministrativoProyectos(Now, TDocUsuarioActual, gsUsuarioActual, iProYCausar.Nombre, xmlAuxiliar3, pagados, "", "", "", 0, "6909", "", iProYCausar, "CAUSAR", "", "", "", "")
                    Else
                        cmd.Transaction.Rollback()
                        gsql.closeConnection()
                    End If
                Else
                    cmd.Transaction.Rollback()
                    gsql.closeConnection()
                    Trace.we7Trace.GetInstance.escribir(1, "CrearProyCausar salio al crear ProyCausar: ", mensaje)
                    xmlResult.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(idError) & " " & System.Security.SecurityElement.Escape(mensaje) & "</DESCRIPCION></RESPUESTA>")
                End If
            Catch ex As Exception
                Trace.we7Trace.GetInstance.escribir(1, "CrearProyCausar salio error excepcion: ", ex.Message)
                ' After Commit or Rollback, a SqlTransaction's Connection becomes Nothing, so this
                ' guard skips rollback when the exception comes from the caja call after commit.
                ' In that case the OK result already loaded is replaced by the error XML.
                If cmd.Transaction IsNot Nothing AndAlso cmd.Transaction.Connection IsNot Nothing Then
                    cmd.Transaction.Rollback()
                End If
                gsql.closeConnection()
                xmlResult.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            End Try
        End If

        ' Reached on every path except the early return when no transaction could be created,
        ' which ends the trace itself.
        Trace.we7Trace.GetInstance.endTrace()
        Return xmlResult
    End Function

End Class
