' Provides database access for one company's loans and related catalogues. It returns query
' results as XmlDocument or XML strings, builds the dynamic capture-field layout for a product,
' and records a cash sale entry after disbursing a loan that is still in CREADO state. It also
' binds a loan and its balances onto a caller's SqlCommand for update stored procedures. Every
' method reads class-level state such as gsConexion, gsIdKatios, Idkatios and the current user and
' IP. Errors come back as a RESPUESTA document whose ERROR is 10004 and whose DESCRIPCION holds
' the code and the escaped message; success is ERROR 0. The two update methods clear and refill
' the command they receive, so they can be called one after the other on the same command.
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Drawing
Imports wnvhtmltopdf
Imports wnvpdfmerge
Imports PrisaDex.ProyectoEstadoPlan

Partial Public Class FRNKatios

#Region "Declaraciones"
    'String de conexión según configuración de katios
    'ID de la compañia dueña de la base KATIOS
    'id de la transacción (cuota manejo)
    'Usuario Actual
    'IP DE ORIGEN
    'Url base para rutas de fotos
#End Region

    ''' <summary>
    ''' Builds a text call to SP_ResumenCarteraEdadesDetallado and returns its explicit-mode XML
    ''' result. The three arguments go in the order sID, sNovedad, sProducto, each wrapped in single
    ''' quotes.
    ''' </summary>
    Public Function informes_ResumenCarteraEdadesD(iIdKatios As String, sNovedad As String, sProducto As String, sID As String) As XmlDocument
        Dim arRetorno As New XmlDocument 'Documento XML de retorno 
        Dim NGXML As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim lError As Long
        Dim msError As String
        ' Doubling single quotes keeps each value inside its literal; for example, a product of
        ' O'Neil becomes 'O''Neil' in the call text.
        Dim msql As String = "SP_ResumenCarteraEdadesDetallado '" + Replace(sID, "'", "''") + "','" + Replace(sNovedad, "'", "''") + "','" + Replace(sProducto, "'", "''") + "'"
        ' When lError is set, an error document with code 10004 is returned instead.
        arRetorno = NGXML.sql_SeleccionRegistrosXMLExplicit(msql, lError, msError)
        If lError <> 0 Then
            arRetorno = New XmlDocument
            ' DESCRIPCION is the numeric code followed directly by the message, so code 208 with
            ' message "Invalid object" reads "208Invalid object". Escape turns characters such as
            ' < and & into entities so LoadXml still parses the document.
            arRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(msError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return arRetorno
    End Function

    ''' <summary>
    ''' Lists the transaction codes and descriptions of the company held in gsIdKatios, with
    ''' surrounding spaces trimmed and blank codes left out. It runs against the connection from
    ''' getEmpresaBDat, not gsConexion.
    ''' </summary>
    Public Function detalleC_cargarTRX(iIdKatios As String) As XmlDocument
        Dim msError As String
        Dim lError As Long
        Dim Database As String = getEmpresaBDat()
        Dim oDM As New GSQL(Database)

        ' FOR XML AUTO names each row element after the table, so the result is a set of TRX
        ' elements carrying the IdTrx and Descripcion attributes.
        Dim msql = " SELECT LTRIM(RTRIM(IdTrx)) AS IdTrx,LTRIM(RTRIM(Descripcion)) AS Descripcion " +
                   " FROM TRX WHERE IdKatios='" + gsIdKatios + "' AND IdTrx <> ''" +
                   " FOR XML AUTO,TYPE"
        Dim arRetorno As New XmlDocument
        arRetorno = oDM.sql_SeleccionRegistrosXML(msql, lError, msError)
        Return arRetorno
    End Function

    ''' <summary>
    ''' Turns the dynamic capture definitions of product type nombreP into an ADICIONALES XML
    ''' string. Each definition row becomes an ADCN element under a shared GRUPO or ESTRUCTURA
    ''' container. A TEXTOS block, taken from the product's ADICIONALES column, is appended after
    ''' all containers.
    ''' </summary>
    Public Function getAdicionalesxFondo(nombreP As String) As String

        Dim msError As String
        Dim lError As Long
        Dim XmlRptaE As XmlNode
        Dim XmlRptaA As XmlNode
        Dim XmlCampos As XmlNode
        Dim Database As String = getEmpresaBDat()
        Dim oDM As New GSQL(Database)
        ' With FOR XML AUTO the joined EXC row is nested as a child element of its CDF element,
        ' and NULL columns produce no attribute. That is why the loop tests attributes with
        ' GetNamedItem. The WHERE clause keeps only rows with a group or a structure code, and
        ' ORDER BY Orden fixes the order of the ADCN children inside each container.
        Dim msql = " SELECT * FROM CaptDinamicasXFondo CDF " &
                       " LEFT JOIN EstructuraXCapturas EXC ON CDF.ESCodigo =EXC.ESCodigo " &
                       " WHERE CDF.idkatios='" & Idkatios & "' and (not CDF.CDGrupos is null or not CDF.ESCodigo is null) and CDF.tipo='" & Replace(nombreP, "'", "''") & "'" &
                       " ORDER BY CDF.Orden FOR XML AUTO,TYPE"
        Dim DocRptaT As XmlDocument = oDM.sql_SeleccionRegistrosXML(msql, lError, msError)
        Dim DocRpta As New XmlDocument()
        DocRpta.LoadXml("<ADICIONALES/>")
        ' Each child of the returned root is one CDF row. Because of the WHERE clause, one of the
        ' two branches below always assigns XmlRptaE before the ADCN element is appended to it.
        For Each XmlRptaT As XmlNode In DocRptaT.DocumentElement.ChildNodes

            ' A row that carries both CDGrupos and ESCodigo is filed under GRUPO only, because
            ' this branch is tested first.
            If Not XmlRptaT.Attributes.GetNamedItem("CDGrupos") Is Nothing Then
                Dim sGrupo As String = XmlRptaT.Attributes.GetNamedItem("CDGrupos").Value
                Dim sNGrupo As String = String.Empty
                If Not XmlRptaT.Attributes.GetNamedItem("TABNombre") Is Nothing Then sNGrupo = XmlRptaT.Attributes.GetNamedItem("TABNombre").Value

                ' An existing GRUPO with the same ID is reused, so rows of one group gather in a
                ' single container even when they are not adjacent in Orden. The TABNombre of the
                ' first row seen for that group is kept.
                If Not DocRpta.DocumentElement.SelectSingleNode("GRUPO[@ID='" + sGrupo + "']") Is Nothing Then
                    XmlRptaE = DocRpta.DocumentElement.SelectSingleNode("GRUPO[@ID='" + sGrupo + "']")
                Else
                    'Creación del Elemento
                    XmlRptaE = DocRpta.CreateElement("GRUPO")
                    'Agregar atributos 
                    XmlRptaA = DocRpta.CreateAttribute("DESCRIPCION")
                    ' DESCRIPCION and ID both receive the group code; the readable name travels in
                    ' TABNombre.
                    XmlRptaA.Value = sGrupo
                    XmlRptaE.Attributes.Append(XmlRptaA)
                    XmlRptaA = DocRpta.CreateAttribute("ID")
                    XmlRptaA.Value = sGrupo
                    XmlRptaE.Attributes.Append(XmlRptaA)
                    XmlRptaA = DocRpta.CreateAttribute("TABNombre")
                    XmlRptaA.Value = sNGrupo
                    XmlRptaE.Attributes.Append(XmlRptaA)
                    'Agregar el elemento al documento
                    DocRpta.DocumentElement.AppendChild(XmlRptaE)
                End If

            ElseIf Not XmlRptaT.Attributes.GetNamedItem("ESCodigo") Is Nothing Then

                Dim sEstructura As String = XmlRptaT.Attributes.GetNamedItem("ESCodigo").Value
                ' These two lines need the nested EXC element with ESLabel and ESMaxRegistros
                ' present. If the LEFT JOIN found no structure row, SelectSingleNode returns
                ' Nothing and the member access throws.
                Dim sDesEstructura As String = XmlRptaT.SelectSingleNode("EXC").Attributes.GetNamedItem("ESLabel").Value
                Dim sMaxRegEstructura As String = XmlRptaT.SelectSingleNode("EXC").Attributes.GetNamedItem("ESMaxRegistros").Value
                ' As with groups, one ESTRUCTURA per code is kept; its DESCRIPCION and MREGISTROS
                ' come from the first row that created it.
                If Not DocRpta.DocumentElement.SelectSingleNode("ESTRUCTURA[@ID='" + sEstructura + "']") Is Nothing Then
                    XmlRptaE = DocRpta.DocumentElement.SelectSingleNode("ESTRUCTURA[@ID='" + sEstructura + "']")
                Else
                    'Creación del Elemento
                    XmlRptaE = DocRpta.CreateElement("ESTRUCTURA")
                    'Agregar atributos 
                    XmlRptaA = DocRpta.CreateAttribute("ID")
                    XmlRptaA.Value = sEstructura
                    XmlRptaE.Attributes.Append(XmlRptaA)
                    XmlRptaA = DocRpta.CreateAttribute("DESCRIPCION")
                    XmlRptaA.Value = sDesEstructura
                    XmlRptaE.Attributes.Append(XmlRptaA)
                    XmlRptaA = DocRpta.CreateAttribute("MREGISTROS")
                    XmlRptaA.Value = sMaxRegEstructura
                    XmlRptaE.Attributes.Append(XmlRptaA)
                    'Agregar el elemento al documento
                    DocRpta.DocumentElement.AppendChild(XmlRptaE)
                End If
            End If

            ' Builds the field descriptor for the current row and appends it to whichever
            ' container was chosen above.
            XmlCampos = DocRpta.CreateElement("ADCN")
            XmlRptaA = DocRpta.CreateAttribute("TIPO")
            ' Nombre is split on underscores: the first piece becomes TIPO and the second becomes
            ' codigo. For example, "TXT_12" gives TIPO "TXT" and codigo "12", and "A_B_C" gives
            ' "A" and "B". A Nombre with no underscore makes GetValue(1) throw.
            XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("Nombre").Value.Split("_").GetValue(0)
            XmlCampos.Attributes.Append(XmlRptaA)
            XmlRptaA = DocRpta.CreateAttribute("codigo")
            XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("Nombre").Value.Split("_").GetValue(1)
            XmlCampos.Attributes.Append(XmlRptaA)
            XmlRptaA = DocRpta.CreateAttribute("descripcion")
            XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("Descripcion").Value
            XmlCampos.Attributes.Append(XmlRptaA)
            XmlRptaA = DocRpta.CreateAttribute("DataT")
            XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("TipoDato").Value
            XmlCampos.Attributes.Append(XmlRptaA)
            ' The optional attributes are copied only when the column was non-NULL in the row, so
            ' clients must treat their absence as "not set".
            If Not XmlRptaT.Attributes.GetNamedItem("Opciones") Is Nothing Then
                XmlRptaA = DocRpta.CreateAttribute("Opciones")
                XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("Opciones").Value
                XmlCampos.Attributes.Append(XmlRptaA)
            End If
            If Not XmlRptaT.Attributes.GetNamedItem("ComOrd") Is Nothing Then
                XmlRptaA = DocRpta.CreateAttribute("ComOrd")
                XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("ComOrd").Value
                XmlCampos.Attributes.Append(XmlRptaA)
            End If
            If Not XmlRptaT.Attributes.GetNamedItem("CapHija") Is Nothing Then
                XmlRptaA = DocRpta.CreateAttribute("CapHija")
                XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("CapHija").Value
                XmlCampos.Attributes.Append(XmlRptaA)
            End If
            If Not XmlRptaT.Attributes.GetNamedItem("Accion") Is Nothing Then
                XmlRptaA = DocRpta.CreateAttribute("Accion")
                XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("Accion").Value
                XmlCampos.Attributes.Append(XmlRptaA)
            End If
            If Not XmlRptaT.Attributes.GetNamedItem("Habilitado") Is Nothing Then
                XmlRptaA = DocRpta.CreateAttribute("Habilitado")
                XmlRptaA.Value = XmlRptaT.Attributes.GetNamedItem("Habilitado").Value
                XmlCampos.Attributes.Append(XmlRptaA)
            End If
            ' CDRequerido is always emitted. CBool of a bit value "1" is True and VB's CInt(True)
            ' is -1, so a required field reads "-1". A "0" value or an absent column reads "0".
            XmlRptaA = DocRpta.CreateAttribute("CDRequerido")
            If Not XmlRptaT.Attributes.GetNamedItem("CDRequerido") Is Nothing Then
                XmlRptaA.Value = CInt(CBool(XmlRptaT.Attributes.GetNamedItem("CDRequerido").Value))
            Else
                XmlRptaA.Value = "0"
            End If
            XmlCampos.Attributes.Append(XmlRptaA)


            XmlRptaE.AppendChild(XmlCampos)

        Next

        ' Second query: the product's ADICIONALES column is expected to hold an XML document.
        ' sql_SeleccionValor must return well-formed XML with a root element, or LoadXml throws.
        msql = " SELECT ADICIONALES FROM ProductosxFondo WHERE IdKatios = '" & Idkatios & "' AND Nombre ='" & Replace(nombreP, "'", "''") & "'"
        DocRptaT = New XmlDocument
        DocRptaT.LoadXml(oDM.sql_SeleccionValor(msql, lError, msError))
        If DocRptaT.DocumentElement.HasChildNodes Then
            ' When the stored document has children, it must contain a TEXTOS element. That
            ' element is deep-imported into DocRpta so it can be appended after the GRUPO and
            ' ESTRUCTURA containers.
            DocRpta.DocumentElement.AppendChild(DocRpta.ImportNode(DocRptaT.DocumentElement.SelectSingleNode("TEXTOS"), True))
        End If


        ' Returns the serialized string rather than the XmlDocument.
        Return DocRpta.OuterXml

    End Function

