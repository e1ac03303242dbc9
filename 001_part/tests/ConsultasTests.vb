''' <summary>
''' Runs the library's queries against the test catalog and checks both the rows returned and the
''' columns the library computes from them. Arguments of -1 leave that filter off. With a bad login
''' the queries return False and report through OnError instead of throwing.
''' </summary>
Public Class ConsultasTests : Inherits Base

    <Fact>
    Public Sub GetFacturasFiltraYCalculaSusColumnas()
        Using Facturas As New factFacturas(BD, Servidor)
            ' These filters leave only invoice 100, and the NumFactura property takes its value
            ' from that row.
            Assert.True(Facturas.GetFacturas(-1, 1, 1, 100, 100))
            Assert.Equal(1, Facturas.DtResultados.Rows.Count)
            Assert.Equal(100, Facturas.NumFactura)
            Dim Fila = Facturas.DtResultados.Rows(0)
            ' Factura joins RefID and Folio with a dash, so FAC100 and A100 give FAC100-A100.
            ' NombreArchivo is the RFC, an underscore, the folio and .xml.
            Assert.Equal("FAC100-A100", Fila("Factura"))
            Assert.Equal("FAC100", Fila("RefID"))
            Assert.Equal("A100", Fila("Folio"))
            Assert.Equal(300.0, Fila("Adeudo"))
            Assert.Equal("", Fila("ErrorFacturaElectronica"))
            Assert.Equal(1, Fila("VerificadaCCFD"))
            Assert.Equal(8, Fila("EnviadoPorCorreo"))
            Assert.Equal("TNO010101AB1_A100.xml", Fila("NombreArchivo"))
            Assert.Equal("TNO", Fila("Siglas"))

            Assert.True(Facturas.GetFacturas(101, -1, -1, -1, -1))
            Assert.Equal(101, Facturas.NumFactura)
            Fila = Facturas.DtResultados.Rows(0)
            ' Invoice 101 carries its electronic-invoice error text, and its file name and mailing
            ' columns come back as DBNull.
            Assert.Equal("03 RFC del receptor invalido", Fila("ErrorFacturaElectronica"))
            Assert.Equal(DBNull.Value, Fila("NombreArchivo"))
            Assert.Equal(DBNull.Value, Fila("EnviadoPorCorreo"))

            Assert.True(Facturas.GetFacturas(-1, -1, 2, -1, -1))
            ' Setting the third filter to 2 still returns rows, but invoice 100 is no longer among
            ' them.
            Assert.True(Facturas.DtResultados.Select("NumFactura = 100").Length = 0 AndAlso Facturas.DtResultados.Rows.Count > 0)
        End Using
    End Sub

    <Fact>
    Public Sub CargarFacturasDeUnaEmpresa()
        Using Facturas As New factFacturas(BD, Servidor)
            ' Factura here holds only the folio, and Fecha is text in year-month-day hour:minute
            ' form. Company 2 does not see FAC100.
            Dim Fila = Facturas.CargarFacturas(1).Tables(0).Select("RefID = 'FAC100'")(0)
            Assert.Equal("A100", Fila("Factura"))
            Assert.Equal("2026-11-01 10:30", Fila("Fecha"))
            Assert.Equal(0, Facturas.CargarFacturas(2).Tables(0).Select("RefID = 'FAC100'").Length)
        End Using
    End Sub

    <Fact>
    Public Sub Catalogos()
        Using Facturas As New factFacturas(BD, Servidor)
            Assert.True(Facturas.GetFormasPago())
            Assert.Equal(6, Facturas.DtResultados.Rows.Count)
            Assert.True(Facturas.GetFormasPago("EFECTIVO"))
            Assert.Equal(1, Facturas.DtResultados.Rows.Count)
            Assert.Equal(1, Facturas.DtResultados.Rows(0)("TipoPago"))
            Assert.Equal("IVA", Facturas.BuscarImpuestos.Tables(0).Rows(0)("Descripcion"))
            Dim Estados = Facturas.CargarEstados.Tables(0)
            Assert.Equal(32, Estados.Rows.Count)
            Assert.Equal("AGUASCALIENTES", Estados.Rows(0)("Descripcion"))
        End Using
    End Sub

    <Theory>
    <InlineData("MAGNA", "MAGNA", 20.0, 0.36)>
    <InlineData("34006", "DIESEL", 21.5, 0.2988)>
    Public Sub BuscarProductoPorDescripcionOCodigo(ByVal Buscado As String, ByVal Descripcion As String, ByVal Precio As Double, ByVal IEPS As Double)
        Using Facturas As New factFacturas(BD, Servidor)
            ' Both the description and the product code work as search text: 34006 finds DIESEL.
            Dim Producto = Facturas.BuscarProducto(Buscado)
            Assert.True(Producto.ENCONTRADO)
            Assert.Equal(Descripcion, Producto.Descripcion)
            Assert.Equal(Precio, Producto.Precio)
            Assert.Equal(IEPS, Producto.IEPS)
            ' A product that is not in the catalog gives ENCONTRADO False rather than an error.
            Assert.False(Facturas.BuscarProducto("GAS LP").ENCONTRADO)
        End Using
    End Sub

    <Fact>
    Public Sub CargarTransaccionesEntreFechas()
        Using Facturas As New factFacturas(BD, Servidor)
            Dim Transacciones = Facturas.CargarTransacciones(#11/1/2026#, #11/3/2026#, "GeneraCFD").Tables(0)
            ' Assert.Equal on sequences also checks order, so the transactions must come back as
            ' 100 and then 101.
            Assert.Equal({100, 101}, Transacciones.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("NumFactura"))))
        End Using
    End Sub

    <Fact>
    Public Sub UnErrorDeSqlDevuelveFalsePorOnError()
        factVariables.PassBD = "otra"
        Using Facturas As New factFacturas(BD, Servidor)
            ' Each failing query returns False and leaves its own message in the trace.
            Assert.False(Facturas.GetFacturas(-1, -1, -1, -1, -1))
            Assert.Contains("Ocurrió un error al consultar Las Facturas.", Errores.Texto.ToString)
            Assert.False(Facturas.GetFormasPago())
            Assert.Contains("Ocurrió un error al consultar Las Formas de Pago.", Errores.Texto.ToString)
        End Using
    End Sub

End Class
