' Adds or modifies a pagaduria and its linked data inside one SQL transaction, and separately
' records a renewal on an existing one. AddPagaduriaV2 opens the transaction and, for automatic
' new records, takes the code from a configured consecutive. It then writes a journal entry
' through crearTransaccionDiario, runs SP_ADDPagaduriaV2, calls SP_InsUpdPagaduriaFondeador once
' per fondeador, and rebuilds the dynamic-capture rows, committing only after all of these succeed
' and rolling back at the first failure. LiteralXPath quotes input text for the XPath lookup of
' the company node. renovarPagaduria runs one UPDATE outside any transaction, appends to an XML
' renewal history and reports the outcome as a RESPUESTA element.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Math
Imports PrisaDex
Imports ElraZo
Imports wnvhtmltopdf
Imports wnvPdfMerge
Imports mxparser
Imports WE7EncCLV
Imports Fachada.AccesoAplicacion
Imports IDAutomation.Windows.Forms.LinearBarCode
Imports System.Runtime.InteropServices
Imports EPPlus.Core.Extensions

Partial Public Class FRNKatios

#Region "Pagaduria"
    ''' <summary>
    ''' Only the empty string signals a commit; failures return Nothing when no transaction opens, a
    ''' RESPUESTA XML string when the automatic code cannot be built, the raw dsentencia text when
    ''' SP_ADDPagaduriaV2 fails, or a plain-text message otherwise.
    ''' </summary>
    Public Function AddPagaduriaV2(ByVal TipoEjecucion As Integer,
                                ByVal idKatios As String,
                                ByVal CodigoAlterno As String,
                                ByVal Nombre As String,
                                ByVal NombreCorto As String,
                                ByVal TDoc As String,
                                ByVal NDoc As String,
                                ByVal PaginaWeb As String,
                                ByVal CodEntidad As String,
                                ByVal PerComCartera As String,
                                ByVal CantCredXEmp As String,
                                ByVal Eventos As String,
                                ByVal TEmpleados As String,
                                ByVal TCAdmin As String,
                                ByVal TCProvic As String,
                                ByVal TCFijo As String,
                                ByVal TCIndefin As String,
                                ByVal KaAsociada As String,
                                ByVal KaEstado As Double,
                                ByVal Contactos As String,
                                ByVal Productos As String,
                                ByVal Documentos As String,
                                ByVal TSociedad As String,
                                ByVal TActividad As String,
                                ByVal Orden As String,
                                ByVal Escalafon As String,
                                ByVal TipoVisacion As String,
                                ByVal DiasSolicitudVisacion As String,
                                ByVal DiasEntregaVisacion As String,
                                ByVal EntregaDesprendibleNomina As String,
                                ByVal FechaCNovedades As Integer,
                                ByVal FechaNovedades As Integer,
                                ByVal FechaInconsistencias As Integer,
                                ByVal SoporteVioNovedad As String,
                                ByVal FechaListadoPagos As String,
                                ByVal NCentralizada As Double,
                                ByVal Periodicidad As String,
                                ByVal MedioEnvio As String,
                                ByVal PagoTerceros As String,
                                ByVal FechaNomina As String,
                                ByVal FechaPTerceros As String,
                                ByVal NominaDcto As String,
                                ByVal ProteccionSalarial As String,
                                ByVal NovedCompraCartera As String,
                                ByVal AplicacionDescuentos As String,
                                ByVal CapturasDinamicas As String,
                                ByVal PGContratos As String,
                                ByVal TVinculacion As String,
                                ByVal FechaRenovacion As Date,
                                ByVal UsuarioActivo As String,
                                ByVal PAGAutomatica As Boolean,
                                ByVal Segmentos As String,
                                ByVal CodDane As String,
                                ByVal sTelefono As String,
                                ByVal sDireccion As String,
                                ByVal dReqCertLab As Double,
                                ByVal sCodigoCuenta As String,
                                ByVal sCodigoRegional As String,
                                ByVal iPorcentajeComision As Decimal,
                                ByVal sConvenio As String,
                                ByVal sFondeadores As String,
                                ByVal sCodPagaduriaAux As String,
                                Optional ByVal CodigoPag As Integer = 0) As String

        Dim GSQL As New GSQL(gsConexion)
        Dim cmd As SqlCommand
        Dim dRta, dsentencia As String
        Dim ret As Long
        Dim q As String
        Dim Instance As Globales = Globales.GetInstance()
        Dim retorno As String
        Dim retornoTemp As String
        Dim parameter As New SqlParameter
        ' crearTransaccion returns a command already bound to an open transaction, or Nothing;
        ' every return after the check below either commits or rolls back that transaction and
        ' then closes the connection.
        cmd = GSQL.crearTransaccion(ret, dsentencia)
        Dim docResultado As New XmlDocument

        If cmd Is Nothing Then
            GSQL.closeConnection()
            Return Nothing
        End If

        ' TipoEjecucion 1 adds and 2 modifies; with any other value docResultado stays an empty
        ' document, no ERROR node is found, and the method falls through to the final rollback and
        ' the journal error text.
        If TipoEjecucion = 1 Then 'NUEVA PAGADURIA
            ' Automatic codes apply only to new records: "CON" looks up the company that matches
            ' the KaAsociada input and uses its consecutive, "SIN" uses the fixed key "40", and
            ' any other sConvenio value leaves CodigoPag as passed in.
            If PAGAutomatica = True Then
                Dim sCtivo As String
                Try
                    Select Case sConvenio.ToUpper
                        Case "CON"
                            Dim XML As New XmlDocument
                            Dim XMLEntrada As New XmlDocument
                            XMLEntrada.LoadXml(KaAsociada)
                            XML.LoadXml(empresasClaEmpresa(idKatios).OuterXml)
                            ' KaAsociada must contain a PL element with a DescripcionEmpresa
                            ' attribute; translate upper-cases the K attribute because XPath 1.0
                            ' has no upper-case function, and LiteralXPath quotes the trimmed,
                            ' upper-cased description so apostrophes in the name cannot break the
                            ' expression.
                            Dim nodoEmpresa As XmlNode = XML.SelectSingleNode("//EMPRESA [translate(@K,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')=" & LiteralXPath(XMLEntrada.SelectSingleNode("//PL").Attributes.GetNamedItem("DescripcionEmpresa").Value.Trim().ToUpper) & "]")
                            If Not nodoEmpresa Is Nothing Then
                                sCtivo = Me.get_CtivoFondondeador(nodoEmpresa.Attributes.GetNamedItem("CODCtivo").Value.Trim, cmd)
                                ' The consecutive comes back hyphen-separated and its second
                                ' segment is converted implicitly to Integer, e.g. "X-125" gives
                                ' CodigoPag 125; a value with no hyphen or a non-numeric second
                                ' segment throws and ends in the Catch below.
                                Dim sCodCtivo As String = sCtivo.Split("-").GetValue(1)
                                CodigoPag = sCodCtivo
                            Else
                                cmd.Transaction.Rollback()
                                GSQL.closeConnection()
                                retornoTemp = "<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>No exixte ctivo configurado para la pagaduria</DESCRIPCION></RESPUESTA>"
                                Return retornoTemp
                            End If
                        Case "SIN"
                            sCtivo = Me.get_CtivoFondondeador("40", cmd)
                            Dim sCodCtivo As String = sCtivo.Split("-").GetValue(1)
                            CodigoPag = sCodCtivo
                    End Select
                Catch ex As Exception
                    cmd.Transaction.Rollback()
                    GSQL.closeConnection()
                    retornoTemp = "<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error creando codigo automatido de pagaduria</DESCRIPCION></RESPUESTA>"
                    Return retornoTemp
                End Try
            End If
            ' The journal entry is written through the same cmd, so it is committed or rolled back
            ' together with the pagaduria; UsuarioActivo must contain a hyphen, because
            ' Split(...)(1) throws when it has none.
            docResultado = crearTransaccionDiario("0701", 0, UsuarioActivo, "Adicionar Pagaduria " & Nombre, 12, "APAG", "", cmd, "P", "0", CodigoPag, "", UsuarioActivo.Split("-")(0), UsuarioActivo.Split("-")(1), "", "", "")
        ElseIf TipoEjecucion = 2 Then
            docResultado = crearTransaccionDiario("0701", 0, UsuarioActivo, "Modificacion Pagaduria " & Nombre, 12, "MPAG", "", cmd, "P", "0", CodigoPag, "", UsuarioActivo.Split("-")(0), UsuarioActivo.Split("-")(1), "", "", "")
        End If

        ' Continues only when the journal response has an ERROR node whose trimmed text is exactly
        ' "0"; a missing node or any other code goes to the final Else.
        If Not (docResultado.SelectSingleNode("//ERROR") Is Nothing OrElse Not docResultado.SelectSingleNode("//ERROR").InnerText.Trim.Equals("0")) Then
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SP_ADDPagaduriaV2"


            ' Parameters of a stored-procedure command are matched by name, so their order here
            ' need not follow the procedure's signature, but each name must exist in it.
            parameter = cmd.Parameters.Add("@CodigoPag", SqlDbType.Int)
            parameter.Value = CodigoPag

            parameter = cmd.Parameters.Add("@Convenio", SqlDbType.VarChar)
            parameter.Value = sConvenio

            parameter = cmd.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
            parameter.Value = TipoEjecucion

            parameter = cmd.Parameters.Add("@idKatios", SqlDbType.Char)
            parameter.Value = idKatios

            parameter = cmd.Parameters.Add("@CodigoAlterno", SqlDbType.VarChar)
            parameter.Value = CodigoAlterno

            parameter = cmd.Parameters.Add("@Nombre", SqlDbType.VarChar)
            parameter.Value = Nombre

            parameter = cmd.Parameters.Add("@NombreCorto", SqlDbType.VarChar)
            parameter.Value = NombreCorto

            parameter = cmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
            parameter.Value = TDoc

            parameter = cmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
            parameter.Value = NDoc

            parameter = cmd.Parameters.Add("@PaginaWeb", SqlDbType.VarChar)
            parameter.Value = PaginaWeb

            parameter = cmd.Parameters.Add("@CodEntidad", SqlDbType.VarChar)
            parameter.Value = CodEntidad

            parameter = cmd.Parameters.Add("@PerComCartera", SqlDbType.VarChar)
            parameter.Value = PerComCartera

            parameter = cmd.Parameters.Add("@CantCredXEmp", SqlDbType.VarChar)
            parameter.Value = CantCredXEmp

            parameter = cmd.Parameters.Add("@Eventos", SqlDbType.VarChar)
            parameter.Value = Eventos

            parameter = cmd.Parameters.Add("@TEmpleados", SqlDbType.VarChar)
            ' Nothing in the five employee and contract counters is sent as an empty string; the
            ' other string parameters are bound as given.
            If TEmpleados Is Nothing Then
                parameter.Value = ""
            Else
                parameter.Value = TEmpleados
            End If

            parameter = cmd.Parameters.Add("@TCAdmin", SqlDbType.VarChar)
            If TCAdmin Is Nothing Then
                parameter.Value = ""
            Else
                parameter.Value = TCAdmin
            End If

            parameter = cmd.Parameters.Add("@TCProvic", SqlDbType.VarChar)
            If TCProvic Is Nothing Then
                parameter.Value = ""
            Else
                parameter.Value = TCProvic
            End If

            parameter = cmd.Parameters.Add("@TCFijo", SqlDbType.VarChar)
            If TCFijo Is Nothing Then
                parameter.Value = ""
            Else
                parameter.Value = TCFijo
            End If

            parameter = cmd.Parameters.Add("@TCIndefin", SqlDbType.VarChar)
            If TCIndefin Is Nothing Then
                parameter.Value = ""
            Else
                parameter.Value = TCIndefin
            End If

            parameter = cmd.Parameters.Add("@KaAsociada", SqlDbType.Xml)
            parameter.Value = KaAsociada

            parameter = cmd.Parameters.Add("@KaEstado", SqlDbType.Bit)
            parameter.Value = KaEstado

            parameter = cmd.Parameters.Add("@Contactos", SqlDbType.Xml)
            parameter.Value = Contactos

            parameter = cmd.Parameters.Add("@Productos", SqlDbType.Xml)
            parameter.Value = Productos

            parameter = cmd.Parameters.Add("@Documentos", SqlDbType.Xml)
            parameter.Value = Documentos

            parameter = cmd.Parameters.Add("@TSociedad", SqlDbType.VarChar)
            parameter.Value = TSociedad

            parameter = cmd.Parameters.Add("@TActividad", SqlDbType.VarChar)
            parameter.Value = TActividad

            parameter = cmd.Parameters.Add("@Orden", SqlDbType.VarChar)
            parameter.Value = Orden

            parameter = cmd.Parameters.Add("@Escalafon", SqlDbType.VarChar)
            parameter.Value = Escalafon

            parameter = cmd.Parameters.Add("@TipoVisacion", SqlDbType.VarChar)
            parameter.Value = TipoVisacion

            parameter = cmd.Parameters.Add("@DiasSolicitudVisacion", SqlDbType.VarChar)
            parameter.Value = DiasSolicitudVisacion

            parameter = cmd.Parameters.Add("@DiasEntregaVisacion", SqlDbType.VarChar)
            parameter.Value = DiasEntregaVisacion

            parameter = cmd.Parameters.Add("@EntregaDesprendibleNomina", SqlDbType.VarChar)
            parameter.Value = EntregaDesprendibleNomina

            parameter = cmd.Parameters.Add("@FechaCNovedades", SqlDbType.Int)
            parameter.Value = FechaCNovedades

            parameter = cmd.Parameters.Add("@FechaNovedades", SqlDbType.Int)
            parameter.Value = FechaNovedades

            parameter = cmd.Parameters.Add("@FechaInconsistencias", SqlDbType.Int)
            parameter.Value = FechaInconsistencias

            parameter = cmd.Parameters.Add("@SoporteVioNovedad", SqlDbType.VarChar)
            parameter.Value = SoporteVioNovedad

            parameter = cmd.Parameters.Add("@FechaListadoPagos", SqlDbType.VarChar)
            parameter.Value = FechaListadoPagos

            parameter = cmd.Parameters.Add("@NCentralizada", SqlDbType.Bit)
            parameter.Value = NCentralizada

            parameter = cmd.Parameters.Add("@Periodicidad", SqlDbType.VarChar)
            parameter.Value = Periodicidad

            parameter = cmd.Parameters.Add("@MedioEnvio", SqlDbType.VarChar)
            parameter.Value = MedioEnvio

            parameter = cmd.Parameters.Add("@PagoTerceros", SqlDbType.VarChar)
            parameter.Value = PagoTerceros

            parameter = cmd.Parameters.Add("@FechaNomina", SqlDbType.VarChar)
            parameter.Value = FechaNomina

            parameter = cmd.Parameters.Add("@FechaPTerceros", SqlDbType.VarChar)
            parameter.Value = FechaPTerceros

            parameter = cmd.Parameters.Add("@NominaDcto", SqlDbType.VarChar)
            parameter.Value = NominaDcto

            parameter = cmd.Parameters.Add("@PComision", SqlDbType.Decimal)
            parameter.Value = iPorcentajeComision

            parameter = cmd.Parameters.Add("@ProteccionSalarial", SqlDbType.VarChar)
            parameter.Value = ProteccionSalarial

            parameter = cmd.Parameters.Add("@NovedCompraCartera", SqlDbType.VarChar)
            parameter.Value = NovedCompraCartera

            parameter = cmd.Parameters.Add("@AplicacionDescuentos", SqlDbType.VarChar)
            parameter.Value = AplicacionDescuentos

            parameter = cmd.Parameters.Add("@PGContratos", SqlDbType.VarChar)
            parameter.Value = PGContratos

            parameter = cmd.Parameters.Add("@TVinculacion", SqlDbType.VarChar)
            parameter.Value = TVinculacion

            parameter = cmd.Parameters.Add("@Segmentos", SqlDbType.Xml)
            parameter.Value = Segmentos

            parameter = cmd.Parameters.Add("@CodDane", SqlDbType.VarChar)
            parameter.Value = CodDane

            parameter = cmd.Parameters.Add("@Direccion", SqlDbType.VarChar)
            parameter.Value = sDireccion

            parameter = cmd.Parameters.Add("@Telefono", SqlDbType.VarChar)
            parameter.Value = sTelefono

            parameter = cmd.Parameters.Add("@ReqCertLab", SqlDbType.Bit)
            parameter.Value = dReqCertLab

            parameter = cmd.Parameters.Add("@CodigoCuenta", SqlDbType.VarChar)
            parameter.Value = sCodigoCuenta

            parameter = cmd.Parameters.Add("@CodigoRegional", SqlDbType.VarChar)
            parameter.Value = sCodigoRegional

            parameter = cmd.Parameters.Add("@FechaRenovacion", SqlDbType.DateTime)
            ' An unassigned Date holds year 1, which lies below the SQL Server datetime minimum of
            ' 1753, so that value is passed as Nothing instead of being sent as a date.
            If FechaRenovacion.ToString("yyyy/MM/dd").Equals("0001/01/01") Then
                parameter.Value = Nothing
            Else
                parameter.Value = FechaRenovacion
            End If

            parameter = cmd.Parameters.Add("@CodPagaduriaAux", SqlDbType.VarChar)
            parameter.Value = sCodPagaduriaAux

            ' ret = 0 means success; any other code rolls back everything so far, including the
            ' journal entry, and returns the raw dsentencia text.
            dRta = GSQL.sql_EjecutarProcedimientoXTransaccion(cmd, ret, dsentencia)

            If ret = 0 Then
                docResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                cmd.Transaction.Rollback()
                GSQL.closeConnection()
                docResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & ret & dsentencia & "</DESCRIPCION></RESPUESTA>")
                Return dsentencia
            End If

            'insert fondeador
            Try
                ' sFondeadores must be XML whose root has Fondeador children carrying
                ' TDocFondeador, NDocFondeador and EstadoFondeador; a root without such children
                ' makes no calls, and a missing attribute throws and is caught below.
                Dim docFondeador As New XmlDocument
                docFondeador.LoadXml(sFondeadores)
                For Each n As XmlNode In docFondeador.DocumentElement.SelectNodes("Fondeador")
                    ' Clearing is required because the command still carries the SP_ADDPagaduriaV2
                    ' parameters on the first pass and the previous fondeador's parameters on
                    ' later ones.
                    cmd.Parameters.Clear()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "SP_InsUpdPagaduriaFondeador"

                    parameter = cmd.Parameters.Add("@TipoEjecucion", SqlDbType.VarChar)
                    parameter.Value = TipoEjecucion

                    parameter = cmd.Parameters.Add("@idKatios", SqlDbType.VarChar)
                    parameter.Value = idKatios

                    parameter = cmd.Parameters.Add("@CodigoPag", SqlDbType.Int)
                    parameter.Value = CodigoPag

                    parameter = cmd.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
                    parameter.Value = n.Attributes("TDocFondeador").Value

                    parameter = cmd.Parameters.Add("@NDocFondeador", SqlDbType.VarChar)
                    parameter.Value = n.Attributes("NDocFondeador").Value

                    parameter = cmd.Parameters.Add("@EstadoFondeador", SqlDbType.Bit)
                    ' CBool accepts "True", "False" or a numeric string such as "1" or "0";
                    ' anything else throws and rolls back the whole transaction.
                    parameter.Value = CBool(n.Attributes("EstadoFondeador").Value)

                    GSQL.sql_EjecutarProcedimientoXTransaccion(cmd, ret, dsentencia)
                    ' Raising an exception for a nonzero ret sends procedure errors to the same
                    ' rollback as parse errors, with ret followed by the statement text as the
                    ' message.
                    If ret <> 0 Then Throw New Exception(ret & dsentencia)
                Next
            Catch ex As Exception
                cmd.Transaction.Rollback()
                GSQL.closeConnection()
                Return "Error Actualizando Fondeadores: " & ex.Message
            End Try

            ' With CodigoPag still 0, the code is read back as the current identity of
            ' PagaduriaVF; IDENT_CURRENT returns the last identity generated for that table by any
            ' session.
            If CodigoPag = 0 Then
                q = "SELECT IDENT_CURRENT('PagaduriaVF')"
                CodigoPag = Integer.Parse(GSQL.sql_SeleccionValor(q, cmd, ret, dsentencia))
            End If
            Dim DocCapturas As New XmlDocument
            ' CapturasDinamicas must be well-formed XML, and each child of its root needs Codigo
            ' and Valor attributes.
            DocCapturas.LoadXml(CapturasDinamicas)
            ' The DELETE removes every stored capture value for this pagaduria, so the loop
            ' rebuilds them entirely from the input; CodigoPag is numeric, so only idKatios needs
            ' its quotes doubled.
            q = "DELETE FROM ValoresCapturasDinamicas WHERE CodigoPag='" & CodigoPag & "' AND IdKatios ='" & Replace(idKatios, "'", "''") & "'"
            If GSQL.SQL_EjecutaSentencia(q, cmd, ret, dsentencia) Then
                Dim errSentencia As Integer = 0
                errSentencia += ret
                Dim sIdCaptura As String
                For Each k As XmlNode In DocCapturas.DocumentElement.ChildNodes
                    sIdCaptura = String.Empty
                    ' A code of exactly three underscore-separated parts addresses one field of a
                    ' capture: the last two parts form the capture id and the suffix of the first
                    ' part picks the column, e.g. "XDSC_7_2" inserts IdCaptura "7_2" with
                    ' Descripcion set to Valor, and a later "XV1_7_2" sets Valor on that row.
                    If k.Attributes.GetNamedItem("Codigo").Value.Contains("_") AndAlso k.Attributes.GetNamedItem("Codigo").Value.Split("_").Count = 3 Then
                        sIdCaptura = k.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(1) & "_" & k.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(2)
                        ' Only the DSC form inserts; the OBS, V2 and V1 forms update the row with
                        ' the same IdCaptura, and since the DELETE above removed all rows, they
                        ' affect one only if that capture's DSC entry comes earlier in the XML.
                        If k.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("DSC") Then
                            q = "INSERT INTO ValoresCapturasDinamicas (IdKatios,IdCaptura,CodigoPag,Descripcion) VALUES ("
                            q &= "'" & Replace(idKatios, "'", "''") & "',"
                            q &= "'" & Replace(sIdCaptura, "'", "''") & "',"
                            q &= "'" & CodigoPag & "',"
                            q &= "'" & Replace(k.Attributes.GetNamedItem("Valor").Value, "'", "''") & "')"
                        ElseIf k.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("OBS") Then
                            q = "UPDATE ValoresCapturasDinamicas SET Observacion='" & Replace(k.Attributes.GetNamedItem("Valor").Value, "'", "''") & "' "
                            q &= "WHERE IdKatios='" & Replace(idKatios, "'", "''") & "' AND "
                            q &= "Codigopag='" & CodigoPag & "' AND "
                            q &= "IdCaptura='" & Replace(sIdCaptura, "'", "''") & "'"
                        ElseIf k.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("V2") Then
                            q = "UPDATE ValoresCapturasDinamicas SET Valor2='" & Replace(k.Attributes.GetNamedItem("Valor").Value, "'", "''") & "' "
                            q &= "WHERE IdKatios='" & Replace(idKatios, "'", "''") & "' AND "
                            q &= "Codigopag='" & CodigoPag & "' AND "
                            q &= "IdCaptura='" & Replace(sIdCaptura, "'", "''") & "'"
                        ElseIf k.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("V1") Then
                            q = "UPDATE ValoresCapturasDinamicas SET Valor='" & Replace(k.Attributes.GetNamedItem("Valor").Value, "'", "''") & "' "
                            q &= "WHERE IdKatios='" & Replace(idKatios, "'", "''") & "' AND "
                            q &= "Codigopag='" & CodigoPag & "' AND "
                            q &= "IdCaptura='" & Replace(sIdCaptura, "'", "''") & "'"
                        End If
                    Else
                        ' Any other code, with no underscore or a part count other than three
                        ' (such as "A_B"), is stored whole as IdCaptura with its Valor in a single
                        ' INSERT.
                        sIdCaptura = k.Attributes.GetNamedItem("Codigo").Value
                        q = "INSERT INTO ValoresCapturasDinamicas (IdKatios,CodigoPag,IdCaptura,Valor) VALUES ("
                        q &= "'" & Replace(idKatios, "'", "''") & "',"
                        q &= "'" & CodigoPag & "',"
                        q &= "'" & Replace(sIdCaptura, "'", "''") & "',"
                        q &= "'" & Replace(k.Attributes.GetNamedItem("Valor").Value, "'", "''") & "')"
                    End If
                    ' After the first failing statement, no more captures are written, and
                    ' that failure forces the rollback.
                    If Not GSQL.SQL_EjecutaSentencia(q, cmd, ret, dsentencia) Then
                        Instance.ArmarRtaError("10003", ret & dsentencia)
                        errSentencia = 1
                        Exit For
                    Else
                        docResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                        errSentencia += ret
                    End If
                Next
                ' errSentencia adds up ret for the DELETE and for each statement, 0 or negative
                ' when no row was affected, and a failing statement sets it to 1, so the commit
                ' happens only if none of them failed.
                If errSentencia > 0 Then
                    cmd.Transaction.Rollback()
                    GSQL.closeConnection()
                    Instance.ArmarRtaError("10003", ret & dsentencia)
                    Return "Error Actualizando Valores Dinamicos: " & dsentencia
                Else
                    ' This single commit makes the journal entry, the pagaduria row, the fondeador
                    ' links and the capture values permanent together, and the caller receives an
                    ' empty string.
                    cmd.Transaction.Commit()
                    GSQL.closeConnection()
                    Instance.ArmarRtaError("10003", ret & dsentencia)
                    Return ""
                End If
            Else
                ' The DELETE itself failed, so nothing written in this call is kept.
                cmd.Transaction.Rollback()
                GSQL.closeConnection()
                Instance.ArmarRtaError("10003", ret & dsentencia)
                Return "Error Actualizando Valores Dinamicos: " & dsentencia
            End If
        Else
            ' Rolling back here also discards anything crearTransaccionDiario wrote through cmd
            ' before it reported the error.
            cmd.Transaction.Rollback()
            GSQL.closeConnection()
            Return "Error Creando transaccion en el diario"
        End If
    End Function
    ''' <summary>
    ''' Builds an XPath string literal that holds the given text exactly.
    ''' </summary>
    Private Shared Function LiteralXPath(ByVal s As String) As String
        ' XPath 1.0 literals cannot escape quotes, so text without an apostrophe goes inside
        ' single quotes.
        If Not s.Contains("'") Then Return "'" & s & "'"
        ' Text with apostrophes but no double quotes goes inside double quotes.
        If Not s.Contains("""") Then Return """" & s & """"
        ' With both kinds present, the text is split at each apostrophe and rejoined by concat,
        ' with the apostrophe itself passed as "'", e.g. O'"X becomes concat('O',"'",'"X').
        Return "concat('" & s.Replace("'", "',""'"",'") & "')"
    End Function
    ''' <summary>
    ''' Sets the current TVinculacion and FechaRenovacion of one pagaduria and appends the same pair
    ''' to its FechaHRenovacion history, returning a RESPUESTA element with ERROR 0 or the error
    ''' code and description; it runs as one statement on its own connection, with no transaction.
    ''' </summary>
    Public Function renovarPagaduria(ByVal isIdKatios As String, ByVal sCodigo As String, ByVal TVinculacion As String, ByVal FechaRenovacion As Date) As System.Xml.XmlElement
        Dim GSQL As GSQL = New GSQL(gsConexion)
        Dim docResultado As XmlDocument = New XmlDocument
        Dim errSql As Long
        Dim Instance As Globales = Globales.GetInstance
        Dim dsentencia As String
        Dim q As String
        Try
            q = "UPDATE PagaduriaVF SET TVinculacion='" & Replace(TVinculacion, "'", "''") & "',FechaRenovacion='" & FechaRenovacion.ToString("yyyy/MM/dd") & "', "
            ' A NULL history starts as an empty HRENOV root, and REPLACE swaps the closing tag for
            ' a new HIS element followed by the closing tag, so each call adds one entry at the
            ' end; e.g. TVinculacion "T1" turns a NULL column into <HRENOV><HIS TRen="T1"
            ' FRen="..." /></HRENOV>, with FRen in yyyy/MM/dd form.
            q &= "FechaHRenovacion = REPLACE(ISNULL(CAST(FechaHRenovacion AS VARCHAR(MAX)),'<HRENOV></HRENOV>'),'</HRENOV>','<HIS TRen=""" & Replace(TVinculacion, "'", "''") & """ FRen=""" & FechaRenovacion.ToString("yyyy/MM/dd") & """ /></HRENOV>') "
            q &= "WHERE IdKatios='" & Replace(isIdKatios, "'", "''") & "' AND "
            ' sCodigo arrives as a string, so its quotes are doubled, unlike the numeric CodigoPag
            ' in AddPagaduriaV2.
            q &= "Codigopag='" & Replace(sCodigo, "'", "''") & "' "
            If Not GSQL.SQL_EjecutaSentencia(q, errSql, dsentencia) Then
                Instance.ArmarRtaError("10003", errSql & dsentencia)
                docResultado.LoadXml("<RESPUESTA><ERROR>" & errSql & "</ERROR><DESCRIPCION>" & dsentencia & "</DESCRIPCION></RESPUESTA>")
            Else
                docResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            End If
            ' The connection is closed after both outcomes, and the Catch below closes it as well.
            GSQL.closeConnection()
        Catch ex As Exception
            ' An exception is reported in the same RESPUESTA shape using whatever errSql and
            ' dsentencia hold at that point, so callers only need to read ERROR and DESCRIPCION.
            Instance.ArmarRtaError("10003", errSql & dsentencia)
            GSQL.closeConnection()
            docResultado.LoadXml("<RESPUESTA><ERROR>" & errSql & "</ERROR><DESCRIPCION>" & dsentencia & "</DESCRIPCION></RESPUESTA>")
        End Try
        Return docResultado.DocumentElement
    End Function
#End Region

End Class
