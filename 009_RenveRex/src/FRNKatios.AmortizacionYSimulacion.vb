' Runs loan operations for this partial class: building an amortization plan, fetching a loan
' plan, simulating a loan, reading, adding and replacing variable-amortization rows, and creating
' a loan with its journal entry and accounting. Every method except the simulation opens a
' transaction through GSQL.crearTransaccion and returns Nothing when no command comes back. The
' methods build a PRSTSM from the incoming XML, call into it, then commit or roll back and return
' an XmlDocument. The variable-amortization methods choose their path from the Tablero attribute
' of AmortizacionVar/Amortizacion, PRESTAMO or SOLICITUD.
Imports System.Data.OleDb

Imports RenveRex.PRSTSM
Imports PrisaDex.Procesos
Imports System.Net.Mail
Imports mxProcess
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing.Printing

Partial Public Class FRNKatios

    ''' <summary>
    ''' The plan comes from the PRSTSM built from xDoc, and bbValoresVenta is passed straight into
    ''' that constructor. The transaction opened below is never handed to the PRSTSM, so the commit
    ''' only ends that transaction.
    ''' </summary>
    Public Function getAmortizacion(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, Optional ByVal bbValoresVenta As Boolean = False) As System.Xml.XmlDocument

        Dim lxDoc As New System.Xml.XmlDocument
        Dim lxResp As New System.Xml.XmlDocument
        Dim lCmd As SqlClient.SqlCommand
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim loGlobales As Globales = Globales.GetInstance()
        Dim loParamString As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim lIdLog As Long
        Dim EstActivo As String
        Dim lcMenError As String
        ' crearTransaccion fills lIdLog and lcMenError by reference. A Nothing result makes the
        ' caller receive Nothing rather than an error document, after the connection is closed.
        lCmd = loGSQL.crearTransaccion(lIdLog, lcMenError)
        If lCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        Else
            Dim lPrstmsActual As New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, True, "", "", "", Nothing, bbValoresVenta, "")
            ' Loans of type PVAR get the V3 initial amortization. Every other type, including an
            ' empty one, gets V2.
            If lPrstmsActual.IdTipoPrestamo = "PVAR" Then
                lxResp = lPrstmsActual.getAmortizacionInicialV3()
            Else
                lxResp = lPrstmsActual.getAmortizacionInicialV2()
            End If
            lCmd.Transaction.Commit()
            loGSQL.closeConnection()
            Return lxResp
        End If

    End Function

    ''' <summary>
    ''' Same open, build, commit sequence as getAmortizacion, but it returns TraerPlanXML(False) for
    ''' the loan described by xDoc. The sale-values flag is always False here.
    ''' </summary>
    Public Function get_XMLPrestamo(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Xml.XmlDocument

        Dim lxDoc As New System.Xml.XmlDocument
        Dim lxResp As New System.Xml.XmlDocument
        Dim lCmd As SqlClient.SqlCommand
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim loGlobales As Globales = Globales.GetInstance()
        Dim loParamString As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim lIdLog As Long
        Dim EstActivo As String
        Dim lcMenError As String
        lCmd = loGSQL.crearTransaccion(lIdLog, lcMenError)
        If lCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        Else
            Dim lPrstmsActual As New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, True, "", "", "", Nothing, False, "")
            lxResp = lPrstmsActual.TraerPlanXML(False)
            lCmd.Transaction.Commit()
            loGSQL.closeConnection()
            Return lxResp
        End If

    End Function

    ''' <summary>
    ''' Opens no transaction. Unlike the other builders it passes sCuotas, sAdministrativos and
    ''' loParametros to PRSTSM, so the simulated plan reflects the caller's installments and
    ''' administrative values.
    ''' </summary>
    Public Function prestamos_Simulacion(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, Optional ByVal sCuotas As String = "", Optional ByVal sAdministrativos As String = "") As System.Xml.XmlDocument
        Dim xRespuesta As New System.Xml.XmlDocument
        Dim xRespuestaPrestamos As New System.Xml.XmlDocument
        Dim cError As String 'Mensaje de error a Mostrar
        Dim sClaseInfo As String = String.Empty
        cError = ""
        Dim prestamoActual As New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, True, sCuotas, sAdministrativos, "", loParametros, False, "")

        xRespuestaPrestamos = prestamoActual.TraerPlanXML(False)

        ' CambiaValorCuota is read after TraerPlanXML has run, so whatever that call leaves on the
        ' object decides whether the plan or the normalizacion(xDoc) result is returned.
        If Not prestamoActual.CambiaValorCuota Then 'Si no cambia, se hace la normalización, en el caso donde ni siquiera se hace una amortización dejo la cuota de Descuento que viene por POST
            xRespuestaPrestamos = New Xml.XmlDocument
            xRespuestaPrestamos = prestamoActual.normalizacion(xDoc)
        End If

        Return xRespuestaPrestamos
    End Function

    ''' <summary>
    ''' Inserts variable-amortization rows inside one transaction. For PRESTAMO it first rebuilds
    ''' the loan from xPrestamo; for SOLICITUD it uses a bare PRSTSM that carries only the company
    ''' id.
    ''' </summary>
    Public Function amortizacionVar_add(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal xPrestamo As String) As System.Xml.XmlDocument
        Dim lError As Long
        Dim xRespuesta As New System.Xml.XmlDocument, xDocument As New System.Xml.XmlDocument
        Dim lcMenError As String
        Dim loPrestamo As PRSTSM
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lCmd As SqlClient.SqlCommand
        Dim Tablero As String

        lCmd = loGSQL.crearTransaccion(lError, lcMenError)
        If lCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        Else
            ' The method writes only when xDoc is non-empty and contains
            ' AmortizacionVar/Amortizacion with a Tablero attribute. Otherwise the empty
            ' xRespuesta is committed and returned.
            If Not xDoc.Equals(String.Empty) Then
                xDocument.LoadXml(xDoc)
                If Not xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion") Is Nothing Then
                    If Not xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion").Attributes("Tablero") Is Nothing Then
                        ' Tablero is trimmed and uppercased, so "prestamo " matches PRESTAMO. The
                        ' PRESTAMO branch uses Me.TDocUsuarioActual rather than the
                        ' sTDocUsuarioActivo argument.
                        Tablero = xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion").Attributes("Tablero").Value.Trim.ToUpper()
                        If Tablero.Trim.ToUpper() = "PRESTAMO" Then
                            loPrestamo = New PRSTSM(gsIdKatios, Me.TDocUsuarioActual, sNDocUsuarioActivo, sUrlStorage, xPrestamo, False, False, "", "", "", loParametros, False, "")
                        ElseIf Tablero.Trim.ToUpper() = "SOLICITUD" Then
                            loPrestamo = New PRSTSM()
                            loPrestamo.IdKatios = gsIdKatios
                        End If
                        ' Passing lCmd makes addAmortizacionVar's writes part of the transaction
                        ' committed or rolled back below.
                        xRespuesta = loPrestamo.addAmortizacionVar(xDoc, lCmd, Tablero)
                    End If
                End If
            End If

            ' lError is set only by crearTransaccion in this method. An error reported inside
            ' addAmortizacionVar's response therefore does not change commit or rollback here.
            If lError = 0 Then
                lCmd.Transaction.Commit()
            Else
                lCmd.Transaction.Rollback()
                xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error al crear transaccion</DESCRIPCION></RESPUESTA>")
            End If

            Return xRespuesta

        End If
    End Function

    ''' <summary>
    ''' idCuenta is read as a request id or a loan id depending on sTablero. The rows come back as
    ''' the XML produced by the chosen stored procedure.
    ''' </summary>
    Public Function amortizacionVar_get(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal idCuenta As String, ByVal sTablero As String) As System.Xml.XmlDocument
        Dim lError As Long
        Dim xRespuesta As New System.Xml.XmlDocument
        Dim lcMenError As String
        Dim loGSQL As GSQL
        Dim lCmd As SqlClient.SqlCommand
        Dim loParamString As SqlClient.SqlParameter = New SqlClient.SqlParameter

        loGSQL = New GSQL(gsConexion)
        lCmd = loGSQL.crearTransaccion(lError, lcMenError)
        If lCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        Else
            lCmd.Parameters.Clear()
            lCmd.CommandType = CommandType.StoredProcedure

            ' Each branch sends the company id plus idCuenta under the parameter name its
            ' procedure expects. The comparison trims and uppercases sTablero.
            If sTablero.Trim().ToUpper() = "SOLICITUD" Then
                lCmd.CommandText = "SP_GETAMORTIZACIONVARSOL"
                loParamString = lCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                loParamString.Value = gsIdKatios
                loParamString = lCmd.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
                loParamString.Value = idCuenta
            ElseIf sTablero.Trim().ToUpper() = "PRESTAMO" Then
                lCmd.CommandText = "SP_GETAMORTIZACIONVARPRSTMS"
                loParamString = lCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                loParamString.Value = gsIdKatios
                loParamString = lCmd.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
                loParamString.Value = idCuenta
            End If

            ' sql_SeleccionRegistrosXMLExplicit reports failure through lError. A nonzero value
            ' rolls back and replaces the rows with a fixed error document.
            xRespuesta = loGSQL.sql_SeleccionRegistrosXMLExplicit(lCmd, lError, lcMenError, False)

            If lError = 0 Then
                lCmd.Transaction.Commit()
            Else
                lCmd.Transaction.Rollback()
                xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error al traer amortizacion Variable</DESCRIPCION></RESPUESTA>")
            End If

            Return xRespuesta

        End If
    End Function

    ''' <summary>
    ''' Replaces variable-amortization rows. For a loan, the delete of existing rows and the new
    ''' insert share one transaction, so both take effect or neither does.
    ''' </summary>
    Public Function amortizacionVar_upd(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal xPrestamo As String) As System.Xml.XmlDocument

        Dim loParamString As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim lError As Long
        Dim xRespuestaPrestamo As New System.Xml.XmlDocument, xDocument As New System.Xml.XmlDocument
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lcMenError As String
        Dim lCmd As Data.SqlClient.SqlCommand
        Dim Tablero As String
        Dim loPrestamo As PRSTSM

        ' The transaction opens only after the XML passes these checks. A missing node or Tablero
        ' attribute returns an empty document and touches no database.
        If Not xDoc.Equals(String.Empty) Then
            xDocument.LoadXml(xDoc)
            If Not xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion") Is Nothing Then
                If Not xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion").Attributes("Tablero") Is Nothing Then
                    Tablero = xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion").Attributes("Tablero").Value

                    lCmd = loGSQL.crearTransaccion(lError, lcMenError)
                    If lCmd Is Nothing Then
                        loGSQL.closeConnection()
                        Return Nothing
                    End If

                    lCmd.Parameters.Clear()
                    lCmd.CommandType = CommandType.StoredProcedure

                    ' Only PRESTAMO deletes existing rows first, keyed by the idCuenta attribute.
                    ' SOLICITUD goes straight to addAmortizacionVar with no delete in this method.
                    If Tablero.Trim().ToUpper() = "PRESTAMO" Then
                        lCmd.CommandText = "SP_DELETEAMORTIZACIONVARPRSTMS"
                        loParamString = lCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                        loParamString.Value = gsIdKatios
                        loParamString = lCmd.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
                        loParamString.Value = xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion").Attributes("idCuenta").Value

                        xRespuestaPrestamo = loGSQL.sql_SeleccionRegistrosXMLExplicit(lCmd, lError, lcMenError, False)
                    End If

                    If lError = 0 Then
                        ' Tablero is read again, trimmed and uppercased, because the value read
                        ' above kept its original case and spacing.
                        Tablero = xDocument.DocumentElement.SelectSingleNode("//AmortizacionVar/Amortizacion").Attributes("Tablero").Value.Trim.ToUpper()
                        If Tablero.Trim.ToUpper() = "PRESTAMO" Then
                            loPrestamo = New PRSTSM(gsIdKatios, Me.TDocUsuarioActual, sNDocUsuarioActivo, sUrlStorage, xPrestamo, False, False, "", "", "", loParametros, False, "")
                        ElseIf Tablero.Trim.ToUpper() = "SOLICITUD" Then
                            loPrestamo = New PRSTSM()
                            loPrestamo.IdKatios = gsIdKatios
                        End If

                        xRespuestaPrestamo = loPrestamo.addAmortizacionVar(xDoc, lCmd, Tablero)
                        ' Any ERROR node with a nonzero numeric value marks failure. For example
                        ' <ERROR>0</ERROR> keeps lError at 0, <ERROR>1</ERROR> sets it to 1, and a
                        ' response without ERROR counts as success.
                        Dim loNodoError As System.Xml.XmlNode = xRespuestaPrestamo.SelectSingleNode("//ERROR")
                        If Not loNodoError Is Nothing AndAlso Val(loNodoError.InnerText) <> 0 Then
                            lError = 1
                        End If

                        If lError = 0 Then
                            lCmd.Transaction.Commit()
                        Else
                            ' Rolling back here also undoes the delete done above, so the old loan
                            ' rows stay in place when the insert fails.
                            lCmd.Transaction.Rollback()
                            xRespuestaPrestamo.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error al actualizar amortizacion Variable</DESCRIPCION></RESPUESTA>")
                        End If
                    Else
                        lCmd.Transaction.Rollback()
                        xRespuestaPrestamo.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error al actualizar amortizacion Variable</DESCRIPCION></RESPUESTA>")
                    End If
                End If
            End If

        End If
        Return xRespuestaPrestamo
    End Function

    ''' <summary>
    ''' Creates a loan in one transaction. It sets the sequence number, validates the fund product's
    ''' main transaction, creates or attaches the loan account, writes the journal entry, stores the
    ''' loan and applies accounting. It commits only if accounting reports no error and no
    ''' accumulated difference, and then may start the next process step.
    ''' </summary>
    Public Function prestamos_add(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal xSolicitud As Xml.XmlDocument, Optional ByVal bIncorporacion As Boolean = True, Optional ByVal sCuotas As String = "", Optional ByVal sAdministrativos As String = "", Optional ByVal sIdCuenta As String = "", Optional ByVal sIdDiario As String = "", Optional ByVal sNPagaduria As String = "", Optional ByVal xProcesos As Xml.XmlDocument = Nothing, Optional ByVal sCtivoUsuario As String = "-1") As System.Xml.XmlDocument
        Dim xRespuesta As New System.Xml.XmlDocument
        Dim xRespuestaPrestamos As New System.Xml.XmlDocument
        Dim gSQLf As GSQL = New GSQL(gsConexion)
        Dim lCmd As SqlClient.SqlCommand
        Dim loGlobales As Globales = Globales.GetInstance()
        Dim loParamString As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim cError As String 'Mensaje de error a Mostrar
        Dim lError As Long
        Dim lLacum As Long
        Dim lcMenError As String
        Dim XmlCategorias As System.Xml.XmlDocument
        Dim sCategorias As String
        Dim xProductosDeFondo As Xml.XmlDocument = New Xml.XmlDocument
        Dim prestamoActual As PRSTSM
        Dim strCodCuentaPrestamo As String
        Dim cuentaLineaCredito As Cuenta
        Dim cIdCategoria As String
        Dim xParametros As String
        Dim xRespuestaDiario As System.Xml.XmlDocument = New Xml.XmlDocument
        Dim xRespuestaTrx As System.Xml.XmlDocument = New Xml.XmlDocument
        Dim IdCtivo As String
        Dim strCodCtivo As String
        Dim strCtivo As String
        Dim xParcial As System.Xml.XmlDocument
        Dim strTipoTrNom As String = "CREARPRESTAMO"
        Dim xProducto As System.Xml.XmlNode
        Dim xDocTrx As Xml.XmlDocument = New Xml.XmlDocument
        Dim xRespuestaNewCtivo As System.Xml.XmlDocument = New Xml.XmlDocument

        Try
            ' The PRSTSM is built before the transaction exists, so an exception from it reaches
            ' the Catch with lCmd still Nothing and is rethrown.
            prestamoActual = New PRSTSM(gsIdKatios, Me.TDocUsuarioActual, sNDocUsuarioActivo, sUrlStorage, xDoc, False, bIncorporacion, sCuotas, sAdministrativos, "", loParametros, False, "")
            lCmd = gSQLf.crearTransaccion(lError, lcMenError)
            If lCmd Is Nothing Then
                gSQLf.closeConnection()
                Return Nothing
            End If

            ' The default "-1" means the caller gave no sequence number. In that case it is the
            ' second dash-separated part of the fund's value, for example "ABC-00042" gives
            ' "00042".
            If sCtivoUsuario <> "-1" Then
                prestamoActual.Ctivo = sCtivoUsuario
            Else
                prestamoActual.Ctivo = get_CtivoFondondeador(empresa_GetCtivoxProducto(prestamoActual.Producto), lCmd).Split("-").GetValue(1)
            End If

            ' Prefixes the description with the sequence number padded to five digits, for example
            ' 42 and "Libre" give "00042 Libre". The outer Trim drops the trailing space when the
            ' description is empty.
            prestamoActual.Descripcion = Trim(Trim((Format(prestamoActual.Ctivo, "00000")) & " " & prestamoActual.Descripcion))

            ' Stays an empty CATEGORIAS element and is only passed on to caja_Admin after commit.
            XmlCategorias = New Xml.XmlDocument
            XmlCategorias.LoadXml("<CATEGORIAS></CATEGORIAS>")

            sCategorias = ""

            'Traer prestamos de Fondo
            xProductosDeFondo = empresa_DProductosxFondo(prestamoActual.Producto)
            ' Takes the first row of the product's fund data. Its TrxsPPal must list a TRX named
            ' CREARPRESTAMO with a non-blank IDTRX, otherwise the checks below throw and the Catch
            ' rolls back.
            xProducto = xProductosDeFondo.SelectSingleNode("/RESPUESTA/row")
            xDocTrx.LoadXml(xProducto.SelectSingleNode("//TrxsPPal").InnerXml)

            If xDocTrx.SelectSingleNode("//TRX[@TRX='" & strTipoTrNom.Trim.ToUpper & "']") Is Nothing Then
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If

            If xDocTrx.SelectSingleNode("//TRX[@TRX='" & strTipoTrNom.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            ' The IDTRX value becomes the transaction id used for the journal entry.
            IdCtivo = xDocTrx.SelectSingleNode("//TRX[@TRX='" & strTipoTrNom.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

            If IdCtivo.Trim.Equals(String.Empty) Then
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If

            'Traer el codigo de la cuenta de prestamo parametrizado
            strCodCuentaPrestamo = ""
            cIdCategoria = getCategoriaParaCuentaPrestamo(prestamoActual)

            'Verificar si la cuenta ya fue creada en prestamos
            If sIdCuenta.Trim.Equals(String.Empty) Then
                ' Si no existe la cuenta cree la cuenta si el crear cuenta del prestamo es igual a uno.
                If prestamoActual.CrearCuenta = 1 Then
                    'crear la cuenta del préstamo
                    Dim strCodCtOsObj As String = get_CtivoFondo("0804", True)
                    ' The first dash-separated part of the 0804 fund value is passed as the
                    ' Cuenta's last argument. strCodCuentaPrestamo stays empty in this branch.
                    Dim arrCodCtOsObj As String() = strCodCtOsObj.Split("-")

                    Dim strCodCtOs As String = arrCodCtOsObj(0)
                    ' The new account's IdCuenta becomes the loan id, and CrearCuenta is reset to
                    ' 0 so the loan is not marked for another account creation.
                    cuentaLineaCredito = New Cuenta(gsConexion, gsIdKatios, strCodCuentaPrestamo, prestamoActual.Descripcion.TrimEnd(), cIdCategoria, 0, Format(prestamoActual.FechaCreacion, "yyyy/MM/dd"), prestamoActual.CapitalSolicitado, prestamoActual.IdTipoPrestamo, "", Str(prestamoActual.IdPrestamo), "COPESO", "", prestamoActual.IdTipoPrestamo, 1, "", "", "", prestamoActual.TDoc, prestamoActual.NDoc, True, cIdCategoria, "", strCodCtOs)
                    prestamoActual.IdPrestamo = cuentaLineaCredito.IdCuenta
                    prestamoActual.CrearCuenta = 0
                End If
            Else
                Dim strCodCtOsObj As String = get_CtivoFondo("0804", True)
                Dim arrCodCtOsObj As String() = strCodCtOsObj.Split("-")

                strCodCuentaPrestamo = arrCodCtOsObj(0)
                ' With an existing account, the 0804 prefix becomes the account code and sIdCuenta
                ' is passed in the last position instead.
                cuentaLineaCredito = New Cuenta(gsConexion, gsIdKatios, strCodCuentaPrestamo, prestamoActual.Descripcion.TrimEnd(), cIdCategoria, 0, Format(prestamoActual.FechaCreacion, "yyyy/MM/dd"), prestamoActual.CapitalSolicitado, prestamoActual.IdTipoPrestamo, "", Str(prestamoActual.IdPrestamo), "COPESO", "", prestamoActual.IdTipoPrestamo, 1, "", "", "", prestamoActual.TDoc, prestamoActual.NDoc, True, cIdCategoria, "", sIdCuenta)
                prestamoActual.IdPrestamo = cuentaLineaCredito.IdCuenta
                prestamoActual.CrearCuenta = 0
            End If

            'Se crea primero la transacción en el diario.
            xRespuestaDiario = crearTransaccionDiario(IdCtivo, 0, prestamoActual.TDoc.Trim & "-" & prestamoActual.NDoc.Trim, prestamoActual.Descripcion, prestamoActual.IdPrestamo, "", "", lCmd, "P", "0", "0", "", "", "", "", "", "")

            ' The journal response must have ERROR exactly "0" and a TRANSACCION carrying
            ' IdDiario, CodCtivo and Ctivo. Any failed check throws, and the Catch rolls back and
            ' returns Nothing.
            If xRespuestaDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If

            If xRespuestaDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If xRespuestaDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If xRespuestaDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            ' Overwrites the sIdDiario argument with the journal id just created, which later
            ' calls receive.
            sIdDiario = xRespuestaDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            strCodCtivo = xRespuestaDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            strCtivo = xRespuestaDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
            Dim xParametrosDatos As System.Xml.XmlDocument = New Xml.XmlDocument
            ' xParametros starts as Nothing, which &= treats as an empty string.
            ' SecurityElement.Escape keeps the payroll value well formed, for example "A&B"
            ' becomes "A&amp;B".
            xParametros &= "<PARAMETROS>"
            xParametros &= "<PARAMETRO ID='" & "NPAGADURIA" & "'>" & System.Security.SecurityElement.Escape(sNPagaduria)
            xParametros &= "</PARAMETRO>"
            xParametros &= "</PARAMETROS>"
            xParametrosDatos.LoadXml(xParametros)

            ' addPrestamo receives lCmd and the new journal id, so the loan rows fall inside the
            ' same transaction as the journal entry.
            xRespuesta = prestamoActual.addPrestamo(sIdDiario, lCmd, xSolicitud, xParametrosDatos)

            ' The plan is copied into its own document so the DIARIO node from addPrestamo can be
            ' imported. If that node is absent the import fails silently and the plan is returned
            ' without it.
            xRespuestaPrestamos.LoadXml(prestamoActual.TraerPlanXML(False).OuterXml)
            'Deseriaizacion de la Respuesta
            Try
                xRespuestaPrestamos.DocumentElement.AppendChild(xRespuestaPrestamos.ImportNode(xRespuesta.SelectSingleNode("DIARIO"), True))
            Catch ex As Exception
                'Do nothing
            End Try

            xParcial = New Xml.XmlDocument
            ' The product's Trxs attribute holds a TRXS list. When it has a CREARPRESTAMO entry,
            ' the document is cut down to that single TRX before accounting; otherwise a success
            ' response carrying only CTIVO is built.
            xParcial.LoadXml(xProducto.Attributes("Trxs").InnerText)
            If Not xParcial.SelectSingleNode("/TRXS/TRX[@TRX='" & strTipoTrNom.Trim.ToUpper & "']") Is Nothing Then
                xParcial.LoadXml(xParcial.SelectSingleNode("/TRXS/TRX[@TRX='" & strTipoTrNom.Trim.ToUpper & "']").OuterXml)
                xRespuestaTrx = AplicarContabilidadTotal(xParcial, strTipoTrNom, xRespuestaPrestamos, lCmd, lError, 0, prestamoActual.Descripcion.Trim, 0, "", "", sIdDiario, prestamoActual.IdPrestamo, prestamoActual.TDoc.Trim & "-" & prestamoActual.NDoc.Trim)
                ' ERROR and LACUM come back as decimals and are stored in Long variables, and both
                ' must be zero for the commit below.
                lError = CDec(xRespuestaTrx.SelectSingleNode("RESPUESTA/ERROR").InnerText)
                lLacum = CDec(xRespuestaTrx.SelectSingleNode("RESPUESTA/LACUM").InnerText)
                xRespuestaNewCtivo.LoadXml(xRespuestaTrx.OuterXml)
                Dim nodoCtivo As Xml.XmlNode
                ' Adds the loan's sequence number to the accounting response so the caller
                ' receives it whatever accounting returned.
                nodoCtivo = xRespuestaNewCtivo.CreateElement("CTIVO")
                nodoCtivo.InnerText = prestamoActual.Ctivo
                xRespuestaNewCtivo.DocumentElement.AppendChild(xRespuestaNewCtivo.ImportNode(nodoCtivo, True))
            Else
                xRespuestaNewCtivo.LoadXml("<RESPUESTA><ERROR>00000</ERROR><CTIVO>" & prestamoActual.Ctivo & "</CTIVO><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            End If

            ' A nonzero error or accumulated difference rolls back everything done through lCmd.
            ' The accounting response, with its error, is still returned rather than Nothing.
            If lError = 0 And lLacum = 0 Then
                lCmd.Transaction.Commit()

                '20170109. Si en los procesos del producto que se pasaron se tiene que se va a generar el siguiente proceso, 
                'entonces se crea el proceso en la solicitud del crédito. 
                If Not xProcesos Is Nothing AndAlso Not xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']") Is Nothing Then
                    ' Runs only after commit and without lCmd, so the next process step is created
                    ' outside the loan's transaction. It uses the first DESTINO with an empty
                    ' SORIGEN for its TRX, EstDestino and SubEstadoDes values.
                    caja_Admin(Me.Idkatios, sTDocUsuarioActivo, sNDocUsuarioActivo, "", Now.Date, sTDocUsuarioActivo, sNDocUsuarioActivo, "", XmlCategorias.OuterXml, prestamoActual.CapitalSolicitado, prestamoActual.IdPrestamo, Me.Idkatios, "AEPR", 0, xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes("TRX").Value, "", xParametrosDatos, Nothing, prestamoActual.IdPrestamo, xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes("EstDestino").Value, xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes("SubEstadoDes").Value, sIdDiario)
                End If
            Else
                lCmd.Transaction.Rollback()
            End If

            gSQLf.closeConnection()
            Return xRespuestaNewCtivo

        Catch ex As Exception
            ' When a transaction exists, the error is swallowed: rollback, close and return
            ' Nothing. Otherwise the message is rethrown in a new Exception, which drops the
            ' original type and stack.
            If Not (lCmd Is Nothing OrElse lCmd.Transaction Is Nothing) Then
                lCmd.Transaction.Rollback()
                gSQLf.closeConnection()
                Return Nothing
            End If

            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
