Imports System.Globalization
Imports System.Threading

Public Class ClientesTests : Inherits Base

    <Fact>
    Public Sub AccesoDeClientes()
        Using Facturas As New factFacturas(BD, Servidor)
            Assert.Equal(1, Facturas.VerificarRFCs("TNO010101AB1"))
            Assert.Equal(0, Facturas.VerificarRFCs("XAXX010101000"))
            ' CargarEmpresas returns a row only when the access code matches; a wrong code yields
            ' an empty table, not an error.
            Assert.Equal(1, Facturas.CargarEmpresas("TNO010101AB1", "clave1").Tables(0).Rows.Count)
            Assert.Equal(0, Facturas.CargarEmpresas("TNO010101AB1", "otra").Tables(0).Rows.Count)

            ' CambiarContraseña returns 0 on success. The spaces around the new code are dropped,
            ' since the plain "nueva" logs in on the next line.
            Assert.Equal(0, Facturas.CambiarContraseña(2, " nueva "))
            Assert.Equal(1, Facturas.CargarEmpresas("FRA020202CD2", "nueva").Tables(0).Rows.Count)
            Assert.Equal(1, Escalar("Select count(*) From TBitacora Where NumEmpresa = 2 and Descripcion = 'Cambio Contraseña'"))
            ' The stored code must not contain the plain text, because HashContraseña keeps the
            ' Base64 of its SHA-256 instead.
            Assert.DoesNotContain("nueva", CStr(Escalar("Select CodAccesoRem From TEmpresas Where NumEmpresa = 2")))
            ' An empty code clears the stored one, and after that the RFC alone loads the company.
            Assert.Equal(0, Facturas.CambiarContraseña(2, ""))
            Assert.Equal(1, Facturas.CargarEmpresas("FRA020202CD2").Tables(0).Rows.Count)
        End Using
        ' Base's constructor sets the correct login again for each test, so breaking it here
        ' affects only this test. With the wrong login CambiarContraseña returns 1.
        factVariables.PassBD = "otra"
        Using Facturas As New factFacturas(BD, Servidor)
            Assert.Equal(1, Facturas.CambiarContraseña(2, "nueva"))
        End Using
    End Sub

    <Fact>
    Public Sub CargarTicketLlenaElMovimiento()
        Using Facturas As New factFacturas(BD, Servidor)
            Assert.True(Facturas.CargarTicket(1, 5))
            With Facturas.Movimiento
                Assert.Equal("MAGNA", .Producto)
                Assert.Equal(10D, .Volumen)
                Assert.Equal(200D, .Monto)
                Assert.Equal(27.09D, .IVA)
                Assert.Equal(#12/1/2026 8:00:00 AM#, .Fecha)
                Assert.Equal(1, .NumEmpresa)
                Assert.Equal("TNO010101AB1", .RFC)
                Assert.Equal("Juan Perez", .Despachador)
                Assert.Equal("T0001", .CodigoTicket)
            End With
            ' Clearing Movimiento first proves that the Null below comes from the next call and
            ' not from the ticket loaded above.
            Facturas.Movimiento = Nothing
            ' For ticket 6 the call still returns True but leaves Movimiento empty, the case
            ' Program reports as a ticket that is missing or already invoiced.
            Assert.True(Facturas.CargarTicket(6, 5))
            Assert.Null(Facturas.Movimiento)
        End Using
    End Sub

    <Fact>
    Public Sub CargarFacturaAgrupaLosTicketsConSusImpuestos()
        Dim Cultura = Thread.CurrentThread.CurrentCulture
        ' The culture is switched for the call and restored in Finally, so later tests on this
        ' thread keep the culture they had.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Try
            Using Facturas As New factFacturas(BD, Servidor)
                ' Tickets 1, 2 and 5 collapse into one MAGNA line. Ticket 1 alone brings 10 l and
                ' 200, so the others add 5 l and 100, for totals of 15 l and 300.
                Dim Lineas = Facturas.CargarFactura("1, 2, 5", 1).Tables(0)
                Assert.Equal(1, Lineas.Rows.Count)
                Dim Fila = Lineas.Rows(0)
                Assert.Equal("MAGNA", Fila("Descripcion"))
                Assert.Equal(15.0, Fila("Volumen"))
                Assert.Equal(300.0, Fila("Monto"))
                Assert.Equal(17.29, Fila("PrecioDesglosado"))
                Assert.Equal(259.37, Fila("MontoDesglosado"))
                ' IEPS is compared to six decimals and IVA to four. The 5.4 equals the 15 l times
                ' the 0.36 IEPS that BuscarProducto gives for MAGNA.
                Assert.Equal(5.4, Fila("TotalIEPS"), 6)
                Assert.Equal(40.6345, Fila("TotalIVA"), 4)
            End Using
        Finally
            Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Fact>
    Public Sub BuscarFacturaEConSusArticulos()
        Using Facturas As New factFacturas(BD, Servidor)
            ' The lookup by folio and series letter, by folio and series number, and by a single
            ' number must all reach invoice 100 with the same data.
            For Each Factura In {Facturas.BuscarFacturaE(100, "A"), Facturas.BuscarFacturaE(100, 1), Facturas.BuscarFacturaE(1)}
                Assert.Equal(100, Factura.NumFactura)
                Assert.Equal("Transportes del Norte SA de CV", Factura.RazonSocial)
                Assert.Equal("NUEVO LEON", Factura.Estado)
                Assert.Equal("Efectivo", Factura.TipoPagoDesc)
                Assert.Equal(500.0, Factura.Monto)
                Assert.Equal("MAGNA", Factura.ArticulosFactura.Single.Descripcion)
                Assert.Equal(67.72, Factura.ArticulosFactura.Single.TotalIVA)
            Next
        End Using
    End Sub

End Class
