''' <summary>
''' Checks that a failed connection, whether no server answers or the login is refused, does not
''' throw from the factSeries constructor but is reported through OnError into the Errores listener.
''' </summary>
Public Class ConexionTests : Inherits Base

    <Fact>
    Public Sub SinServidorNoLanzaYReportaPorOnError()
        Using Series As New factSeries(BD, "127.0.0.1,1")
            Assert.Contains("Ocurrió un error al intentar conectarse a la base de datos.", Errores.Texto.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub ContraseñaErroneaVaAOnError()
        factVariables.PassBD = "otra"
        Using Series As New factSeries(BD, Servidor)
            Assert.Contains("Ocurrió un error al intentar conectarse a la base de datos.", Errores.Texto.ToString)
            Assert.Contains("password authentication failed", Errores.Texto.ToString)
        End Using
    End Sub

End Class
