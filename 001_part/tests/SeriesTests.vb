''' <summary>
''' Checks the two ways series are read: factSeries.GetSeriesFact, which fills DtResultados and
''' copies the first row into its properties, and factFacturas's invoice and credit-note series
''' lookups.
''' </summary>
Public Class SeriesTests : Inherits Base

    <Fact>
    Public Sub GetSeriesFactDevuelveTodasYCopiaLaPrimera()
        Using Series As New factSeries(BD, Servidor)
            Assert.True(Series.GetSeriesFact(-1, "-1"))
            Assert.Equal(2, Series.DtResultados.Rows.Count)
            Dim Fila = Series.DtResultados.Rows(0)
            Assert.Equal("FAC120", Fila("DescripcionNumFactura"))
            Assert.Equal(BD, Fila("BD"))
            Assert.Equal(1, Series.NumSerie)
            ' Descripcion keeps its trailing space, while DescripcionNumFactura above reads
            ' FAC120.
            Assert.Equal("FAC ", Series.Descripcion)
            Assert.Equal(120, Series.NumFacturaSerie)
            Assert.Equal("A", Series.SerieE)
            Assert.Equal("CFD", Series.MetodoFacturacionE)

            ' Both the number and the letter must match: 2 with B gives one row, and 2 with A
            ' gives none, yet that call still returns True.
            Assert.True(Series.GetSeriesFact(2, "B"))
            Assert.Equal(1, Series.DtResultados.Rows.Count)
            Assert.Equal(2, Series.NumSerie)
            Assert.Equal("ESP", Series.Descripcion)
            Assert.True(Series.GetSeriesFact(2, "A"))
            Assert.Equal(0, Series.DtResultados.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SeriesDeFacturas()
        Using Facturas As New factFacturas(BD, Servidor)
            ' The next invoice comes back as text: the series letter, padding spaces, then 120.
            Assert.Equal("A       120", Facturas.CargarSiguienteFactura(1))
            Dim Series = Facturas.BuscarSeries.Tables(0)
            Assert.Equal({1, 2}, Series.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("NumSerie"))))
            Assert.Equal(2, Facturas.ToNumSerie("B"))
        End Using
    End Sub

    <Fact>
    Public Sub SeriesDeNotasDeCredito()
        Using Facturas As New factFacturas(BD, Servidor)
            Dim Series = Facturas.BuscarSeriesNC.Tables(0)
            Assert.Equal("NC15", Series.Select("NumSerieNC = 1")(0)("NumNCSiguiente"))
            Assert.Equal(2, Series.Rows.Count)
            Assert.Equal(15, Facturas.CargarSiguienteNotaCredito(1))
            ' Asking twice gives 15 both times, so reading the next credit-note number does not
            ' advance it.
            Assert.Equal(15, Facturas.CargarSiguienteNotaCredito(1))
        End Using
    End Sub

End Class
