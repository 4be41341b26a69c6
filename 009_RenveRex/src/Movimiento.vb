Option Strict Off
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo
Imports System.Xml


Partial Public Class Movimiento
    ''' <summary>
    ''' Account catalogue. The loading constructor resolves each Detalle IdCuenta through its
    ''' default indexer.
    ''' </summary>
    Private goListaCuentas As ListaCuentas
    Private gsIdKatios As String
    Private gxTransaccion As XmlDocument
    Private gsConexion As String
    ''' <summary>
    ''' Identifies the Diario row that Reversar marks. Only the loading constructor and the IdDiario
    ''' property set it, so the creation constructors leave it at zero.
    ''' </summary>
    Private glIdDiario As Long
    Private gdFechaEfectiva As DateTime
    Private gdFechaDia As DateTime
    ''' <summary>
    ''' Stored as text, but the TDoc and NDoc properties expose it as Decimal. Because Option Strict
    ''' is off, each get converts the text implicitly and succeeds only when the text parses as a
    ''' number.
    ''' </summary>
    Private gsTDoc As String
    Private gsNDoc As String
    Private gsIPOrigen As String
    Private gsObservacion As String
    Private gsDato3 As String
    ''' <summary>
    ''' Actualizar compares this against "0002" to decide whether it also updates the Prestamos row.
    ''' </summary>
    Private gsIdTrx As String
    Private gsIdTrxEstado As String
    ''' <summary>
    ''' Starts as an empty document. The creation constructors replace it with the document passed
    ''' to them.
    ''' </summary>
    Private gxCategorias As XmlDocument = New XmlDocument
    Private gsMemo As String
    Private gdValor As Decimal
    Private gsCuenta As String
    Private gsNombre As String
    Private gsDato1 As String = ""
    Private gsDato2 As String = ""
    Private gsRef2 As String
    ''' <summary>
    ''' The two shorter creation constructors set this to 1, and the rate constructor sets it to
    ''' idTasa.
    ''' </summary>
    Private gdTasa As Decimal
    ''' <summary>
    ''' Only the rate constructor sets this, from its optional last argument. Otherwise it stays
    ''' empty.
    ''' </summary>
    Private gsKAsociada As String = String.Empty
    ''' <summary>
    ''' Holds the IdCuenta of the last Detalle row the loading constructor read. Actualizar uses it
    ''' as the IdPrestamo key. No other shown code sets it.
    ''' </summary>
    Private gsUltDetalle As String
    ''' <summary>
    ''' Despite its prefix, this is a Double. It stays 0 unless the tracking constructor or the
    ''' IdSeguimiento property sets it.
    ''' </summary>
    Private gsIdSeguimiento As Double = 0
    ''' <summary>
    ''' Defaults to "P". It changes only through the THerencia property.
    ''' </summary>
    Private gsTHerencia As String = "P"
    Private gsTdocComercial As String = ""
    Private gsNdocComercial As String = ""
    Private gsNdocUsuarioActivo As String = "" 'NDoc de quien hace la operacion
    Private gsTdocUsuarioActivo As String = "" 'TDoc de quien hace la operacion
    Private giOfCodigo As Integer = 0

    ''' <summary>
    ''' The backing field for this property is declared just below and starts as an empty string.
    ''' </summary>
    Public Property XMLGiro As String
        Get
            Return gsXMLGiro
        End Get
        Set(ByVal value As String)
            gsXMLGiro = value
        End Set
    End Property
    Private gsXMLGiro As String = ""

    Public Property TdocComercial As String
        Get
            Return gsTdocComercial
        End Get
        Set(ByVal value As String)
            gsTdocComercial = value
        End Set
    End Property
    Public Property NdocComercial As String
        Get
            Return gsNdocComercial
        End Get
        Set(ByVal value As String)
            gsNdocComercial = value
        End Set
    End Property
    Public Property NdocUsuarioActivo As String
        Get
            Return gsNdocUsuarioActivo
        End Get
        Set(ByVal value As String)
            gsNdocUsuarioActivo = value
        End Set
    End Property
    Public Property TdocUsuarioActivo As String
        Get
            Return gsTdocUsuarioActivo
        End Get
        Set(ByVal value As String)
            gsTdocUsuarioActivo = value
        End Set
    End Property
    Public Property OfCodigo As Integer
        Get
            Return giOfCodigo
        End Get
        Set(ByVal value As Integer)
            giOfCodigo = value
        End Set
    End Property
    Public Property THerencia As String
        Get
            Return gsTHerencia
        End Get
        Set(ByVal value As String)
            gsTHerencia = value
        End Set
    End Property
    ''' <summary>
    ''' The getter converts the stored string to Decimal, and the setter converts the Decimal back
    ''' to its string form. A TDoc or NDoc loaded as non-numeric text therefore fails on get.
    ''' </summary>
    Public Property NDoc As Decimal
        Get
            Return gsNDoc
        End Get
        Set(ByVal value As Decimal)
            gsNDoc = value
        End Set
    End Property
    Public Property TDoc As Decimal
        Get
            Return gsTDoc
        End Get
        Set(ByVal value As Decimal)
            gsTDoc = value
        End Set
    End Property
    Public Property IdDiario As Long
        Get
            Return glIdDiario
        End Get
        Set(ByVal value As Long)
            glIdDiario = value
        End Set
    End Property
    Public Property Valor As Decimal
        Get
            Return gdValor
        End Get
        Set(ByVal value As Decimal)
            gdValor = value
        End Set
    End Property
    Public Property IdSeguimiento As Double
        Get
            Return gsIdSeguimiento
        End Get
        Set(ByVal value As Double)
            gsIdSeguimiento = value
        End Set
    End Property
    Public Property IPOrigen As String
        Get
            Return gsIPOrigen
        End Get
        Set(ByVal value As String)
            gsIPOrigen = value
        End Set
    End Property
    Public Property IdTrx As String
        Get
            Return gsIdTrx
        End Get
        Set(ByVal value As String)
            gsIdTrx = value
        End Set
    End Property

    Public Property Observacion As String
        Get
            Return gsObservacion
        End Get
        Set(ByVal value As String)
            gsObservacion = value
        End Set
    End Property
    Public Property Dato3 As String
        Get
            Return gsDato3
        End Get
        Set(ByVal value As String)
            gsDato3 = value
        End Set
    End Property
    Public Property Ref2 As String
        Get
            Return gsRef2
        End Get
        Set(ByVal value As String)
            gsRef2 = value
        End Set
    End Property
    Public Property Dato2 As String
        Get
            Return gsDato2
        End Get
        Set(ByVal value As String)
            gsDato2 = value
        End Set
    End Property
    Public Property Dato1 As String
        Get
            Return gsDato1
        End Get
        Set(ByVal value As String)
            gsDato1 = value
        End Set
    End Property
    ''' <summary>
    ''' Accounting entries of the movement. The array bound is 10000, so slots 0 to 10000 exist, and
    ''' slots are filled in order starting at 0.
    ''' </summary>
    Dim gStContabilidad(10000) As gContabilidad
    ''' <summary>
    ''' Number of entries filled so far. It is also the index of the next free slot that
    ''' AdicionarContabilidad and the loading loop write to.
    ''' </summary>
    Dim giTotalCuentas As Integer
    ''' <summary>
    ''' Default indexer, so movimiento(i) returns the account id of entry i. When there are no
    ''' entries it returns an empty string without touching the array. Callers are expected to pass
    ''' pos from 0 to giTotalCuentas - 1.
    ''' </summary>
    Default Public ReadOnly Property ContabilidadCuenta(ByVal pos As Long) As String
        Get
            If giTotalCuentas = 0 Then Return ""
            Return gStContabilidad(pos).oCuentas.IdCuenta
        End Get
    End Property
    ''' <summary>
    ''' Returns the amount of entry pos, or 0 when the movement has no entries. It uses the same
    ''' index range as the default indexer.
    ''' </summary>
    Public ReadOnly Property ContabilidadValor(ByVal pos As Long) As Decimal
        Get
            If giTotalCuentas = 0 Then Return 0
            Return gStContabilidad(pos).dValor
        End Get
    End Property
    ''' <summary>
    ''' Loads a movement that is already stored. It runs one query joining Diario, TRX and Detalle
    ''' for the given IdDiario with FOR XML AUTO, reads the header values from the Diario
    ''' attributes, and adds one accounting entry per Detalle row. Only this constructor fills
    ''' gsUltDetalle and glIdDiario, and Actualizar and Reversar depend on those two fields.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, ByVal ioListaCuentas As ListaCuentas, _
                   ByVal isIdKatios As String, ByVal ilIdDiario As Long)
        Dim lNoRegs As Long
        Dim sMensaje, isSQL As String
        Dim xDoc As XmlDocument = New XmlDocument
        Dim xRespuesta As XmlDocument
        Dim oSQL As GSQL = New GSQL(isConexion)
        Dim oCuenta As Cuenta
        Dim oAXml As AdminXml
        Dim oXmlDetalle As XmlNodeList
        Dim xmlDetalleOpera As XmlNode
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        goListaCuentas = ioListaCuentas
        Dim oGlobales As Globales = Globales.GetInstance()
        'busco el movimiento y monto la transaccion
        isSQL = ""
        isSQL = isSQL & " SELECT     *  "
        isSQL = isSQL & " FROM         Diario INNER JOIN"
        isSQL = isSQL & "                      TRX ON Diario.IdTrx = TRX.IdTrx and Diario.IdKatios = TRX.IdKatios INNER JOIN"
        isSQL = isSQL & "                      Detalle ON Diario.IdDiario = Detalle.IdDiario"
        ' Ordering by IdDetalle fixes the order in which entries are added. It also makes
        ' gsUltDetalle end up as the account of the row with the highest IdDetalle.
        isSQL = isSQL & " WHERE     (Diario.IdDiario = '" & ilIdDiario & "') ORDER BY Detalle.IdDetalle FOR xml auto"
        xRespuesta = oSQL.sql_SeleccionRegistros(isSQL, lNoRegs, sMensaje)
        ' The shown code treats a zero lNoRegs as the case to load. Otherwise every field stays at
        ' its default and giTotalCuentas stays 0, so both indexers return their empty values.
        If lNoRegs = 0 Then
            oAXml = New AdminXml(xRespuesta)
            glIdDiario = ilIdDiario
            ' The attribute text is converted implicitly to DateTime here, and to Decimal for
            ' Valor below, because Option Strict is off.
            gdFechaEfectiva = oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "FechaEfectiva", False)
            gdFechaDia = oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "FechaDia", False)
            gsNDoc = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "NDoc", False))
            gsTDoc = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "TDoc", False))
            gsIdTrx = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "IdTrx", False))
            gsIdTrxEstado = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "IdTrxEstado", False))
            gsMemo = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "Memo", False))
            gdValor = oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "Valor", False)
            gsCuenta = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "Cuenta", False))
            gsNombre = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "Nombre", False))
            gsRef2 = Trim(oAXml.XmlTraerValorAtributo("/RESPUESTA/Diario", "Ref2", False))
            ' FOR XML AUTO nests the joined tables in join order, which is why each Detalle
            ' element sits under TRX, which sits under Diario.
            oXmlDetalle = xRespuesta.SelectNodes("/RESPUESTA/Diario/TRX/Detalle")
            giTotalCuentas = 0
            For Each xmlDetalleOpera In oXmlDetalle
                ' This is overwritten on every iteration, so after the loop it holds the last
                ' row's account.
                gsUltDetalle = xmlDetalleOpera.Attributes("IdCuenta").InnerText
                ' The second argument passed to the account list is always an empty string here.
                oCuenta = goListaCuentas(xmlDetalleOpera.Attributes("IdCuenta").InnerText, "")
                gStContabilidad(giTotalCuentas).oCuentas = oCuenta
                ' IdDetalle, DBCR and Valor arrive as attribute text and are converted implicitly
                ' into the entry's fields.
                gStContabilidad(giTotalCuentas).dIdDetalle = xmlDetalleOpera.Attributes("IdDetalle").InnerText
                gStContabilidad(giTotalCuentas).sOperacion = xmlDetalleOpera.Attributes("DBCR").InnerText
                gStContabilidad(giTotalCuentas).dValor = xmlDetalleOpera.Attributes("Valor").InnerText
                giTotalCuentas = giTotalCuentas + 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prepares a new movement in memory only, without database access. It stamps FechaDia with the
    ''' current time, sets the state to "OK" and the rate to 1, and turns a Nothing memo or name
    ''' into an empty string. glIdDiario stays 0.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, _
                   ByVal ioListaCuentas As ListaCuentas, _
                   ByVal isIdKatios As String, _
                   ByVal idFecha As DateTime, _
                   ByVal isTDoc As String, _
                   ByVal isNDoc As String, _
                   ByVal isIdTrx As String, _
                   ByVal isCuenta As String, _
                   ByVal idValor As Double, _
                   ByVal isMemo As String, _
                   ByVal isNombre As String, _
                   ByVal ixCategorias As Xml.XmlDocument)
        goListaCuentas = ioListaCuentas
        gdFechaDia = Now()
        gsIdTrxEstado = "OK"
        gdFechaEfectiva = idFecha
        gsNDoc = isNDoc
        gsTDoc = isTDoc
        gsIdTrx = isIdTrx
        gsMemo = isMemo
        If gsMemo Is Nothing Then gsMemo = ""
        gsNombre = isNombre
        If gsNombre Is Nothing Then gsNombre = ""
        gdValor = idValor
        gsCuenta = isCuenta
        giTotalCuentas = 0
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        gxCategorias = ixCategorias
        gdTasa = 1
    End Sub
    ''' <summary>
    ''' Same as the previous constructor, and it also records the tracking id in gsIdSeguimiento.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, _
                  ByVal ioListaCuentas As ListaCuentas, _
                  ByVal isIdKatios As String, _
                  ByVal idFecha As DateTime, _
                  ByVal isTDoc As String, _
                  ByVal isNDoc As String, _
                  ByVal isIdTrx As String, _
                  ByVal isCuenta As String, _
                  ByVal idValor As Double, _
                  ByVal isMemo As String, _
                  ByVal isNombre As String, _
                  ByVal ixCategorias As Xml.XmlDocument, _
                  ByVal idSeguimiento As Double)
        gsIdSeguimiento = idSeguimiento
        goListaCuentas = ioListaCuentas
        gdFechaDia = Now()
        gsIdTrxEstado = "OK"
        gdFechaEfectiva = idFecha
        gsNDoc = isNDoc
        gsTDoc = isTDoc
        gsIdTrx = isIdTrx
        gsMemo = isMemo
        If gsMemo Is Nothing Then gsMemo = ""
        gsNombre = isNombre
        If gsNombre Is Nothing Then gsNombre = ""
        gdValor = idValor
        gsCuenta = isCuenta
        giTotalCuentas = 0
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        gxCategorias = ixCategorias
        gdTasa = 1
    End Sub

    ''' <summary>
    ''' Creation constructor that takes an explicit rate and an optional associated key. Unlike the
    ''' other two, it stores Memo and Nombre exactly as given, so Nothing stays Nothing.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, _
                   ByVal ioListaCuentas As ListaCuentas, _
                   ByVal isIdKatios As String, _
                   ByVal idFecha As DateTime, _
                   ByVal TDoc As String, _
                   ByVal NDoc As String, _
                   ByVal isIdTrx As String, _
                   ByVal isCuenta As String, _
                   ByVal idValor As Double, _
                   ByVal isMemo As String, _
                   ByVal isNombre As String, _
                   ByVal ixCategorias As Xml.XmlDocument, _
                   ByVal idTasa As Decimal, _
                   Optional ByVal isKAsociada As String = "")
        goListaCuentas = ioListaCuentas
        gdFechaDia = Now()
        gsIdTrxEstado = "OK"
        gdFechaEfectiva = idFecha
        gsNDoc = NDoc
        gsTDoc = TDoc
        gsIdTrx = isIdTrx
        gsMemo = isMemo
        gdValor = idValor
        gsCuenta = isCuenta
        gsNombre = isNombre
        giTotalCuentas = 0
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        gxCategorias = ixCategorias
        gdTasa = idTasa
        gsKAsociada = isKAsociada
    End Sub
    ''' <summary>
    ''' Appends one entry at slot giTotalCuentas and then advances the counter. For example, two
    ''' calls fill slots 0 and 1 and leave the count at 2. It declares no return type and returns no
    ''' value, so callers get Nothing.
    ''' </summary>
    Public Function AdicionarContabilidad(ByVal ioCuenta As Cuenta, ByVal isOperacion As String, ByVal idValor As Double, ByVal isNDocT As String, ByVal isTDocT As String, ByVal isIDProducto As String, ByVal isMemo As String)
        gStContabilidad(giTotalCuentas).oCuentas = ioCuenta
        gStContabilidad(giTotalCuentas).sOperacion = isOperacion
        gStContabilidad(giTotalCuentas).dValor = idValor
        gStContabilidad(giTotalCuentas).sNDocT = isNDocT
        gStContabilidad(giTotalCuentas).sTDocT = isTDocT
        gStContabilidad(giTotalCuentas).sIDProducto = isIDProducto
        gStContabilidad(giTotalCuentas).sMemo = isMemo

        giTotalCuentas = giTotalCuentas + 1
    End Function

    ''' <summary>
    ''' Short form of the previous method. It fills only the account, the operation and the amount,
    ''' and leaves the third-party document, product and memo fields of the slot unset.
    ''' </summary>
    Public Function AdicionarContabilidad(ByVal ioCuenta As Cuenta, ByVal isOperacion As String, ByVal idValor As Double)
        gStContabilidad(giTotalCuentas).oCuentas = ioCuenta
        gStContabilidad(giTotalCuentas).sOperacion = isOperacion
        gStContabilidad(giTotalCuentas).dValor = idValor
        giTotalCuentas = giTotalCuentas + 1
    End Function
    ''' <summary>
    ''' Rewrites the effective date, memo, name, Dato1 and Dato2 of the Diario rows matching this
    ''' movement's idkatios, TDoc and NDoc inside one transaction. In one case it also moves the
    ''' FechaInicio of the related Prestamos row. Results come back through ArmarRtaError: "10002"
    ''' when no transaction could be opened, "10003" when a statement fails, "10001" on an
    ''' exception, and "00000" after commit.
    ''' </summary>
    Public Function Actualizar(ByVal Fecha As DateTime, ByVal Memo As String, ByVal Nombre As String, _
                                ByVal Dato1 As String, ByVal Dato2 As String) As XmlDocument

        Dim lNoRegs As Long
        Dim sMensaje As String
        Dim iSQL As String
        Dim oCmdEjecutar As SqlCommand
        Dim oSQL As GSQL = New GSQL(gsConexion)
        Dim xDoc As XmlDocument = New XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()
        oCmdEjecutar = oSQL.crearTransaccion(lNoRegs, sMensaje)
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10002", lNoRegs & sMensaje)
        Else
            iSQL = ""
            'ACTUALIZAR 
            If Memo.Length > 256 Then Memo = Left(Memo, 256)
            Try
                iSQL = "UPDATE Diario set "
                ' The date is formatted with a fixed pattern and the invariant culture, so the
                ' literal does not depend on the current thread culture.
                iSQL = iSQL & " FechaEfectiva = '" & Fecha.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
                ' Single quotes are doubled so the text stays inside the SQL string literal.
                iSQL = iSQL & " Memo = '" & Replace(Memo, "'", "''") & "', "
                iSQL = iSQL & " Nombre = '" & Replace(Nombre, "'", "''") & "', "
                iSQL = iSQL & " Dato1 = '" & Replace(Dato1, "'", "''") & "', "
                iSQL = iSQL & " Dato2 = '" & Replace(Dato2, "'", "''") & "' "
                ' The match uses the document pair rather than IdDiario, so every Diario row
                ' sharing these idkatios, TDoc and NDoc values is updated.
                iSQL = iSQL & " where idkatios = '" & Replace(gsIdKatios, "'", "''") & "' and TDoc = '" & Replace(gsTDoc, "'", "''") & "' and NDoc = '" & Replace(gsNDoc, "'", "''") & "'"
                If oSQL.SQL_EjecutaSentencia(iSQL, oCmdEjecutar, lNoRegs, sMensaje) Then

                    ' The new date is compared with the date loaded or constructed earlier. This
                    ' method never changes gdFechaEfectiva, so a later call with the same date
                    ' compares against the old value again.
                    If gsIdTrx = "0002" And Fecha <> gdFechaEfectiva Then
                        iSQL = "UPDATE Prestamos set "
                        iSQL = iSQL & " FechaInicio = '" & Fecha.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' "
                        ' gsUltDetalle supplies the IdPrestamo key, so this statement targets the
                        ' loan named by the last Detalle row loaded.
                        iSQL = iSQL & " where idkatios = '" & Replace(gsIdKatios, "'", "''") & "' and IdPrestamo = '" & Replace(gsUltDetalle, "'", "''") & "'"
                        If oSQL.SQL_EjecutaSentencia(iSQL, oCmdEjecutar, lNoRegs, sMensaje) Then
                        Else
                            'Si sucede un error al ejecutar la instrucción se aborta la transacción
                            oCmdEjecutar.Transaction.Rollback()
                            oSQL.closeConnection()
                            Return oGlobales.ArmarRtaError("10003", lNoRegs & sMensaje)
                        End If

                    End If
                    'La transaccion finalmente se cierra de forma correcta
                    oCmdEjecutar.Transaction.Commit()
                    oSQL.closeConnection()
                    ' The success response is built through the same helper as the errors, using
                    ' code "00000" and the last count and message.
                    Return oGlobales.ArmarRtaError("00000", lNoRegs & sMensaje)
                Else
                    oCmdEjecutar.Transaction.Rollback()
                    oSQL.closeConnection()
                    Return oGlobales.ArmarRtaError("10003", lNoRegs & sMensaje)
                End If
            Catch ex As Exception
                'Si se produce un error el proceso rollback se devuelve la informacion que se habia modificado
                'cancelando el ultimo proceso.
                oCmdEjecutar.Transaction.Rollback()
                oSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10001", lNoRegs & sMensaje)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Marks the Diario row identified by idkatios and glIdDiario with state 'RV' inside its own
    ''' transaction. It commits when the update succeeds and rolls back on failure or on an
    ''' exception, using the same response codes as Actualizar.
    ''' </summary>
    Public Function Reversar() As XmlDocument
        Dim lNoRegs As Long
        Dim sMensaje As String
        Dim iSQL As String
        Dim i As Integer
        Dim oCmdEjecutar As SqlCommand
        Dim oCuenta As Cuenta
        Dim oSQL As GSQL = New GSQL(gsConexion)
        Dim xDoc As XmlDocument = New XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()
        oCmdEjecutar = oSQL.crearTransaccion(lNoRegs, sMensaje)
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10002", lNoRegs & sMensaje)
        Else
            Try
                '-------------------Cambiar Estado -------------
                iSQL = "UPDATE Diario set "
                iSQL = iSQL & "IdTrxEstado = 'RV' "
                ' glIdDiario is set only by the loading constructor or the IdDiario property. An
                ' object built by a creation constructor matches IdDiario 0 unless the property
                ' was assigned.
                iSQL = iSQL & " where idkatios = '" & Replace(gsIdKatios, "'", "''") & "' and IdDiario = '" & glIdDiario & "'"
                'ACTUALIZAR 
                If oSQL.SQL_EjecutaSentencia(iSQL, oCmdEjecutar, lNoRegs, sMensaje) Then
                Else
                    'Si sucede un error al ejecutar la instrucción se aborta la transacción
                    oCmdEjecutar.Transaction.Rollback()
                    oSQL.closeConnection()
                    Return oGlobales.ArmarRtaError("10003", lNoRegs & sMensaje)
                End If
                '---------------------------------------------
                For i = 0 To giTotalCuentas - 1
                Next
                'La transaccion finalmente se cierra de forma correcta
                oCmdEjecutar.Transaction.Commit()
                oSQL.closeConnection()
                Return oGlobales.ArmarRtaError("00000", lNoRegs & sMensaje)
            Catch ex As Exception
                'Si se produce un error el proceso rollback se devuelve la informacion que se habia modificado
                'cancelando el ultimo proceso.
                oCmdEjecutar.Transaction.Rollback()
                oSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10001", lNoRegs & sMensaje)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Calls the stored procedure SP_ADDProYVentas on the caller's command, so the work joins
    ''' whatever transaction that command carries. Committing or rolling back is left to the caller.
    ''' It returns Nothing for a Nothing command, a RESPUESTA with ERROR 0 when lNoRegs is zero, and
    ''' otherwise ERROR 10004 with the message.
    ''' </summary>
    Public Function addSolicitudPropia(ByVal proyVentas As PrisaDex.ProyVentas, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim idProyecto As String
        Dim lNoRegs As Long
        Dim sSql As String
        Dim oRta As New XmlDocument
        Dim oRtaP As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oPara As SqlParameter
        Dim sMensaje As String = String.Empty
        Dim oGlobales As Globales = Globales.GetInstance()
        oPara = New SqlParameter
        ' The GSQL created above has opened nothing yet, and closing it here is the only cleanup
        ' before returning Nothing.
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If
        ' The command may come from earlier calls in the same transaction, so earlier parameters
        ' are cleared before the procedure's own are added.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDProYVentas"

        oPara = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oPara.Value = gsIdKatios
        oPara = oCmdEjecutar.Parameters.Add("@TDocF", SqlDbType.VarChar)
        oPara.Value = proyVentas.TDocFondeador
        oPara = oCmdEjecutar.Parameters.Add("@NDocF", SqlDbType.VarChar)
        oPara.Value = proyVentas.NDocFondeador
        oPara = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oPara.Value = proyVentas.Ctivo
        oPara = oCmdEjecutar.Parameters.Add("@FProceso", SqlDbType.Date)
        oPara.Value = proyVentas.FProceso
        oPara = oCmdEjecutar.Parameters.Add("@FCreacion", SqlDbType.Date)
        oPara.Value = proyVentas.FCreacion
        oPara = oCmdEjecutar.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        oPara.Value = proyVentas.NoOperaciones
        oPara = oCmdEjecutar.Parameters.Add("@ValorFacial", SqlDbType.Decimal)
        oPara.Value = CDec(proyVentas.ValorFacial)
        oPara = oCmdEjecutar.Parameters.Add("@ValorNegociado", SqlDbType.Decimal)
        oPara.Value = CDec(proyVentas.ValorNegociado)
        oPara = oCmdEjecutar.Parameters.Add("@Anualidad", SqlDbType.Int)
        oPara.Value = proyVentas.Anualidad
        oPara = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar)
        oPara.Value = proyVentas.Estado
        oPara = oCmdEjecutar.Parameters.Add("@Fhabiles", SqlDbType.Bit)
        oPara.Value = proyVentas.Fhabiles
        oPara = oCmdEjecutar.Parameters.Add("@Fseguro", SqlDbType.Bit)
        oPara.Value = proyVentas.Fseguro
        oPara = oCmdEjecutar.Parameters.Add("@F4xmilNeg", SqlDbType.Bit)
        oPara.Value = proyVentas.F4xmilNeg
        oPara = oCmdEjecutar.Parameters.Add("@F4xmilCont", SqlDbType.Bit)
        oPara.Value = proyVentas.F4xmilCont
        oPara = oCmdEjecutar.Parameters.Add("@PFR1", SqlDbType.Decimal)
        oPara.Value = CDec(proyVentas.PFR1)
        oPara = oCmdEjecutar.Parameters.Add("@PFR2", SqlDbType.Decimal)
        oPara.Value = CDec(proyVentas.PFR2)
        oPara = oCmdEjecutar.Parameters.Add("@PTasa", SqlDbType.Decimal)
        oPara.Value = CDec(proyVentas.PTasa)
        oPara = oCmdEjecutar.Parameters.Add("@Proceso", SqlDbType.Int)
        oPara.Value = proyVentas.Proceso
        oPara = oCmdEjecutar.Parameters.Add("@FCompra", SqlDbType.Date)
        oPara.Value = proyVentas.FCompra
        oPara = oCmdEjecutar.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        ' Always calls the procedure in execution mode 1.
        oPara.Value = 1
        oPara = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oPara.Value = proyVentas.Nombre
        oPara = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
        oPara.Value = proyVentas.CodCtivo
        oPara = oCmdEjecutar.Parameters.Add("@AplicaAjustes", SqlDbType.Bit)
        oPara.Value = proyVentas.AplicaAjuste
        oPara = oCmdEjecutar.Parameters.Add("@PuntosDTF", SqlDbType.Int)
        oPara.Value = proyVentas.PuntosDTF
        oPara = oCmdEjecutar.Parameters.Add("@idCuentaDes", SqlDbType.Int)
        oPara.Value = proyVentas.idcuentaDestino
        oPara = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oPara.Value = proyVentas.Proyecto
        oPara = oCmdEjecutar.Parameters.Add("@PRetenida", SqlDbType.VarChar)
        oPara.Value = proyVentas.PRetenida
        oPara = oCmdEjecutar.Parameters.Add("@xCargos", SqlDbType.VarChar)
        oPara.Value = proyVentas.Cargos
        oPara = oCmdEjecutar.Parameters.Add("@Metodologia", SqlDbType.VarChar)
        oPara.Value = proyVentas.Metodologia
        oPara = oCmdEjecutar.Parameters.Add("@Heredada", SqlDbType.VarChar)
        ' These defaults are written back into the caller's proyVentas object, so the caller sees
        ' "FALSE" or "0" afterwards.
        If proyVentas.Heredada Is Nothing OrElse proyVentas.Heredada.Trim.Equals(String.Empty) Then proyVentas.Heredada = "FALSE"
        oPara.Value = proyVentas.Heredada
        oPara = oCmdEjecutar.Parameters.Add("@MetodologiaCont", SqlDbType.VarChar)
        If proyVentas.MetodologiaCont Is Nothing OrElse proyVentas.MetodologiaCont.Trim.Equals(String.Empty) Then proyVentas.MetodologiaCont = "0"
        oPara.Value = proyVentas.MetodologiaCont
        oPara = oCmdEjecutar.Parameters.Add("@MetodologiaPago", SqlDbType.VarChar)
        If proyVentas.MetodologiaPago Is Nothing OrElse proyVentas.MetodologiaPago.Trim.Equals(String.Empty) Then proyVentas.MetodologiaPago = "0"
        oPara.Value = proyVentas.MetodologiaPago
        oPara = oCmdEjecutar.Parameters.Add("@CuentaIndemn", SqlDbType.VarChar)
        If proyVentas.CuentaIndemn Is Nothing OrElse proyVentas.CuentaIndemn.Trim.Equals(String.Empty) Then proyVentas.CuentaIndemn = "0"
        oPara.Value = proyVentas.CuentaIndemn
        oPara = oCmdEjecutar.Parameters.Add("@CuotaTotal", SqlDbType.VarChar)
        ' An empty CuotaTotal is sent as the four-letter text "NULL" inside a VarChar, not as a
        ' database null.
        If proyVentas.CuotaTotal Is Nothing OrElse proyVentas.CuotaTotal.Trim.Equals(String.Empty) Then proyVentas.CuotaTotal = "NULL"
        oPara.Value = proyVentas.CuotaTotal
        ' The procedure runs on the caller's command. Only lNoRegs and sMensaje decide the
        ' response below.
        idProyecto = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lNoRegs, sMensaje)
        If lNoRegs = 0 Then
            oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ' SecurityElement.Escape replaces characters such as <, & and quotes, so the message
            ' cannot break the XML being loaded.
            oRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lNoRegs & sMensaje) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oRta
    End Function
End Class
