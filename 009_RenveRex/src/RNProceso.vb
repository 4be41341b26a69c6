' Moves numbered processes through states stored in SQL tables: TProcesos holds each process's
' current state and assignee, TDetalleProcesos a history row per state with start and end times,
' and TMatrizProceso the allowed transitions. cambiarEstado is the main path: it picks the
' assignee through asignacionUsuario, checks the process with ExisteProceso and the transition
' with ValidacionMatrizProceso, then writes through CrearProceso, updProceso, InsertDetalleProceso
' or addAsignacion on one shared SqlCommand and transaction. After the change it may create
' notification entries and move a message file. The three-argument constructor supplies the
' company id and the gsConexion connection string these steps use.
Imports System.Xml

<Serializable()>
Public Class RNProceso

    ''' <summary>
    ''' Company connection string used by the transactional methods. The three-argument constructor
    ''' leaves it empty when the Katios lookup fails or the row lacks BaseDatos. The parameterless
    ''' constructor never assigns it, and no other member shown here does, so such instances have no
    ''' connection for ExisteProceso, updProceso and the other writers.
    ''' </summary>
    Private gsConexion As String
    ''' <summary>
    ''' Company id from the constructor. getEmpresaBDat, getTMatrizProcesos and asignacionUsuario
    ''' read it instead of taking an id argument, so it must be set before they run; only the
    ''' three-argument constructor assigns it.
    ''' </summary>
    Private gsIdKatios As String
    ''' <summary>
    ''' Set from the Katios row's IdTrxPCuota attribute when that attribute is present; otherwise it
    ''' keeps the default "0009" that the constructor assigns.
    ''' </summary>
    Private gsIdTrxCuota As String
    Private gsAnoTrabajo As String
    Private gsUsuarioActual As String
    Private gsTDocUsuarioActual As String
    Private gsIPOrigen As String
    Private gsURLBase As String
    Private gsAplicacion As String
    Private aoStorage As ElraZo.ABSStorage

    ''' <summary>
    ''' Operation codes for the Operacion argument of both updProceso overloads. cambiarEstado
    ''' passes its own liTipoOperacion here, which is 1 or 2. An unchanged state therefore runs the
    ''' AsignarUsuario branch, and a real transition runs the CambiaEstado branch.
    ''' </summary>
    Public Const AsignarUsuario As Integer = 1
    Public Const CambiaEstado As Integer = 2
    Public Const ActivaEnUso As Integer = 3
    Public Const InactivaEnUso As Integer = 4
    ' cambiarEstado returns 7 when the call keeps the state and no TProcesos row exists for it.
    Public Enum Resul
        NOHAYPROCESO = 7
    End Enum

    Public ReadOnly Property Idkatios() As String
        Get
            Return gsIdKatios
        End Get
    End Property

    ''' <summary>
    ''' Empty after a failed lookup in the three-argument constructor, so callers can test it before
    ''' using the instance for database work.
    ''' </summary>
    Public ReadOnly Property Conexion() As String
        Get
            Return gsConexion
        End Get
    End Property

    Public Property TDocUsuarioActual() As String
        Get
            Return gsTDocUsuarioActual
        End Get
        Set(ByVal value As String)
            gsTDocUsuarioActual = value
        End Set
    End Property


    Public Property Aplicacion() As String
        Get
            Return gsAplicacion
        End Get
        Set(ByVal value As String)
            gsAplicacion = value
        End Set
    End Property

    Public Property URLBase() As String
        Get
            Return gsURLBase
        End Get
        Set(ByVal value As String)
            gsURLBase = value
        End Set
    End Property

    Public Property UsuarioActual() As String
        Get
            Return gsUsuarioActual
        End Get
        Set(ByVal value As String)
            gsUsuarioActual = value
        End Set
    End Property

    Public Property IPOrigen() As String
        Get
            Return gsIPOrigen
        End Get
        Set(ByVal value As String)
            gsIPOrigen = value
        End Set
    End Property

    ''' <summary>
    ''' Doubles every single quote so the value can sit between quotes in the SQL text built here;
    ''' for example it's becomes it''s. Nothing comes back as Nothing, and string concatenation then
    ''' inserts it as the empty literal ''. Numeric parts such as CodCtivo and IdDiario are
    ''' concatenated without passing through here.
    ''' </summary>
    Private Shared Function fnSql(ByVal isValor As String) As String
        If isValor Is Nothing Then Return isValor
        Return isValor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds the company connection string in two steps. It reads the BaseDatos column of the
    ''' Katios row for gsIdKatios through the SQLSTR connection, then replaces each %BDAT% in the
    ''' SQLSTRK template with that value; with BaseDatos DB1, every %BDAT% becomes DB1. liError and
    ''' lsError are filled but not checked, so a failed lookup yields whatever sql_SeleccionValor
    ''' returned. A missing SQLSTR or SQLSTRK setting makes ToString throw NullReferenceException.
    ''' Every call queries the database again.
    ''' </summary>
    Public Function getEmpresaBDat() As String

        Dim lsSql As String
        Dim loSql As GSQL
        Dim lsCadConex As String
        Dim liError As Long
        Dim lsError As String
        Dim sResult As String

        lsCadConex = System.Configuration.ConfigurationManager.AppSettings("SQLSTR").ToString()
        loSql = New GSQL(lsCadConex)

        lsError = ""

        ' gsIdKatios must already hold the company id. The three-argument constructor assigns it
        ' just before calling this method.
        lsSql = "SELECT BaseDatos from Katios where IdKatios='" & fnSql(gsIdKatios) & "'"
        lsSql = loSql.sql_SeleccionValor(lsSql, liError, lsError)

        sResult = System.Configuration.ConfigurationManager.AppSettings("SQLSTRK").ToString()

        Return sResult.Replace("%BDAT%", lsSql)
    End Function

    ''' <summary>
    ''' Assigns gsIdKatios first because getEmpresaBDat reads it. It then opens the company database
    ''' with the resulting string and reads the same Katios row there as XML. gsConexion is assigned
    ''' only at the end, after liError is 0 and the BaseDatos attribute was read, so any failure on
    ''' the way leaves Conexion empty.
    ''' </summary>
    Public Sub New(ByVal isIdKatios As String, ByVal tDocUActivo As String, ByVal nDocUActivo As String)

        Dim lsSql As Object
        Dim lsCadConex As String
        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim xmlDocument As New Xml.XmlDocument

        aoStorage = New Storage().getStorage()
        gsIdKatios = isIdKatios


        lsCadConex = getEmpresaBDat()
        loSql = New GSQL(lsCadConex)

        lsSql = " SELECT   * from katios "
        ' FOR XML RAW, TYPE returns each row as one element with its columns as attributes. The
        ' code below reads the first child of the document's first node as the Katios row.
        lsSql = lsSql & "" & " where IdKatios='" & fnSql(isIdKatios) & "' for xml raw,type "

        xmlDocument = loSql.sql_SeleccionRegistrosXML(lsSql, liError, lsError)

        gsConexion = ""

        If liError = 0 Then
            ' Default kept when the row has no IdTrxPCuota attribute; an attribute that is present
            ' overwrites it with its trimmed text.
            gsIdTrxCuota = "0009"
            ' A missing row or a missing BaseDatos attribute throws inside this block. The early
            ' Return then skips the assignment of gsConexion, which keeps the empty value set
            ' above.
            Try
                lsSql = Trim(xmlDocument.ChildNodes(0).ChildNodes(0).Attributes("BaseDatos").InnerText)
                If Not xmlDocument.ChildNodes(0).ChildNodes(0).Attributes("IdTrxPCuota") Is Nothing Then
                    gsIdTrxCuota = Trim(xmlDocument.ChildNodes(0).ChildNodes(0).Attributes("IdTrxPCuota").InnerText)
                End If
            Catch ex As System.Exception
                Return
            End Try
            gsConexion = lsCadConex
        End If

    End Sub

    ''' <summary>
    ''' Only obtains the storage object. gsIdKatios and gsConexion stay Nothing, and no member shown
    ''' here can set them later, so methods that build connections from them have no company to work
    ''' with.
    ''' </summary>
    Public Sub New()
        aoStorage = New Storage().getStorage()
    End Sub

    ''' <summary>
    ''' Returns every TProcesos row for the company, process and Ctivo, without the CodCtivo filter
    ''' of the six-argument overload. It opens and finishes its own transaction each time: commit
    ''' when liError is 0, rollback otherwise, and the connection is closed either way. The DataSet
    ''' is returned even after a failure, so the result alone does not tell an error from an empty
    ''' match.
    ''' </summary>
    Private Function ExisteProceso(ByVal IdKatios As String, ByVal IdProceso As String, ByVal Ctivo As String) As DataSet

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim loTrans As SqlClient.SqlCommand
        Dim loData As New DataSet

        loSql = New GSQL(gsConexion)
        lsError = ""

        Trace.we7Trace.GetInstance.escribir(0, "ExisteProceso", "Entro")
        loTrans = loSql.crearTransaccion(liError, lsError)

        If loTrans Is Nothing Then
            loSql.closeConnection()
        End If

        loTrans.CommandText = "SELECT * FROM TProcesos WHERE IDKatios = '" & fnSql(IdKatios) & "' and IDProceso ='" & fnSql(IdProceso) & "' and Ctivo = '" & fnSql(Ctivo) & "'"
        loData = loSql.sql_SeleccionRegistrosDataSet(loTrans, liError, lsError)

        If liError = 0 Then
            loTrans.Transaction.Commit()
            loSql.closeConnection()
        Else
            Trace.we7Trace.GetInstance.escribir(0, "Ejecutar", "Salio Error En Transaccion - RollBack")
            loTrans.Transaction.Rollback()
            loSql.closeConnection()
        End If

        Trace.we7Trace.GetInstance.escribir(0, "ExisteProceso", "Salio OK")

        Return loData

    End Function

    ''' <summary>
    ''' Runs caller-supplied query text in its own transaction on gsConexion and returns the result
    ''' set. The text is executed as given, with no quoting applied here. A failed query is rolled
    ''' back and traced, but the DataSet is still returned and no error code reaches the caller.
    ''' </summary>
    Public Function Ejecutar(ByVal Query As String) As DataSet

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim loTrans As SqlClient.SqlCommand
        Dim loData As New DataSet

        loSql = New GSQL(gsConexion)
        lsError = ""

        Trace.we7Trace.GetInstance.escribir(0, "Ejecutar", "Entro")
        loTrans = loSql.crearTransaccion(liError, lsError)

        If loTrans Is Nothing Then
            loSql.closeConnection()
        End If

        loTrans.CommandText = Query
        loData = loSql.sql_SeleccionRegistrosDataSet(loTrans, liError, lsError)

        If liError = 0 Then
            loTrans.Transaction.Commit()
            loSql.closeConnection()
        Else
            Trace.we7Trace.GetInstance.escribir(0, "Ejecutar", "Salio Error En Transaccion - RollBack")
            loTrans.Transaction.Rollback()
            loSql.closeConnection()
        End If

        Trace.we7Trace.GetInstance.escribir(0, "Ejecutar", "Salio OK")
        Return loData

    End Function

    ''' <summary>
    ''' Runs the query outside any transaction, on a connection rebuilt by getEmpresaBDat rather
    ''' than on gsConexion, so each call first reads the Katios row again. Errors placed in liError
    ''' and lsError are discarded; the caller only sees the document returned by
    ''' sql_SeleccionRegistrosXML.
    ''' </summary>
    Public Function EjecutarXML(ByVal Query As String) As Xml.XmlDocument

        Dim lsSql As Object
        Dim lsCadConex As String
        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim xmlDocResultado As New Xml.XmlDocument

        lsCadConex = getEmpresaBDat()
        loSql = New GSQL(lsCadConex)

        xmlDocResultado = loSql.sql_SeleccionRegistrosXML(Query, liError, lsError)

        Return xmlDocResultado
    End Function

    ''' <summary>
    ''' Same connection handling as EjecutarXML, but returns the single value read by
    ''' sql_SeleccionValor. Errors are likewise not passed on to the caller.
    ''' </summary>
    Public Function EjecutarString(ByVal Query As String) As String

        Dim lsSql As Object
        Dim lsCadConex As String
        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim sResultado As String

        lsCadConex = getEmpresaBDat()
        loSql = New GSQL(lsCadConex)

        sResultado = loSql.sql_SeleccionValor(Query, liError, lsError)

        Return sResultado
    End Function

    ''' <summary>
    ''' Inserts the TProcesos row for a new process on the caller's command. FechaHoraCreacion and
    ''' FechaHoraEstado both come from the same instant, and PRPrioridad is fixed at 3. Unlike the
    ''' eleven-argument overload, it writes no CodCtivo, FTerminado, TDoc or NDoc. SET LANGUAGE
    ''' us_english runs first in the same batch, which fixes how the session reads the quoted
    ''' timestamps whatever the login's default language is.
    ''' </summary>
    Private Function CrearProceso(ByVal oCmdEjecutar As Data.SqlClient.SqlCommand, _
                                  ByVal IdKatios As String, _
                                  ByVal IdProceso As String, _
                                  ByVal NumeroProceso As String, _
                                  ByVal Estado As String, _
                                  ByVal SubEstado As String, _
                                  ByVal sEstadoGeneral As String) As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim ltAhora As DateTime

        loSql = New GSQL(gsConexion)
        lsError = ""
        lsSql = ""

        ltAhora = DateTime.Now

        Trace.we7Trace.GetInstance.escribir(0, "CrearProceso", "Entro")

        lsSql = "set language us_english INSERT INTO TProcesos (IDKatios,IDProceso,Ctivo,Estado,SubEstado,FechaHoraCreacion,FechaHoraEstado,PRPrioridad, EstadoGeneral) "
        ' Format treats "/" in the pattern as the current culture's date separator, so the
        ' timestamp literal follows the machine's culture. A culture whose separator is a dash
        ' produces dashes here instead of slashes.
        lsSql = lsSql & " values ('" & fnSql(IdKatios) & "','" & fnSql(IdProceso) & "','" & fnSql(NumeroProceso) & "','" & fnSql(Estado) & "','" & fnSql(SubEstado) & "','" & _
                Format(ltAhora, "yyyy/MM/dd HH:mm:ss") & "','" & Format(ltAhora, "yyyy/MM/dd HH:mm:ss") & "',3, '" & fnSql(sEstadoGeneral) & "')"

        Return loSql.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, liError, lsError)
    End Function

    ''' <summary>
    ''' Reports whether TMatrizProceso allows a move from EstadoAnt/SubEstadoAnt to Estado/SubEstado
    ''' for the company. Any matching row counts, regardless of IDProceso, which the ten-argument
    ''' overload also filters on. It runs in its own transaction, committed on success and rolled
    ''' back on error. The connection is closed before the row count is read from the DataSet.
    ''' </summary>
    Function ValidacionMatrizProceso(idKatios As String, EstadoAnt As String, SubEstadoAnt As String, Estado As String, SubEstado As String) As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim loTrans As SqlClient.SqlCommand
        Dim loData As New DataSet

        loSql = New GSQL(gsConexion)
        lsError = ""

        Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Entro")
        loTrans = loSql.crearTransaccion(liError, lsError)

        If loTrans Is Nothing Then
            loSql.closeConnection()
        End If

        loTrans.CommandText = "SELECT * FROM TMatrizProceso WHERE " & _
                                    "IDKatios = '" & fnSql(idKatios) & "' AND " & _
                                    "EstOrigen = '" & fnSql(EstadoAnt) & "' AND " & _
                                    "SubEstadoOri = '" & fnSql(SubEstadoAnt) & "' AND " & _
                                    "EstDestino = '" & fnSql(Estado) & "' AND " & _
                                    "SubEstadoDes = '" & fnSql(SubEstado) & "'"

        loData = loSql.sql_SeleccionRegistrosDataSet(loTrans, liError, lsError)

        If liError = 0 Then
            loTrans.Transaction.Commit()
            loSql.closeConnection()
        Else
            Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Salio Error en Transaccion - RollBack")
            loTrans.Transaction.Rollback()
            loSql.closeConnection()
        End If

        If loData.Tables(0).Rows.Count > 0 Then
            Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Salio OK Registros = [" & loData.Tables(0).Rows.Count & "]")
            Return True
        Else
            Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Salio OK Registros = [" & loData.Tables(0).Rows.Count & "]")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Opens a history row in TDetalleProcesos for the new state. FechaHoraIni is the current time,
    ''' FechaHoraFin stays NULL until updProceso closes the row on the next transition, and
    ''' EstadoPre/SubEstadoPre record the state it came from. It runs on the caller's command and
    ''' returns SQL_EjecutaSentencia's result. This overload writes no CodCtivo; cambiarEstado calls
    ''' the thirteen-argument one instead.
    ''' </summary>
    Public Function InsertDetalleProceso(ByVal oCmdEjecutar As Data.SqlClient.SqlCommand,
                                  ByVal IdKatios As String,
                                  ByVal IdProceso As String,
                                  ByVal NumeroProceso As String,
                                  ByVal Estado As String,
                                  ByVal SubEstado As String,
                                  ByVal EstadoAnt As String,
                                  ByVal SubEstadoAnt As String,
                                  Optional ByVal TDoc As String = "",
                                  Optional ByVal NDoc As String = "",
                                  Optional ByVal IdDiario As String = ""
                                  ) As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim ltAhora As DateTime

        loSql = New GSQL(gsConexion)
        lsError = ""
        lsSql = ""

        ltAhora = DateTime.Now

        Trace.we7Trace.GetInstance.escribir(0, "InsertDetalleProceso", "Entro")

        ' An empty IdDiario becomes 0, and Nothing also counts as empty for VB's =. Integer.Parse
        ' then needs a whole number: "42" gives 42, while text such as "4a" or a value beyond
        ' Int32 throws FormatException or OverflowException before any SQL is sent.
        If IdDiario = "" Then
            IdDiario = "0"
        End If

        lsSql = "INSERT INTO TDetalleProcesos (IDKatios,IDProceso,CTivo,Estado,SubEstado,EstadoPre,SubEstadoPre,FechaHoraIni,FechaHoraFin,TDoc,NDoc,IDDiario) VALUES"

        lsSql = lsSql & "('" & fnSql(IdKatios) & "','" & fnSql(IdProceso) & "','" & fnSql(NumeroProceso) & _
                    "','" & fnSql(Estado) & "','" & fnSql(SubEstado) & "','" & fnSql(EstadoAnt) & "','" & fnSql(SubEstadoAnt) & "','" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "',NULL,'" & fnSql(TDoc) & "','" & fnSql(NDoc) & "','" & Integer.Parse(IdDiario) & "')"

        Return loSql.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, liError, lsError)
    End Function

    ''' <summary>
    ''' Builds one batch for the chosen Operacion and runs it on the caller's command. Rows are
    ''' matched on company, process and Ctivo only, while the private overload also filters on
    ''' CodCtivo. An Operacion outside the four constants leaves lsSql empty, and that empty text is
    ''' still passed to SQL_EjecutaSentencia. The Boolean result is returned as is, whereas the
    ''' private overload throws on failure.
    ''' </summary>
    Public Function updProceso(ByVal oCmdEjecutar As Data.SqlClient.SqlCommand, _
                               ByVal Operacion As Integer, _
                               ByVal IdKatios As String, _
                               ByVal IdProceso As String, _
                               ByVal NumeroProceso As String, _
                               ByVal Estado As String, _
                               ByVal SubEstado As String, _
                               ByVal EstadoAnt As String, _
                               ByVal SubEstadoAnt As String, _
                               ByVal sEstadoGeneral As String, _
                               Optional ByVal TDoc As String = "", _
                               Optional ByVal NDoc As String = "") As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim loData As New DataSet
        Dim lsSql As String
        Dim ltAhora As DateTime

        loSql = New GSQL(gsConexion)
        lsError = ""
        lsSql = ""

        Trace.we7Trace.GetInstance.escribir(0, "updProceso", "Entro")

        Select Case Operacion
            ' Records the assignee on the process, stamps FechaHoraUsuario and clears EnUso. It
            ' then copies the same TDoc/NDoc onto the detail row of the current Estado/SubEstado
            ' that is still open (FechaHoraFin IS NULL). Both statements go out as one batch, so
            ' they run together in the caller's transaction.
            Case AsignarUsuario
                lsSql = "UPDATE TProcesos SET " & _
                        "TDoc = '" & fnSql(TDoc) & "'," & _
                        "NDoc = '" & fnSql(NDoc) & "', " & _
                        "FechaHoraUsuario = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "', " & _
                        "EnUso = '0' " & _
                        "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "'"

                lsSql = lsSql & "; UPDATE TDetalleProcesos set " & _
                        "TDoc = '" & fnSql(TDoc) & "'," & _
                        "NDoc = '" & fnSql(NDoc) & "' " & _
                        "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "' " & _
                        " AND FechaHoraFin IS NULL AND Estado = '" & fnSql(Estado) & "' AND SubEstado = '" & fnSql(SubEstado) & "'"


            Case CambiaEstado

                Dim iRetorno As Integer
                ' A complete pair is needed to store an assignee. If either part is empty or
                ' Nothing, the Else branch sets both TDoc and NDoc to NULL, so a half-filled pair
                ' clears the current assignment. For example, TDoc "1" with NDoc "" takes the NULL
                ' branch.
                If TDoc = String.Empty OrElse NDoc = String.Empty Then
                    iRetorno = 0
                Else
                    iRetorno = 1
                End If

                If iRetorno = 1 Then
                    lsSql = "UPDATE TProcesos SET " & _
                            "EstadoGeneral = '" & fnSql(sEstadoGeneral) & "', " & _
                            "Estado = '" & fnSql(Estado) & "'," & _
                            "SubEstado = '" & fnSql(SubEstado) & "'," & _
                            "TDoc = '" & fnSql(TDoc) & "'," & _
                            "NDoc = '" & fnSql(NDoc) & "', " & _
                            "FechaHoraEstado = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "', " & _
                            "FechaHoraUsuario = NULL, " & _
                            "EnUso = '0' " & _
                            "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                            "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                            "Ctivo = '" & fnSql(NumeroProceso) & "'"

                    ' Closes the open detail row of the state being left by stamping FechaHoraFin.
                    ' The row for the new state is inserted afterwards by InsertDetalleProceso.
                    lsSql = lsSql & "; UPDATE TDetalleProcesos SET " & _
                            "FechaHoraFin = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "' " & _
                            "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                            "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                            "Ctivo = '" & fnSql(NumeroProceso) & "' " & _
                            " AND FechaHoraFin IS NULL AND Estado = '" & fnSql(EstadoAnt) & "' AND SubEstado = '" & fnSql(SubEstadoAnt) & "'"
                Else

                    lsSql = "UPDATE TProcesos SET " & _
                            "EstadoGeneral = '" & fnSql(sEstadoGeneral) & "', " & _
                            "Estado = '" & fnSql(Estado) & "'," & _
                            "SubEstado = '" & fnSql(SubEstado) & "'," & _
                            "TDoc = NULL," & _
                            "NDoc = NULL, " & _
                            "FechaHoraEstado = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "', " & _
                            "FechaHoraUsuario = NULL, " & _
                            "EnUso = '0' " & _
                            "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                            "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                            "Ctivo = '" & fnSql(NumeroProceso) & "'"

                    lsSql = lsSql & "; UPDATE TDetalleProcesos SET " & _
                            "FechaHoraFin = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "' " & _
                            "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                            "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                            "Ctivo = '" & fnSql(NumeroProceso) & "' " & _
                            " AND FechaHoraFin IS NULL AND Estado = '" & fnSql(EstadoAnt) & "' AND SubEstado = '" & fnSql(SubEstadoAnt) & "'"
                End If

            ' ActivaEnUso and InactivaEnUso only set the EnUso flag to 1 or 0. They leave the
            ' state, the dates and the assignee untouched.
            Case ActivaEnUso
                lsSql = "UPDATE TProcesos SET " & _
                        "EnUso = 1 WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "'"

            Case InactivaEnUso
                lsSql = "UPDATE TProcesos SET " & _
                        "EnUso = 0 WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "'"

        End Select

        Return loSql.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, liError, lsError)

    End Function

    ''' <summary>
    ''' Returns the TMatrizProceso rows for one transition of the instance's company, read through
    ''' the Idkatios property, as XML. FOR XML AUTO, TYPE makes each row a TMatrizProceso element
    ''' whose columns are attributes. asignacionUsuario reads them under /RESPUESTA, so its XPath
    ''' expects that root around the rows. sIdProceso defaults to SOLICITUDES and is trimmed before
    ''' quoting.
    ''' </summary>
    Public Function getTMatrizProcesos(ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String, Optional ByVal sIdProceso As String = "SOLICITUDES") As Xml.XmlDocument

        Dim lsSql As String
        Dim lsCadConex As String
        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim xmlDocResultado As New Xml.XmlDocument

        lsCadConex = getEmpresaBDat()
        loSql = New GSQL(lsCadConex)

        lsSql = "SELECT * FROM TMatrizProceso WITH(NOLOCK) WHERE IDKatios = '" & fnSql(Idkatios) & "' AND " & _
                     "IDProceso = '" & fnSql(sIdProceso.Trim()) & "' AND " & _
                     "EstOrigen = '" & fnSql(EstadoAnt) & "' AND " & _
                     "SubEstadoOri = '" & fnSql(SubEstadoAnt) & "' AND " & _
                     "EstDestino = '" & fnSql(Estado) & "' AND " & _
                     "SubEstadoDes = '" & fnSql(SubEstado) & "' FOR XML AUTO, TYPE"

        xmlDocResultado = loSql.sql_SeleccionRegistrosXMLTrx(lsSql, liError, lsError)

        ' Errors while closing the connection are swallowed, so the document already read is still
        ' returned.
        Try
            loSql.closeConnection()
            loSql = Nothing
        Catch ex As Exception

        End Try

        Return xmlDocResultado
    End Function

    ''' <summary>
    ''' Decides which official should own the process after a transition. It returns RESPUESTA with
    ''' NDOCFUNCIONARIODES and TDOCFUNCIONARIODES holding the document number and type as text. The
    ''' matrix row's ReasignaUsuario decides whether anyone is picked, and AsignaUXDefecto decides
    ''' how. It returns Nothing when the transition has no matrix row, when either attribute is
    ''' missing, or on any exception. Empty elements mean no official; in a transition,
    ''' cambiarEstado then clears the assignee to NULL.
    ''' </summary>
    Public Function asignacionUsuario(ByVal Estado As String,
                                ByVal SubEstado As String,
                                ByVal EstadoAnt As String,
                                ByVal SubEstadoAnt As String,
                                ByVal sIdProceso As String,
                                ByVal sIdSolicitud As String) As XmlDocument
        Try

            Dim xmldoc As New Xml.XmlDocument
            Dim asignaUsuariodefecto As String
            Dim usuarioActivo As String
            Dim ReasignaUsuarioActivo As Boolean
            Dim lsXMLRetorno As String
            Dim xmlDocument As New Xml.XmlDocument
            Dim sNDocFuncionario As String = ""
            Dim sTDocFuncionario As String = ""
            Dim xmlResult As New Xml.XmlDocument
            Dim loFNK As New FRNKatios(gsIdKatios)
            Dim xmlResultTproceso As New Xml.XmlDocument
            Dim xmlResultUsuario As Xml.XmlDocument
            Dim xmlResultCondiciones As Xml.XmlDocument
            Dim xmlRegionales As Xml.XmlDocument
            Dim xmlOficinas As Xml.XmlDocument


            ' &&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
            ' Traigo la configuracion del proceso en la TMatrizProceso (asignación 
            ' de usuario y si es el actual de la tproceso o no
            ' &&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&

            xmldoc = getTMatrizProcesos(Estado, SubEstado, EstadoAnt, SubEstadoAnt, sIdProceso)

            If Not xmldoc.SelectSingleNode("/RESPUESTA/TMatrizProceso/@AsignaUXDefecto") Is Nothing Then
                asignaUsuariodefecto = xmldoc.SelectSingleNode("/RESPUESTA/TMatrizProceso/@AsignaUXDefecto").InnerText
            Else
                Return Nothing
            End If

            If Not xmldoc.SelectSingleNode("/RESPUESTA/TMatrizProceso/@ReasignaUsuario") Is Nothing Then
                ' The attribute text is converted to Boolean implicitly. True or False in any
                ' case, and numeric text such as 1 or 0, convert; anything else throws
                ' InvalidCastException, and the outer Catch returns Nothing.
                ReasignaUsuarioActivo = xmldoc.SelectSingleNode("/RESPUESTA/TMatrizProceso/@ReasignaUsuario").InnerText
            Else
                Return Nothing
            End If

            ' The recognised AsignaUXDefecto codes are compared after ToUpper, so their case does
            ' not matter. A code matching none of the four branches leaves both values empty, as
            ' does ReasignaUsuario being false.
            If ReasignaUsuarioActivo Then

                ' @UACTIVO takes the NDoc and TDoc attributes of the TProcesos row that
                ' get_TprocesosxPrestamo returns for this request and process. A missing attribute
                ' leaves that part empty.
                If asignaUsuariodefecto.ToUpper.Equals("@UACTIVO") Then
                    '' esto se toma del ultimo movimiento de la ultima solcitud por la que paso el funcionario
                    '' Se valida si el funcionario que realiza el proceso anterior y es el actual en la tproceso

                    xmlResultTproceso = loFNK.get_TprocesosxPrestamo(sIdSolicitud, sIdProceso)
                    If Not (xmlResultTproceso.SelectSingleNode("/RESPUESTA/TProcesos/@NDoc") Is Nothing) Then
                        sNDocFuncionario = xmlResultTproceso.SelectSingleNode("/RESPUESTA/TProcesos/@NDoc").InnerText
                    End If
                    If Not (xmlResultTproceso.SelectSingleNode("/RESPUESTA/TProcesos/@TDoc") Is Nothing) Then
                        sTDocFuncionario = xmlResultTproceso.SelectSingleNode("/RESPUESTA/TProcesos/@TDoc").InnerText
                    End If

                ElseIf asignaUsuariodefecto.ToUpper.Equals("@UACTIVIDAD") Then
                    'VALIDA QUE EL USUARIO QUE CORRESPONDE CON LA ACTIVIDAD/SUBESTADO.
                    'Esto Se valida para los subestados donde el usuario tiene que ser la persona que ejecuto la actividad/subestado
                    xmlResultUsuario = New XmlDocument
                    ' @UACTIVIDAD asks local_getFuncionario for the official tied to the target
                    ' SubEstado and reads TDoc and NDoc from the first row element. A missing row
                    ' or attribute leaves that part empty.
                    xmlResultUsuario = loFNK.local_getFuncionario(gsIdKatios, sIdSolicitud, SubEstado)

                    If Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row") Is Nothing AndAlso _
                        Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("TDoc") Is Nothing Then
                        sTDocFuncionario = xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("TDoc").Value
                    End If

                    If Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row") Is Nothing AndAlso _
                        Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("NDoc") Is Nothing Then
                        sNDocFuncionario = xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("NDoc").Value
                    End If

                ElseIf asignaUsuariodefecto.ToUpper.Equals("@UINICIAL") Then
                    'VALIDA QUE EL USUARIO QUE CORRESPONDE CON LA ACTIVIDAD/SUBESTADO.
                    'Esto Se valida para los subestados donde el usuario siempre tiene que ser el mismo

                    xmlResultUsuario = New XmlDocument
                    ' The only difference from the @UACTIVIDAD branch is the empty subestado
                    ' passed here instead of SubEstado.
                    xmlResultUsuario = loFNK.local_getFuncionario(gsIdKatios, sIdSolicitud, "")

                    If Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row") Is Nothing AndAlso _
                        Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("TDoc") Is Nothing Then
                        sTDocFuncionario = xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("TDoc").Value
                    End If

                    If Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row") Is Nothing AndAlso _
                        Not xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("NDoc") Is Nothing Then
                        sNDocFuncionario = xmlResultUsuario.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("NDoc").Value
                    End If

                ElseIf asignaUsuariodefecto.ToUpper.Equals("@CONDICION") Then
                    'VALIDA QUE EL USUARIO QUE CORRESPONDE CON SU CONDICION
                    'ES DECIR CC DEL COMERCIAL DE LA REGIONAL DE LA SOLICITUD

                    Try
                        ' @CONDICION walks from the request to an office to a regional. It takes
                        ' the request's OFCodigo, then that office's Nivel2, then the CC attribute
                        ' of the REGIONAL whose IDREG equals Nivel2 in Regionales.xml, with the
                        ' document type fixed at 1. For example, Nivel2 R7 selects
                        ' REGIONAL[@IDREG='R7']. If the file is absent, xmlRegionales stays empty
                        ' and the lookup finds no node, so the Catch clears both values, as it
                        ' does for any other break in the chain.
                        xmlResultCondiciones = New XmlDocument()
                        xmlOficinas = New XmlDocument
                        xmlRegionales = New XmlDocument
                        Dim sOfCodigo As String
                        Dim sOfNivel2 As String
                        Dim pathXmlRegional As String = "C:\Desarrollo\BD\Docs\ProcesosEmpresaA\Regionales.xml"

                        If (System.IO.File.Exists(pathXmlRegional)) Then
                            xmlRegionales.Load(pathXmlRegional)
                        End If

                        xmlResultCondiciones = loFNK.empresa_SolicitudID(sIdSolicitud, "")

                        sOfCodigo = xmlResultCondiciones.DocumentElement.SelectSingleNode("//SolicitudesxFondo").Attributes.GetNamedItem("OFCodigo").Value.Trim
                        xmlOficinas = loFNK.oficinasxIDOficina(gsIdKatios, sOfCodigo)
                        sOfNivel2 = xmlOficinas.DocumentElement.SelectSingleNode("//oficinas").Attributes.GetNamedItem("Nivel2").Value.Trim

                        sTDocFuncionario = "1"
                        sNDocFuncionario = xmlRegionales.SelectSingleNode("REGIONALES/REGIONAL[@IDREG='" & sOfNivel2 & "']").Attributes("CC").Value
                    Catch ex As Exception
                        sTDocFuncionario = ""
                        sNDocFuncionario = ""
                    End Try

                End If
            Else

                sNDocFuncionario = ""
                sTDocFuncionario = ""

            End If

            ' The values are inserted without XML escaping. A value containing & or < makes
            ' LoadXml throw, and the Catch then returns Nothing, which cambiarEstado treats like a
            ' missing matrix row.
            lsXMLRetorno = "<RESPUESTA><NDOCFUNCIONARIODES>" & sNDocFuncionario & "</NDOCFUNCIONARIODES> <TDOCFUNCIONARIODES>" & sTDocFuncionario & "</TDOCFUNCIONARIODES> </RESPUESTA>"

            xmlDocument.LoadXml(lsXMLRetorno)
            Return xmlDocument

        Catch ex As Exception

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Applies one state change and returns a code. 0 means done; 1 means required data is missing;
    ''' 2 or 3 mean the stored state or subestado differs from EstadoAnt/SubEstadoAnt; 5 means
    ''' creation was asked for with a non-empty previous state; 6 means the transition is not in the
    ''' matrix and CEstado does not force it; 9 means an exception; 10 means liError is non-zero.
    ''' With no oCmdEjecutar it opens and owns a transaction; otherwise the caller commits or rolls
    ''' back.
    ''' </summary>
    Public Function cambiarEstado(ByVal IdKatios As String,
                                  ByVal IdProceso As String,
                                  ByVal NumeroProceso As String,
                                  ByVal Estado As String,
                                  ByVal SubEstado As String,
                                  ByVal EstadoAnt As String,
                                  ByVal SubEstadoAnt As String,
                                  ByVal sEstadoGeneral As String,
                                  Optional ByVal TDoc As String = "",
                                  Optional ByVal NDoc As String = "",
                                  Optional ByVal IdDiario As String = "",
                                  Optional ByVal Reasignar As Boolean = False,
                                  Optional ByVal CEstado As Boolean = False,
                                  Optional ByVal bTrace As Boolean = False,
                                  Optional ByVal sAplicacion As String = "",
                                  Optional ByVal sEstadoGenralAnt As String = "",
                                  Optional ByVal oCmdEjecutar As Data.SqlClient.SqlCommand = Nothing,
                                  Optional ByVal sOutputMensajeAEnviar As String = "") As Integer

        Dim liError As Long
        Dim lsError As String
        Dim loSql As New GSQL(gsConexion)
        Dim loData As DataSet
        Dim lsSql As String
        Dim liRetorno As Integer = 0
        Dim bCrearTrans As Boolean = False
        Dim liTipoOperacion As Integer
        Dim bCrear As Boolean

        ' bCrearTrans records ownership of the transaction. Only an owned transaction is
        ' committed, rolled back and closed in this method, at the end or in its Catch blocks.
        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = loSql.crearTransaccion(liError, lsError)
            bCrearTrans = True
        End If
        ' The steps below run text statements on the caller's command, which its last stored
        ' procedure call may have left with that command type and its parameters.
        oCmdEjecutar.CommandType = Data.CommandType.Text
        oCmdEjecutar.Parameters.Clear()

        Dim xmlAsignUsuario As New Xml.XmlDocument

        Try
            ' With Reasignar false, the assignee comes from the transition's matrix row. Whenever
            ' asignacionUsuario returns a document, its two elements overwrite TDoc and NDoc, even
            ' when they are empty. The call receives NumeroProceso before the '*' split below. Any
            ' exception here is swallowed, so the caller's TDoc and NDoc remain.
            If Reasignar = False Then
                'Se debe validar que tipo de asignacion tiene
                'si no es ninguna asignación se debe dejar la misma NDoc y TDoc
                xmlAsignUsuario = asignacionUsuario(Estado, SubEstado, EstadoAnt, SubEstadoAnt, IdProceso, NumeroProceso)
                If Not xmlAsignUsuario Is Nothing Then
                    If Not xmlAsignUsuario.SelectSingleNode("/RESPUESTA/NDOCFUNCIONARIODES") Is Nothing Then
                        NDoc = xmlAsignUsuario.SelectSingleNode("/RESPUESTA/NDOCFUNCIONARIODES").InnerText
                    End If
                    If Not xmlAsignUsuario.SelectSingleNode("/RESPUESTA/TDOCFUNCIONARIODES") Is Nothing Then
                        TDoc = xmlAsignUsuario.SelectSingleNode("/RESPUESTA/TDOCFUNCIONARIODES").InnerText
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' SOLICITUDES requests are always traced here, whatever the value of bTrace.
        If Trim(IdProceso).ToUpper() = "SOLICITUDES" Then
            Trace.we7Trace.GetInstance.setsNTrace("Cambio de estado")
            Trace.we7Trace.GetInstance.escribir(1, "IdSolicitud: " & NumeroProceso & " IdKatios=" & IdKatios, "EstadoAct: " & SubEstadoAnt & " EstadoDes: " & SubEstado)
            Trace.we7Trace.GetInstance.endTrace()
        End If

        Try
            If bTrace Then
                Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Entro IdKatios=[" & IdKatios & "],IdProceso=[" & IdProceso & "],NumeroProceso=[" & NumeroProceso & "],Estado=[" & Estado & "],SubEstado=[" & SubEstado & "],EstadoAnt=[" & EstadoAnt & "],SubEstadoAnt=[" & SubEstadoAnt & "],TDoc=[" & TDoc & "],NDoc=[" & NDoc & "],IdDiario=[" & IdDiario & "],Reasignar=[" & Reasignar & "]")
            End If

            If oCmdEjecutar Is Nothing Then loSql.closeConnection()

            ' IdKatios, IdProceso, Estado and SubEstado must all be non-empty. EstadoAnt and
            ' SubEstadoAnt may be empty, which is how a new process is requested. VB's = treats
            ' Nothing as equal to "", so a Nothing argument counts as empty.
            If Not IdKatios = "" And Not IdProceso = "" And Not Estado = "" And Not SubEstado = "" Then
                Dim ds As DataSet
                Dim sEstado As String
                Dim sSubEstado As String
                Dim iNumeroPro As Double = 0


                ' Se parte la solicitud codigo del xiclo, solo para las trx de creditos en la primera etapa
                If NumeroProceso.Trim.Split("*").Count = 2 Then
                    If IsNumeric(NumeroProceso.Trim.Split("*")(1)) Then
                        iNumeroPro = CDbl(NumeroProceso.Trim.Split("*")(1))
                    End If
                    NumeroProceso = NumeroProceso.Trim.Split("*")(0)
                End If

                ' iNumeroPro, a Double, is converted to the String CodCtivo parameter, so 2 is
                ' sent as '2'. The lookup shares the command and transaction with every step that
                ' follows.
                ds = ExisteProceso(IdKatios, IdProceso, NumeroProceso, iNumeroPro, bTrace, oCmdEjecutar)


                ' liTipoOperacion 1 means nothing moves: the same Estado and SubEstado, plus the
                ' same EstadoGeneral when sEstadoGenralAnt is given. Anything else is 2, a
                ' transition. For example, A/A1 to A/A1 with EstadoGeneral going from X to Y is 2
                ' only when sEstadoGenralAnt is passed.
                If sEstadoGenralAnt = "" Then
                    If Estado = EstadoAnt And SubEstado = SubEstadoAnt Then
                        liTipoOperacion = 1
                    Else
                        liTipoOperacion = 2
                    End If
                Else
                    If (Estado = EstadoAnt) And (SubEstado = SubEstadoAnt) And (sEstadoGeneral = sEstadoGenralAnt) Then
                        liTipoOperacion = 1
                    Else
                        liTipoOperacion = 2
                    End If
                End If

                ' Para controlar el retorno del usuario
                Dim bRETUsuario As Boolean = False

                ' Same-state path. When the row exists, updProceso gets operation 1
                ' (AsignarUsuario), which only reassigns, and addAsignacion logs the assignment.
                ' The matrix is not consulted and no new detail row is opened.
                If liTipoOperacion = 1 Then 'Si el estado y subestado anterior son iguales solo hace el update SIN VALIDAR MATRIZ 
                    If ds.Tables(0).Rows.Count > 0 Then

                        'Actualiza tproceso, y tdetalleprocesos
                        updProceso(oCmdEjecutar, liTipoOperacion, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, sEstadoGeneral, TDoc, NDoc, bTrace, iNumeroPro, bRETUsuario)

                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "updProceso", "Salio OK")

                        'Inserta en asignaciones
                        addAsignacion(oCmdEjecutar, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, TDoc, NDoc, IdDiario)

                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "InsertDetalleProceso", "Salio OK")

                    Else
                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 7 = No Existen Registros Asociados")
                        liRetorno = Resul.NOHAYPROCESO
                    End If
                ElseIf liTipoOperacion = 2 Then 'Si el estado y subestado anterior son diferentes, valida matriz o si aplica Forzar cambio CEstado
                    ' ValidacionMatrizProceso runs first even when CEstado is True, because OrElse
                    ' evaluates left to right. It can therefore still set sEstadoGeneral to
                    ' TERMINADO and bRETUsuario before a forced change is written.
                    If ValidacionMatrizProceso(IdKatios, EstadoAnt, SubEstadoAnt, Estado, SubEstado, IdProceso, bTrace, sEstadoGeneral, bRETUsuario, oCmdEjecutar) = True OrElse CEstado Then
                        ' A forced change (CEstado) runs the update and opens the new detail row
                        ' without checking that the process row exists or that its stored state
                        ' equals EstadoAnt.
                        If CEstado Then
                            updProceso(oCmdEjecutar, liTipoOperacion, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, sEstadoGeneral, TDoc, NDoc, bTrace, iNumeroPro, bRETUsuario)

                            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "updProceso", "Salio OK")

                            InsertDetalleProceso(oCmdEjecutar, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, TDoc, NDoc, IdDiario, bTrace, iNumeroPro)

                            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "InsertDetalleProceso", "Salio OK")
                        Else
                            ' Creation needs an empty previous state, so the matrix must hold
                            ' transitions whose origin is empty. EstadoAnt "" and SubEstadoAnt ""
                            ' with no row leads to CrearProceso plus the first detail row.
                            ' EstadoAnt "A" with no row gives code 5.
                            If ds.Tables(0).Rows.Count = 0 Then
                                If EstadoAnt = "" And SubEstadoAnt = "" Then
                                    CrearProceso(oCmdEjecutar, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, sEstadoGeneral, bTrace, iNumeroPro, TDoc, NDoc)

                                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "CrearProceso", "Salio OK")

                                    InsertDetalleProceso(oCmdEjecutar, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, TDoc, NDoc, IdDiario, bTrace, iNumeroPro)

                                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "InsertDetalleProceso", "Salio OK")
                                Else
                                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 5 = Estado y Subestado anterior tienen que ser vacio para crear un nuevo proceso")
                                    liRetorno = 5
                                End If
                            Else
                                ' Each matching row is compared with the caller's previous state
                                ' after trimming both sides, so a stored "A " equals "A". A
                                ' mismatch sets 2 or 3, and a code set by one row is not reset by
                                ' a later matching row. A NULL Estado or SubEstado cannot be
                                ' converted to String and ends in code 9.
                                For Each loRow As DataRow In ds.Tables(0).Rows
                                    sEstado = loRow("Estado")
                                    sSubEstado = loRow("SubEstado")

                                    If (sEstado.Trim <> EstadoAnt.Trim) Then
                                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 2 = el Estado no Coincide")
                                        liRetorno = 2
                                    ElseIf (sSubEstado.Trim <> SubEstadoAnt.Trim) Then
                                        'SI EXISTE MAS DE UN SUB ESTADO CON EL MISMO NUMERO
                                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 3 = el SubEstado no Coincide")
                                        liRetorno = 3
                                    Else
                                        ' updProceso throws when its batch fails. That skips
                                        ' InsertDetalleProceso and lands in the outer Catch with
                                        ' code 9. The Boolean results of InsertDetalleProceso,
                                        ' CrearProceso and addAsignacion do not affect liRetorno.
                                        updProceso(oCmdEjecutar, liTipoOperacion, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, sEstadoGeneral, TDoc, NDoc, bTrace, iNumeroPro, bRETUsuario)

                                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "updProceso", "Salio OK")

                                        InsertDetalleProceso(oCmdEjecutar, IdKatios, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, TDoc, NDoc, IdDiario, bTrace, iNumeroPro)

                                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "InsertDetalleProceso", "Salio OK")
                                    End If
                                Next
                            End If
                        End If
                    Else
                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 6 = Cambio de estado no valido")
                        liRetorno = 6
                    End If
                End If
            Else
                If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 1 = datos Imcompletos")
                liRetorno = 1
            End If

            ' liError here reflects only crearTransaccion, because no later call in this method
            ' receives it, and with a caller's command it stays 0. Codes 2, 3, 5, 6 and 7
            ' therefore reach this branch too. Notifications may be created for them, and an owned
            ' transaction is committed.
            If liError = 0 Then

                'Crear notificación cambio de estado
                Try
                    ' Si la solicutid esta siendo reasiganada no generar correo
                    If Not Reasignar Then
                        ' The Notifica flag of the transition's matrix row decides whether any
                        ' notification is built. It is read on the same command, inside the same
                        ' transaction as the rows written above.
                        bCrear = VerificaNotificacionMatrizProceso(IdKatios, EstadoAnt, SubEstadoAnt, Estado, SubEstado, IdProceso, bTrace, oCmdEjecutar)

                        ' Solo crear correo o enviar correo
                        If bCrear Then

                            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Crear notificación cambio de estado inicio")

                            Dim xmlResult As New Xml.XmlDocument
                            Dim loFNK As New FRNKatios(IdKatios)
                            Dim sMensaje As String = ""
                            Dim xmlSolicitud As Xml.XmlDocument

                            sMensaje = ""
                            ' The message names the request and the upper-cased target SubEstado.
                            ' Below, a KAsociada value of CEXP or ORG on the request puts a fixed
                            ' prefix in front of it.
                            sMensaje = "le informa que su Solicitud No : " & NumeroProceso & " se encuentra en Estado a " & SubEstado.Trim.ToUpper()

                            xmlSolicitud = New Xml.XmlDocument
                            ' getXmlSolicitud returns either a RESPUESTA document holding ERROR or
                            ' the enriched request, whose root this code reads as
                            ' SolicitudesxFondo. The same document is later passed to
                            ' generarCorreo.
                            xmlSolicitud = getXmlSolicitud(NumeroProceso, IdKatios, gsUsuarioActual, "")

                            If xmlSolicitud.DocumentElement.SelectSingleNode("//RESPUESTA/ERROR") Is Nothing Then
                                If Not xmlSolicitud.SelectSingleNode("/SolicitudesxFondo/@KAsociada") Is Nothing Then
                                    If xmlSolicitud.SelectSingleNode("/SolicitudesxFondo/@KAsociada").InnerText = "CEXP" Then
                                        sMensaje = "Quaradex " & sMensaje
                                    ElseIf xmlSolicitud.SelectSingleNode("/SolicitudesxFondo/@KAsociada").InnerText = "ORG" Then
                                        sMensaje = "Grupo Norte " & sMensaje
                                    End If
                                End If
                            End If

                            ' The attachment root is the PathArchivosXIdDiario app setting when
                            ' present, otherwise a fixed local folder.
                            Dim sPathAdjuntos As String = ""
                            If Not System.Configuration.ConfigurationManager.AppSettings("PathArchivosXIdDiario") Is Nothing Then
                                sPathAdjuntos = System.Configuration.ConfigurationManager.AppSettings("PathArchivosXIdDiario").ToString()
                            Else
                                sPathAdjuntos = "C:\Desarrollo\BD\Docs"
                            End If

                            ' The first notification is only produced when the caller supplies, in
                            ' sOutputMensajeAEnviar, the path of a message file that has already
                            ' been generated.
                            If Not sOutputMensajeAEnviar Is Nothing AndAlso sOutputMensajeAEnviar <> "" Then
                                If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Debe generar notificación de estado " & SubEstado.Trim.ToUpper())

                                ' crearTransaccionDiario writes the journal entry on the same
                                ' command, keyed by the upper-cased SubEstado. An ERROR value of 0
                                ' or less counts as success, and the new IdDiario is read from the
                                ' TRANSACCION element.
                                xmlResult = loFNK.crearTransaccionDiario("0903", 0, (TDoc & "-" & NDoc), sMensaje, "6901", SubEstado.Trim.ToUpper(), String.Empty, oCmdEjecutar, "P", "0", NumeroProceso, "", TDoc, NDoc, "GENADJUNTOS", "", "")
                                If Not xmlResult.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
                                    If CInt(xmlResult.SelectSingleNode("RESPUESTA/ERROR").InnerText) <= 0 Then
                                        ' Toca insertar en texto plano para enviar el correo
                                        Dim sIDDiario2 As String = ""
                                        If Not xmlResult.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                                            Try
                                                sIDDiario2 = xmlResult.SelectSingleNode("//TRANSACCION/@IdDiario").Value.Trim

                                                ' Copio el archivo a la ubicación que se debe
                                                Try
                                                    If Not sOutputMensajeAEnviar Is Nothing AndAlso sOutputMensajeAEnviar <> "" Then
                                                        If System.IO.File.Exists(sOutputMensajeAEnviar) Then

                                                            ' Files land under root\IdKatios\IdDiario. The
                                                            ' ADJUNTO and CMENSAJE folders are created if
                                                            ' absent, and the message file is moved, not copied,
                                                            ' into CMENSAJE. For example, root D:\Adj, IdKatios
                                                            ' K1, IdDiario 55 and file C:\tmp\m.pdf end as
                                                            ' D:\Adj\K1\55\CMENSAJE\m.pdf. A source file that no
                                                            ' longer exists is skipped without error.
                                                            If Not System.IO.Directory.Exists(sPathAdjuntos & "\" & IdKatios & "\" & sIDDiario2 & "\ADJUNTO") Then
                                                                System.IO.Directory.CreateDirectory(sPathAdjuntos & "\" & IdKatios & "\" & sIDDiario2 & "\ADJUNTO")
                                                            End If

                                                            If Not System.IO.Directory.Exists(sPathAdjuntos & "\" & IdKatios & "\" & sIDDiario2 & "\CMENSAJE") Then
                                                                System.IO.Directory.CreateDirectory(sPathAdjuntos & "\" & IdKatios & "\" & sIDDiario2 & "\CMENSAJE")
                                                            End If

                                                            System.IO.File.Move(sOutputMensajeAEnviar, sPathAdjuntos & "\" & IdKatios & "\" & sIDDiario2 & "\CMENSAJE\" & System.IO.Path.GetFileName(sOutputMensajeAEnviar))
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    ' Rethrown to the enclosing Catch, which only traces
                                                    ' it. For example, File.Move throws when the target
                                                    ' already exists; updEstadoDiarioNotificacion is
                                                    ' then skipped, and the entry keeps the state
                                                    ' crearTransaccionDiario gave it.
                                                    Throw
                                                End Try

                                                Dim xmlResultEstado As New Xml.XmlDocument
                                                ' The entry is set to ESPERA on the same command. A
                                                ' positive ERROR or a Nothing result is only traced;
                                                ' neither affects liRetorno or the commit.
                                                xmlResultEstado = loFNK.updEstadoDiarioNotificacion("ESPERA", sIDDiario2, oCmdEjecutar)
                                                If Not xmlResultEstado Is Nothing Then
                                                    If CInt(xmlResultEstado.DocumentElement.SelectSingleNode("ERROR").InnerText) > 0 Then
                                                        Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "NO actualizo el estado de la transaccion, IdDiario: " & sIDDiario2 & ", Error: " & xmlResultEstado.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText)
                                                    Else
                                                        Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "Actualizo el estado de la transaccion, IdDiario: " & sIDDiario2)
                                                    End If
                                                Else
                                                    Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "No se creo transaccion en el SQLCommand, IdDiario: " & sIDDiario2)
                                                    'Imposible actualizar el estado de la transaccion para que se eviue desde el proceso que envia correos
                                                    'Y ya que se envio, no se puede reversar
                                                End If

                                            Catch ex As Exception
                                                Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado()", "No se inserto transaccion diario para Notificacion " & sIDDiario2)
                                            End Try
                                        End If
                                    Else
                                        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Error en creación de notificación en diario")
                                    End If
                                Else
                                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "No genera output para enviar correo por cambio de estado a: " & SubEstado.Trim.ToUpper())
                                End If

                            End If

                            ' Generar notificación correo 2
                            Dim xmlDocumentDiario As New Xml.XmlDocument
                            ' A second, independent notification is configured in
                            ' EnvioMensaje.xml. The ESTADO element whose SORIGEN and SubEstadoDes
                            ' equal the previous and new subestado must contain an EPROGRAMADO
                            ' child with non-empty CodXslPDF, CodXslCMensaje and Clave. This runs
                            ' whether or not sOutputMensajeAEnviar was given. If the file is
                            ' missing, the empty document yields no ESTADO node and nothing
                            ' happens.
                            Dim xmlDocumento As New Xml.XmlDocument
                            Dim xmlNodeConfig As Xml.XmlNode
                            Dim bGenerarMensaje As Boolean
                            Dim sCodXslPDF As String = ""
                            Dim sCodXslCMensaje As String = ""
                            Dim sClave As String = ""

                            If System.IO.File.Exists("C:\Desarrollo\BD\EnvioMensaje.xml") Then
                                xmlDocumento.Load("C:\Desarrollo\BD\EnvioMensaje.xml")
                            End If

                            If Not xmlDocumento Is Nothing Then
                                ' The subestados are placed between apostrophes without escaping.
                                ' A value holding an apostrophe breaks the XPath and throws, which
                                ' ends in the notification Catch; that Catch still commits an
                                ' owned transaction.
                                xmlNodeConfig = xmlDocumento.SelectSingleNode("RESPUESTA/ESTADO[@SORIGEN='" & SubEstadoAnt & "' and @SubEstadoDes='" & SubEstado & "']")
                                If Not xmlNodeConfig Is Nothing Then
                                    If Not xmlNodeConfig.SelectSingleNode("EPROGRAMADO") Is Nothing Then
                                        bGenerarMensaje = True

                                        If Not xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("CodXslPDF") Is Nothing AndAlso xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("CodXslPDF").Value <> "" Then
                                            sCodXslPDF = xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("CodXslPDF").Value
                                        End If

                                        If Not xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("CodXslCMensaje") Is Nothing AndAlso xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("CodXslCMensaje").Value <> "" Then
                                            sCodXslCMensaje = xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("CodXslCMensaje").Value
                                        End If

                                        If Not xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("Clave") Is Nothing AndAlso xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("Clave").Value <> "" Then
                                            sClave = xmlNodeConfig.SelectSingleNode("EPROGRAMADO").Attributes("Clave").Value
                                        End If

                                        ' If any of the three attributes is missing or empty, no
                                        ' entry is created. The configuration is traced as
                                        ' incorrect instead.
                                        If sCodXslPDF = "" Or sCodXslCMensaje = "" Or sClave = "" Then
                                            bGenerarMensaje = False
                                        End If

                                        If bGenerarMensaje Then

                                            Dim bOk As Boolean = False
                                            Dim sError As String = ""

                                            Dim myOBJEnviarMensajes As New frmEnviarMensajes

                                            ' This entry is keyed by Clave instead of SubEstado.
                                            ' generarCorreo builds the mail from the two XSL codes
                                            ' and the request XML. The entry is set to ESPERA even
                                            ' when generarCorreo reports failure, in which case
                                            ' sError is traced.
                                            xmlDocumentDiario = loFNK.crearTransaccionDiario("0903", 0, (TDoc & "-" & NDoc), "Notificacion de correo 2, cambio de estado a " & SubEstado, "6901", sClave.Trim.ToUpper(), String.Empty, oCmdEjecutar, "P", "0", NumeroProceso, "", TDoc, NDoc, "GENADJUNTOS", "", "")
                                            If Not xmlDocumentDiario.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
                                                If CInt(xmlDocumentDiario.SelectSingleNode("RESPUESTA/ERROR").InnerText) <= 0 Then
                                                    Dim sIDDiarioNotifi As String = ""
                                                    If Not xmlDocumentDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                                                        Try
                                                            sIDDiarioNotifi = xmlDocumentDiario.SelectSingleNode("//TRANSACCION/@IdDiario").Value.Trim

                                                            bOk = myOBJEnviarMensajes.generarCorreo(IdKatios, sCodXslPDF, sCodXslCMensaje, xmlSolicitud, sIDDiarioNotifi, NumeroProceso, sError)

                                                            If Not bOk Then
                                                                Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "no genero correo 2, IdDiario: " & sIDDiarioNotifi & ", Error: " & sError)
                                                            End If

                                                            Dim xmlResultEstado As New Xml.XmlDocument
                                                            xmlResultEstado = loFNK.updEstadoDiarioNotificacion("ESPERA", sIDDiarioNotifi, oCmdEjecutar)
                                                            If Not xmlResultEstado Is Nothing Then
                                                                If CInt(xmlResultEstado.DocumentElement.SelectSingleNode("ERROR").InnerText) > 0 Then
                                                                    Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "NO actualizo el estado de la transaccion para correo 2, IdDiario: " & sIDDiarioNotifi & ", Error: " & xmlResultEstado.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText)
                                                                Else
                                                                    Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "Actualizo el estado de la transaccion para correo 2, IdDiario: " & sIDDiarioNotifi)
                                                                End If
                                                            Else
                                                                Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "No se creo transaccion en el SQLCommand para correo 2, IdDiario: " & sIDDiarioNotifi)
                                                            End If

                                                        Catch ex As Exception
                                                            Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado()", "No se inserto transaccion diario para correo 2" & sIDDiarioNotifi)
                                                        End Try

                                                    End If
                                                Else
                                                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Error en creación de notificación para correo 2")
                                                End If
                                            End If
                                        Else
                                            Trace.we7Trace.GetInstance.escribir(1, "cambiarEstado()", "Configuracion incorrecta para correo 2, " &
                                                                               "IdSolicitud: " & NumeroProceso &
                                                                               " Datos (CodXslPDF = " & sCodXslPDF & ", sCodXslCMensaje = " & sCodXslCMensaje & ", Clave = " & sClave & " )")
                                        End If
                                    End If
                                End If
                            End If

                            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Crear notificación cambio de estado fin")
                        End If

                    End If

                    ' Both the normal end and the notification Catch below commit an owned
                    ' transaction. Only the liError branch and the outer Catch roll back.
                    If bCrearTrans Then
                        oCmdEjecutar.Transaction.Commit()
                        loSql.closeConnection()
                    End If

                Catch ex As Exception
                    If bCrearTrans Then
                        oCmdEjecutar.Transaction.Commit()
                        loSql.closeConnection()
                    End If

                    'Aqui no se debe hacer el retorno, porque el rollback se hace en la funcion Ejecutar Estado
                    'Por lo tanto existe el podemos controlar mas aca que si falla el envio del correo no se haga el rollback del proceso completo
                    'Por lo tanto, aca dejamos entreveer que el error viene acá y no en el manejo del cambio de estado

                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Error inesperado insertar diario (Notificaciones), Error: " & ex.Message)
                End Try

            Else

                If bCrearTrans Then
                    oCmdEjecutar.Transaction.Rollback()
                    loSql.closeConnection()
                End If

                If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 10 = Error en la Transaccion - RollBack")
                liRetorno = 10
            End If
        Catch ex As Exception

            ' Reached by exceptions raised before the notification part. Examples are a failing
            ' updProceso, a NULL state in a TProcesos row, or an IdDiario that Integer.Parse
            ' cannot read. An owned transaction is rolled back here; with a caller's command
            ' nothing is undone in this method.
            If bCrearTrans Then
                oCmdEjecutar.Transaction.Rollback()
                loSql.closeConnection()
            End If

            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio Error No. 9 = Error Inesperado: " & ex.Message)
            liRetorno = 9
        End Try

        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "cambiarEstado", "Salio OK")
        Return liRetorno
    End Function

    ''' <summary>
    ''' Turns the request record into one XML document for notifications. The Solidarios and
    ''' VerificacionT attributes, which hold XML as text, become child elements, the persons go
    ''' under Personas, and an ORIGEN block adds Empresa, Representante, Comercial and UActivo. An
    ''' error answer from empresa_SolicitudID is returned unchanged. The finished content is
    ''' reloaded from InnerXml into a new XmlDocument.
    ''' </summary>
    Public Function getXmlSolicitud(ByVal isSolicitud As String, ByVal isIdkatios As String, ByVal isUsuarioActivo As String, Optional ByVal sTipoEntidad As String = "") As XmlDocument
        Dim docOrigen As New XmlDocument
        Dim lsXmlo As String
        Dim docXmlo As XmlElement
        Dim lsIdUn As String
        Dim xNodo As Xml.XmlNode

        docXmlo = empresa_SolicitudID(isIdkatios, isSolicitud, sTipoEntidad)
        ' The returned element is serialised and parsed again, so docOrigen has its own nodes that
        ' the steps below can edit.
        docOrigen.LoadXml(docXmlo.OuterXml)

        ' Error answers are recognised as a RESPUESTA element holding ERROR, such as the one
        ' empresa_SolicitudID builds for an unknown company.
        If Not docOrigen.DocumentElement.SelectSingleNode("//RESPUESTA") Is Nothing AndAlso _
            Not docOrigen.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
            Return docOrigen
        Else
            Dim xmlDocPer As Xml.XmlDocument = New Xml.XmlDocument
            Dim xmlDocSoli As Xml.XmlDocument = New Xml.XmlDocument
            Dim xmlDocVeri As Xml.XmlDocument = New Xml.XmlDocument
            Dim xmlDocAdic As Xml.XmlDocument = New Xml.XmlDocument

            xmlDocPer.LoadXml("<Personas>" & empresa_get_PersonaxSol(isSolicitud, isIdkatios).OuterXml & "</Personas>")
            ' Solidarios holds a sequence of elements as text, so it is wrapped in XMLSolidarios
            ' to give it a single root. VerificacionT is loaded as it is and must already be one
            ' well-formed element. If either attribute is missing, GetNamedItem returns Nothing
            ' and .Value throws.
            xmlDocSoli.LoadXml("<XMLSolidarios>" & docOrigen.DocumentElement.Attributes.GetNamedItem("Solidarios").Value & "</XMLSolidarios>")
            xmlDocVeri.LoadXml(docOrigen.DocumentElement.Attributes.GetNamedItem("VerificacionT").Value)

            ' The text attributes are removed so their XML is not carried twice. Adicionales and
            ' TRXHistorico are dropped without being copied.
            docOrigen.DocumentElement.Attributes.Remove(docOrigen.DocumentElement.Attributes.GetNamedItem("Solidarios"))
            docOrigen.DocumentElement.Attributes.Remove(docOrigen.DocumentElement.Attributes.GetNamedItem("Adicionales"))
            docOrigen.DocumentElement.Attributes.Remove(docOrigen.DocumentElement.Attributes.GetNamedItem("VerificacionT"))
            docOrigen.DocumentElement.Attributes.Remove(docOrigen.DocumentElement.Attributes.GetNamedItem("TRXHistorico"))


            ' ImportNode is needed because these nodes belong to other XmlDocument instances, and
            ' AppendChild rejects nodes owned by another document.
            docOrigen.DocumentElement.AppendChild(docOrigen.ImportNode(xmlDocSoli.DocumentElement.CloneNode(True), True))
            docOrigen.DocumentElement.AppendChild(docOrigen.ImportNode(xmlDocPer.DocumentElement.CloneNode(True), True))
            docOrigen.DocumentElement.AppendChild(docOrigen.ImportNode(xmlDocVeri.DocumentElement.CloneNode(True), True))

            xNodo = docOrigen.CreateElement("Site")
            xNodo.InnerText = ""
            docOrigen.DocumentElement.AppendChild(xNodo)

            xNodo = docOrigen.CreateElement("Carpeta")
            xNodo.InnerText = isIdkatios
            docOrigen.DocumentElement.AppendChild(xNodo)

            xNodo = docOrigen.CreateElement("FREP")
            xNodo.InnerText = Format(Now(), "yyyy/MM/dd HH:mmm:ss")
            docOrigen.DocumentElement.AppendChild(xNodo)

            Dim xmlConfig As New XmlDocument

            xmlConfig.LoadXml(empresa_Configuracion(isIdkatios).OuterXml)

            Dim IdUActivo As String = String.Empty
            Dim lsIdEm As String = String.Empty

            ' The company and representative ids come from the IUEmpresa and IURepresentante
            ' attributes of the configuration root's first child. A missing attribute leaves the
            ' id empty, and the lookup then runs with "3-" or "1-" alone.
            If Not xmlConfig.DocumentElement.ChildNodes(0).Attributes("IURepresentante") Is Nothing Then
                IdUActivo = Trim(xmlConfig.DocumentElement.ChildNodes(0).Attributes("IURepresentante").InnerText)
            End If

            If Not xmlConfig.DocumentElement.ChildNodes(0).Attributes("IUEmpresa") Is Nothing Then
                lsIdEm = Trim(xmlConfig.DocumentElement.ChildNodes(0).Attributes("IUEmpresa").InnerText)
            End If

            Dim nodoOrigen As String
            nodoOrigen = ""

            'Empresa
            Dim oEmpresa As New PrisaDex.PJuridica
            ' The "3-" prefix marks a juridical id and "1-" a natural one. This matches the type-3
            ' check in empresa_getPersonaNGeneral and the Comercial branch below.
            oEmpresa = empresa_getPersonaJGeneral("3-" & lsIdEm, isIdkatios, False)

            nodoOrigen = nodoOrigen & "<ORIGEN>"

            nodoOrigen = nodoOrigen & "<Empresa>"
            nodoOrigen = nodoOrigen & "<IdUsuario>" & isIdkatios & "</IdUsuario>"
            nodoOrigen = nodoOrigen & "<Nombre>" & Trim(oEmpresa.Nombre) & "</Nombre>"
            nodoOrigen = nodoOrigen & "<Documento>" & Trim(lsIdEm) & "</Documento>"
            nodoOrigen = nodoOrigen & "<DocTipo>" & Trim(oEmpresa.TipoDoc) & "</DocTipo>"
            nodoOrigen = nodoOrigen & "<DocCiudad>" & Trim(oEmpresa.DDocDane) & "</DocCiudad>"
            nodoOrigen = nodoOrigen & "<CELULAR>" & Trim(oEmpresa.Celular) & "</CELULAR>"
            nodoOrigen = nodoOrigen & "</Empresa>"

            'Representante
            Dim oPersona As New PrisaDex.PNatural
            oPersona = empresa_getPersonaNGeneral("1-" & IdUActivo, isIdkatios, False)

            nodoOrigen = nodoOrigen & "<Representante>"
            nodoOrigen = nodoOrigen & "<IdUsuario>" & IdUActivo & "</IdUsuario>"
            nodoOrigen = nodoOrigen & "<Nombre>" & Trim(oPersona.Nombre) & "</Nombre>"
            nodoOrigen = nodoOrigen & "<Documento>" & Trim(IdUActivo) & "</Documento>"
            nodoOrigen = nodoOrigen & "<DocTipo>" & Trim(oPersona.TipoDoc) & "</DocTipo>"
            nodoOrigen = nodoOrigen & "<DocCiudad>" & Trim(oPersona.DDocDane) & "</DocCiudad>"
            nodoOrigen = nodoOrigen & "<CELULAR>" & Trim(oPersona.Celular) & "</CELULAR>"
            nodoOrigen = nodoOrigen & "</Representante>"

            'Comercial
            If Not docOrigen.DocumentElement.Attributes.GetNamedItem("Comercial") Is Nothing AndAlso docOrigen.DocumentElement.Attributes.GetNamedItem("Comercial").Value <> String.Empty Then
                Dim IdUComercial As String
                IdUComercial = docOrigen.DocumentElement.Attributes.GetNamedItem("Comercial").Value

                ' Comercial has the form type-number. A type starting with 3 is looked up as
                ' juridical and anything else as natural, and only the number part is written to
                ' IdUsuario and Documento. For example, "3-100" gives a juridical lookup with
                ' Documento 100. A value without "-" makes GetValue(1) throw
                ' IndexOutOfRangeException.
                If Not IdUComercial.Split("-")(0).ToString().StartsWith("3") Then
                    ' Es una persona Natural
                    Dim oComercial As New PrisaDex.PNatural
                    oComercial = empresa_getPersonaNGeneral(IdUComercial, isIdkatios, False)

                    nodoOrigen = nodoOrigen & "<Comercial>"
                    nodoOrigen = nodoOrigen & "<IdUsuario>" & IdUComercial.Split("-").GetValue(1) & "</IdUsuario>"
                    nodoOrigen = nodoOrigen & "<Nombre>" & Trim(oComercial.Nombre) & "</Nombre>"
                    nodoOrigen = nodoOrigen & "<Documento>" & Trim(IdUComercial.Split("-").GetValue(1)) & "</Documento>"
                    nodoOrigen = nodoOrigen & "<DocTipo>" & Trim(oComercial.TipoDoc) & "</DocTipo>"
                    nodoOrigen = nodoOrigen & "<DocCiudad>" & Trim(oComercial.DDocDane) & "</DocCiudad>"
                    nodoOrigen = nodoOrigen & "<CELULAR>" & Trim(oComercial.Celular) & "</CELULAR>"
                    nodoOrigen = nodoOrigen & "<Email>" & Trim(oComercial.Email) & "</Email>"
                    nodoOrigen = nodoOrigen & "</Comercial>"

                Else
                    ' Es una persona juridica
                    Dim oComercial As New PrisaDex.PJuridica
                    oComercial = empresa_getPersonaJGeneral(IdUComercial, isIdkatios, False)

                    nodoOrigen = nodoOrigen & "<Comercial>"
                    nodoOrigen = nodoOrigen & "<IdUsuario>" & IdUComercial.Split("-").GetValue(1) & "</IdUsuario>"
                    nodoOrigen = nodoOrigen & "<Nombre>" & Trim(oComercial.Nombre) & "</Nombre>"
                    nodoOrigen = nodoOrigen & "<Documento>" & Trim(IdUComercial.Split("-").GetValue(1)) & "</Documento>"
                    nodoOrigen = nodoOrigen & "<DocTipo>" & Trim(oComercial.TipoDoc) & "</DocTipo>"
                    nodoOrigen = nodoOrigen & "<DocCiudad>" & Trim(oComercial.DDocDane) & "</DocCiudad>"
                    nodoOrigen = nodoOrigen & "<CELULAR>" & Trim(oComercial.Celular) & "</CELULAR>"
                    nodoOrigen = nodoOrigen & "<Email>" & Trim(oComercial.Email) & "</Email>"
                    nodoOrigen = nodoOrigen & "</Comercial>"

                End If
            End If


            'Usuario Cargue
            Dim oUCargue As New PrisaDex.PNatural
            oUCargue = empresa_getPersonaNGeneral("1-" & isUsuarioActivo, isIdkatios, False)

            ' UActivo is left out when no person is found for the current user. The other blocks
            ' read their person objects without this check.
            If Not oUCargue Is Nothing Then

                nodoOrigen = nodoOrigen & "<UActivo>"
                nodoOrigen = nodoOrigen & "<IdUsuario>" & isUsuarioActivo & "</IdUsuario>"
                nodoOrigen = nodoOrigen & "<Nombre>" & Trim(oUCargue.Nombre) & "</Nombre>"
                nodoOrigen = nodoOrigen & "<Documento>" & Trim(isUsuarioActivo) & "</Documento>"
                nodoOrigen = nodoOrigen & "<DocTipo>" & Trim(oUCargue.TipoDoc) & "</DocTipo>"
                nodoOrigen = nodoOrigen & "<DocCiudad>" & Trim(oUCargue.DDocDane) & "</DocCiudad>"
                nodoOrigen = nodoOrigen & "<CELULAR>" & Trim(oUCargue.Celular) & "</CELULAR>"
                nodoOrigen = nodoOrigen & "</UActivo>"
            End If
            nodoOrigen = nodoOrigen & "</ORIGEN>"
            ' Person fields are concatenated into nodoOrigen without XML escaping. A name
            ' containing & or < makes this LoadXml throw.
            xmlDocAdic.LoadXml(nodoOrigen)
            docOrigen.DocumentElement.AppendChild(docOrigen.ImportNode(xmlDocAdic.DocumentElement.CloneNode(True), True))

            Dim xmlDocFinal As New Xml.XmlDocument
            xmlDocFinal.LoadXml(docOrigen.InnerXml)
            Return xmlDocFinal
        End If
    End Function

    ''' <summary>
    ''' Returns a natural person for an id of the form type-number. Type-3 ids such as "3-100" never
    ''' reach the data layer; a placeholder named PERSONA JURIDICA is returned instead. Otherwise
    ''' isConsulta selects which FRNKatios lookup runs. Its Persona result is narrowed to PNatural
    ''' by an implicit conversion, which throws InvalidCastException if the object is another
    ''' Persona type.
    ''' </summary>
    Public Function empresa_getPersonaNGeneral(ByVal isIdUsuario As String, _
                                               ByVal isIdKatios As String, _
                                               ByVal isConsulta As Boolean) As PrisaDex.PNatural


        Dim obDatosN As PrisaDex.PNatural
        Dim obDatos As PrisaDex.Persona
        Dim oFrn As New FRNKatios(isIdKatios)

        If isIdUsuario.Trim.Split("-").Count = 2 AndAlso (isIdUsuario.Trim.Split("-")(0) = "3") Then
            obDatosN = New PrisaDex.PNatural
            obDatosN.PERNombres = "PERSONA"
            obDatosN.PERApellidos = "JURIDICA"
            Return obDatosN
        End If

        If isConsulta Then
            obDatos = oFrn.empresa_getPersonaNGeneral(isIdUsuario, isIdKatios)
        Else
            obDatos = oFrn.empresa_get_PersonaxIDN(isIdUsuario, isIdKatios)
        End If
        Return obDatos
    End Function

    ''' <summary>
    ''' getXmlSolicitud passes a solicitud id into the parameter named isIdUsuario. The answer is
    ''' copied into a new document, and that document's root is returned.
    ''' </summary>
    Public Function empresa_get_PersonaxSol(ByVal isIdUsuario As String, _
                                                      ByVal isIdKatios As String) As Xml.XmlElement

        Dim oFrn As New FRNKatios(isIdKatios)
        Dim lsXml As New Xml.XmlDocument

        lsXml.LoadXml(oFrn.empresa_get_PersonaxSol(isIdUsuario, isIdKatios).OuterXml)

        Return lsXml.DocumentElement
    End Function

    ''' <summary>
    ''' When the FRNKatios instance has an empty Idkatios, this returns an error answer with ERROR 1
    ''' instead of performing the lookup; getXmlSolicitud checks for that answer.
    ''' </summary>
    Public Function empresa_SolicitudID(ByVal isIdKatios As String, ByVal isSolicitud As String, Optional ByVal sTipoEntidad As String = "") As Xml.XmlElement

        Dim oFrn As New FRNKatios(isIdKatios)
        Dim xmlRet As New Xml.XmlDocument

        If Not oFrn.Idkatios = "" Then
            xmlRet.LoadXml(oFrn.empresa_SolicitudID(isSolicitud, sTipoEntidad).OuterXml)
        Else
            xmlRet.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
        End If
        Return xmlRet.DocumentElement

    End Function

    ''' <summary>
    ''' Works like empresa_getPersonaNGeneral but without the type-3 shortcut. isConsulta picks the
    ''' lookup, and the Persona result is narrowed to PJuridica implicitly.
    ''' </summary>
    Public Function empresa_getPersonaJGeneral(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As PrisaDex.PJuridica

        Dim oFrn As New FRNKatios(isIdKatios)
        Dim oRet As PrisaDex.Persona
        If isConsulta Then
            oRet = oFrn.empresa_getPersonaJGeneral(isIdUsuario, isIdKatios)
        Else
            oRet = oFrn.empresa_get_PersonaxIDJ(isIdUsuario, isIdKatios)
        End If

        Return oRet
    End Function

    ''' <summary>
    ''' Returns the root of empresa_Configuracionv2's answer. getXmlSolicitud reads the attributes
    ''' of that root's first child.
    ''' </summary>
    Public Function empresa_Configuracion(ByVal isIdKatios As String) As Xml.XmlElement

        Dim xmlDocumento As New Xml.XmlDocument
        Dim xmlTprocesos As New Xml.XmlDocument
        Dim oFrn As FRNKatios = New FRNKatios(isIdKatios)

        xmlDocumento.LoadXml(oFrn.empresa_Configuracionv2().OuterXml)
        Return xmlDocumento.DocumentElement
    End Function

    ''' <summary>
    ''' Reads the Notifica flag of the transition's TMatrizProceso row for one process type, with
    ''' NULL treated as 0. It returns True only when the value converts to True. A database error
    ''' gives False, and so does any exception, including a value that CBool cannot convert.
    ''' </summary>
    Public Function VerificaNotificacionMatrizProceso(idKatios As String,
                                          EstadoAnt As String,
                                          SubEstadoAnt As String,
                                          Estado As String,
                                          SubEstado As String,
                                          sIdProceso As String,
                                          Optional ByVal bTrace As Boolean = False,
                                          Optional ByVal oCmdEjecutar As Data.SqlClient.SqlCommand = Nothing) As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String = ""
        Dim bCrearTrans As Boolean = False
        Dim bRETorno As Boolean = False
        loSql = New GSQL(gsConexion)

        Try

            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "VerificaNotificacionMatrizProceso", "Entro")

            If oCmdEjecutar Is Nothing Then
                oCmdEjecutar = loSql.crearTransaccion(liError, lsError)
                bCrearTrans = True
            End If

            If oCmdEjecutar Is Nothing Then loSql.closeConnection()

            Dim sSQL As String = ""
            Dim sResult As String

            sSQL = "SELECT ISNULL(Notifica, 0) Notifica " & _
                    "FROM TMatrizProceso WITH(NOLOCK) " & _
                        "WHERE IDKatios = '" & fnSql(idKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(sIdProceso) & "' AND " & _
                        "EstOrigen = '" & fnSql(EstadoAnt) & "' AND " & _
                        "SubEstadoOri = '" & fnSql(SubEstadoAnt) & "' AND " & _
                        "EstDestino = '" & fnSql(Estado) & "' AND " & _
                        "SubEstadoDes = '" & fnSql(SubEstado) & "'"

            ' This sql_SeleccionValor overload runs on the given command, so the read takes part
            ' in the caller's transaction.
            sResult = loSql.sql_SeleccionValor(sSQL, oCmdEjecutar, liError, lsError)

            If liError = 0 Then
                ' Notifica 1 converts to True; 0, also the ISNULL fallback, converts to False.
                If CBool(sResult) = True Then
                    'Se encontró el proceso en la tabla de Matriz con notificar = 1
                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "VerificaNotificacionMatrizProceso", "Salio OK")
                    bRETorno = True
                Else
                    'No se encontró el proceso en la tabla de Matriz con notificar = 0
                    If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "VerificaNotificacionMatrizProceso", "Salio No hay registros")
                    bRETorno = False
                End If
            Else
                If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "VerificaNotificacionMatrizProceso", "Salio Error en Transaccion: " & lsError)
                bRETorno = False
            End If

        Catch ex As Exception

            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "VerificaNotificacionMatrizProceso", "Salio excepcion en Transaccion: " & lsError)
            bRETorno = False

        End Try

        Return bRETorno

    End Function

    ''' <summary>
    ''' The overload cambiarEstado uses to create a process. It performs the same insert as the
    ''' seven-argument version, plus CodCtivo, FTerminado and, when given, the assignee. FTerminado
    ''' is GETDATE() when sEstadoGeneral is TERMINADO in any case or padding, and NULL otherwise;
    ''' ValidacionMatrizProceso sets TERMINADO for a state with no outgoing transition.
    ''' </summary>
    Private Function CrearProceso(ByVal oCmdEjecutar As Data.SqlClient.SqlCommand, _
                                ByVal IdKatios As String, _
                                ByVal IdProceso As String, _
                                ByVal NumeroProceso As String, _
                                ByVal Estado As String, _
                                ByVal SubEstado As String, _
                                ByVal sEstadoGeneral As String, _
                                Optional ByVal bTrace As Boolean = True, _
                                Optional ByVal isCodCtivo As Double = 0, _
                                Optional ByVal TDoc As String = "", _
                                Optional ByVal NDoc As String = "") As Boolean


        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim ltAhora As DateTime
        Dim sFechaTerminado As String

        loSql = New GSQL(gsConexion)
        lsError = ""
        lsSql = ""

        ltAhora = DateTime.Now

        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "CrearProceso", "Entro")

        sFechaTerminado = " NULL "
        If Not sEstadoGeneral Is Nothing AndAlso sEstadoGeneral.Trim.ToUpper.Equals("TERMINADO") Then
            sFechaTerminado = " GETDATE() "
        End If

        ' The TDoc and NDoc columns are omitted only when both are non-Nothing and blank. If just
        ' one is blank, both columns are still written, the blank one as ''. isCodCtivo is
        ' concatenated using the current culture's number format, so 2 becomes '2'.
        If Not TDoc Is Nothing AndAlso Not NDoc Is Nothing AndAlso TDoc.Trim.Equals(String.Empty) AndAlso NDoc.Trim.Equals(String.Empty) Then
            lsSql = "set language us_english INSERT INTO TProcesos (IDKatios,IDProceso,Ctivo,CodCtivo,Estado,SubEstado,FechaHoraCreacion,FechaHoraEstado,PRPrioridad, EstadoGeneral, FTerminado) "
            lsSql = lsSql & " values ('" & fnSql(IdKatios) & "','" & fnSql(IdProceso) & "','" & fnSql(NumeroProceso) & "','" & isCodCtivo & "','" & fnSql(Estado) & "','" & fnSql(SubEstado) & "','" & _
                    Format(ltAhora, "yyyy/MM/dd HH:mm:ss") & "','" & Format(ltAhora, "yyyy/MM/dd HH:mm:ss") & "',3, '" & fnSql(sEstadoGeneral) & "'," & sFechaTerminado & ")"

        Else
            lsSql = "set language us_english INSERT INTO TProcesos (IDKatios,IDProceso,Ctivo,CodCtivo,Estado,SubEstado,FechaHoraCreacion,FechaHoraEstado,PRPrioridad, EstadoGeneral, FTerminado, TDoc, NDoc) "
            lsSql = lsSql & " values ('" & fnSql(IdKatios) & "','" & fnSql(IdProceso) & "','" & fnSql(NumeroProceso) & "','" & isCodCtivo & "','" & fnSql(Estado) & "','" & fnSql(SubEstado) & "','" & _
                    Format(ltAhora, "yyyy/MM/dd HH:mm:ss") & "','" & Format(ltAhora, "yyyy/MM/dd HH:mm:ss") & "',3, '" & fnSql(sEstadoGeneral) & "'," & sFechaTerminado & ",'" & fnSql(TDoc) & "','" & fnSql(NDoc) & "')"
        End If

        Return loSql.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, liError, lsError)
    End Function

    ''' <summary>
    ''' Confirms the transition for one process type and reports two more facts through its ByRef
    ''' parameters. bRETUsuario becomes True when the row's RETUsuario reads TRUE, and
    ''' sEstadoGeneral becomes TERMINADO when the destination has no outgoing row. For example, if
    ''' A/A1→B/B1 exists but no row starts at B/B1, the later writes stamp FTerminado. Only a
    ''' transaction opened here is committed or rolled back.
    ''' </summary>
    Function ValidacionMatrizProceso(idKatios As String,
                                     EstadoAnt As String,
                                     SubEstadoAnt As String,
                                     Estado As String,
                                     SubEstado As String,
                                     sIdProceso As String,
                                     Optional ByVal bTrace As Boolean = True,
                                     Optional ByRef sEstadoGeneral As String = "",
                                     Optional ByRef bRETUsuario As Boolean = False,
                                     Optional ByVal oCmdEjecutar As Data.SqlClient.SqlCommand = Nothing) As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String = ""
        Dim loData, loData1 As New DataSet
        Dim sEstDestino As String
        Dim sSubEstDestino As String
        Dim bCrearTrans As Boolean = False

        loSql = New GSQL(gsConexion)

        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Entro")

        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = loSql.crearTransaccion(liError, lsError)
            bCrearTrans = True
        End If

        If oCmdEjecutar Is Nothing Then loSql.closeConnection()

        oCmdEjecutar.CommandText = "SELECT * FROM TMatrizProceso WITH(NOLOCK) WHERE " & _
                                    "IDKatios = '" & fnSql(idKatios) & "' AND " & _
                                    "IDProceso = '" & fnSql(sIdProceso) & "' AND " & _
                                    "EstOrigen = '" & fnSql(EstadoAnt) & "' AND " & _
                                    "SubEstadoOri = '" & fnSql(SubEstadoAnt) & "' AND " & _
                                    "EstDestino = '" & fnSql(Estado) & "' AND " & _
                                    "SubEstadoDes = '" & fnSql(SubEstado) & "'"

        loData = loSql.sql_SeleccionRegistrosDataSet(oCmdEjecutar, liError, lsError)

        If liError = 0 Then
        Else
            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Salio Error en Transaccion - RollBack")
            ' The rollback and close run only when the transaction was opened here. A caller's
            ' transaction is left to the caller.
            If bCrearTrans Then
                oCmdEjecutar.Transaction.Rollback()
                loSql.closeConnection()
            End If
            ' A failed first query returns False right away, leaving sEstadoGeneral and
            ' bRETUsuario unchanged.
            Return False
        End If

        If loData.Tables(0).Rows.Count > 0 Then

            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Salio OK Registros = [" & loData.Tables(0).Rows.Count & "]")

            sEstDestino = loData.Tables(0).Rows(0).Item("EstDestino")
            sSubEstDestino = loData.Tables(0).Rows(0).Item("SubEstadoDes")

            Dim sRetUsuario As String
            ' A NULL RETUsuario counts as FALSE. bRETUsuario is only ever set to True here and
            ' never reset, so a True passed in by the caller stays True.
            If Not DBNull.Value.Equals(loData.Tables(0).Rows(0).Item("RETUsuario")) Then
                sRetUsuario = loData.Tables(0).Rows(0).Item("RETUsuario")
            Else
                sRetUsuario = "FALSE"
            End If

            If sRetUsuario.Trim().ToString().ToUpper().Equals("TRUE") Then
                bRETUsuario = True
            End If

            ' Transitions leaving the destination are looked up on the same command, and zero rows
            ' marks the end of the process. This query's liError decides the commit or rollback
            ' below.
            oCmdEjecutar.CommandText = "SELECT * FROM TMatrizProceso WHERE " & _
                                        "IDKatios = '" & fnSql(idKatios) & "' AND " & _
                                        "IDProceso = '" & fnSql(sIdProceso) & "' AND " & _
                                        "EstOrigen = '" & fnSql(sEstDestino) & "' AND " & _
                                        "SubEstadoOri = '" & fnSql(sSubEstDestino) & "' "
            loData1 = loSql.sql_SeleccionRegistrosDataSet(oCmdEjecutar, liError, lsError)

            If loData1.Tables(0).Rows.Count = 0 Then
                sEstadoGeneral = "TERMINADO"
            End If

        Else
            ' With no matching row the transition is not allowed. An owned transaction is
            ' committed, since nothing was written, and False is returned without touching the
            ' ByRef parameters.
            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Salio OK Registros = [" & loData.Tables(0).Rows.Count & "]")
            If bCrearTrans Then
                oCmdEjecutar.Transaction.Commit()
                loSql.closeConnection()
            End If
            Return False
        End If

        If liError = 0 Then
            If bCrearTrans Then
                oCmdEjecutar.Transaction.Commit()
                loSql.closeConnection()
            End If

            Return True
        Else
            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "ValidacionMatrizProceso", "Salio Error en Transaccion - RollBack")
            If bCrearTrans Then
                oCmdEjecutar.Transaction.Rollback()
                loSql.closeConnection()
            End If

            Return False
        End If

    End Function

    ''' <summary>
    ''' The overload cambiarEstado calls. It opens the same history row as the eleven-argument
    ''' version, plus CodCtivo from the caller's Double, so detail rows for different '*' suffixes
    ''' of one Ctivo stay apart.
    ''' </summary>
    Public Function InsertDetalleProceso(ByVal oCmdEjecutar As Data.SqlClient.SqlCommand,
                                  ByVal IdKatios As String,
                                  ByVal IdProceso As String,
                                  ByVal NumeroProceso As String,
                                  ByVal Estado As String,
                                  ByVal SubEstado As String,
                                  ByVal EstadoAnt As String,
                                  ByVal SubEstadoAnt As String,
                                  Optional ByVal TDoc As String = "",
                                  Optional ByVal NDoc As String = "",
                                  Optional ByVal IdDiario As String = "",
                                  Optional ByVal bTrace As Boolean = True,
                                  Optional ByVal isCodCtivo As Double = 0
                                  ) As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim ltAhora As DateTime

        loSql = New GSQL(gsConexion)
        lsError = ""
        lsSql = ""

        ltAhora = DateTime.Now

        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "InsertDetalleProceso", "Entro")

        If IdDiario = "" Then
            IdDiario = "0"
        End If

        lsSql = "INSERT INTO TDetalleProcesos (IDKatios,IDProceso,CTivo,CodCtivo,Estado,SubEstado,EstadoPre,SubEstadoPre,FechaHoraIni,FechaHoraFin,TDoc,NDoc,IDDiario) VALUES"

        lsSql = lsSql & "('" & fnSql(IdKatios) & "','" & fnSql(IdProceso) & "','" & fnSql(NumeroProceso) & _
                    "','" & isCodCtivo & "','" & fnSql(Estado) & "','" & fnSql(SubEstado) & "','" & fnSql(EstadoAnt) & "','" & fnSql(SubEstadoAnt) & "','" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "',NULL,'" & fnSql(TDoc) & "','" & fnSql(NDoc) & "','" & Integer.Parse(IdDiario) & "')"

        Return loSql.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, liError, lsError)

    End Function

    ''' <summary>
    ''' Logs an assignment in asignaciones on the caller's command; cambiarEstado calls it when the
    ''' state does not change. The Estado column receives SubEstado. IdDiario follows the same
    ''' empty-to-0 and Integer.Parse rules as InsertDetalleProceso.
    ''' </summary>
    Public Function addAsignacion(ByVal oCmdEjecutar As Data.SqlClient.SqlCommand,
                                  ByVal IdKatios As String,
                                  ByVal IdProceso As String,
                                  ByVal NumeroProceso As String,
                                  ByVal Estado As String,
                                  ByVal SubEstado As String,
                                  ByVal TDoc As String,
                                  ByVal NDoc As String,
                                  Optional ByVal IdDiario As String = ""
                                  )

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim ltAhora As DateTime

        loSql = New GSQL(gsConexion)
        lsError = ""
        lsSql = ""

        ltAhora = DateTime.Now

        If IdDiario = "" Then
            IdDiario = "0"
        End If

        lsSql = "INSERT INTO asignaciones (IDKatios,IDProceso,CTivo,Fecha,Estado,TDoc,NDoc,IDDiario) VALUES"
        lsSql = lsSql & "('" & fnSql(IdKatios) & "','" & fnSql(IdProceso) & "','" & fnSql(NumeroProceso) & _
                    "','" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "','" & fnSql(SubEstado) & "','" & fnSql(TDoc) & "','" & fnSql(NDoc) & "','" & Integer.Parse(IdDiario) & "')"

        Return loSql.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, liError, lsError)

    End Function

    ''' <summary>
    ''' The overload cambiarEstado calls, which differs from the public one in three ways. It
    ''' matches TProcesos on CodCtivo as well. Each batch that writes dates starts with SET
    ''' DATEFORMAT ymd, so the yyyy/MM/dd literals are read as year, month, day. A failed batch
    ''' throws instead of returning False, which makes cambiarEstado end with code 9.
    ''' </summary>
    Private Function updProceso(ByVal oCmdEjecutar As Data.SqlClient.SqlCommand,
                               ByVal Operacion As Integer,
                               ByVal IdKatios As String,
                               ByVal IdProceso As String,
                               ByVal NumeroProceso As String,
                               ByVal Estado As String,
                               ByVal SubEstado As String,
                               ByVal EstadoAnt As String,
                               ByVal SubEstadoAnt As String,
                               ByVal sEstadoGeneral As String,
                               Optional ByVal TDoc As String = "",
                               Optional ByVal NDoc As String = "",
                               Optional ByVal bTrace As Boolean = True,
                               Optional ByVal isCodCtivo As Double = 0,
                               Optional ByVal bRETUsuario As Boolean = False) As Boolean

        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim loData As New DataSet
        Dim lsSql As String
        Dim ltAhora As DateTime
        Dim sFechaTerminado As String

        loSql = New GSQL(gsConexion)
        lsError = ""
        lsSql = ""

        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "updProceso", "Entro")

        Select Case Operacion
            Case AsignarUsuario
                lsSql = "set dateformat ymd; UPDATE TProcesos SET " & _
                        "TDoc = '" & fnSql(TDoc) & "'," & _
                        "NDoc = '" & fnSql(NDoc) & "', " & _
                        "FechaHoraUsuario = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "', " & _
                        "EnUso = '0' " & _
                        "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                        "CodCtivo = '" & isCodCtivo & "' "

                ' This detail-row update does not filter on CodCtivo. It reaches the open row of
                ' every suffix that shares this Ctivo and state.
                lsSql = lsSql & "; UPDATE TDetalleProcesos set " & _
                        "TDoc = '" & fnSql(TDoc) & "'," & _
                        "NDoc = '" & fnSql(NDoc) & "' " & _
                        "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "' " & _
                        " AND FechaHoraFin IS NULL AND Estado = '" & fnSql(Estado) & "' AND SubEstado = '" & fnSql(SubEstado) & "'"


            Case CambiaEstado

                ' FTerminado is rewritten on every transition: GETDATE() when the new
                ' EstadoGeneral is TERMINADO, otherwise NULL, so leaving a terminal state clears
                ' it.
                sFechaTerminado = " NULL "
                If Not sEstadoGeneral Is Nothing AndAlso sEstadoGeneral.Trim.ToUpper.Equals("TERMINADO") Then
                    sFechaTerminado = " GETDATE() "
                End If

                Dim iRetorno As Integer
                If TDoc = String.Empty OrElse NDoc = String.Empty Then
                    iRetorno = 0
                Else
                    iRetorno = 1
                End If

                If iRetorno = 1 Then


                    ' With bRETUsuario, TDoc and NDoc are left out, so the assignee already stored
                    ' on the process is kept even though a complete pair was supplied. The pair
                    ' still reaches TDetalleProcesos through InsertDetalleProceso.
                    If bRETUsuario Then
                        lsSql = "set dateformat ymd; UPDATE TProcesos SET " & _
                               "FTerminado = " & sFechaTerminado & ", " & _
                               "EstadoGeneral = '" & fnSql(sEstadoGeneral) & "', " & _
                               "Estado = '" & fnSql(Estado) & "'," & _
                               "SubEstado = '" & fnSql(SubEstado) & "', " & _
                               "FechaHoraEstado = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "', " & _
                               "FechaHoraUsuario = NULL, " & _
                               "EnUso = '0' " & _
                               "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                               "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                               "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                               "CodCtivo = '" & isCodCtivo & "'"
                    Else
                        lsSql = "set dateformat ymd; UPDATE TProcesos SET " & _
                               "FTerminado = " & sFechaTerminado & ", " & _
                               "EstadoGeneral = '" & fnSql(sEstadoGeneral) & "', " & _
                               "Estado = '" & fnSql(Estado) & "'," & _
                               "SubEstado = '" & fnSql(SubEstado) & "'," & _
                               "TDoc = '" & fnSql(TDoc) & "'," & _
                               "NDoc = '" & fnSql(NDoc) & "', " & _
                               "FechaHoraEstado = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "', " & _
                               "FechaHoraUsuario = NULL, " & _
                               "EnUso = '0' " & _
                               "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                               "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                               "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                               "CodCtivo = '" & isCodCtivo & "'"
                    End If

                    lsSql = lsSql & "; UPDATE TDetalleProcesos SET " & _
                            "FechaHoraFin = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "' " & _
                            "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                            "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                            "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                            "CodCtivo = '" & isCodCtivo & "' AND " & _
                            "FechaHoraFin IS NULL AND " & _
                            "Estado = '" & fnSql(EstadoAnt) & "' AND " & _
                            "SubEstado = '" & fnSql(SubEstadoAnt) & "'"
                Else

                    ' When either document part is empty, the assignee on TProcesos is cleared to
                    ' NULL even if bRETUsuario is set.
                    lsSql = "set dateformat ymd; UPDATE TProcesos SET " & _
                            "FTerminado = " & sFechaTerminado & ", " & _
                            "EstadoGeneral = '" & fnSql(sEstadoGeneral) & "', " & _
                            "Estado = '" & fnSql(Estado) & "'," & _
                            "SubEstado = '" & fnSql(SubEstado) & "'," & _
                            "TDoc = NULL," & _
                            "NDoc = NULL, " & _
                            "FechaHoraEstado = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "', " & _
                            "FechaHoraUsuario = NULL, " & _
                            "EnUso = '0' " & _
                            "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                            "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                            "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                            "CodCtivo = '" & isCodCtivo & "' "

                    lsSql = lsSql & "; UPDATE TDetalleProcesos SET " & _
                            "FechaHoraFin = '" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "' " & _
                            "WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                            "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                            "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                            "CodCtivo = '" & isCodCtivo & "' AND " & _
                            "FechaHoraFin IS NULL AND " & _
                            "Estado = '" & fnSql(EstadoAnt) & "' AND " & _
                            "SubEstado = '" & fnSql(SubEstadoAnt) & "'"
                End If

            Case ActivaEnUso
                lsSql = "UPDATE TProcesos SET " & _
                        "EnUso = 1 WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                        "CodCtivo = '" & isCodCtivo & "' "


            Case InactivaEnUso
                lsSql = "UPDATE TProcesos SET " & _
                        "EnUso = 0 WHERE IDKatios = '" & fnSql(IdKatios) & "' AND " & _
                        "IDProceso = '" & fnSql(IdProceso) & "' AND " & _
                        "Ctivo = '" & fnSql(NumeroProceso) & "' AND " & _
                        "CodCtivo = '" & isCodCtivo & "' "

        End Select

        ' liError 241 or 242 is reported with a message about the machine's date format, which
        ' concerns the yyyy/MM/dd literals built above. Any other failure rethrows lsError.
        If Not loSql.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, liError, lsError) Then
            If liError = 241 Or liError = 242 Then
                Throw New Exception("El formato de fecha del equipo debe ser 'yyyy/MM/dd', No fue posible hacer la actualizacion del proceso")
            Else
                Throw New Exception(lsError)
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the TProcesos rows matching company, process, Ctivo and CodCtivo. cambiarEstado uses
    ''' Rows.Count to choose between creating, updating, or codes 5 and 7. With a caller's command
    ''' it only reads inside that transaction; a transaction opened here is committed or rolled back
    ''' and closed. The DataSet is returned even after an error.
    ''' </summary>
    Private Function ExisteProceso(ByVal IdKatios As String, ByVal IdProceso As String, ByVal Ctivo As String,
                                   ByVal CodCtivo As String, Optional ByVal bTrace As Boolean = True,
                                   Optional ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand = Nothing) As DataSet
        Dim loSql As GSQL
        Dim liError As Long
        Dim lsError As String
        Dim loData As New DataSet
        Dim bCrearTrans As Boolean = False

        loSql = New GSQL(gsConexion)
        lsError = ""

        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "ExisteProceso", "Entro")

        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = loSql.crearTransaccion(liError, lsError)
            bCrearTrans = True
        End If

        If oCmdEjecutar Is Nothing Then loSql.closeConnection()

        oCmdEjecutar.CommandText = "SELECT * FROM TProcesos WHERE IDKatios = '" & fnSql(IdKatios) & "' and IDProceso ='" & fnSql(IdProceso) & "' and Ctivo = '" & fnSql(Ctivo) & "' and CodCtivo = '" & fnSql(CodCtivo) & "' "

        loData = loSql.sql_SeleccionRegistrosDataSet(oCmdEjecutar, liError, lsError)

        If liError = 0 Then
            If bCrearTrans Then
                oCmdEjecutar.Transaction.Commit()
                loSql.closeConnection()
            End If
        Else
            If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "Ejecutar", "Salio Error En Transaccion - RollBack")
            If bCrearTrans Then
                oCmdEjecutar.Transaction.Rollback()
                loSql.closeConnection()
            End If
        End If

        If bTrace Then Trace.we7Trace.GetInstance.escribir(0, "ExisteProceso", "Salio OK")

        Return loData
    End Function

End Class
