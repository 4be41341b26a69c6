' Records loan disbursements as cash movements inside one SQL transaction. CRIngresoDesembolso
' posts a movement of kind "0008" with two CR ledger lines, one on a destination account and one
' on the loan's account, for either the loan capital or an extra amount. CREgresoDesembolso posts
' a movement of kind "0002" that debits an origin account and credits the loan's account for the
' capital. Both methods open the transaction through GSQL and load the Prestamo keyed by the
' credit account. They then build a Movimiento from a one-category XML plus two ledger lines, run
' it on the open transaction, and save the loan on that same transaction before committing. Once
' the transaction is open, each failure path rolls back, closes the connection and returns an
' error document from Globales.ArmarRtaError.
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlClient

Partial Public Class Caja

    ' gsIdLorrinix and gsIdKatios are one company id under two names: both use gsIdKatios, which the
    ' constructors set.
    Private Property gsIdLorrinix As String
        Get
            Return gsIdKatios
        End Get
        Set(value As String)
            gsIdKatios = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the path from the loan lookup and idValorAdicional. A loan with IdPrestamo 5 and
    ''' idValorAdicional 0 is disbursed for its capital and turned ACTIVO. Any IdPrestamo with
    ''' idValorAdicional 250 posts 250 and commits, saving the loan only if one exists. IdPrestamo 0
    ''' with idValorAdicional 0 rolls back with 10010.
    ''' </summary>
    Public Function CRIngresoDesembolso(idfecha As Date, isCuentaCredito As String, isCuentaDestino As String, idValorAdicional As Decimal) As System.Xml.XmlDocument
        Dim loRta As New Xml.XmlDocument
        Dim loMov As Movimiento
        Dim lsRta, lsResp As String
        Dim goStorage As New GSQL(gsConexion)
        Dim lnError As Long
        Dim lnValor As Double
        Dim loResp As New Xml.XmlDocument
        Dim loRtaError As Xml.XmlDocument
        Dim loCta As Cuenta
        Dim loAdmin As AdminXml
        Dim loAdminPrestamo As AdminXml
        goGlobales = Globales.GetInstance
        ' A Nothing result means no transaction exists, so only the connection is closed and the
        ' error number and text are joined into the 10002 response.
        Dim loConexion As SqlCommand = goStorage.crearTransaccion(lnError, lsRta)

        If loConexion Is Nothing Then
            goStorage.closeConnection()
            Return goGlobales.ArmarRtaError("10002", lnError & lsRta)
        End If
        Try
            ' The loan is looked up by the credit account number; the code treats IdPrestamo > 0
            ' as an existing loan.
            Dim loObligacion As New Prestamo(gsConexion, gsIdLorrinix, isCuentaCredito)
            If loObligacion.IdPrestamo > 0 And idValorAdicional = 0 Then
                ' Only a loan still in CREADO can be disbursed for its capital. After a successful
                ' run it becomes ACTIVO, so a second call for the same loan gets 10012.
                If loObligacion.Estado <> "CREADO" Then
                    loConexion.Transaction.Rollback()
                    goStorage.closeConnection()
                    Return goGlobales.ArmarRtaError("10012")
                End If
                Select Case loObligacion.TipoPrestamo
                    ' For these types the movement's category is the destination account, and both
                    ' text fields of the movement repeat the loan description.
                    Case "01", "03", "04", "05", "Cuota Fija", "Int Mes", "Int Vencido", "DTF", "Variable", "CVTV", "SIN", "PFIJA", "CFIJA", "PDTF", "CDTF", "PSIN", "CSIN", "PCVTV", "CCVTV", "PVAR", "CVAR", "PCVTFIM", "CCVTFIM", "PCVTFIV", "CCVTFIV", "PFIJASEG"
                        Dim lUpdate As String = "<RESPUESTA><CATEGORIAS Categoria=""" & isCuentaDestino & """ Memo="""" Valor=""" & loObligacion.Capital & """/></RESPUESTA>"
                        loResp.LoadXml(lUpdate)
                        loMov = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0008", isCuentaCredito, loObligacion.Capital, loObligacion.Descripcion, loObligacion.Descripcion, loResp)
                        loMov.IPOrigen = gsIPOrigen
                        lnValor = 0
                        ' Both ledger lines are CR for the full capital. If either account is not
                        ' found, the throw lands in the Catch, which answers 10008 with the
                        ' message.
                        loCta = goListaCuentas.Item(isCuentaDestino, "", loConexion)
                        If loCta IsNot Nothing Then
                            loMov.AdicionarContabilidad(loCta, "CR", loObligacion.Capital)
                            loCta = goListaCuentas.Item(isCuentaCredito, "", loConexion)
                            If loCta IsNot Nothing Then
                                loMov.AdicionarContabilidad(loCta, "CR", loObligacion.Capital)
                            Else
                                Throw New Exception("Error al obtener cuenta")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If


                    ' Same postings as the first group, but the category is the credit account and
                    ' the second text is NDoc and TDoc joined with no separator.
                    Case "02", "Int Anticipado", "PCVTFIA", "CCVTFIA"
                        Dim lSql As String = "<RESPUESTA><CATEGORIAS Categoria=""" & isCuentaCredito & """ Memo="""" Valor=""" & loObligacion.Capital & """/></RESPUESTA>"
                        loResp.LoadXml(lSql)
                        loMov = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0008", isCuentaCredito, loObligacion.Capital, loObligacion.Descripcion, loObligacion.NDoc & loObligacion.TDoc, loResp)
                        loMov.IPOrigen = gsIPOrigen
                        lnValor = 0
                        loCta = goListaCuentas.Item(isCuentaDestino, "", loConexion)
                        If loCta IsNot Nothing Then
                            loMov.AdicionarContabilidad(loCta, "CR", loObligacion.Capital)
                            loCta = goListaCuentas.Item(isCuentaCredito, "", loConexion)
                            If loCta IsNot Nothing Then
                                loMov.AdicionarContabilidad(loCta, "CR", loObligacion.Capital)
                            Else
                                Throw New Exception("Error al obtener cuenta")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If

                End Select
                ' The movement runs on the open transaction, so nothing is permanent until the
                ' Commit below.
                loRta = loMov.Ejecutar(loConexion)
                loAdmin = New AdminXml(loRta)

                ' The movement result's ERROR is read as a number, while the loan save is compared
                ' as the text "00000". For "00000", CLng gives 0, so both tests mean success.
                If CLng(loAdmin.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                    ' Setting ACTIVO is what makes the CREADO guard above reject a repeat capital
                    ' disbursement.
                    loObligacion.Estado = "ACTIVO"
                    loRta = loObligacion.Salvar(loConexion)
                    loAdminPrestamo = New AdminXml(loRta)
                    If loAdminPrestamo.xGetDocuemt.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                        ' The commit happens only after both the movement and the loan save have
                        ' succeeded, so the ledger and the loan state change together or not at
                        ' all.
                        loConexion.Transaction.Commit()
                        goStorage.closeConnection()
                    Else
                        Throw New Exception("Error Registrando Proceso")
                    End If
                    ' The caller receives the movement's response document, not the loan save's.
                    Return loAdmin.xGetDocuemt
                Else
                    Throw New Exception("Error ejecutando proceso en movmiento")
                End If
            ElseIf idValorAdicional > 0 Then
                ' The movement header and the ledger lines all use the extra amount.
                Dim lUpdate As String = "<RESPUESTA><CATEGORIAS Categoria=""" & isCuentaDestino & """ Memo="""" Valor=""" & idValorAdicional & """/></RESPUESTA>"
                ' This branch has no Estado check, so the extra amount can be posted against a
                ' loan in any state. The second text uses NDoc, a hyphen, then TDoc.
                loResp.LoadXml(lUpdate)
                loMov = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0008", isCuentaCredito, idValorAdicional, loObligacion.Descripcion, loObligacion.NDoc & "-" & loObligacion.TDoc, loResp)
                loMov.IPOrigen = gsIPOrigen
                lnValor = 0
                loCta = goListaCuentas.Item(isCuentaDestino, "", loConexion)
                If loCta IsNot Nothing Then
                    loMov.AdicionarContabilidad(loCta, "CR", idValorAdicional)
                    loCta = goListaCuentas.Item(isCuentaCredito, "", loConexion)
                    If loCta IsNot Nothing Then
                        loMov.AdicionarContabilidad(loCta, "CR", idValorAdicional)
                    Else
                        Throw New Exception("Error al obtener cuenta")
                    End If
                Else
                    Throw New Exception("Error al obtener cuenta")
                End If
                loRta = loMov.Ejecutar(loConexion)
                loAdmin = New AdminXml(loRta)
                If CLng(loAdmin.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                    ' With a loan, it is saved with its state unchanged before committing. With no
                    ' loan, the movement is committed on its own.
                    If loObligacion.IdPrestamo > 0 Then
                        loRta = loObligacion.Salvar(loConexion)
                        loAdminPrestamo = New AdminXml(loRta)
                        If loAdminPrestamo.xGetDocuemt.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                            loConexion.Transaction.Commit()
                            goStorage.closeConnection()
                        Else
                            Throw New Exception("Error Registrando Proceso")
                        End If
                        Return loAdmin.xGetDocuemt
                    Else
                        loConexion.Transaction.Commit()
                        goStorage.closeConnection()
                        Return loAdmin.xGetDocuemt
                    End If
                Else
                    ' Here a failed movement returns 10010 directly instead of throwing, so the
                    ' caller sees 10010 rather than 10008.
                    loConexion.Transaction.Rollback()
                    goStorage.closeConnection()
                    Return goGlobales.ArmarRtaError("10010")
                End If


            End If
            ' Reached when no loan exists and idValorAdicional is 0, or when idValorAdicional is
            ' negative with or without a loan. Both cases answer 10010.
            loConexion.Transaction.Rollback()
            goStorage.closeConnection()
            Return goGlobales.ArmarRtaError("10010")
        Catch ex As Exception
            ' Catches missing accounts, failed movements, failed loan saves and errors from
            ' loading the loan, undoing all of them before answering 10008.
            loConexion.Transaction.Rollback()
            goStorage.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Pays a CREADO loan's capital out of isCuentaOrigen into the loan's account, sets the
    ''' effective date and activates the loan. Without a loan it answers 10010; with a loan in
    ''' another state it answers 10012.
    ''' </summary>
    Public Function CREgresoDesembolso(idfecha As Date, isCuentaOrigen As String, isCuentaCredito As String) As System.Xml.XmlDocument
        Dim loRta As New Xml.XmlDocument
        Dim loMov As Movimiento
        Dim lsRta, lsResp As String
        Dim goStorage As New GSQL(gsConexion)
        Dim lnError As Long
        Dim lnValor As Double
        Dim loResp As New Xml.XmlDocument
        Dim loRtaError As Xml.XmlDocument
        Dim loCta As Cuenta
        Dim loAdmin As AdminXml
        Dim loAdminPrestamo As AdminXml
        goGlobales = Globales.GetInstance
        Dim loConexion As SqlCommand = goStorage.crearTransaccion(lnError, lsRta)

        If loConexion Is Nothing Then
            goStorage.closeConnection()
            Return goGlobales.ArmarRtaError("10002", lnError & lsRta)
        End If
        Try
            Dim loObligacion As New Prestamo(gsConexion, gsIdLorrinix, isCuentaCredito)
            ' There is no extra-amount path here; the loan must exist.
            If loObligacion.IdPrestamo > 0 Then
                If loObligacion.Estado <> "CREADO" Then
                    loConexion.Transaction.Rollback()
                    goStorage.closeConnection()
                    Return goGlobales.ArmarRtaError("10012")
                End If
                Select Case loObligacion.TipoPrestamo
                    ' This list also accepts PCVTF and PAVAL, which CRIngresoDesembolso's list
                    ' does not.
                    Case "01", "03", "04", "05", "Cuota Fija", "Int Mes", "Int Vencido", "DTF", "Variable", "CVTV", "SIN", "PFIJA", "CFIJA", "PDTF", "CDTF", "PSIN", "CSIN", "PCVTV", "CCVTV", "PVAR", "CVAR", "PCVTFIM", "CCVTFIM", "PCVTFIV", "CCVTFIV", "PCVTF", "PFIJASEG", "PAVAL"
                        Dim lUpdate As String = "<RESPUESTA><CATEGORIAS Categoria=""" & isCuentaCredito & """ Memo="""" Valor=""" & loObligacion.Capital & """/></RESPUESTA>"
                        loResp.LoadXml(lUpdate)
                        loMov = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0002", isCuentaOrigen, loObligacion.Capital, loObligacion.Descripcion, loObligacion.NDoc & loObligacion.TDoc, loResp)
                        loMov.IPOrigen = gsIPOrigen
                        lnValor = 0
                        loCta = goListaCuentas.Item(isCuentaOrigen, "", loConexion)
                        If loCta IsNot Nothing Then
                            ' The origin is debited and the credit account credited for the same
                            ' capital, so the two lines balance.
                            loMov.AdicionarContabilidad(loCta, "DB", loObligacion.Capital)
                            loCta = goListaCuentas.Item(isCuentaCredito, "", loConexion)
                            If loCta IsNot Nothing Then
                                loMov.AdicionarContabilidad(loCta, "CR", loObligacion.Capital)
                            Else
                                Throw New Exception("Error al obtener cuenta")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If

                    Case "02", "Int Anticipado", "PCVTFIA", "CCVTFIA"
                        Dim lValor As String = "<RESPUESTA><CATEGORIAS Categoria=""" & isCuentaCredito & """ valor=""" & loObligacion.Capital & """/></RESPUESTA>"
                        loResp.LoadXml(lValor)
                        loMov = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0002", isCuentaOrigen, loObligacion.Capital, loObligacion.Descripcion, loObligacion.NDoc & loObligacion.TDoc, loResp)
                        loMov.IPOrigen = gsIPOrigen
                        lnValor = 0
                        loCta = goListaCuentas.Item(isCuentaOrigen, "", loConexion)
                        If loCta IsNot Nothing Then
                            loMov.AdicionarContabilidad(loCta, "DB", loObligacion.Capital)
                            loCta = goListaCuentas.Item(isCuentaCredito, "", loConexion)
                            If loCta IsNot Nothing Then
                                loMov.AdicionarContabilidad(loCta, "CR", loObligacion.Capital)
                            Else
                                Throw New Exception("Error al obtener cuenta")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If
                End Select
                loRta = loMov.Ejecutar(loConexion)
                loAdmin = New AdminXml(loRta)
                If CLng(loAdmin.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                    ' Given the guard at the top, the loan is still CREADO at this point, so its
                    ' effective date becomes idfecha, the movement date.
                    If loObligacion.Estado = "CREADO" Then
                        loObligacion.FechaEfectiva = idfecha
                    End If
                    loObligacion.Estado = "ACTIVO"
                    loRta = loObligacion.Salvar(loConexion)
                    loAdminPrestamo = New AdminXml(loRta)
                    If loAdminPrestamo.xGetDocuemt.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                        loConexion.Transaction.Commit()
                        goStorage.closeConnection()
                    Else
                        Throw New Exception("Error Registrando Proceso")
                    End If
                    Return loAdmin.xGetDocuemt
                Else
                    ' Unlike the income method's extra-amount branch, a failed movement throws
                    ' here, so the caller gets 10008 with this message.
                    Throw New Exception("Error Registrando Proceso")
                End If
            End If
            ' Reached only when no loan was found for isCuentaCredito.
            loConexion.Transaction.Rollback()
            goStorage.closeConnection()
            Return goGlobales.ArmarRtaError("10010")
        Catch ex As Exception
            loConexion.Transaction.Rollback()
            goStorage.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try
    End Function
End Class
