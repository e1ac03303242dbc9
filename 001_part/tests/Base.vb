<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What every test shares: the login, the catalog the test run loads and a Trace listener that keeps what OnError reports.</summary>
Public Class Base
    Public Const BD As String = "facturas_test"
    Public Const Servidor As String = "127.0.0.1"

    Public Class Rastro : Inherits TraceListener
        Public ReadOnly Texto As New Text.StringBuilder
        Public Overrides Sub Write(ByVal message As String)
            Texto.Append(message)
        End Sub
        Public Overrides Sub WriteLine(ByVal message As String)
            Texto.AppendLine(message)
        End Sub
    End Class

    Protected ReadOnly Errores As New Rastro

    Public Sub New()
        factVariables.UserBD = "facturas"
        factVariables.PassBD = "facturas"
        Trace.Listeners.Add(Errores)
    End Sub

    ''' <summary>A value straight from the catalog, for what no method of the library reads back; Valores are @p0, @p1 and so on.</summary>
    Public Shared Function Escalar(ByVal Sql As String, ByVal ParamArray Valores() As Object) As Object
        Using Conn As New SqlClient.SqlConnection(String.Format("Data Source={0};Initial Catalog={1};User ID=facturas;Password=facturas", Servidor, BD))
            Conn.Open()
            Dim Comando As New SqlClient.SqlCommand(Sql, Conn)
            For i As Integer = 0 To Valores.Length - 1
                Comando.Parameters.AddWithValue("@p" & i, Valores(i))
            Next
            Return Comando.ExecuteScalar
        End Using
    End Function
End Class
