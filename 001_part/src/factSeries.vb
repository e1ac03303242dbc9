' Reads invoice series rows from a SQL Server database whose connection string comes from the
' "FacturasSqlServer" template, exposing the whole result table and copying the first row into
' properties. The constructor opens one connection that GetSeriesFact reuses through DataAdapter,
' and Dispose closes it. Failures are passed to OnError instead of being thrown to the caller.
Imports System.Data.SqlClient

Public Class factSeries : Implements IDisposable

    Private objConn As SqlConnection
    Private objParam As SqlParameter
    Private objCmd As SqlCommand
    Private objDA As SqlDataAdapter
    Private Data As DataTable
    Private BD_ As String
    Public Property NumSerie As Integer
    Public Property Descripcion As String
    Public Property NumFacturaSerie As Integer
    Public Property SerieE As String
    Public Property MetodoFacturacionE As String
    Public Property Opciones As String
   
    Public ReadOnly Property DtResultados As DataTable
        Get
            Return Data
        End Get
    End Property

    Public Sub New(ByVal BD As String, ByVal Server As String)
        ' The template's @USUARIO and @PASSWORD placeholders take the factVariables credentials,
        ' then @CATALOG and @SERVER take the constructor arguments.
        objConn = New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("FacturasSqlServer").ConnectionString.Replace("@USUARIO", factVariables.UserBD).Replace("@PASSWORD", factVariables.PassBD))
        objConn.ConnectionString = objConn.ConnectionString.Replace("@CATALOG", BD)
        objConn.ConnectionString = objConn.ConnectionString.Replace("@SERVER", Server)
        BD_ = BD
        Try
            objConn.Open()
        Catch i_Err As Exception
            OnError(Me, "Ocurrió un error al intentar conectarse a la base de datos.", i_Err, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each call replaces both the adapter and the results table, so DtResultados only ever
    ''' reflects the latest query.
    ''' </summary>
    Private Sub DataAdapter(ByVal pStrSQL As String)
        objDA = New SqlDataAdapter(pStrSQL, objConn)
        With objDA.SelectCommand
            .Parameters.Clear()
            .CommandText = pStrSQL
        End With
        Data = New DataTable("TablaC")
    End Sub

    Private Sub DataCommand(ByVal pStrSQL As String)
        objCmd = New SqlCommand("", objConn)
        With objCmd
            .Parameters.Clear()
            .CommandText = pStrSQL
        End With
    End Sub

    Public Function GetSeriesFact(ByVal NumSerie As Integer,  ByVal SerieE As String) As Boolean


        Dim bRes As Boolean = False
        ' A value of -1 for either argument acts as a wildcard, so GetSeriesFact(-1, "A") returns
        ' every series whose SerieBF is "A". Rows with NumSerie of zero or less are always
        ' excluded. The BD column echoes the catalog name into each row.
        DataAdapter("Select BD = @BD, NumSerie, Descripcion, NumFacturaSerie, LTrim(RTrim(Descripcion))+LTrim(RTrim(Str(NumFacturaSerie))) as DescripcionNumFactura, SerieBF as SerieE, MetodoFacturacionE, Opciones " + _
                    "From TSeriesFact Where NumSerie > 0 AND  (NumSerie = @NumSerie OR @NumSerie = -1) AND (SerieBF = @SerieE OR @SerieE = '-1') ")
        With objDA.SelectCommand.Parameters
            .Add("@BD", SqlDbType.VarChar).Value = BD_
            .Add("@NumSerie", SqlDbType.Int).Value = NumSerie
            .Add("@SerieE", SqlDbType.VarChar).Value = SerieE
        End With
        Try
            objDA.Fill(Data)
            ' Only the first row fills the properties. With no rows they keep their earlier
            ' values, yet the method still returns True.
            If Data.Rows.Count > 0 Then
                With Me
                    .NumSerie = ToEntero(Data.Rows(0)("NumSerie").ToString)
                    .Descripcion = Data.Rows(0)("Descripcion").ToString
                    .NumFacturaSerie = ToEntero(Data.Rows(0)("NumFacturaSerie").ToString)
                    .SerieE = Data.Rows(0)("SerieE").ToString
                    .MetodoFacturacionE = Data.Rows(0)("MetodoFacturacionE").ToString
                    .Opciones = Data.Rows(0)("Opciones").ToString

                End With
            End If
            bRes = True
        Catch ex As SqlClient.SqlException
            OnError(Me, "Ocurrió un error al consultar Las Series Fact.", ex, "")
        End Try
        Return bRes
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                objCmd = Nothing
                ' The connection is closed only on an explicit Dispose, not from finalization.
                objConn.Close()
                objConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