#Region "Devoluciones"


    ''' <summary>
    ''' Records a cash sale through RenveRex.Caja for the given loan. The loan is first reloaded by
    ''' id, and if its state is still CREADO it is disbursed before CRIngresoVentaV2 runs. oPrestamo
    ''' must not be Nothing, since its IdPrestamo is read unconditionally.
    ''' </summary>
    Public Function caja_CRIngresoVenta(idfecha As DateTime, _
                                        isBeneficiario As String, _
                                        isDescripcion As String, _
                                        ixCategoria As XmlDocument, _
                                        idTotal As Double, _
                                        isCuentaOrigen As String, _
                                        isDato1 As String, _
                                        isDato2 As String, _
                                        oNCuenta As PrisaDex.Cuenta, _
                                        oPrestamo As PrisaDex.Prestamos) As XmlDocument
        ' The account list and the cash service are built fresh on each call from the class-level
        ' connection, company, user and origin IP.
        Dim oListaCta As New ListaCuentas(gsConexion, gsIdKatios)
        Dim oNcaja As New RenveRex.Caja(oListaCta, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        Dim oPrstm As PRSTSM = Me.get_OPrestamo(oPrestamo.IdPrestamo, "1")
        ' If get_OPrestamo finds no loan, the disbursement step is skipped and the sale is still
        ' recorded.
        If Not oPrstm Is Nothing Then
            ' The comparison trims and upper-cases the state, so "creado " also matches.
            If oPrstm.IdEstado.ToUpper.Trim = "CREADO" Then
                ' Disburses the full CapitalSolicitado at the current time. The description is
                ' "Desembolso" joined with no space to the trimmed loan description, so "Moto  "
                ' yields "DesembolsoMoto". The return value is not examined; CRIngresoVentaV2 runs
                ' next in either case.
                prestamos_Desembolso(TDocUsuarioActual, gsUsuarioActual, gsURLBase, oPrstm.IdPrestamo, oPrstm.CapitalSolicitado, System.DateTime.Now, "Desembolso" + oPrstm.Descripcion.TrimEnd, "", "P", "0", "", True, System.DateTime.MinValue, "")
            End If
        End If
        ' Passes the caller's arguments through unchanged and inserts gsIdTrxCuota from class
        ' state between isDato2 and oNCuenta.
        Return oNcaja.CRIngresoVentaV2(idfecha, _
                                        isBeneficiario, _
                                        isDescripcion, _
                                        ixCategoria, _
                                        idTotal, _
                                        isCuentaOrigen, _
                                        isDato1, _
                                        isDato2, _
                                        gsIdTrxCuota, _
                                        oNCuenta, _
                                        oPrestamo)

    End Function

#End Region

#Region "CAPITAL A DESTINAR"


    ''' <summary>
    ''' Binds every field of a PRSTSM onto the caller's command as parameters of SP_UPDPRESTAMO and
    ''' runs it. The command object, and any connection or transaction it carries, stays with the
    ''' caller. lError is ByRef, so the caller sees the numeric code as well as the returned
    ''' RESPUESTA document.
    ''' </summary>
    Public Function prestamos_upd(ByVal prestamo As PRSTSM, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Dim arRetorno As New XmlDocument
        Dim arRetornoTemporal As New XmlDocument
        Dim NGXML As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oSQLParameter As New System.Data.SqlClient.SqlParameter
        Dim msql As String
        Dim msError As String
        ' Parameters.Add appends, so without Clear a second use of the same command would send
        ' duplicate parameter names and SQL Server would reject the call.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_UPDPRESTAMO"

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdKatios", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = gsIdKatios


        oSQLParameter = oCmdEjecutar.Parameters.Add("@NDoc", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = prestamo.NDoc

        oSQLParameter = oCmdEjecutar.Parameters.Add("@TDoc", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = prestamo.TDoc

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", System.Data.SqlDbType.BigInt)
        oSQLParameter.Value = prestamo.IdPrestamo

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Descripcion", System.Data.SqlDbType.VarChar)
        ' TrimEnd requires Descripcion to be non-Nothing; trailing spaces are dropped before the
        ' update.
        oSQLParameter.Value = prestamo.Descripcion.TrimEnd

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdTipoPrestamo", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = prestamo.IdTipoPrestamo

        oSQLParameter = oCmdEjecutar.Parameters.Add("@PIncoporacion", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.PIncorporacion

        oSQLParameter = oCmdEjecutar.Parameters.Add("@FechaCreacion", System.Data.SqlDbType.Date)
        oSQLParameter.Value = prestamo.FechaCreacion

        oSQLParameter = oCmdEjecutar.Parameters.Add("@FechaInicial", System.Data.SqlDbType.Date)
        oSQLParameter.Value = prestamo.FechaInicial

        oSQLParameter = oCmdEjecutar.Parameters.Add("@FechaDesembolso", System.Data.SqlDbType.Date)
        oSQLParameter.Value = prestamo.FechaDesembolso

        oSQLParameter = oCmdEjecutar.Parameters.Add("@CapitalSolicitado", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.CapitalSolicitado

        oSQLParameter = oCmdEjecutar.Parameters.Add("@CapitalInicial", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.CapitalInicial

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Interes", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.Interes

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Plazo", System.Data.SqlDbType.Int)
        oSQLParameter.Value = prestamo.Plazo

        oSQLParameter = oCmdEjecutar.Parameters.Add("@ValorCuotaCorriente", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.ValorCuotaCorriente

        oSQLParameter = oCmdEjecutar.Parameters.Add("@ValorCuotaTotal", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.ValorCuotaTotal

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdEstado", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = prestamo.IdEstado

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Solidarios", System.Data.SqlDbType.Text)
        ' Optional text fields follow one rule: Nothing becomes an empty string, so the procedure
        ' receives a value for every such parameter.
        If prestamo.Solidarios Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Solidarios
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Producto", System.Data.SqlDbType.Text)
        oSQLParameter.Value = prestamo.Producto

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Ctivo", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.Ctivo

        ' @Linea and @CExtras ignore the loan object and are always sent as an empty string and an
        ' empty RESPUESTA element.
        oSQLParameter = oCmdEjecutar.Parameters.Add("@Linea", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = ""

        oSQLParameter = oCmdEjecutar.Parameters.Add("@CExtras", System.Data.SqlDbType.Text)
        oSQLParameter.Value = "<RESPUESTA />"

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Empresa", System.Data.SqlDbType.VarChar)
        If prestamo.Empresa Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Empresa
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Asociado1", System.Data.SqlDbType.VarChar)
        If prestamo.Asociado1 Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Asociado1
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Asociado2", System.Data.SqlDbType.VarChar)
        If prestamo.Asociado2 Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Asociado2
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Asociado3", System.Data.SqlDbType.VarChar)
        If prestamo.Asociado3 Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Asociado3
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@TDocPagaduria", System.Data.SqlDbType.VarChar)
        If prestamo.TDocPagaduria Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.TDocPagaduria
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@NDocPagaduria", System.Data.SqlDbType.VarChar)
        If prestamo.NDocPagaduria Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.NDocPagaduria
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@TDocFondeador", System.Data.SqlDbType.VarChar)
        If prestamo.TDocFondeador Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.TDocFondeador
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@NDocForndedador", System.Data.SqlDbType.VarChar)
        If prestamo.NDocFondeador Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.NDocFondeador
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@SaldoDesembolsado", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.SaldoDesembolsado

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Solicitud", System.Data.SqlDbType.VarChar)
        If prestamo.Solicitud Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Solicitud
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@SubEstado", System.Data.SqlDbType.VarChar)
        If Not prestamo.SubEstadoPR Is Nothing Then
            oSQLParameter.Value = prestamo.SubEstadoPR
        Else
            oSQLParameter.Value = ""
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@PGCodigo", System.Data.SqlDbType.VarChar)
        If prestamo.PGCodigo Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.PGCodigo
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@OFCodigo", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.OFCodigo

        oSQLParameter.Value = prestamo.OFCodigo

        oSQLParameter = oCmdEjecutar.Parameters.Add("@KAsociada", System.Data.SqlDbType.VarChar)
        If prestamo.KAsociada Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.KAsociada
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Comercial", System.Data.SqlDbType.VarChar)
        If prestamo.Comercial Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Comercial
        End If

        ' The first assignment is replaced right after by the Nothing check, which sends an empty
        ' string when Parametros is Nothing.
        oSQLParameter = oCmdEjecutar.Parameters.Add("@Parametros", System.Data.SqlDbType.Text)
        oSQLParameter.Value = prestamo.Parametros
        If prestamo.Parametros Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.Parametros
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@DiasIncorporacion", System.Data.SqlDbType.Int)
        oSQLParameter.Value = prestamo.DiasIncorporacion

        oSQLParameter = oCmdEjecutar.Parameters.Add("@MetodoIncorporacion", System.Data.SqlDbType.Text)
        If prestamo.MetodoIncorporacion Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.MetodoIncorporacion
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdProyectoVenta", System.Data.SqlDbType.VarChar)
        If prestamo.IdProyectoVenta Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.IdProyectoVenta
        End If

        ' Nullable numeric fields fall back to 0 instead of an empty string, since the parameter
        ' is Decimal.
        oSQLParameter = oCmdEjecutar.Parameters.Add("@CodCtivoCompra", System.Data.SqlDbType.Decimal)
        If prestamo.CodCtivoCompra Is Nothing Then
            oSQLParameter.Value = 0
        Else
            oSQLParameter.Value = prestamo.CodCtivoCompra
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@CtivoCompra", System.Data.SqlDbType.VarChar)
        If prestamo.CtivoCompra Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.CtivoCompra
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdCuentaOrden", System.Data.SqlDbType.Decimal)
        If prestamo.IdCuentaOrden Is Nothing Then
            oSQLParameter.Value = 0
        Else
            oSQLParameter.Value = prestamo.IdCuentaOrden
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@TDocEmpresa", System.Data.SqlDbType.VarChar)
        If prestamo.TDocEmpresa Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.TDocEmpresa
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@NDocEmpresa", System.Data.SqlDbType.VarChar)
        If prestamo.NDocEmpresa Is Nothing Then
            oSQLParameter.Value = ""
        Else
            oSQLParameter.Value = prestamo.NDocEmpresa
        End If

        ' These two fields are bound as they are, with no Nothing fallback.
        oSQLParameter = oCmdEjecutar.Parameters.Add("@FDMetodologiaPagoFond", System.Data.SqlDbType.Int)
        oSQLParameter.Value = prestamo.MetodologiaPagoFond

        oSQLParameter = oCmdEjecutar.Parameters.Add("@FDCuentaRecaudoFond", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = prestamo.CuentaRecaudoFond

        ' The return value of the executor lands in msql; success or failure is judged only by
        ' lError.
        msql = NGXML.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msError)
        If lError = 0 Then
            arRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            arRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(msError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return arRetorno
    End Function

    ''' <summary>
    ''' Binds a loan's balance snapshot from PRSTMSSALDOS onto the caller's command for
    ''' SP_UPDPRESTAMOSSALDOS and runs it. Clearing the parameters first lets it run on the same
    ''' command right after prestamos_upd. When PRSTMSSALDOS is Nothing, the installment counts and
    ''' the two last amounts fall back to 0, and most other values are left as Nothing.
    ''' </summary>
    Public Function prestamos_updSaldosP(ByVal prestamo As PRSTSM, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Dim arRetorno As New XmlDocument
        Dim arRetornoTemporal As New XmlDocument
        Dim NGXML As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oSQLParameter As New System.Data.SqlClient.SqlParameter
        Dim msql As String
        Dim msError As String
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_UPDPRESTAMOSSALDOS"

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdKatios", System.Data.SqlDbType.VarChar)
        oSQLParameter.Value = gsIdKatios

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", System.Data.SqlDbType.BigInt)
        oSQLParameter.Value = prestamo.IdPrestamo

        oSQLParameter = oCmdEjecutar.Parameters.Add("@Ctivo", System.Data.SqlDbType.Decimal)
        oSQLParameter.Value = prestamo.Ctivo


        oSQLParameter = oCmdEjecutar.Parameters.Add("@Ccausadas", System.Data.SqlDbType.Int)
        ' The same null check on PRSTMSSALDOS is repeated for each parameter, so a missing
        ' snapshot never throws here.
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.Ccausadas
        Else
            oSQLParameter.Value = 0
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@Cpagadas", System.Data.SqlDbType.Int)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.Cpagadas
        Else
            oSQLParameter.Value = 0
        End If



        oSQLParameter = oCmdEjecutar.Parameters.Add("@Cvencidas", System.Data.SqlDbType.Int)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.Cvencidas
        Else
            oSQLParameter.Value = 0
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@FechaUltimoPago", System.Data.SqlDbType.Date)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.FechaUltimoPago
        Else
            ' Assigning Nothing leaves the parameter without a value. ADO.NET then omits it, so
            ' the procedure's declared default applies, or the call fails if the procedure
            ' declares none.
            oSQLParameter.Value = Nothing
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@CapitalVencido", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.CapitalVencido
        Else
            oSQLParameter.Value = Nothing
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@SaldoAFavor", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            ' SaldoAFavor is rounded to four decimals before binding, for example 1234.567891
            ' becomes 1234.5679. Math.Round's default midpoint rule rounds to even.
            oSQLParameter.Value = Math.Round(prestamo.PRSTMSSALDOS.SaldoAFavor, 4)
        Else
            oSQLParameter.Value = Nothing
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@SaldoEfectivo", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.SaldoEfectivo
        Else
            oSQLParameter.Value = Nothing
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@SCActual", System.Data.SqlDbType.Decimal)
        ' SCActual is itself nullable, so both the snapshot and the value are checked. This is the
        ' only parameter that sends DBNull.Value, an explicit SQL NULL, instead of leaving the
        ' value unset.
        If Not prestamo.PRSTMSSALDOS Is Nothing AndAlso Not prestamo.PRSTMSSALDOS.SCActual Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.SCActual
        Else
            oSQLParameter.Value = DBNull.Value
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@InteresesCapital", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.InteresesCapital
        Else
            oSQLParameter.Value = Nothing
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@SaldoCapital", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.SaldoCapital
        Else
            oSQLParameter.Value = Nothing
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@SCAK", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.SCAK
        Else
            oSQLParameter.Value = Nothing
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@SCAI", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.SCAI
        Else
            oSQLParameter.Value = Nothing
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IMTOTAL", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.IMTOTAL
        Else
            oSQLParameter.Value = Nothing
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@KPAGADO", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.KPAGADO
        Else
            oSQLParameter.Value = Nothing
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@IPAGADO", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.IPAGADO
        Else
            oSQLParameter.Value = Nothing
        End If

        oSQLParameter = oCmdEjecutar.Parameters.Add("@SaldoTitulos", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.SaldoTitulos
        Else
            oSQLParameter.Value = Nothing
        End If

        ' Unlike the other count parameters, @CPAGADASF falls back to Nothing rather than 0 when
        ' there is no snapshot.
        oSQLParameter = oCmdEjecutar.Parameters.Add("@CPAGADASF", System.Data.SqlDbType.Int)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.CPagadasF
        Else
            oSQLParameter.Value = Nothing
        End If


        oSQLParameter = oCmdEjecutar.Parameters.Add("@SKFONDEADOR", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.SKFondeador
        Else
            oSQLParameter.Value = 0
        End If



        ' @BUSURA takes its value from the snapshot's USURA property.
        oSQLParameter = oCmdEjecutar.Parameters.Add("@BUSURA", System.Data.SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oSQLParameter.Value = prestamo.PRSTMSSALDOS.USURA
        Else
            oSQLParameter.Value = 0
        End If


        msql = NGXML.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msError)
        If lError = 0 Then
            arRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ' The error document uses the same 10004 layout as prestamos_upd, so callers can
            ' handle both results the same way.
            arRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(msError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return arRetorno
    End Function

    ''' <summary>
    ''' Returns the holiday list by delegating to a new NFestivos built from the class connection
    ''' and company id on each call.
    ''' </summary>
    Public Function get_Festivos() As List(Of PrisaDex.Festivos)
        Dim nFestivo As New NFestivos(gsConexion, gsIdKatios)
        Return nFestivo.get_Festivos

    End Function

#End Region

End Class
