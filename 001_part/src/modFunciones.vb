Imports System.Globalization

Public Module modFunciones

    ''' <summary>
    ''' Reports an error that the caller catches and carries on from: the message, the exception's
    ''' message and the extra text go to System.Diagnostics.Trace. It never throws.
    ''' </summary>
    Public Sub OnError(ByVal sender As Object, ByVal Mensaje As String, ByVal ex As Exception, ByVal Extra As String)
        Dim Origen As String = If(sender Is Nothing, "", sender.GetType.Name)
        Dim Detalle As String = If(ex Is Nothing, "", ex.Message)
        Trace.TraceError("{0}: {1} {2} {3}", Origen, Mensaje, Detalle, Extra)
    End Sub

    ''' <summary>
    ''' A company's access code as TEmpresas keeps it and FE_AUTO_CargarEmpresas compares it: the Base64 of its
    ''' SHA-256, never the code itself. An empty code, a company without one, stays empty.
    ''' </summary>
    Public Function HashContraseña(ByVal Contraseña As String) As String
        If Contraseña = "" Then Return ""
        Using Sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Return Convert.ToBase64String(Sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Contraseña)))
        End Using
    End Function

    ''' <summary>The text of a DataRow cell as an Integer; text that holds no number gives 0.</summary>
    Public Function ToEntero(ByVal Texto As String) As Integer
        Dim Valor As Integer
        If Integer.TryParse(Texto, NumberStyles.Any, CultureInfo.CurrentCulture, Valor) Then Return Valor
        Return 0
    End Function

    ''' <summary>The text of a DataRow cell as a Double; text that holds no number gives Predeterminado.</summary>
    Public Function ToDouble(ByVal Texto As String, ByVal Predeterminado As Double) As Double
        Dim Valor As Double
        If Double.TryParse(Texto, NumberStyles.Any, CultureInfo.CurrentCulture, Valor) Then Return Valor
        Return Predeterminado
    End Function

    ''' <summary>The text of a DataRow cell as a Date; text that holds no date gives Nothing.</summary>
    Public Function ToDateTime(ByVal Texto As String) As Date
        Dim Valor As Date
        If Date.TryParse(Texto, CultureInfo.CurrentCulture, DateTimeStyles.None, Valor) Then Return Valor
        Return Nothing
    End Function

End Module
