Imports System.Globalization
Imports System.Threading

''' <summary>
''' Uses the library as the site does: lists the series, loads a ticket, previews its invoice, issues it and
''' looks it up. Arguments: catalog, server, ticket number (defaults facturas_ejemplo, 127.0.0.1, 1).
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        ' Missing arguments fall back to the defaults; a third argument that is not a whole number
        ' makes CInt throw before any connection is opened.
        Dim BD As String = If(args.Length > 0, args(0), "facturas_ejemplo")
        Dim Servidor As String = If(args.Length > 1, args(1), "127.0.0.1")
        Dim NumMov As Integer = If(args.Length > 2, CInt(args(2)), 1)
        ' The {n:C} amounts printed below are formatted with the current culture, so they show as
        ' Mexican pesos.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        factVariables.UserBD = "facturas"
        factVariables.PassBD = "facturas"

        Dim NumSerie As Integer
        Using Series As New factSeries(BD, Servidor)
            ' Passing -1 and "-1" applies no filter, so every series comes back, as SeriesTests
            ' expects.
            Series.GetSeriesFact(-1, "-1")
            For Each Serie As DataRow In Series.DtResultados.Rows
                Console.WriteLine("Serie {0} ({1}): siguiente factura {2}", Serie("NumSerie"), Serie("SerieE"), Serie("DescripcionNumFactura"))
            Next
            ' NumSerie holds the first row's series. It is copied out here because Series is
            ' disposed at End Using, and the invoice below still needs the number.
            NumSerie = Series.NumSerie
        End Using

        Using Facturas As New factFacturas(BD, Servidor)
            ' OrElse checks Movimiento only when CargarTicket returned True. A False result or an
            ' empty Movimiento both end the run.
            If Not Facturas.CargarTicket(NumMov, 1) OrElse Facturas.Movimiento Is Nothing Then
                Console.WriteLine("El ticket {0} no existe o ya está facturado.", NumMov)
                Return
            End If
            Dim Ticket = Facturas.Movimiento
            Console.WriteLine("Ticket {0}: {1} {2} l a {3:C} = {4:C} (IVA {5:C}), {6}", Ticket.CodigoTicket, Ticket.Producto, Ticket.Volumen, Ticket.Precio, Ticket.Monto, Ticket.IVA, Ticket.RFC)

            ' CargarFactura takes ticket numbers as comma-separated text, so a single ticket is
            ' passed as its number in a string.
            For Each Linea As DataRow In Facturas.CargarFactura(NumMov.ToString, Ticket.NumEmpresa).Tables(0).Rows
                Console.WriteLine("Vista previa: {0} {1} l, sin IVA {2:C}, IEPS {3:C}, IVA {4:C}", Linea("Descripcion"), Linea("Volumen"), Linea("MontoDesglosado"), Linea("TotalIEPS"), Linea("TotalIVA"))
            Next

            Facturas.RealizarFactura(NumSerie, NumMov.ToString, Ticket.NumEmpresa, 1, Ticket.Monto, 1, "", "Consumo de combustible", 0)
            ' EsperarRespuesta is given the moment the wait starts. On False, RespuestaTransaccion
            ' holds the reason.
            If Not Facturas.EsperarRespuesta(Facturas.NumTransaccion, Now) Then
                Console.WriteLine(Facturas.RespuestaTransaccion)
                Return
            End If
            Console.WriteLine("Factura emitida: folio {0}{1}, archivo {2}, fecha {3}", Facturas.SerieE, Facturas.NumFacturaE, Facturas.NombreArchivo, Facturas.FechaFactura)

            Dim Factura = Facturas.BuscarFacturaE(Facturas.NumFacturaE, Facturas.SerieE)
            Console.WriteLine("{0} ({1}): {2:C}, {3} artículo(s)", Factura.RazonSocial, Factura.RFC, Factura.Monto, Factura.ArticulosFactura.Length)
        End Using
    End Sub

End Module
