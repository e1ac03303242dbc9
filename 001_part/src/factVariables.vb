''' <summary>
''' The SQL login that factFacturas and factSeries put in place of @USUARIO and @PASSWORD in the
''' FacturasSqlServer connection string. The caller sets both before opening a class.
''' </summary>
Public Class factVariables
    Public Shared Property UserBD As String = ""
    Public Shared Property PassBD As String = ""
End Class
