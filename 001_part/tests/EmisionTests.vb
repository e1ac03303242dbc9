Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class EmisionTests : Inherits Base

    ''' <summary>A template column's cell as the site's grids have it: a control a field, bound by ID.</summary>
    Private Class Plantilla : Implements ITemplate
        ''' <summary>
        ''' The IDs of the controls to create. Each is a three-letter prefix followed by the name of
        ''' the row column the control shows.
        ''' </summary>
        Private ReadOnly Campos As String()
        ''' <summary>
        ''' True makes TextBoxes, as in the taxes grid; False makes Labels, as in the articles grid.
        ''' </summary>
        Private ReadOnly ConTextBox As Boolean

        Public Sub New(ByVal ConTextBox As Boolean, ByVal ParamArray Campos As String())
            Me.Campos = Campos
            Me.ConTextBox = ConTextBox
        End Sub

        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
            For Each Campo In Campos
                Dim c As Control = If(ConTextBox, CType(New TextBox With {.ID = Campo}, Control), New Label With {.ID = Campo})
                ' On binding, the text is read from the DataGridItem's row under the ID minus its
                ' first three characters, so lblCantidad reads Cantidad and txtTasa reads Tasa. A
                ' DBNull cell becomes empty text.
                AddHandler c.DataBinding, Sub(s, e) CType(s, ITextControl).Text = CType(CType(s, Control).NamingContainer, DataGridItem).DataItem(Campo.Substring(3)).ToString
                container.Controls.Add(c)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' DataBind runs the template before the grid is returned, so each row's controls already hold
    ''' their text when the library reads them.
    ''' </summary>
    Private Shared Function Rejilla(ByVal Plantilla As Plantilla, ByVal ParamArray Filas As Object()()) As DataGrid
        Dim Tabla As New DataTable
        For Each Campo In {"Cantidad", "Descripcion", "Precio", "Importe", "TipoImpuesto", "TipoAplicacionImpuesto", "Tasa"}
            Tabla.Columns.Add(Campo)
        Next
        For Each Fila In Filas
            ' Rows.Add fills columns in order. A four-value row sets Cantidad, Descripcion, Precio
            ' and Importe and leaves the tax columns DBNull.
            Tabla.Rows.Add(Fila)
        Next
        Dim Grid As New DataGrid With {.AutoGenerateColumns = False, .DataSource = Tabla}
        Grid.Columns.Add(New TemplateColumn With {.ItemTemplate = Plantilla})
        Grid.DataBind()
        Return Grid
    End Function

    <Fact>
    Public Sub RealizarFacturaYEsperarRespuesta()
        Using Facturas As New factFacturas(BD, Servidor)
            ' Series 2 is letter B, so the folio, file name and stored row below all use B.
            Assert.True(Facturas.RealizarFactura(2, "3", 1, 5, 430D, 1, "", "Diesel", 1))
            ' Once this returns True, NumFacturaE, SerieE, NombreArchivo and FechaFactura describe
            ' the new invoice.
            Assert.True(Facturas.EsperarRespuesta(Facturas.NumTransaccion, Now))
            Dim Folio = Facturas.NumFacturaE
            Assert.Equal("B", Facturas.SerieE)
            Assert.Equal("TNO010101AB1_B" & Folio & ".xml", Facturas.NombreArchivo)
            Assert.Equal(Today, Facturas.FechaFactura.Date)

            Assert.True(Facturas.GetFacturas(Folio, 2, 1, -1, -1))
            Assert.Equal("B" & Folio, Facturas.DtResultados.Rows(0)("Folio"))
            Assert.Equal(8, Facturas.DtResultados.Rows(0)("EnviadoPorCorreo"))
            Dim Linea = Facturas.BuscarFacturaE(Folio, "B").ArticulosFactura.Single
            ' The line takes the catalog's product name DIESEL, not the Diesel concept passed in.
            Assert.Equal("DIESEL", Linea.Descripcion)
            Assert.Equal(430.0, Linea.Monto)

            ' A start time 41 seconds in the past already lies beyond the wait, so the same
            ' transaction now returns False with a no-response message.
            Assert.False(Facturas.EsperarRespuesta(Facturas.NumTransaccion, Now.AddSeconds(-41)))
            Assert.Contains("NO HUBO RESPUESTA", Facturas.RespuestaTransaccion.ToUpper)
        End Using
    End Sub

    <Fact>
    Public Sub RealizarFacturaEspecialDesdeLasRejillas()
        Dim Articulos = Rejilla(New Plantilla(False, "lblCantidad", "lblDescripcion", "lblPrecio", "lblImporte"),
                                New Object() {"2", "Lavado", "50", "100"}, New Object() {"1", "Revision", "16", "16"},
                                New Object() {"", "Total", "", "116"})
        ' Taxes: one row with Importe 18.56, type 1, application 1 and rate 16, plus an all-empty
        ' row.
        Dim Impuestos = Rejilla(New Plantilla(True, "txtTipoImpuesto", "txtTipoAplicacionImpuesto", "txtTasa", "txtImporte"),
                                New Object() {"", "", "", "18.56", "1", "1", "16"}, New Object() {"", "", "", "", "", "", ""})
        Using Facturas As New factFacturas(BD, Servidor)
            ' The amount 134.56 is the 116 article total plus the 18.56 tax. This call returns the
            ' transaction number itself.
            Dim NumTransaccion = Facturas.RealizarFacturaEspecial(2, 1, 5, 134.56D, 3, "1234", "Servicio", 0, Articulos, Impuestos)
            Assert.True(Facturas.EsperarRespuesta(NumTransaccion, Now))
            Dim Factura = Facturas.BuscarFacturaE(Facturas.NumFacturaE, "B")
            Assert.Equal("Servicio", Factura.Concepto)
            ' The grid's Total row is not stored as an article, so only Lavado and Revision
            ' remain.
            Assert.Equal({"Lavado", "Revision"}, Factura.ArticulosFactura.Select(Function(a) a.Descripcion))
            ' Only the filled tax row is stored, so the taxes add up to 18.56.
            Assert.Equal(18.56, Escalar("Select sum(TotalImpuesto) From TFacturasImpuestos Where NumSerie = 2 and NumFactura = @p0", Factura.NumFactura))
        End Using
    End Sub

    <Fact>
    Public Sub NotaDeCreditoAplicadaBuscadaYCancelada()
        ' NumNotaCredito is left unset here; RealizarNotaCredito fills it, and the later calls
        ' rely on that.
        Dim Nota As New factFacturas.factNotaCredito With {.NumEmpresa = 2, .NumUsuario = 5, .NumSerieNC = 2, .NumFacturaPadre = 101,
            .NumSeriePadre = 1, .Monto = 50, .Porcentaje = 10, .IVA = 16, .Concepto = "Descuento", .InfoAdicional = "",
            .ArticulosNotaCredito = {New factFacturas.factArticulosNotaCredito With {.Volumen = 1, .Descripcion = "Descuento", .Precio = 50, .Monto = 50, .TotalIVA = 6.9}}}
        Using Facturas As New factFacturas(BD, Servidor)
            Assert.True(Facturas.EsperarRespuesta(Facturas.RealizarNotaCredito(Nota, 0), Now))
            Assert.Equal("D", Facturas.SerieE)
            ' Applying the 50 note to invoice 101 lowers its balance from 300 to 250.
            Facturas.AplicarNotaCredito(Nota.NumNotaCredito, 2, 101, 1, 5)
            Facturas.GetFacturas(101, 1, -1, -1, -1)
            Assert.Equal(250.0, Facturas.DtResultados.Rows(0)("Adeudo"))

            Dim Buscada = Facturas.BuscarNotaCreditoE(Facturas.NumFacturaE, "D")
            Assert.Equal(Nota.NumNotaCredito, Buscada.NumNotaCredito)
            Assert.Equal(1, Buscada.Aplicada)
            Assert.Equal(101, Buscada.NumFacturaAplicada)
            Assert.Equal("Fletes Rapidos SA", Buscada.RazonSocial)
            Assert.Equal(6.9, Buscada.ArticulosNotaCredito.Single.TotalIVA)

            ' Cancelling also returns a transaction number to wait on. Afterwards the balance of
            ' invoice 101 is back to 300.
            Assert.True(Facturas.EsperarRespuesta(Facturas.CancelarNotaCredito(Nota.NumNotaCredito, 2, 5), Now))
            Assert.Equal("01 Nota de Credito Cancelada Correctamente", Facturas.RespuestaTransaccion)
            Facturas.GetFacturas(101, 1, -1, -1, -1)
            Assert.Equal(300.0, Facturas.DtResultados.Rows(0)("Adeudo"))
        End Using
    End Sub

    <Fact>
    Public Sub UnaTransaccionSqlDeshaceOConservaLaFactura()
        Using Facturas As New factFacturas(BD, Servidor)
            ' The first invoice runs inside a SQL transaction. RollBack undoes it, so ticket 4
            ' still loads as not yet invoiced.
            Facturas.IniciaTransacSQL()
            Assert.True(Facturas.RealizarFactura(2, "4", 1, 5, 220D, 1, "", "Premium", 0))
            Facturas.RollBack()
            Assert.True(Facturas.CargarTicket(4, 5))
            Assert.NotNull(Facturas.Movimiento)
            Facturas.IniciaTransacSQL()
            Assert.True(Facturas.RealizarFactura(2, "4", 1, 5, 220D, 1, "", "Premium", 0))
            ' Commit keeps this invoice, so the fresh load of ticket 4 below, run in its own
            ' committed transaction, leaves Movimiento empty.
            Facturas.Commit()
            Facturas.IniciaTransacSQL()
            Facturas.Movimiento = Nothing
            Assert.True(Facturas.CargarTicket(4, 5))
            Assert.Null(Facturas.Movimiento)
            Facturas.Commit()
        End Using
    End Sub

End Class
