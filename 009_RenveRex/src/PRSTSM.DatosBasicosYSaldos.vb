' Turns a PrisaDex.Persona into an XML fragment string and writes a loan's current balances to
' SP_ActualizarSaldoPRS. InnerDatosBasicosXML appends escaped elements in a fixed order: identity
' data, natural-person fields, address, contact data, then legal-entity data. When asked, it also
' nests a Representantes block, built by loading each representative through the shared
' transaction goPRSTMSCmd or a local one. The three balance updaters share the instance state
' gsIdKatios, IdPrestamo and PRSTMSSALDOS, run the procedure on a command the caller supplies, and
' answer with a RESPUESTA document. Only the two-argument updSaldosPrestamo commits or rolls back
' itself; the other two leave the transaction to the caller and return the error code through
' lError.
Imports System.Data.SqlClient
Imports System.Security
Imports System.Xml
Imports System.Xml.Serialization

Partial Public Class PRSTSM

    ''' <summary>
    ''' Every value passes through here before it is put between tags; SecurityElement.Escape turns
    ''' markup characters into entities, so "A&amp;B" becomes "A&amp;amp;B", and Nothing becomes an
    ''' empty element body instead of throwing.
    ''' </summary>
    Private Shared Function EscXml(ByVal valor As String) As String
        If valor Is Nothing Then Return ""
        Return SecurityElement.Escape(valor)
    End Function

    ''' <summary>
    ''' Returns sibling elements with no root element, so callers must wrap the result before
    ''' parsing it. The recursive call for representatives leaves ibMuestraRep at False, so nesting
    ''' stops one level down.
    ''' </summary>
    Public Function InnerDatosBasicosXML(oPersona As PrisaDex.Persona, Optional ibMuestraRep As Boolean = False) As String
        Dim lsCadena As String = ""
        Dim GSQL As GSQL
        Dim oPRSTMS As FRNKatios
        Dim oPRSTMS1 As FRNKatios
        Dim lError As Long
        Dim sError As String
        Dim oCmdTran As SqlCommand

        Dim oDocDatosBasicos = New Xml.XmlDocument
        Dim oDocRepresentantes = New Xml.XmlDocument

        Dim oPJuridica As PrisaDex.PJuridica
        Dim lsNodoRep As String
        Dim oDoc As Xml.XmlDocument

        ' The connection for the representative lookups comes from gsIdKatios, and the Finally
        ' block below closes it on every path inside the Try.
        oPRSTMS = New FRNKatios(gsIdKatios)
        GSQL = New GSQL(oPRSTMS.Conexion)

        oPRSTMS1 = New FRNKatios(IdKatios)

        ' A missing persona yields an empty string, which a Representante wrapper still parses as
        ' an element with no data.
        If oPersona Is Nothing Then
            Return ""
        End If

        ' NoDoc and TipoDoc are each written twice under different tag names; both pairs must
        ' stay, since consumers may read either one.
        lsCadena &= "<TDoc>" & EscXml(oPersona.TipoDoc) & "</TDoc>"
        lsCadena &= "<NDoc>" & EscXml(oPersona.NoDoc) & "</NDoc>"
        lsCadena &= "<Nombre>" & EscXml(oPersona.Nombre) & "</Nombre>"
        lsCadena &= "<Documento>" & EscXml(oPersona.NoDoc) & "</Documento>"
        lsCadena &= "<DocTipo>" & EscXml(oPersona.TipoDoc) & "</DocTipo>"
        lsCadena &= "<DocCiudad>" & EscXml(oPersona.DDocDane) & "</DocCiudad>"
        lsCadena &= "<NombreCorto>" & EscXml(oPersona.NOMBRECORTO) & "</NombreCorto>"
        ' Any exception in this block is swallowed, so the fragment keeps whatever was appended
        ' before the failure and continues with CELULAR.
        Try
            ' When TipoDoc is 1, the persona is cast to PNatural; if the runtime type differs, the
            ' cast throws and the remaining natural-person and address elements are skipped by the
            ' Catch.
            If oPersona.TipoDoc = 1 Then
                lsCadena &= "<TCYG>" & EscXml(CType(oPersona, PrisaDex.PNatural).TipoDocumentoConyuge) & "</TCYG>"
                lsCadena &= "<NCYG>" & EscXml(CType(oPersona, PrisaDex.PNatural).DocumentoConyuge) & "</NCYG>"
                If CType(oPersona, PrisaDex.PNatural).TipoVivienda IsNot Nothing Then
                    lsCadena &= "<TVIVIENDA>" & EscXml(CType(oPersona, PrisaDex.PNatural).TipoVivienda) & "</TVIVIENDA>"
                End If
                ' DateTime.MinValue marks an unset expedition date, so FEXP is left out rather
                ' than written with a placeholder.
                If CType(oPersona, PrisaDex.PNatural).FechaExpedicion <> DateTime.MinValue Then
                    ' Dates use the "yyyy/MM/dd" pattern, so the year comes first, padded to four
                    ' digits, and the parts are separated by slashes.
                    lsCadena &= "<FEXP>" & CType(oPersona, PrisaDex.PNatural).FechaExpedicion.ToString("yyyy/MM/dd") & "</FEXP>"
                End If
                If CType(oPersona, PrisaDex.PNatural).Ocupacion IsNot Nothing Then
                    lsCadena &= "<OCUP>" & EscXml(CType(oPersona, PrisaDex.PNatural).Ocupacion.TipoO) & "</OCUP>"
                End If
            End If

            ' Only the first address is written when any exist; TELEFONO is always emitted once an
            ' address is present, empty when the phone is Nothing.
            If oPersona.Direcciones.Count > 0 Then
                lsCadena &= "<DIRLINEA1>" & EscXml(oPersona.Direcciones(0).Linea1) & "</DIRLINEA1>"
                lsCadena &= "<DIRLINEA2>" & EscXml(oPersona.Direcciones(0).Linea2) & "</DIRLINEA2>"
                lsCadena &= "<DIRCIUDAD>" & EscXml(oPersona.Direcciones(0).CodCiudad) & "</DIRCIUDAD>"
                lsCadena &= "<DIRBARRIO>" & EscXml(oPersona.Direcciones(0).Barrio) & "</DIRBARRIO>"
                If oPersona.Direcciones(0).Telefono IsNot Nothing Then
                    lsCadena &= "<TELEFONO>" & EscXml(oPersona.Direcciones(0).Telefono) & "</TELEFONO>"
                Else
                    lsCadena &= "<TELEFONO></TELEFONO>"
                End If
            ElseIf oPersona.Direcciones.Count > 1 Then
                lsCadena &= "<DIRLINEA1>" & EscXml(oPersona.Direcciones(1).Linea1) & "</DIRLINEA1>"
                lsCadena &= "<DIRLINEA2>" & EscXml(oPersona.Direcciones(1).Linea2) & "</DIRLINEA2>"
                lsCadena &= "<DIRCIUDAD>" & EscXml(oPersona.Direcciones(1).CodCiudad) & "</DIRCIUDAD>"
                lsCadena &= "<DIRBARRIO>" & EscXml(oPersona.Direcciones(1).Barrio) & "</DIRBARRIO>"
                If oPersona.Direcciones(0).Telefono IsNot Nothing Then
                    lsCadena &= "<TELEFONO>" & EscXml(oPersona.Direcciones(1).Telefono) & "</TELEFONO>"
                Else
                    lsCadena &= "<TELEFONO></TELEFONO>"
                End If
            End If
        Catch ex As Exception

        End Try
        ' Contact elements sit outside both Try blocks, so they appear even when the address
        ' section failed.
        lsCadena &= "<CELULAR>" & EscXml(oPersona.Celular) & "</CELULAR>"
        If oPersona.Email IsNot Nothing Then
            lsCadena &= "<EMAIL>" & EscXml(oPersona.Email) & "</EMAIL>"
        Else
            lsCadena &= "<EMAIL></EMAIL>"
        End If

        Try

            ' When TipoDoc is 3, the persona is cast to PJuridica; the text fields are trimmed and
            ' then escaped, and each optional element is left out when its value is Nothing.
            If oPersona.TipoDoc = 3 Then
                If CType(oPersona, PrisaDex.PJuridica).MatriculaMercantil IsNot Nothing Then
                    lsCadena &= "<MATRICULAMERCANTIL>" & EscXml(CType(oPersona, PrisaDex.PJuridica).MatriculaMercantil.Trim) & "</MATRICULAMERCANTIL>"
                End If
                If CType(oPersona, PrisaDex.PJuridica).CiudadDomicilio IsNot Nothing Then
                    lsCadena &= "<CIUDADDOMICILIO>" & EscXml(CType(oPersona, PrisaDex.PJuridica).CiudadDomicilio.Trim) & "</CIUDADDOMICILIO>"
                End If
                If CType(oPersona, PrisaDex.PJuridica).CiudadCamComercio IsNot Nothing Then
                    lsCadena &= "<CIUDADCAMARADECOMERCIO>" & EscXml(CType(oPersona, PrisaDex.PJuridica).CiudadCamComercio.Trim) & "</CIUDADCAMARADECOMERCIO>"
                End If
                If CType(oPersona, PrisaDex.PJuridica).ActividaEconomica IsNot Nothing Then
                    lsCadena &= "<ACTIVIDADP>" &
                                EscXml(CType(oPersona, PrisaDex.PJuridica).ActividaEconomica.Trim) &
                                "</ACTIVIDADP>"
                End If

                ' FECHAACTIVIDADP has no unset check, unlike FEXP, so it is always written for
                ' this branch.
                lsCadena &= "<FECHAACTIVIDADP>" & CType(oPersona, PrisaDex.PJuridica).FIniActPrincipal.ToString("yyyy/MM/dd") & "</FECHAACTIVIDADP>"

                ' ESTATUTOS is opened before the loop, so an empty reform list still produces an
                ' empty ESTATUTOS element.
                lsCadena &= "<ESTATUTOS>"
                For Each oEstYRef As PrisaDex.PJuridica.EstatYReformas In CType(oPersona, PrisaDex.PJuridica).EstatutosReformas
                    ' pNDocEYR is trimmed without a Nothing check; an exception here lands in the
                    ' outer Catch, which drops the closing tags that would follow.
                    lsCadena &= "<ESTATUTO><NDocEYR>" & EscXml(oEstYRef.pNDocEYR.Trim) & "</NDocEYR>"
                    If oEstYRef.pTCert IsNot Nothing Then lsCadena &= "<TCert>" & EscXml(oEstYRef.pTCert.Trim) & "</TCert>"
                    lsCadena &= "<NumNotaria>" & EscXml(oEstYRef.pNumNotaria) & "</NumNotaria>"
                    If oEstYRef.pCiudNotaria IsNot Nothing Then lsCadena &= "<CiudNotaria>" & EscXml(oEstYRef.pCiudNotaria.Trim) & "</CiudNotaria>"
                    If oEstYRef.pNomNotario IsNot Nothing Then lsCadena &= "<NomNotario>" & EscXml(oEstYRef.pNomNotario.Trim) & "</NomNotario>"
                    If oEstYRef.pTEmpresa IsNot Nothing Then lsCadena &= "<TEmpresa>" & EscXml(oEstYRef.pTEmpresa.Trim) & "</TEmpresa>"
                    lsCadena &= "<FDocEYR>" & oEstYRef.pFDocEYR.ToString("yyyy/MM/dd") & "</FDocEYR>"
                    lsCadena &= "<FInsDocEYR>" & oEstYRef.pFInsDocEYR.ToString("yyyy/MM/dd") & "</FInsDocEYR>"
                    lsCadena &= "<NumInsDocEYR>" & EscXml(oEstYRef.pNumInsDocEYR) & "</NumInsDocEYR>"
                    lsCadena &= "<NumLibDocEYR>" & EscXml(oEstYRef.pNumLibDocEYR) & "</NumLibDocEYR>"
                    If oEstYRef.pResDocEYR IsNot Nothing Then lsCadena &= "<ResDocEYR>" & EscXml(oEstYRef.pResDocEYR.Trim) & "</ResDocEYR>"
                    lsCadena &= "</ESTATUTO>"
                Next
                lsCadena &= "</ESTATUTOS>"
                ' A transaction is needed only for the representative lookups. An open goPRSTMSCmd
                ' is reused so the reads join the caller's work; otherwise a local transaction is
                ' created and this method owns it.
                If ibMuestraRep Then
                    Dim oRep As PrisaDex.PJuridica.Representante
                    If goPRSTMSCmd Is Nothing Then
                        oCmdTran = GSQL.crearTransaccion(lError, sError)
                        ' If no transaction can be created, the fragment built so far is returned
                        ' without representatives, and the Finally block still closes the
                        ' connection.
                        If oCmdTran Is Nothing Then
                            GSQL.closeConnection()
                            Return lsCadena
                        End If
                    Else
                        oCmdTran = goPRSTMSCmd
                    End If

                    ' A separate document collects the representatives so each one can be checked
                    ' as well-formed XML before it joins the output.
                    oDocRepresentantes.LoadXml("<Representantes/>")
                    oPJuridica = oPersona
                    For Each oRep In oPJuridica.Representantes
                        oDoc = New Xml.XmlDocument
                        lsNodoRep = "<Representante>"
                        ' The lookup key joins type and number with a hyphen, so pTDocRep 1 and
                        ' pNDocRep "123" give "1-123". The result is the representative's own
                        ' basic-data fragment.
                        lsNodoRep &= InnerDatosBasicosXML(oPRSTMS.empresa_getPersonaNGeneralTrx(oRep.pTDocRep & "-" & oRep.pNDocRep, gsIdKatios, oCmdTran))
                        If oRep.pCargoRep IsNot Nothing Then lsNodoRep &= "<CARGO>" & EscXml(oRep.pCargoRep.Trim) & "</CARGO>"
                        lsNodoRep &= "<NACCIONES>" & EscXml(oRep.pNAcciones) & "</NACCIONES>"
                        lsNodoRep &= "<PARTICIPACION>" & EscXml(oRep.pNParticipacion) & "</PARTICIPACION>"
                        lsNodoRep &= "</Representante>"
                        ' The Representante wrapper supplies the single root element that LoadXml
                        ' needs around the rootless fragment.
                        oDoc.LoadXml(lsNodoRep)
                        ' ImportNode with deep set to True copies the node and its children into
                        ' oDocRepresentantes, because a node owned by oDoc cannot be appended
                        ' there directly.
                        oDocRepresentantes.DocumentElement.SelectSingleNode("//Representantes").AppendChild(oDocRepresentantes.ImportNode(oDoc.DocumentElement.SelectSingleNode("//Representante"), True))
                    Next
                    ' OuterXml includes the Representantes root itself, so the block lands after
                    ' ESTATUTOS as one element.
                    lsCadena &= oDocRepresentantes.OuterXml
                    ' A reused goPRSTMSCmd is never committed here; its owner decides, while the
                    ' local transaction is committed at once.
                    If goPRSTMSCmd Is Nothing Then
                        oCmdTran.Transaction.Commit()
                        GSQL.closeConnection()
                    End If
                End If
            End If
        Catch ex As Exception
            ' On failure only the local transaction is rolled back; a shared one stays open for
            ' its owner. The string built before the error is still returned.
            If goPRSTMSCmd Is Nothing AndAlso oCmdTran IsNot Nothing Then
                oCmdTran.Transaction.Rollback()
                GSQL.closeConnection()
            End If
        Finally
            ' Closing runs on every path through the Try, so the connection opened for lookups is
            ' closed even after a commit or rollback that already closed it.
            GSQL.closeConnection()
        End Try
        Return lsCadena
    End Function

    ''' <summary>
    ''' oCmdEjecutar must already carry an open transaction, because both branches below call Commit
    ''' or Rollback on it and then close oSQL.
    ''' </summary>
    Public Overloads Function updSaldosPrestamo(ByVal oCmdEjecutar As SqlCommand, ByVal oSQL As GSQL) As XmlDocument
        Dim lError As Long = 0
        Dim sError As String = String.Empty
        Dim lsResultado As XmlDocument
        Dim oParam As New SqlParameter
        Dim sResulado As String

        lsResultado = New XmlDocument
        Dim oGlobales As Globales
        Dim oDatos As New XmlDocument
        oGlobales = Globales.GetInstance

        ' The command is reused as given, so any earlier command text is replaced. Its parameter
        ' list must not already hold these names, since each Add appends a new parameter.
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ActualizarSaldoPRS"

        ' Seventeen parameters are filled from instance state. The parameter names do not always
        ' match the properties: @SCATOTAL takes SCActual, @FUPAGO takes FechaUltimoPago and
        ' @SFAVOR takes SaldoAFavor.
        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = IdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@SCATOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCActual

        oParam = oCmdEjecutar.Parameters.Add("@SCAK", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAK
        oParam = oCmdEjecutar.Parameters.Add("@SCAI", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAI
        oParam = oCmdEjecutar.Parameters.Add("@SCAS", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAS
        oParam = oCmdEjecutar.Parameters.Add("@SCAA", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAA

        oParam = oCmdEjecutar.Parameters.Add("@IMTOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.IMTOTAL
        oParam = oCmdEjecutar.Parameters.Add("@ISTOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.ISTOTAL
        ' Paid installments go in as Int while the amounts go in as Decimal, so Cpagadas must fit
        ' a 32-bit integer.
        oParam = oCmdEjecutar.Parameters.Add("@CPAGADAS", SqlDbType.Int)
        oParam.Value = PRSTMSSALDOS.Cpagadas

        oParam = oCmdEjecutar.Parameters.Add("@KPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.KPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@IPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.IPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@SPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@APAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.APAGADO

        oParam = oCmdEjecutar.Parameters.Add("@FUPAGO", SqlDbType.DateTime)
        oParam.Value = PRSTMSSALDOS.FechaUltimoPago
        oParam = oCmdEjecutar.Parameters.Add("@SCAPITAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SaldoCapital

        oParam = oCmdEjecutar.Parameters.Add("@SFAVOR", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SaldoAFavor

        ' The call reports its outcome through lError and sError, which the branch below reads;
        ' the returned string is not used.
        sResulado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        ' Zero means success: the update is committed and the reply holds ERROR 0.
        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            oSQL.closeConnection()

            'Respuesta exitosa
            lsResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ' Any nonzero code rolls back, and the reply carries code 10004 with the number and
            ' message joined without a separator; for example, 547 and "conflict" give
            ' "547conflict".
            oCmdEjecutar.Transaction.Rollback()
            oSQL.closeConnection()

            'Enviar Respuesta de Procesamiento Failed
            lsResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & EscXml(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return lsResultado
    End Function

    ''' <summary>
    ''' Has the same body as the three-argument updSaldosPrestamo: it neither commits, rolls back
    ''' nor closes, so the caller must end the transaction, and lError tells it which way to go.
    ''' </summary>
    Public Overloads Function updSaldosPrestamoT(ByVal oCmdEjecutar As SqlCommand, ByVal oSQL As GSQL, ByRef lError As Long) As XmlDocument
        Dim sError As String = String.Empty
        Dim lsResultado As XmlDocument
        Dim oParam As New SqlParameter
        Dim sResulado As String

        lsResultado = New XmlDocument
        Dim oGlobales As Globales
        Dim oDatos As New XmlDocument
        oGlobales = Globales.GetInstance

        ' The same seventeen parameters from PRSTMSSALDOS are appended, so this command must not
        ' already hold them.
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ActualizarSaldoPRS"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = IdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@SCATOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCActual

        oParam = oCmdEjecutar.Parameters.Add("@SCAK", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAK
        oParam = oCmdEjecutar.Parameters.Add("@SCAI", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAI
        oParam = oCmdEjecutar.Parameters.Add("@SCAS", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAS
        oParam = oCmdEjecutar.Parameters.Add("@SCAA", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAA

        oParam = oCmdEjecutar.Parameters.Add("@IMTOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.IMTOTAL
        oParam = oCmdEjecutar.Parameters.Add("@ISTOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.ISTOTAL
        oParam = oCmdEjecutar.Parameters.Add("@CPAGADAS", SqlDbType.Int)
        oParam.Value = PRSTMSSALDOS.Cpagadas

        oParam = oCmdEjecutar.Parameters.Add("@KPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.KPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@IPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.IPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@SPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@APAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.APAGADO

        oParam = oCmdEjecutar.Parameters.Add("@FUPAGO", SqlDbType.DateTime)
        oParam.Value = PRSTMSSALDOS.FechaUltimoPago
        oParam = oCmdEjecutar.Parameters.Add("@SCAPITAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SaldoCapital

        oParam = oCmdEjecutar.Parameters.Add("@SFAVOR", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SaldoAFavor

        ' Because lError is ByRef, the caller sees the code that the procedure call reports.
        sResulado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        ' Only the reply document differs between outcomes; the transaction is left untouched
        ' either way.
        If lError = 0 Then

            'Respuesta exitosa
            lsResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else

            'Enviar Respuesta de Procesamiento Failed
            lsResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & EscXml(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return lsResultado
    End Function

    ''' <summary>
    ''' Differs from the two-argument overload only in ownership: the caller keeps the transaction
    ''' and the connection open and reads lError to decide between commit and rollback.
    ''' </summary>
    Public Overloads Function updSaldosPrestamo(ByVal oCmdEjecutar As SqlCommand, ByVal oSQL As GSQL, ByRef lError As Long) As XmlDocument
        Dim sError As String = String.Empty
        Dim lsResultado As XmlDocument
        Dim oParam As New SqlParameter
        Dim sResulado As String

        lsResultado = New XmlDocument
        Dim oGlobales As Globales
        Dim oDatos As New XmlDocument
        oGlobales = Globales.GetInstance

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ActualizarSaldoPRS"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = IdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@SCATOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCActual

        oParam = oCmdEjecutar.Parameters.Add("@SCAK", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAK
        oParam = oCmdEjecutar.Parameters.Add("@SCAI", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAI
        oParam = oCmdEjecutar.Parameters.Add("@SCAS", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAS
        oParam = oCmdEjecutar.Parameters.Add("@SCAA", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SCAA

        oParam = oCmdEjecutar.Parameters.Add("@IMTOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.IMTOTAL
        oParam = oCmdEjecutar.Parameters.Add("@ISTOTAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.ISTOTAL
        oParam = oCmdEjecutar.Parameters.Add("@CPAGADAS", SqlDbType.Int)
        oParam.Value = PRSTMSSALDOS.Cpagadas

        oParam = oCmdEjecutar.Parameters.Add("@KPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.KPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@IPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.IPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@SPAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SPAGADO
        oParam = oCmdEjecutar.Parameters.Add("@APAGADO", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.APAGADO

        oParam = oCmdEjecutar.Parameters.Add("@FUPAGO", SqlDbType.DateTime)
        oParam.Value = PRSTMSSALDOS.FechaUltimoPago
        oParam = oCmdEjecutar.Parameters.Add("@SCAPITAL", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SaldoCapital

        oParam = oCmdEjecutar.Parameters.Add("@SFAVOR", SqlDbType.Decimal)
        oParam.Value = PRSTMSSALDOS.SaldoAFavor

        ' The code reported here is both copied into the reply and passed back through the ByRef
        ' lError.
        sResulado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        ' Zero gives ERROR 0; any other value gives ERROR 10004 with the code and message joined,
        ' leaving commit or rollback to the caller.
        If lError = 0 Then

            'Respuesta exitosa
            lsResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else

            'Enviar Respuesta de Procesamiento Failed
            lsResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & EscXml(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return lsResultado
    End Function

End Class
