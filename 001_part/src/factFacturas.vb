Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' Runs the queries and stored procedures of an invoicing database over one SqlConnection: it looks
''' up invoices, credit notes, tickets, series, products and taxes, creates invoices and credit
''' notes, and polls the outcome of electronic-invoice transactions. The constructor fills the
''' placeholders in a configured connection string and opens the connection. Each method then
''' overwrites the shared objCmd or objDA, adds parameters through agregarParametroCOM or
''' agregarParametroDA, and reads the results. Results come back as a DataSet, as a filled nested
''' class, or as a Boolean with the rows left in Data. Because these fields are shared, calls on one
''' instance must run one after another.
''' </summary>
Public Class factFacturas
    Implements IDisposable

    ''' <summary>
    ''' The single connection every method runs on. The constructor opens it, Dispose closes it, and
    ''' BuscarSeriesNC, BuscarImpuestos and the transaction-number overload of BuscarFacturaE close
    ''' and reopen it before reading.
    ''' </summary>
    Private objConn As SqlConnection
    ''' <summary>
    ''' Scratch field that agregarParametroDA and agregarParametroCOM overwrite. After any call it
    ''' holds only the last parameter built.
    ''' </summary>
    Private objParam As SqlParameter
    ''' <summary>
    ''' The command built most recently. agregarParametroCOM appends to whatever this field points
    ''' at, so a method must assign a new command here before adding its parameters, or the
    ''' parameters land on the previous command.
    ''' </summary>
    Private objCmd As SqlCommand
    ''' <summary>
    ''' Pending transaction. IniciaTransacSQL sets it, and Commit and RollBack clear it. Only
    ''' DataAdapter and DataCommand attach it to the commands they build.
    ''' </summary>
    Private SqlTransacc As SqlTransaction
    ''' <summary>
    ''' The adapter built most recently. agregarParametroDA adds parameters to its SelectCommand, so
    ''' the adapter must be created first.
    ''' </summary>
    Private objDA As SqlDataAdapter
    ''' <summary>
    ''' Result table of the last DataAdapter-based call, exposed through DtResultados. DataAdapter
    ''' swaps in a new empty table on every call.
    ''' </summary>
    Private Data As DataTable
    ''' <summary>
    ''' Catalog name given to the constructor. GetFormasPago returns it in a BD column on every row.
    ''' </summary>
    Private BD_ As String

#Region " Variables "

    ''' <summary>
    ''' GetFacturas sets this backing field to the NumFactura of the first returned row. It is left
    ''' unchanged when no row comes back.
    ''' </summary>
    Private _NumFactura As Integer
    Public Property NumFactura() As Integer
        Get
            Return _NumFactura
        End Get
        Set(ByVal Value As Integer)
            _NumFactura = Value
        End Set
    End Property

    Private _NumSerie As Integer
    Public Property NumSerie() As Integer
        Get
            Return _NumSerie
        End Get
        Set(ByVal Value As Integer)
            _NumSerie = Value
        End Set
    End Property

    ''' <summary>
    ''' EsperarRespuesta fills this and the next three values when a GeneraCFD transaction reaches a
    ''' final state. A null column becomes 0, an empty string or Date.MinValue.
    ''' </summary>
    Private _NumFacturaE As Integer
    Public Property NumFacturaE() As Integer
        Get
            Return _NumFacturaE
        End Get
        Set(ByVal Value As Integer)
            _NumFacturaE = Value
        End Set
    End Property

    Private _SerieE As String
    Public Property SerieE() As String
        Get
            Return _SerieE
        End Get
        Set(ByVal Value As String)
            _SerieE = Value
        End Set
    End Property

    Private _NombreArchivo As String
    Public Property NombreArchivo() As String
        Get
            Return _NombreArchivo
        End Get
        Set(ByVal Value As String)
            _NombreArchivo = Value
        End Set
    End Property

    Private _FechaFactura As Date
    Public Property FechaFactura() As Date
        Get
            Return _FechaFactura
        End Get
        Set(ByVal Value As Date)
            _FechaFactura = Value
        End Set
    End Property

    ''' <summary>
    ''' RealizarFactura stores the scalar returned by its stored procedure here. CancelarNotaCredito
    ''' returns its own transaction number instead of writing it here.
    ''' </summary>
    Private _NumTransaccion As Integer
    Public Property NumTransaccion() As Integer
        Get
            Return _NumTransaccion
        End Get
        Set(ByVal Value As Integer)
            _NumTransaccion = Value
        End Set
    End Property

    ''' <summary>
    ''' Text that EsperarRespuesta leaves for the caller: the file name, the procedure's Respuesta
    ''' column, a fixed success text, or the no-answer message when polling gives up.
    ''' </summary>
    Private _RespuestaTransaccion As String
    Public Property RespuestaTransaccion() As String
        Get
            Return _RespuestaTransaccion
        End Get
        Set(ByVal Value As String)
            _RespuestaTransaccion = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the state number as a String. EsperarRespuesta assigns it from ToEntero and then
    ''' matches it against integer Case values.
    ''' </summary>
    Private _EstadoTransaccion As String
    Public Property EstadoTransaccion() As String
        Get
            Return _EstadoTransaccion
        End Get
        Set(ByVal Value As String)
            _EstadoTransaccion = Value
        End Set
    End Property

    ''' <summary>
    ''' CargarTicket replaces this only when its query returns exactly one row. With zero or several
    ''' rows the previous object stays in place.
    ''' </summary>
    Private _Movimiento As factMovimiento
    Public Property Movimiento() As factMovimiento
        Get
            Return _Movimiento
        End Get
        Set(ByVal Value As factMovimiento)
            _Movimiento = Value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Muestra los resultados del metodo "GetFacturas"
    ''' </summary>
    Public ReadOnly Property DtResultados() As DataTable
        Get
            ' Returns the table object itself. A caller holding this reference keeps the old rows,
            ' because the next DataAdapter call assigns a brand-new table to Data instead of
            ' clearing this one.
            Return Data
        End Get
    End Property

    ''' <summary>
    ''' Reuses a pending transaction, so two calls in a row return the same object. BeginTransaction
    ''' needs the connection to be open, which the constructor normally ensures.
    ''' </summary>
    Public Function IniciaTransacSQL() As SqlTransaction
        ' Commands that the other methods create with New SqlCommand are not given this
        ' transaction. Pair it only with methods that go through DataAdapter or DataCommand.
        If (SqlTransacc Is Nothing) Then
            SqlTransacc = objConn.BeginTransaction()
        End If

        Return SqlTransacc
    End Function

    Public Sub Commit()
        ' Requires a pending transaction. With none, SqlTransacc is Nothing and this line throws
        ' NullReferenceException.
        SqlTransacc.Commit()
        ' Clearing the field lets the next IniciaTransacSQL begin a new transaction instead of
        ' returning the finished one.
        SqlTransacc = Nothing
    End Sub

    Public Sub RollBack()
        ' Same precondition as Commit: a pending transaction must exist, or the call throws.
        SqlTransacc.Rollback()
        SqlTransacc = Nothing
    End Sub

    Public Sub New(ByVal BD As String, ByVal Server As String)
        ' The FacturasSqlServer template gets its @USUARIO and @PASSWORD placeholders filled from
        ' factVariables. The next two statements fill @CATALOG and @SERVER while the connection is
        ' still closed, which is when ConnectionString may be changed.
        objConn = New SqlConnection(ConfigurationManager.ConnectionStrings("FacturasSqlServer").ConnectionString.Replace("@USUARIO", factVariables.UserBD).Replace("@PASSWORD", factVariables.PassBD))
        objConn.ConnectionString = objConn.ConnectionString.Replace("@CATALOG", BD)
        objConn.ConnectionString = objConn.ConnectionString.Replace("@SERVER", Server)
        ' The catalog name is stored before the open attempt, so it stays available even if
        ' opening fails.
        Me.BD_ = BD

        Try

            ' A failed open goes to OnError instead of propagating, so the object can exist with a
            ' closed connection. Methods that check State reopen it, and SqlDataAdapter.Fill opens
            ' it for the duration of a fill, but RealizarFactura runs ExecuteScalar without a
            ' reopen step and needs this open connection.
            objConn.Open()
        Catch ex As Exception
            OnError(Me, "Ocurrió un error al intentar conectarse a la base de datos.", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Prepares objDA for a text query or a stored procedure given in pStrSQL and enlists it in any
    ''' pending transaction. Callers add their parameters to objDA.SelectCommand after this returns.
    ''' </summary>
    Private Sub DataAdapter(ByVal pStrSQL As String, Optional ByVal Tipo As CommandType = CommandType.Text)
        objDA = New SqlDataAdapter(pStrSQL, objConn)

        If SqlTransacc IsNot Nothing Then
            objDA.SelectCommand.Transaction = SqlTransacc
        End If
        objDA.SelectCommand.CommandType = Tipo
        With objDA.SelectCommand
            .Parameters.Clear()
            .CommandText = pStrSQL
        End With

        ' A fresh table named TablaC means each Fill starts empty, instead of appending to or
        ' merging with the rows of the previous call.
        Me.Data = New DataTable("TablaC")
    End Sub

    ''' <summary>
    ''' Builds objCmd on the shared connection and enlists it in any pending transaction. Among the
    ''' methods here, only RealizarFactura uses it.
    ''' </summary>
    Private Sub DataCommand(ByVal pStrSQL As String, ByVal Tipo As CommandType)
        objCmd = New SqlCommand("", Me.objConn)

        If Not (SqlTransacc Is Nothing) Then
            objCmd.Transaction = SqlTransacc
        End If

        With objCmd
            .Parameters.Clear()
            .CommandText = pStrSQL
            .CommandType = Tipo
        End With
    End Sub

    Public Function GetFacturas(ByVal NumFactura As Integer, ByVal NumSerie As Integer, ByVal NumEmpresa As Integer, ByVal NumFacturaInicial As Integer, ByVal NumFacturaFinal As Integer) As Boolean

        GetFacturas = False

        ' ErrorFacturaElectronica is empty for verified invoices and otherwise holds the latest
        ' GeneraCFD response. VerificadaCCFD is 0 only for a cancelled invoice that has no blank
        ' TFacturasElectronicas record for its folio. Factura joins the series description,
        ' NumFactura, a dash, SerieE and NumFacturaE with STR padding trimmed away: description A,
        ' invoice 15, SerieE F and folio 7 give A15-F7. Adeudo is Monto minus MontoPagado.
        DataAdapter(String.Format("SELECT TF.NumFactura, " & _
                                         "TF.NumSerie, " & _
                                         "TF.Fecha_Emision, " & _
                                         "TF.NumUsuario, " & _
                                         "TF.NumEmpresa, " & _
                                         "TF.Monto, " & _
                                         "TF.Cancelada, " & _
                                         "TF.Concepto, " & _
                                         " TF.TipoFactura, " & _
                                         "TF.SerieElectronica, " & _
                                         "TF.VerificadaCFD, " & _
                                         "ErrorFacturaElectronica = Case When TF.VerificadaCFD = 1 then " & _
                                         " '' " & _
                                         " Else " & _
                                         " (Select top 1 Respuesta From TTransaccionesFacturaElectronica Where NumFactura = TF.NumFactura and NumSerie = TF.NumSerie and Operacion = 'GeneraCFD' Order by Fecha desc) " & _
                                         " End, " & _
                                         " VerificadaCCFD = Case When TF.Cancelada = 1 and (Select Count(*) From TFacturasElectronicas Where noCertificado = '' and CadenaOriginal = '' and NombreArchivo = '' and NumFacturaE = TF.NumFacturaE and SerieE= TF.SerieE) = 0 then  " & _
                                         "0 " & _
                                         "Else " & _
                                         " 1 " & _
                                         "End, " & _
                                         " Factura=LTrim(RTRim(TS.Descripcion))+LTrim(RTrim(Str(TF.NumFactura)))+ '-'+ LTrim(RTrim(TF.SerieE)) + LTrim(RTrim(Str(TF.NumFacturaE))), " & _
                                         "RefID=LTrim(RTRim(TS.Descripcion))+LTrim(RTrim(Str(TF.NumFactura))), " & _
                                         "Folio=LTrim(RTrim(TF.SerieE)) + LTrim(RTrim(Str(TF.NumFacturaE))), " & _
                                         "EnviadoPorCorreo=(Select Top 1 Estado From TTransaccionesFacturaElectronica Where NumFactura = TF.NumFactura and NumSerie = TF.NumSerie and Operacion = 'EnviarCFD' Order By Fecha Desc), " & _
                                         " Adeudo = TF.Monto - TF.MontoPagado, " & _
                                         " NombreArchivo = (Select Top 1 NombreArchivo From TFacturasElectronicas Where NumFacturaE = TF.NumFacturaE and SerieE = TF.SerieE and LTrim(RTrim(NombreArchivo)) <> ''), " & _
                                         " TE.Siglas " & _
                                         " FROM TFacturas TF " & _
                                         "INNER JOIN TEmpresas TE ON TF.NumEmpresa = TE.NumEmpresa " & _
                                         "INNER JOIN TSeriesFact TS ON TF.NumSerie = TS.NumSerie " & _
                                         "LEFT JOIN TFoliosFacturasElectronicas TFol ON TF.NumFacturaE = TFol.NumFacturaE AND TF.SerieE = TFol.SerieE " & _
                                         "Where (NumFactura = @NumFactura or @NumFactura = -1) " & _
                                         "AND (TF.NumSerie = @NumSerie or @NumSerie = -1) " & _
                                         "AND (TE.NumEmpresa = @NumEmpresa or @NumEmpresa = -1) " & _
                                         "AND (NumFactura >= @NumFacturaInicial OR @NumFacturaInicial = -1)" & _
                                         " AND (NumFactura <= @NumFacturaFinal   OR @NumFacturaFinal   = -1) "), CommandType.Text)

        ' All five filters are typed Int, so the -1 sentinel is compared as a number on the
        ' server.
        With objDA.SelectCommand.Parameters
            .Add("@NumFactura", SqlDbType.Int).Value = NumFactura
            .Add("@NumSerie", SqlDbType.Int).Value = NumSerie
            .Add("@NumEmpresa", SqlDbType.Int).Value = NumEmpresa
            .Add("@NumFacturaInicial", SqlDbType.Int).Value = NumFacturaInicial
            .Add("@NumFacturaFinal", SqlDbType.Int).Value = NumFacturaFinal
        End With

        Try
            objDA.Fill(Me.Data)
            ' The query has no ORDER BY, so the first row is whichever row the server returns
            ' first, and its number is the only one copied to NumFactura.
            If Me.Data.Rows.Count > 0 Then
                'Tomo solo el Primer NumFactura
                Me.NumFactura = ToEntero(Me.Data.Rows(0).Item("NumFactura").ToString)
            End If
            GetFacturas = True
        Catch ex As SqlException
            OnError(Me, "Ocurrió un error al consultar Las Facturas.", ex, "")
        End Try
    End Function
    'Funcion para Cargar las Series del ComboBos con La nueva configuracion
    Public Function BuscarSeries() As DataSet
        ' Fills a DataSet from the FE_BuscarSeries procedure. If the procedure returns several
        ' result sets, each becomes its own table.
        objCmd = New SqlCommand("FE_BuscarSeries", objConn)
        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.StoredProcedure
        End With

        Dim DS As New DataSet
        Try
            ' Fill would open a closed connection by itself and close it again afterwards. Opening
            ' it here leaves it open for the calls that follow.
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objDA.Fill(DS)
        Catch ex As Exception
            Throw ex
        End Try

        Return DS
    End Function

    ''' <summary>
    ''' The default "-1" returns every payment type. Any other value matches the trimmed Descripcion
    ''' column case-insensitively, so "efectivo" finds a stored "EFECTIVO ". Rows are left in Data,
    ''' and the method returns True unless a SqlException was reported through OnError.
    ''' </summary>
    Public Function GetFormasPago(Optional ByVal Descripcion As String = "-1") As Boolean

        GetFormasPago = False

        DataAdapter(String.Format("Select BD = @BD, TipoPago, LTrim(RTrim(Descripcion)) as Descripcion From TTPago Where UPPER(LTrim(RTrim(Descripcion))) = UPPER(@Descripcion) or @Descripcion = '-1' "), CommandType.Text)

        With objDA.SelectCommand.Parameters
            .Add("@BD", SqlDbType.VarChar).Value = BD_
            .Add("@Descripcion", SqlDbType.VarChar).Value = Descripcion
        End With

        Try
            objDA.Fill(Me.Data)
            GetFormasPago = True
        Catch ex As SqlException
            OnError(Me, "Ocurrió un error al consultar Las Formas de Pago.", ex, "")
        End Try
    End Function

    ''' <summary>
    ''' NumNCSiguiente joins the trimmed SerieBF with NumNCSerie, so series NC with number 12 gives
    ''' NC12. The trailing * repeats every column, including SerieBF.
    ''' </summary>
    Public Function BuscarSeriesNC() As DataSet

        objCmd = New SqlCommand("Select SerieBF, NumNCSiguiente = LTrim(RTrim(SerieBF)) + LTrim(RTrim(Str(NumNCSerie))), * From TSeriesNC", objConn)
        objDA = New SqlDataAdapter(objCmd)

        With objDA.SelectCommand
            .CommandType = CommandType.Text
        End With

        Dim DS As New DataSet

        Try
            ' The connection is closed and reopened even when it is already open. Closing a
            ' connection rolls back a pending local transaction, so do not call this while an
            ' IniciaTransacSQL transaction is in progress.
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
            objConn.Open()

            objDA.Fill(DS)
        Catch ex As Exception
            Throw ex
        End Try

        Return DS
    End Function

    ''' <summary>
    ''' Matches the trimmed text against either Descripcion or Codigo and reads only the first row.
    ''' A Nothing argument throws at Trim. When nothing matches, a factProducto with ENCONTRADO
    ''' False and zero values is returned.
    ''' </summary>
    Public Function BuscarProducto(ByVal DescripcionProducto As String) As factProducto
        objCmd = New SqlCommand("Select * From TProductos Where Descripcion = @Descripcion or Codigo = @Descripcion ", Me.objConn)
        agregarParametroCOM("@Descripcion", DescripcionProducto.Trim, SqlDbType.VarChar)

        Dim Respuesta As New factProducto
        Dim Dr As SqlDataReader
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try
        ' Only when a row is found are Producto, Descripcion, PrecioFact and the found flag
        ' copied. Then the trimmed, upper-cased description chooses a fixed IEPS value.
        If Dr.Read Then
            With Respuesta
                .Producto = Dr("Producto")
                .Descripcion = Dr("Descripcion")
                .Precio = Dr("PrecioFact")
                .ENCONTRADO = True
                ' Only the three listed descriptions set IEPS. Any other product keeps the Double
                ' default of 0.
                Select Case .Descripcion.Trim.ToUpper
                    Case "MAGNA"
                        .IEPS = 0.36
                    Case "PREMIUM"
                        .IEPS = 0.4392
                    Case "DIESEL"
                        .IEPS = 0.2988
                End Select
            End With
        End If
        ' The reader must be closed before another command can run a reader on the same
        ' connection.
        Dr.Close()

        BuscarProducto = Respuesta
    End Function

    ''' <summary>
    ''' Fills a DataSet from FE_ESP_BuscarImpuestos. Like BuscarSeriesNC, it closes and reopens an
    ''' open connection first, which also ends any pending transaction.
    ''' </summary>
    Public Function BuscarImpuestos() As DataSet
        objCmd = New SqlCommand("FE_ESP_BuscarImpuestos", objConn)
        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.StoredProcedure
        End With

        Dim DS As New DataSet
        Try
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
            objConn.Open()

            objDA.Fill(DS)
        Catch ex As Exception
            Throw ex
        End Try

        Return DS
    End Function

    ''' <summary>
    ''' Maps a SerieBF code to its NumSerie, with Nothing sent as an empty string. The query goes
    ''' through objCmd.ExecuteScalar.
    ''' </summary>
    Public Function ToNumSerie(ByVal SerieE As String) As Integer
        objCmd = New SqlCommand("Select NumSerie From TSeriesFact Where SerieBF = @SerieBF", Me.objConn)
        agregarParametroCOM("@SerieBF", If(SerieE, ""), SqlDbType.VarChar)

        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.Text
        End With

        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            ' ExecuteScalar returns Nothing when no series matches, and converting Nothing to
            ' Integer gives 0. When several rows match, the first row's value is returned.
            Return objCmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes the date range and the operation to FE_CargarTransacciones and returns every result
    ''' set it produces.
    ''' </summary>
    Public Function CargarTransacciones(ByVal FechaInicial As Date, ByVal FechaFinal As Date, ByVal Operacion As String) As DataSet
        objCmd = New SqlCommand("FE_CargarTransacciones", objConn)
        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.StoredProcedure
        End With

        ' The Date arguments pass through agregarParametroDA's String parameter, so they become
        ' text before the DateTime parameter receives them.
        agregarParametroDA("FechaInicial", FechaInicial, SqlDbType.DateTime)
        agregarParametroDA("FechaFinal", FechaFinal, SqlDbType.DateTime)
        agregarParametroDA("Operacion", Operacion, SqlDbType.VarChar)
        Dim Dt As New DataSet
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If
            objDA.Fill(Dt)
        Catch ex As Exception
            Throw ex
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' Returns the first column of the first row from FE_AUTO_VerificarRFCs. No result set converts
    ''' to 0.
    ''' </summary>
    Public Function VerificarRFCs(ByVal RFC As String) As Integer
        objCmd = New SqlCommand("FE_AUTO_VerificarRFCs", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("RFC", RFC, SqlDbType.VarChar)

        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If
            Return objCmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Loads the ticket rows into Data. Movimiento is built only when exactly one row comes back.
    ''' Zero or several rows still return True, and Movimiento is left as it was. A column missing
    ''' from the result raises ArgumentException, which the SqlException handler does not catch.
    ''' </summary>
    Public Function CargarTicket(ByVal NumMov As Integer, ByVal NumUsuario As Integer, Optional ByVal Internet As Integer = 0) As Boolean

        CargarTicket = False

        DataAdapter("FE_AUTO_CargarTicket", CommandType.StoredProcedure)

        With objDA.SelectCommand.Parameters
            .Add("@NumMov", SqlDbType.Int).Value = NumMov
            .Add("@NumUsuario", SqlDbType.Int).Value = NumUsuario
            .Add("@Internet", SqlDbType.Int).Value = Internet
        End With

        Try
            ' Fill would open the connection for itself. Opening it explicitly keeps it open for
            ' later calls that do not reopen it.
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objDA.Fill(Me.Data)

            If Me.Data.Rows.Count = 1 Then

                Me.Movimiento = New factMovimiento

                With Me.Movimiento
                    .NumMov = ToEntero(Me.Data.Rows(0).Item("NumMov").ToString)
                    .Producto = Me.Data.Rows(0).Item("DescripcionProducto").ToString
                    .Descripcion = Me.Data.Rows(0).Item("Descripcion").ToString
                    .Volumen = ToDouble(Me.Data.Rows(0).Item("Volumen").ToString, 1)
                    .Precio = ToDouble(Me.Data.Rows(0).Item("Precio").ToString, 1)
                    .IVA = ToDouble(Me.Data.Rows(0).Item("IVA").ToString, 1)
                    .Monto = ToDouble(Me.Data.Rows(0).Item("Monto").ToString, 1)
                    .Fecha = ToDateTime(Me.Data.Rows(0).Item("Fecha").ToString)
                    .NumPosCarga = ToEntero(Me.Data.Rows(0).Item("NumPosCarga").ToString)
                    .NumEmpresa = ToEntero(Me.Data.Rows(0).Item("NumEmpresa").ToString)
                    .RFC = Me.Data.Rows(0).Item("RFC").ToString
                    .Despachador = Me.Data.Rows(0).Item("Nombre").ToString
                    .CodigoTicket = Me.Data.Rows(0).Item("CodigoTicket").ToString
                End With
            End If

            CargarTicket = True
        Catch ex As SqlException
            OnError(Me, ex.Message, ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds the series' SerieBF plus its NumFacturaSerie. STR right-aligns the number in a
    ''' 10-character field and nothing trims it, so series A with number 25 comes back as A followed
    ''' by eight spaces and 25. No matching series gives an empty string.
    ''' </summary>
    Public Function CargarSiguienteFactura(ByVal NumSerie As Integer) As String
        objCmd = New SqlCommand("Select SerieBF+STR(NumFacturaSerie) as Factura From TSeriesFact Where NumSerie = " & NumSerie.ToString, Me.objConn)

        objCmd.CommandType = CommandType.Text

        Dim Factura As String = ""
        Dim Dr As SqlDataReader
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try
        If Dr.Read Then
            Factura = Dr("Factura")
        End If
        Dr.Close()

        CargarSiguienteFactura = Factura
    End Function

    ''' <summary>
    ''' Returns NumNCSerie as it is stored for the series, not a value incremented here. No matching
    ''' series leaves the Integer default of 0.
    ''' </summary>
    Public Function CargarSiguienteNotaCredito(ByVal NumSerieNC As Integer) As Integer
        objCmd = New SqlCommand("Select NumNCSerie From TSeriesNC Where NumSerieNC = " & NumSerieNC.ToString, Me.objConn)
        objCmd.CommandType = CommandType.Text

        Dim NumNotaCredito As Integer
        Dim Dr As SqlDataReader

        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try
        If Dr.Read Then
            NumNotaCredito = Dr("NumNCSerie")
        End If
        Dr.Close()

        CargarSiguienteNotaCredito = NumNotaCredito
    End Function

    ''' <summary>
    ''' RFC and the result of HashContraseña(CodAccesoRem) go to FE_AUTO_CargarEmpresas. The empty
    ''' default code is passed through HashContraseña too, so the procedure never receives the plain
    ''' text.
    ''' </summary>
    Public Function CargarEmpresas(ByVal RFC As String, Optional ByVal CodAccesoRem As String = "") As DataSet
        objCmd = New SqlCommand("FE_AUTO_CargarEmpresas", objConn)
        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.StoredProcedure
        End With

        agregarParametroDA("RFC", RFC, SqlDbType.VarChar)
        agregarParametroDA("CodAccesoRem", HashContraseña(CodAccesoRem), SqlDbType.VarChar)

        Dim Dt As New DataSet
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objDA.Fill(Dt)
        Catch ex As Exception
            Throw ex
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' Returns states ordered by Estado, with descriptions trimmed.
    ''' </summary>
    Public Function CargarEstados() As DataSet
        objCmd = New SqlCommand("Select Estado, LTrim(RTrim(Descripcion)) as Descripcion From TEstados Order by Estado", Me.objConn)
        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.Text
        End With

        Dim Dt As New DataSet
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objDA.Fill(Dt)
        Catch ex As Exception
            Throw ex
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' Sums, by product description, price and IEPS, the movements listed in NumMovs that belong to
    ''' the company or to no company (NumEmpresa 0). Only movements that are not yet invoiced
    ''' (NumFactura 0), of TipoMov 2 and with NumPosCarga above 0 are included.
    ''' </summary>
    Public Function CargarFactura(ByVal NumMovs As String, ByVal NumEmpresa As Integer) As DataSet

        ' Each comma-separated piece is trimmed and parsed as Long, then joined again, so " 12, 7
        ' ,30" becomes 12,7,30. An empty or Nothing list, or any non-numeric piece, throws
        ' FormatException, and a piece too large for Long throws OverflowException, before any SQL
        ' is built.
        Dim ListaNumMovs As String = String.Join(",", Array.ConvertAll(If(NumMovs, "").Split(","c), Function(NumMov As String) Long.Parse(NumMov.Trim).ToString))

        ' Set DateFormat dmy makes the server read the date literal as day-month-year. The literal
        ' comes from Now.ToShortDateString in the current culture, so the two agree only when that
        ' culture writes the day first. TotalIEPS is summed volume times IEPS: volumes 10 and 5 at
        ' IEPS 0.5 give 7.5.
        objCmd = New SqlCommand("Set DateFormat dmy " & _
                        "Select " & _
                        "	Volumen = Sum(Volumen), " & _
                        "	Descripcion = TProductos.Descripcion, " & _
                        "	Precio = TMovs.Precio, " & _
                        "	Monto = Sum(Monto), " & _
                        "   PrecioDesglosado = Round(dbo.MontoSinIVAConIEPS(TMovs.Precio, 1, TMovs.IEPS, '" & Now.ToShortDateString & "'), 2), " & _
                        "   MontoDesglosado = Round(dbo.MontoSinIVAConIEPS(Sum(TMovs.Monto), Sum(TMovs.Volumen), TMovs.IEPS, '" & Now.ToShortDateString & "'), 2), " & _
                        "   IEPS = TMovs.IEPS, " & _
                        "   TotalIEPS = SUM(TMovs.Volumen) * TMovs.IEPS, " & _
                        "   TotalIVA  = dbo.MontoIVA(Sum(TMovs.Monto), SUM(TMovs.Volumen), TMovs.IEPS, '" & Now.ToShortDateString & "') " & _
                        " From TMovs, TProductos " & _
                        "Where " & _
                        "	TMovs.Producto = TProductos.Producto and NumMov in (" & ListaNumMovs & ") and NumFactura = 0 and TipoMov = 2 and NumPosCarga > 0 and (NumEmpresa = " & NumEmpresa.ToString & " or NumEmpresa = 0) " & _
                        " Group By TProductos.Descripcion, TMovs.Precio, TMovs.IEPS", Me.objConn)
        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.Text
        End With

        Dim Dt As New DataSet
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objDA.Fill(Dt)
        Catch ex As SqlException
            Throw ex
        End Try

        CargarFactura = Dt
    End Function

    ''' <summary>
    ''' Lists a company's invoices that have an electronic folio, newest folio date first. An
    ''' invoice whose trimmed SerieBF and NumFacturaE match no TFoliosFacturasElectronicas row is
    ''' dropped by the inner join.
    ''' </summary>
    Public Function CargarFacturas(ByVal NumEmpresa As Integer) As DataSet

        ' Fecha uses style 21 (yyyy-mm-dd hh:mi:ss.mmm) cut to 16 characters, so it reads like
        ' 2020-01-31 14:05 without seconds.
        objCmd = New SqlCommand("Set DateFormat dmy " & _
                                "Select " & _
                                "	TFacturas.NumFactura, " & _
                                "	TFacturas.NuMSerie, " & _
                                "   TFacturas.Monto, " & _
                                "	TFoliosFacturasElectronicas.NumFacturaE, " & _
                                "	TFoliosFacturasElectronicas.SerieE, " & _
                                "	Factura = LTrim(RTrim(TSeriesFact.SerieBF))+LTRIM(RTrim(Str(TFacturas.numFacturaE))), " & _
                                "	RefID = LTrim(RTrim(TSeriesFact.Descripcion))+LTRIM(RTrim(Str(TFacturas.NumFactura))), " & _
                                "	TFacturas.concepto, " & _
                                "	Convert(Char(16), TFoliosFacturasElectronicas.Fecha, 21) as Fecha " & _
                                "From " & _
                                "	TFacturas " & _
                                "Inner Join " & _
                                "	TSeriesFact " & _
                                "On " & _
                                "	TFacturas.NumSerie = TSeriesFact.NumSerie " & _
                                "Inner Join	" & _
                                "TFoliosFacturasElectronicas " & _
                                "On	" & _
                                "	LTrim(RTrim(TSeriesFact.SerieBF)) = LTrim(RTrim(TFoliosFacturasElectronicas.SerieE)) and " & _
                                "	TFacturas.NumFacturaE = TFoliosFacturasElectronicas.NumFacturaE " & _
                                "Where " & _
                                "	(NumEmpresa = " & NumEmpresa.ToString & ") " & _
                                "order by " & _
                                "	TFoliosFacturasElectronicas.Fecha desc", Me.objConn)
        objDA = New SqlDataAdapter(objCmd)
        With objDA.SelectCommand
            .CommandType = CommandType.Text
        End With

        Dim Dt As New DataSet
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objDA.Fill(Dt)
        Catch ex As Exception
            Throw ex
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' Loads one electronic invoice by folio and series through FE_BuscarFacturaE, and then loads
    ''' its lines. SerieE is trimmed, so Nothing throws. When no row is found, an empty factFactura
    ''' with no lines is returned.
    ''' </summary>
    Public Function BuscarFacturaE(ByVal NumFacturaE As Integer, ByVal SerieE As String) As factFactura
        objCmd = New SqlCommand("FE_BuscarFacturaE", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("NumFacturaE", NumFacturaE, SqlDbType.Int)
        agregarParametroCOM("SerieE", SerieE.Trim, SqlDbType.VarChar)


        Dim Dr As SqlDataReader
        Dim Respuesta As New factFactura
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try
        If Dr.Read Then
            With Respuesta
                ' VerificarNulos turns a NULL column into Nothing, which lands as 0 in numeric
                ' fields, Date.MinValue in dates and Nothing in strings.
                .NumFactura = VerificarNulos(Dr("NumFactura"))
                .NumFacturaE = VerificarNulos(Dr("NumFacturaE"))
                .NumSerie = VerificarNulos(Dr("NumSerie"))
                .SerieE = VerificarNulos(Dr("SerieE"))
                .NumEmpresa = VerificarNulos(Dr("NumEmpresa"))
                .RazonSocial = VerificarNulos(Dr("RazonSocial"))
                .RFC = VerificarNulos(Dr("RFC"))
                .Direccion = VerificarNulos(Dr("Direccion"))
                .Colonia = VerificarNulos(Dr("Colonia"))
                .Ciudad = VerificarNulos(Dr("Ciudad"))
                .Estado = VerificarNulos(Dr("Estado"))
                .CodigoPostal = VerificarNulos(Dr("CodigoPostal"))
                .Email = VerificarNulos(Dr("email"))
                .Fecha_Emision = VerificarNulos(Dr("Fecha_Emision"))
                .Concepto = VerificarNulos(Dr("Concepto"))
                .NumUsuario = VerificarNulos(Dr("NumUsuario"))
                .Cancelada = VerificarNulos(Dr("Cancelada"))
                .Monto = VerificarNulos(Dr("Monto"))
                .MontoPagado = VerificarNulos(Dr("MontoPagado"))
                .TipoPago = VerificarNulos(Dr("TipoPago"))
                .TipoFactura = VerificarNulos(Dr("TipoFactura"))
                .TipoPagoDesc = VerificarNulos(Dr("TipoPagoDesc"))
                .InfoAdicional = VerificarNulos(Dr("InfoAdicional"))
                .Fecha_Real = VerificarNulos(Dr("Fecha_Real"))
                .Fecha_Pago = VerificarNulos(Dr("Fecha_Pago"))
                .IVA = VerificarNulos(Dr("IVA"))
                .VerificadaCFD = VerificarNulos(Dr("VerificadaCFD"))
                .SerieElectronica = VerificarNulos(Dr("SerieElectronica"))

                .MontoGeneradoNC = VerificarNulos(Dr("MontoGeneradoNC"))
            End With

            ' BuscarFacturaEArticulos replaces objCmd and opens its own reader on this connection,
            ' so this reader has to be closed first.
            Dr.Close() 'Cerramos por que BuscarFacturaEArticulos Usara este mismo Data Reader
            BuscarFacturaEArticulos(Respuesta)
        End If

        ' Closes the reader in the branch where no row was read. In the other branch it was
        ' already closed.
        If Dr.IsClosed = False Then Dr.Close()
        BuscarFacturaE = Respuesta
    End Function

    ''' <summary>
    ''' Finds the folio and series of an internal invoice, then delegates to the folio overload for
    ''' the full load. With no match, an empty factFactura is returned.
    ''' </summary>
    Public Function BuscarFacturaE(ByVal NumFactura As Integer, ByVal NumSerie As Integer) As factFactura

        objCmd = New SqlCommand("Select NumFacturaE, SerieE From TFacturas Where NumFactura = " & NumFactura.ToString & "  and NumSerie = " & NumSerie.ToString, Me.objConn)
        objCmd.CommandType = CommandType.Text

        Dim Respuesta As New factFactura
        Dim Dr As SqlDataReader
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try
        If Dr.Read Then
            Respuesta.NumFacturaE = Dr("NumFacturaE")
            Respuesta.SerieE = Dr("SerieE")
            Dr.Close() 'Cerramos por que BuscarFacturaE Usara este mismo Data Reader
            ' The result of the folio overload replaces Respuesta entirely, articles included.
            Respuesta = BuscarFacturaE(Respuesta.NumFacturaE, Respuesta.SerieE)
        End If

        If Dr.IsClosed = False Then Dr.Close()
        BuscarFacturaE = Respuesta
    End Function

    ''' <summary>
    ''' Resolves a transaction number to its invoice, but only for a GeneraCFD transaction in state
    ''' 8. Any other transaction returns an empty factFactura.
    ''' </summary>
    Public Function BuscarFacturaE(ByVal NumTransaccion As Integer) As factFactura

        objCmd = New SqlCommand("Select NumFacturaE, SerieE From TTransaccionesFacturaElectronica Where NumTransaccion = " & NumTransaccion.ToString & "  and Operacion = 'GeneraCFD'  and Estado = 8 ", Me.objConn)
        objCmd.CommandType = CommandType.Text

        Dim Respuesta As New factFactura
        Dim Dr As SqlDataReader
        Try
            ' Closes an open connection before reopening it, which also rolls back any pending
            ' IniciaTransacSQL transaction.
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objConn.Open()

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try

        If Dr.Read Then
            Respuesta.NumFacturaE = Dr("NumFacturaE")
            Respuesta.SerieE = Dr("SerieE")
            Dr.Close() 'Cerramos por que BuscarFacturaE Usara este mismo Data Reader
            Respuesta = BuscarFacturaE(Respuesta.NumFacturaE, Respuesta.SerieE)
        End If

        If Dr.IsClosed = False Then Dr.Close()
        Return Respuesta
    End Function

    ''' <summary>
    ''' Loads one electronic credit note and its lines. Unlike the invoice version, SerieE is passed
    ''' without trimming.
    ''' </summary>
    Public Function BuscarNotaCreditoE(ByVal NumNotaCreditoE As Integer, ByVal SerieE As String) As factNotaCredito
        objCmd = New SqlCommand("FE_BuscarNotaCreditoE", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("NumNotaCreditoE", NumNotaCreditoE, SqlDbType.Int)
        agregarParametroCOM("SerieE", SerieE, SqlDbType.VarChar)


        Dim Dr As SqlDataReader
        Dim Respuesta As New factNotaCredito
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try
        If Dr.Read Then
            With Respuesta
                .NumNotaCredito = VerificarNulos(Dr("NumNotaCredito"))
                .NumSerieNC = VerificarNulos(Dr("NumSerieNC"))
                .NumNotaCreditoE = VerificarNulos(Dr("NumNotaCreditoE"))
                .SerieE = VerificarNulos(Dr("SerieE"))
                .NumFacturaAplicada = VerificarNulos(Dr("NumFacturaAplicada"))
                .NumSerieAplicada = VerificarNulos(Dr("NumSerieAplicada"))
                .NumFacturaPadre = VerificarNulos(Dr("NumFacturaPadre"))
                .NumSeriePadre = VerificarNulos(Dr("NumSeriePadre"))
                .Concepto = VerificarNulos(Dr("Concepto"))
                .NumUsuario = VerificarNulos(Dr("NumUsuario"))
                .Cancelada = VerificarNulos(Dr("Cancelada"))
                .Monto = VerificarNulos(Dr("Monto"))
                .Aplicada = VerificarNulos(Dr("Aplicada"))
                .TipoPago = VerificarNulos(Dr("TipoPago"))
                .TipoPagoDesc = VerificarNulos(Dr("TipoPagoDesc"))
                .InfoAdicional = VerificarNulos(Dr("InfoAdicional"))
                .Fecha_Emision = VerificarNulos(Dr("Fecha_Emision"))
                .Fecha_Real = VerificarNulos(Dr("Fecha_Real"))
                .Fecha_Aplicacion = VerificarNulos(Dr("Fecha_Aplicacion"))
                .Fecha_Cancelacion = VerificarNulos(Dr("Fecha_Cancelacion"))
                .Fecha_Cancelacion_Aplicacion = VerificarNulos(Dr("Fecha_Cancelacion_Aplicacion"))
                .VerificadaCFD = VerificarNulos(Dr("VerificadaCFD"))
                .IVA = VerificarNulos(Dr("IVA"))
                .Porcentaje = VerificarNulos(Dr("Porcentaje"))
                .NumEmpresa = VerificarNulos(Dr("NumEmpresa"))
                .RazonSocial = VerificarNulos(Dr("RazonSocial"))
                .RFC = VerificarNulos(Dr("RFC"))
                .Direccion = VerificarNulos(Dr("Direccion"))
                .Colonia = VerificarNulos(Dr("Colonia"))
                .Ciudad = VerificarNulos(Dr("Ciudad"))
                .Estado = VerificarNulos(Dr("Estado"))
                .CodigoPostal = VerificarNulos(Dr("CodigoPostal"))
                .Email = VerificarNulos(Dr("email"))
            End With

            ' BuscarNotaCreditoEArticulos runs its own reader on this connection, so this one must
            ' be closed first.
            Dr.Close() 'Cerramos por que BuscarNotaCreditoEArticulos Usara este mismo Data Reader
            BuscarNotaCreditoEArticulos(Respuesta)
        End If

        If Dr.IsClosed = False Then Dr.Close()
        BuscarNotaCreditoE = Respuesta
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object. DBNull becomes Nothing and every other
    ''' value passes through unchanged, which lets the typed field it is assigned to take that
    ''' type's default.
    ''' </summary>
    Protected Function VerificarNulos(ByVal Valor As Object)
        If IsDBNull(Valor) Then
            Return Nothing
        Else
            Return Valor
        End If
    End Function

    ''' <summary>
    ''' Reads the lines for objFactura's NumFactura and NumSerie, which must already be filled. Each
    ''' row grows ArticulosFactura by one element: three rows give lengths 1, 2 and 3 and fill
    ''' indexes 0 to 2. No rows leave the array Nothing. Rows are appended after any elements
    ''' already present.
    ''' </summary>
    Protected Sub BuscarFacturaEArticulos(ByRef objFactura As factFactura)
        objCmd = New SqlCommand("FE_BuscarFacturaEArticulos", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("NumFactura", objFactura.NumFactura, SqlDbType.Int)
        agregarParametroCOM("NumSerie", objFactura.NumSerie, SqlDbType.Int)

        Dim Dr As SqlDataReader
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try

        ' ReDim Preserve copies the array on every row, so the cost grows with the square of the
        ' line count. That is acceptable only for short invoices.
        Do While Dr.Read
            If objFactura.ArticulosFactura Is Nothing Then
                ReDim Preserve objFactura.ArticulosFactura(0)
            Else
                ReDim Preserve objFactura.ArticulosFactura(objFactura.ArticulosFactura.Length)
            End If
            Dim i As Integer = objFactura.ArticulosFactura.Length - 1
            objFactura.ArticulosFactura(i) = New factArticulosFactura
            objFactura.ArticulosFactura(i).NumFactura = VerificarNulos(Dr("NumFactura"))
            objFactura.ArticulosFactura(i).NumSerie = VerificarNulos(Dr("NumSerie"))
            objFactura.ArticulosFactura(i).Volumen = VerificarNulos(Dr("Volumen"))
            objFactura.ArticulosFactura(i).Descripcion = VerificarNulos(Dr("Descripcion"))
            objFactura.ArticulosFactura(i).Precio = VerificarNulos(Dr("Precio"))
            objFactura.ArticulosFactura(i).Monto = VerificarNulos(Dr("Monto"))
            objFactura.ArticulosFactura(i).IEPS = VerificarNulos(Dr("IEPS"))
            objFactura.ArticulosFactura(i).TotalIEPS = VerificarNulos(Dr("TotalIEPS"))
            objFactura.ArticulosFactura(i).TotalIVA = VerificarNulos(Dr("TotalIVA"))
        Loop

        Dr.Close()
    End Sub

    ''' <summary>
    ''' Same growth pattern as BuscarFacturaEArticulos, keyed by the credit note's NumNotaCredito
    ''' and NumSerieNC.
    ''' </summary>
    Protected Sub BuscarNotaCreditoEArticulos(ByRef objNotaCredito As factNotaCredito)
        objCmd = New SqlCommand("FE_BuscarNotaCreditoEArticulos", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("NumNotaCredito", objNotaCredito.NumNotaCredito, SqlDbType.Int)
        agregarParametroCOM("NumSerieNC", objNotaCredito.NumSerieNC, SqlDbType.Int)

        Dim Dr As SqlDataReader
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            Dr = objCmd.ExecuteReader
        Catch ex As Exception
            Throw ex
        End Try

        Do While Dr.Read
            If objNotaCredito.ArticulosNotaCredito Is Nothing Then
                ReDim Preserve objNotaCredito.ArticulosNotaCredito(0)
            Else
                ReDim Preserve objNotaCredito.ArticulosNotaCredito(objNotaCredito.ArticulosNotaCredito.Length)
            End If
            Dim i As Integer = objNotaCredito.ArticulosNotaCredito.Length - 1
            objNotaCredito.ArticulosNotaCredito(i) = New factArticulosNotaCredito
            objNotaCredito.ArticulosNotaCredito(i).NumNotaCredito = VerificarNulos(Dr("NumNotaCredito"))
            objNotaCredito.ArticulosNotaCredito(i).NumSerieNC = VerificarNulos(Dr("NumSerieNC"))
            objNotaCredito.ArticulosNotaCredito(i).Volumen = VerificarNulos(Dr("Volumen"))
            objNotaCredito.ArticulosNotaCredito(i).Descripcion = VerificarNulos(Dr("Descripcion"))
            objNotaCredito.ArticulosNotaCredito(i).Precio = VerificarNulos(Dr("Precio"))
            objNotaCredito.ArticulosNotaCredito(i).Monto = VerificarNulos(Dr("Monto"))
            objNotaCredito.ArticulosNotaCredito(i).IEPS = VerificarNulos(Dr("IEPS"))
            objNotaCredito.ArticulosNotaCredito(i).TotalIEPS = VerificarNulos(Dr("TotalIEPS"))
            objNotaCredito.ArticulosNotaCredito(i).TotalIVA = VerificarNulos(Dr("TotalIVA"))
        Loop

        Dr.Close()
    End Sub

    ''' <summary>
    ''' Sends the invoice request to FE_AUTO_RealizarFactura through DataCommand, so it joins any
    ''' pending transaction. The scalar it returns becomes the NumTransaccion property. The method
    ''' either returns True or throws.
    ''' </summary>
    Public Function RealizarFactura(ByVal NumSerie As Integer, ByVal NumMovs As String, ByVal NumEmpresa As Integer, ByVal NumUsuario As Integer, ByVal Monto As Decimal, ByVal FormaPago As Integer, ByVal NumCtaPago As String, ByVal Descripcion As String, ByVal EnviarCorreo As Integer) As Boolean

        RealizarFactura = False

        DataCommand("FE_AUTO_RealizarFactura", CommandType.StoredProcedure)

        With objCmd.Parameters
            .Add("@NumEmpresa", SqlDbType.Int).Value = NumEmpresa
            .Add("@NumUsuario", SqlDbType.Int).Value = NumUsuario
            .Add("@NumSerie", SqlDbType.Int).Value = NumSerie
            ' The Decimal amount is sent as Float. NumMovs goes as raw text, without the numeric
            ' check that CargarFactura applies.
            .Add("@Monto", SqlDbType.Float).Value = Monto
            .Add("@Descripcion", SqlDbType.Text).Value = Descripcion
            .Add("@FormaPago", SqlDbType.Int).Value = FormaPago
            .Add("@NumCtaPago", SqlDbType.VarChar).Value = NumCtaPago
            .Add("@NumMovs", SqlDbType.VarChar).Value = NumMovs
            .Add("@EnviarCorreo", SqlDbType.TinyInt).Value = EnviarCorreo
        End With

        Try
            ' ExecuteScalar needs an open connection, and nothing in this method reopens it. A
            ' NULL or empty result converts to 0.
            NumTransaccion = objCmd.ExecuteScalar
            RealizarFactura = True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Creates the invoice header, then one line per Articulos row, then one tax per filled
    ''' Impuestos row, and finally releases the invoice with EnviarCorreo. If the header returns 0
    ''' or less, that value is returned and nothing else is written. Otherwise the return value is
    ''' the scalar from the last step, not the invoice number.
    ''' </summary>
    Public Function RealizarFacturaEspecial(ByVal NumSerie As Integer, ByVal NumEmpresa As Integer, ByVal NumUsuario As Integer, ByVal Monto As Decimal, ByVal FormaPago As Integer, ByVal NumCtaPago As String, ByVal Descripcion As String, ByVal EnviarCorreo As Integer, ByVal Articulos As System.Web.UI.WebControls.DataGrid, ByVal Impuestos As System.Web.UI.WebControls.DataGrid) As Integer
        objCmd = New SqlCommand("FE_ESP_RealizarFacturaEspecial", Me.objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("NumEmpresa", NumEmpresa, SqlDbType.Int)
        agregarParametroCOM("NumUsuario", NumUsuario, SqlDbType.Int)
        agregarParametroCOM("NumSerie", NumSerie, SqlDbType.Int)
        agregarParametroCOM("Monto", Monto, SqlDbType.Float)
        agregarParametroCOM("Descripcion", Descripcion, SqlDbType.Text)
        agregarParametroCOM("FormaPago", FormaPago, SqlDbType.Int)
        agregarParametroCOM("NumCtaPago", NumCtaPago, SqlDbType.VarChar)

        Dim i As Integer
        Dim NumFactura As Integer
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            NumFactura = objCmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try

        If NumFactura > 0 Then
            ' NumFactura is overwritten by every later ExecuteScalar, so the header's invoice
            ' number is kept here for the line, tax and release calls.
            Dim NumFacturaAplicada As Integer = NumFactura
            'ARTICULOS
            Dim Cantidad As Decimal
            Dim Producto As String
            Dim Precio As Decimal
            Dim Importe As Decimal

            ' The upper bound is Count - 2, so the grid's last row is never sent. A grid of four
            ' items posts three lines, and a grid of one or zero posts none.
            For i = 0 To Articulos.Items.Count - 2
                objCmd = New SqlCommand("FE_ESP_RealizarFacturaEspecialArticulos", Me.objConn)
                objCmd.CommandType = CommandType.StoredProcedure
                objCmd.Parameters.Clear()

                ' The label texts are parsed with CDec in the current culture. A blank or
                ' non-numeric label throws before the line is sent.
                Cantidad = CDec(CType(Articulos.Items(i).FindControl("lblCantidad"), Label).Text)
                Producto = CType(Articulos.Items(i).FindControl("lblDescripcion"), Label).Text
                Precio = CDec(CType(Articulos.Items(i).FindControl("lblPrecio"), Label).Text)
                Importe = CDec(CType(Articulos.Items(i).FindControl("lblImporte"), Label).Text)

                agregarParametroCOM("NumFactura", NumFacturaAplicada, SqlDbType.Int)
                agregarParametroCOM("NumSerie", NumSerie, SqlDbType.Int)
                agregarParametroCOM("Volumen", Cantidad, SqlDbType.Float)
                agregarParametroCOM("Descripcion", Producto, SqlDbType.VarChar)
                agregarParametroCOM("Precio", Precio, SqlDbType.Float)
                agregarParametroCOM("Monto", Importe, SqlDbType.Float)

                Try
                    If objConn.State = ConnectionState.Closed Then
                        objConn.Open()
                    End If

                    NumFactura = objCmd.ExecuteScalar
                Catch ex As Exception
                    Throw ex
                End Try
            Next

            'IMPUESTOS

            Dim TotalImpuesto As Decimal
            Dim Tasa As Decimal
            Dim TipoAplicacionImpuesto As String
            Dim TipoImpuesto As Decimal
            ' Every tax row is visited, but only rows whose txtTipoImpuesto is not blank produce a
            ' call.
            For i = 0 To Impuestos.Items.Count - 1
                objCmd = New SqlCommand("FE_ESP_RealizarFacturaEspecialImpuestos", Me.objConn)
                objCmd.CommandType = CommandType.StoredProcedure
                objCmd.Parameters.Clear()

                If CType(Impuestos.Items(i).FindControl("txtTipoImpuesto"), TextBox).Text <> "" Then
                    TipoImpuesto = CDec(CType(Impuestos.Items(i).FindControl("txtTipoImpuesto"), TextBox).Text)
                    TipoAplicacionImpuesto = CType(Impuestos.Items(i).FindControl("txtTipoAplicacionImpuesto"), TextBox).Text
                    Tasa = CDec(CType(Impuestos.Items(i).FindControl("txtTasa"), TextBox).Text)
                    TotalImpuesto = CDec(CType(Impuestos.Items(i).FindControl("txtImporte"), TextBox).Text)

                    agregarParametroCOM("NumFactura", NumFacturaAplicada, SqlDbType.Int)
                    agregarParametroCOM("NumSerie", NumSerie, SqlDbType.Int)
                    agregarParametroCOM("TipoImpuesto", TipoImpuesto, SqlDbType.TinyInt)
                    agregarParametroCOM("TipoAplicacionImpuesto", TipoAplicacionImpuesto, SqlDbType.TinyInt)
                    agregarParametroCOM("Tasa", Tasa, SqlDbType.Float)
                    agregarParametroCOM("TotalImpuesto", TotalImpuesto, SqlDbType.Money)

                    Try
                        If objConn.State = ConnectionState.Closed Then
                            objConn.Open()
                        End If

                        NumFactura = objCmd.ExecuteScalar
                    Catch ex As Exception
                        Throw ex
                    End Try
                End If
            Next

            'Liberar Factura Especial a Facturacion Electronica
            objCmd = New SqlCommand("FE_ESP_RealizarFacturaEspecialTransaccion", Me.objConn)
            objCmd.CommandType = CommandType.StoredProcedure
            objCmd.Parameters.Clear()

            agregarParametroCOM("NumFactura", NumFacturaAplicada, SqlDbType.Int)
            agregarParametroCOM("NumSerie", NumSerie, SqlDbType.Int)
            agregarParametroCOM("EnviarCorreo", EnviarCorreo, SqlDbType.TinyInt)
            Try
                If objConn.State = ConnectionState.Closed Then
                    objConn.Open()
                End If
                NumFactura = objCmd.ExecuteScalar
            Catch ex As Exception
                Throw ex
            End Try
        End If

        Return NumFactura

    End Function

    ''' <summary>
    ''' Inserts the credit note header from objNotaCredito. If the header returns a number above 0,
    ''' the method writes that number back into the object and every article, sends each article,
    ''' then releases the note. ArticulosNotaCredito must not be Nothing when the header succeeds,
    ''' because the loop reads its Length.
    ''' </summary>
    Public Function RealizarNotaCredito(ByVal objNotaCredito As factNotaCredito, ByVal EnviarCorreo As Integer) As Integer
        objCmd = New SqlCommand("FE_NC_RealizarNotaCredito", Me.objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        With objNotaCredito
            agregarParametroCOM("NumEmpresa", .NumEmpresa, SqlDbType.Int)
            agregarParametroCOM("NumUsuario", .NumUsuario, SqlDbType.Int)
            agregarParametroCOM("NumSerieNC", .NumSerieNC, SqlDbType.Int)
            agregarParametroCOM("NumFacturaPadre", .NumFacturaPadre, SqlDbType.Int)
            agregarParametroCOM("NumSeriePadre", .NumSeriePadre, SqlDbType.Int)
            agregarParametroCOM("Monto", .Monto, SqlDbType.Float)
            agregarParametroCOM("Porcentaje", .Porcentaje, SqlDbType.Float)
            agregarParametroCOM("IVA", .IVA, SqlDbType.Float)
            agregarParametroCOM("Concepto", .Concepto, SqlDbType.VarChar)
            ' The object's Aplicada value is what tells the procedure whether to apply the note
            ' (AplicarNC).
            agregarParametroCOM("AplicarNC", .Aplicada, SqlDbType.Int)
            agregarParametroCOM("InfoAdicional", .InfoAdicional, SqlDbType.VarChar)
        End With

        Dim i As Integer
        Dim NumNotaCredito As Integer
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            NumNotaCredito = objCmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try

        If NumNotaCredito > 0 Then
            objNotaCredito.NumNotaCredito = NumNotaCredito

            ' NumNotaCredito is reused for each article's scalar. The object's own NumNotaCredito
            ' keeps the header number for the remaining calls.
            For i = 0 To objNotaCredito.ArticulosNotaCredito.Length - 1
                objNotaCredito.ArticulosNotaCredito(i).NumNotaCredito = objNotaCredito.NumNotaCredito
                objCmd = New SqlCommand("FE_NC_RealizarNotaCreditoArticulos", Me.objConn)
                objCmd.CommandType = CommandType.StoredProcedure
                objCmd.Parameters.Clear()

                ' The Double fields are converted to Decimal and then sent as Float.
                Dim Volumen As Decimal = CType(objNotaCredito.ArticulosNotaCredito(i).Volumen, Decimal)
                Dim Descripcion As String = objNotaCredito.ArticulosNotaCredito(i).Descripcion
                Dim Precio As Decimal = CType(objNotaCredito.ArticulosNotaCredito(i).Precio, Decimal)
                Dim Monto As Decimal = CType(objNotaCredito.ArticulosNotaCredito(i).Monto, Decimal)
                Dim TotalIVA As Decimal = CType(objNotaCredito.ArticulosNotaCredito(i).TotalIVA, Decimal)
                Dim IEPS As Decimal = CType(objNotaCredito.ArticulosNotaCredito(i).IEPS, Decimal)
                Dim TotalIEPS As Decimal = CType(objNotaCredito.ArticulosNotaCredito(i).TotalIEPS, Decimal)

                agregarParametroCOM("NumNotaCredito", objNotaCredito.NumNotaCredito, SqlDbType.Int)
                agregarParametroCOM("NumSerieNC", objNotaCredito.NumSerieNC, SqlDbType.Int)
                agregarParametroCOM("Volumen", Volumen, SqlDbType.Float)
                agregarParametroCOM("Descripcion", Descripcion, SqlDbType.VarChar)
                agregarParametroCOM("Precio", Precio, SqlDbType.Float)
                agregarParametroCOM("Monto", Monto, SqlDbType.Float)
                agregarParametroCOM("TotalIVA", TotalIVA, SqlDbType.Float)
                agregarParametroCOM("IEPS", IEPS, SqlDbType.Float)
                agregarParametroCOM("TotalIEPS", TotalIEPS, SqlDbType.Float)

                Try
                    If objConn.State = ConnectionState.Closed Then
                        objConn.Open()
                    End If
                    NumNotaCredito = objCmd.ExecuteScalar
                Catch ex As Exception
                    Throw ex
                End Try
            Next

            'Liberar Nota Credito a Facturacion Electronica
            objCmd = New SqlCommand("FE_ESP_RealizarNotaCreditoTransaccion", Me.objConn)
            objCmd.CommandType = CommandType.StoredProcedure
            objCmd.Parameters.Clear()

            agregarParametroCOM("NumNotaCredito", objNotaCredito.NumNotaCredito, SqlDbType.Int)
            agregarParametroCOM("NumSerieNC", objNotaCredito.NumSerieNC, SqlDbType.Int)
            agregarParametroCOM("EnviarCorreo", EnviarCorreo, SqlDbType.TinyInt)
            Try
                If objConn.State = ConnectionState.Closed Then
                    objConn.Open()
                End If
                NumNotaCredito = objCmd.ExecuteScalar
            Catch ex As Exception
                Throw ex
            End Try
        End If

        Return NumNotaCredito
    End Function

    ''' <summary>
    ''' Applies a credit note to an invoice with FE_NC_AplicarNotaCredito. There is no result and no
    ''' error handling, so any failure reaches the caller.
    ''' </summary>
    Public Sub AplicarNotaCredito(ByVal NumNotaCredito As Integer, ByVal NumSerieNC As Integer, ByVal NumFacturaAplicada As Integer, ByVal NumSerieAplicada As Integer, ByVal NumUsuario As Integer)
        objCmd = New SqlCommand("FE_NC_AplicarNotaCredito", Me.objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("NumNotaCredito", NumNotaCredito, SqlDbType.Int)
        agregarParametroCOM("NumSerieNC", NumSerieNC, SqlDbType.Int)
        agregarParametroCOM("NumFacturaAplicada", NumFacturaAplicada, SqlDbType.Int)
        agregarParametroCOM("NumSerieAplicada", NumSerieAplicada, SqlDbType.Int)
        agregarParametroCOM("NumUsuario", NumUsuario, SqlDbType.Int)

        If objConn.State = ConnectionState.Closed Then
            objConn.Open()
        End If

        objCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Cancels the note, then releases the cancellation with a second procedure. If the first call
    ''' throws, the release never runs. The release's scalar is returned.
    ''' </summary>
    Public Function CancelarNotaCredito(ByVal NumNotaCredito As Integer, ByVal NumSerieNC As Integer, ByVal NumUsuario As Integer) As Integer
        objCmd = New SqlCommand("FE_NC_CancelarNotaCredito", Me.objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        agregarParametroCOM("NumNotaCredito", NumNotaCredito, SqlDbType.Int)
        agregarParametroCOM("NumSerieNC", NumSerieNC, SqlDbType.Int)
        agregarParametroCOM("NumUsuario", NumUsuario, SqlDbType.Int)
        ' This local shadows the NumTransaccion property, so the property is not changed by this
        ' method.
        Dim NumTransaccion As Integer

        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objCmd.ExecuteNonQuery()

            'Liberar Cancelación de Nota de Crédito a Facturacion Electronica
            objCmd = New SqlCommand("FE_NC_CancelarNotaCreditoTransaccion", Me.objConn)
            objCmd.CommandType = CommandType.StoredProcedure

            agregarParametroCOM("NumNotaCredito", NumNotaCredito, SqlDbType.Int)
            agregarParametroCOM("NumSerieNC", NumSerieNC, SqlDbType.Int)

            Try
                If objConn.State = ConnectionState.Closed Then
                    objConn.Open()
                End If

                NumTransaccion = objCmd.ExecuteScalar
            Catch ex As Exception
                Throw ex
            End Try
        Catch ex As Exception
            Throw ex
        End Try

        Return NumTransaccion
    End Function

    ''' <summary>
    ''' Polls FE_AUTO_EsperarRespuesta every 500 ms until the transaction reaches a final state, or
    ''' until 40 seconds have passed since Fecha. Fecha must come from the same clock as Now, since
    ''' a later caller time never times out. Each retry is a recursive call with the same Fecha, so
    ''' a wait starting at Fecha runs about 80 rounds at most.
    ''' </summary>
    Public Function EsperarRespuesta(ByVal NumTransaccion As Integer, ByVal Fecha As Date) As Boolean

        EsperarRespuesta = False
        ' Once Fecha is more than 40 seconds in the past, the no-answer text is set and False is
        ' returned without querying.
        If DateAdd(DateInterval.Second, -40, Now) > Fecha Then
            Me.RespuestaTransaccion = "02 MENSAJE No HUBO RESPUESTA DEL PROGRAMA DE FACTURACION ELECTRONICA, REVISE QUE SE ESTE EJECUTANDO EN EL SERVIDOR"
            Return EsperarRespuesta
        End If

        DataAdapter("FE_AUTO_EsperarRespuesta", CommandType.StoredProcedure)

        objDA.SelectCommand.Parameters.Add("@NumTransaccion", SqlDbType.Int).Value = NumTransaccion

        Try
            objDA.Fill(Me.Data)

            ' Only a single-row result is interpreted. No rows, several rows or an unlisted
            ' operation fall through to the no-answer text and return False.
            If Me.Data.Rows.Count = 1 Then
                EstadoTransaccion = ToEntero(Me.Data.Rows(0).Item("Estado").ToString)
                Select Case Me.Data.Rows(0).Item("Operacion").ToString.ToUpper.Trim
                    Case "GENERACFD"
                        Select Case EstadoTransaccion
                            ' For GeneraCFD, states 8, 3, 5, 7 and 9 end the wait. State 8 reports
                            ' the file name, and the others report the Respuesta column. Any other
                            ' state sleeps and asks again.
                            Case 8, 3, 5, 7, 9
                                Me.RespuestaTransaccion = If(EstadoTransaccion = 8, Me.Data.Rows(0).Item("NombreArchivo").ToString, Me.Data.Rows(0).Item("Respuesta").ToString)
                                Me.NumFacturaE = If(Not IsDBNull(Me.Data.Rows(0).Item("NumFacturaE")), ToEntero(Me.Data.Rows(0).Item("NumFacturaE").ToString), 0)
                                Me.SerieE = If(Not IsDBNull(Me.Data.Rows(0).Item("SerieE")), Me.Data.Rows(0).Item("SerieE").ToString.Trim, "")
                                Me.NombreArchivo = If(Not IsDBNull(Me.Data.Rows(0).Item("NombreArchivo")), Me.Data.Rows(0).Item("NombreArchivo").ToString.Trim, "")
                                ' A NULL FechaFactura assigns Nothing, which leaves the Date
                                ' property at Date.MinValue.
                                Me.FechaFactura = If(IsDBNull(Me.Data.Rows(0).Item("FechaFactura")), Nothing, ToDateTime(Me.Data.Rows(0).Item("FechaFactura").ToString))
                                Return True
                            Case Else
                                System.Threading.Thread.Sleep(500)
                                Return EsperarRespuesta(NumTransaccion, Fecha)
                        End Select
                    Case "CANCELACFD"
                        Select Case EstadoTransaccion
                            ' For CancelaCFD, state 2 gives the fixed success text, state 3 gives
                            ' the procedure's Respuesta, and other states keep polling.
                            Case 2, 3
                                Me.RespuestaTransaccion = If(EstadoTransaccion = 2, "01 Nota de Credito Cancelada Correctamente", Me.Data.Rows(0).Item("Respuesta").ToString)
                                Return True
                            Case Else
                                System.Threading.Thread.Sleep(500)
                                Return EsperarRespuesta(NumTransaccion, Fecha)

                        End Select
                End Select
            End If
        Catch ex As SqlException
            ' A SqlException is reported through OnError, and then the code below still sets the
            ' no-answer text and returns False.
            OnError(Me, "Error al esperar Respuesta Transaccion de Factura Electronica", ex, "")
        End Try

        Me.RespuestaTransaccion = "02 MENSAJE No HUBO RESPUESTA DEL PROGRAMA DE FACTURACION ELECTRONICA, REVISE QUE SE ESTE EJECUTANDO EN EL SERVIDOR"
    End Function

    ''' <summary>
    ''' One batch updates the company's CodAccesoRem with HashContraseña of the trimmed new value
    ''' and inserts a TBitacora row with NumUsuario 0. The method returns 0 when the batch ran and 1
    ''' on any exception. The count of updated rows is not checked, so an unknown company still
    ''' returns 0. A Nothing password throws at Trim, outside the Try.
    ''' </summary>
    Public Function CambiarContraseña(ByVal NumEmpresa As Integer, ByVal ContraseñaNueva As String) As Integer
        objCmd = New SqlCommand("Update TEmpresas Set CodAccesoRem = @CodAccesoRem Where NumEmpresa = " & NumEmpresa.ToString & " Insert Into TBitacora (NumUsuario, NumEmpresa, Descripcion) Values (0, " & NumEmpresa.ToString & ", 'Cambio Contraseña') ", Me.objConn)
        objCmd.CommandType = CommandType.Text
        agregarParametroCOM("@CodAccesoRem", HashContraseña(ContraseñaNueva.Trim), SqlDbType.VarChar)

        Dim Respuesta As Integer = 0
        Try
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
            End If

            objCmd.ExecuteNonQuery()
        Catch ex As Exception
            Respuesta = 1
        End Try

        CambiarContraseña = Respuesta
    End Function
    ''' <summary>
    ''' Adds a parameter to objDA's SelectCommand, so objDA must already be built. valor is a
    ''' String, so Integer, Date and Decimal arguments are converted to text first: 42 arrives as
    ''' "42", and SqlClient converts it to tipo when the command runs. A Nothing value is not turned
    ''' into DBNull.Value, and SqlClient treats such a parameter as not supplied.
    ''' </summary>
    Protected Sub agregarParametroDA(ByVal param As String, ByVal valor As String, ByVal tipo As SqlDbType)
        objParam = New SqlParameter(param, tipo)
        objParam.Value = valor
        Me.objDA.SelectCommand.Parameters.Add(objParam)

    End Sub

    ''' <summary>
    ''' Same conversion rules as agregarParametroDA, but the parameter goes onto objCmd, so each
    ''' method must assign its new command before calling this.
    ''' </summary>
    Protected Sub agregarParametroCOM(ByVal param As String, ByVal valor As String, ByVal tipo As SqlDbType)
        objParam = New SqlParameter(param, tipo)
        objParam.Value = valor
        Me.objCmd.Parameters.Add(objParam)

    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Guards against running the cleanup twice.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Closes and disposes the connection only when called from Dispose(). Closing it rolls back
    ''' any pending transaction. The last table, adapter and command are disposed in either case.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

            If disposing Then
                Me.objConn.Close()
                Me.objConn.Dispose()
            End If

            If Not Me.Data Is Nothing Then Me.Data.Dispose()
            If Not Me.objDA Is Nothing Then Me.objDA.Dispose()
            If Not Me.objCmd Is Nothing Then Me.objCmd.Dispose()

        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Runs the cleanup once and tells the garbage collector that no finalizer needs to run for
    ''' this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Ticket data that CargarTicket copies from its single result row. Every field is a plain
    ''' public value, with no checks.
    ''' </summary>
    Public Class factMovimiento
        Public NumMov As Integer
        Public Producto As String
        Public Descripcion As String
        Public Volumen As Decimal
        Public Precio As Decimal
        Public IVA As Decimal
        Public Monto As Decimal
        Public Fecha As Date
        Public NumPosCarga As Integer
        Public NumEmpresa As Integer
        Public RFC As String
        Public Despachador As String
        Public CodigoTicket As String
    End Class

    ''' <summary>
    ''' BuscarProducto's result. ENCONTRADO stays False and the numbers stay 0 when no product
    ''' matched.
    ''' </summary>
    Public Class factProducto
        Public Producto As Integer
        Public Descripcion As String
        Public Precio As Double
        Public IEPS As Double

        Public ENCONTRADO As Boolean = False
    End Class

    ''' <summary>
    ''' Invoice header filled by BuscarFacturaE, with NULL columns left at the field type's default.
    ''' ArticulosFactura remains Nothing when the invoice has no lines.
    ''' </summary>
    Public Class factFactura
        Public NumFactura As Integer
        Public NumFacturaE As Integer
        Public NumSerie As Integer
        Public SerieE As String
        Public NumEmpresa As Integer
        Public RazonSocial As String
        Public RFC As String
        Public Direccion As String
        Public Colonia As String
        Public Ciudad As String
        Public Estado As String
        Public CodigoPostal As String
        Public Email As String
        Public Fecha_Emision As Date
        Public Concepto As String
        Public NumUsuario As Integer
        Public Cancelada As Integer
        Public Monto As Double
        Public MontoPagado As Double
        Public MontoGeneradoNC As Double
        Public TipoFactura As Integer
        Public TipoPago As Integer
        Public TipoPagoDesc As String
        Public InfoAdicional As String
        Public Fecha_Real As Date
        Public Fecha_Pago As Date
        Public IVA As Integer
        Public VerificadaCFD As Integer
        Public SerieElectronica As Integer
        Public ArticulosFactura As factArticulosFactura()
    End Class

    ''' <summary>
    ''' One invoice line, appended by BuscarFacturaEArticulos in the order the procedure returns the
    ''' rows.
    ''' </summary>
    Public Class factArticulosFactura
        Public NumFactura As Integer
        Public NumSerie As Integer
        Public Volumen As Double
        Public Descripcion As String
        Public Precio As Double
        Public Monto As Double
        Public IEPS As Double
        Public TotalIEPS As Double
        Public TotalIVA As Double
    End Class

    ''' <summary>
    ''' Serves both as BuscarNotaCreditoE's result and as RealizarNotaCredito's input. For creation,
    ''' the header fields sent as parameters and ArticulosNotaCredito must be set, and
    ''' NumNotaCredito is filled in afterwards.
    ''' </summary>
    Public Class factNotaCredito
        Public NumNotaCredito As Integer
        Public NumSerieNC As Integer
        Public NumNotaCreditoE As Integer
        Public SerieE As String
        Public NumFacturaAplicada As Integer
        Public NumSerieAplicada As Integer
        Public NumFacturaPadre As Integer
        Public NumSeriePadre As Integer
        Public Concepto As String
        Public NumUsuario As Integer
        Public Cancelada As Integer
        Public Monto As Double
        Public Aplicada As Integer
        Public TipoPago As Integer
        Public TipoPagoDesc As String
        Public InfoAdicional As String
        Public Fecha_Emision As Date
        Public Fecha_Real As Date
        Public Fecha_Aplicacion As Date
        Public Fecha_Cancelacion As Date
        Public Fecha_Cancelacion_Aplicacion As Date
        Public VerificadaCFD As Integer
        Public IVA As Integer
        Public Porcentaje As Double
        Public NumEmpresa As Integer
        Public RazonSocial As String
        Public RFC As String
        Public Direccion As String
        Public Colonia As String
        Public Ciudad As String
        Public Estado As String
        Public CodigoPostal As String
        Public Email As String
        Public ArticulosNotaCredito As factArticulosNotaCredito()
    End Class

    ''' <summary>
    ''' One credit note line. RealizarNotaCredito reads Volumen, Descripcion, Precio, Monto,
    ''' TotalIVA, IEPS and TotalIEPS from it and overwrites NumNotaCredito.
    ''' </summary>
    Public Class factArticulosNotaCredito
        Public NumNotaCredito As Integer
        Public NumSerieNC As Integer
        Public Volumen As Double
        Public Descripcion As String
        Public Precio As Double
        Public Monto As Double
        Public IEPS As Double
        Public TotalIEPS As Double
        Public TotalIVA As Double
    End Class

End Class
