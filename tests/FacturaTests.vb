Imports System.Globalization
Imports System.Threading
Imports bdCOASVD

''' <summary>
''' Each test builds its input in memory and checks the records returned. The input is either a
''' DataSet of named tables or a list of facturasemitidas entities, and the records come from
''' Factura.RellenaFactura or Reclamacion.RellenaDatosReclamacion.
''' </summary>
Public Class FacturaTests
    Public Sub New()
        ' The constructor sets the culture, so every test starts with it. The expected strings
        ' below, with comma thousands separators, point decimals and English month names, depend
        ' on this culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    ''' <summary>
    ''' The header table holds two rows, but only one record comes back, built from the first row
    ''' (F-1). The extra SinPropiedad column does not stop the fill. T1, T2 and T3 become the
    ''' record's concepts, architects and promoters.
    ''' </summary>
    <Fact>
    Public Sub RellenaFacturaDesdeDataSetTomaLaPrimeraCabeceraYSusTablas()
        Dim ds As New DataSet
        Tabla(ds, "cabecera", "NumeroFactura,Nombre,SinPropiedad", {"F-1", "Peña S.L.", "x"}, {"F-2", "Otra", "y"})
        Tabla(ds, "T1", "Concepto,Importe", {"Proyecto", "100,00"})
        Tabla(ds, "T2", "Nombre", {"Ana"}, {"Luis"})
        Tabla(ds, "T3", "Promotor", {"Promociones Sur"})

        Dim f = Assert.Single(Factura.RellenaFactura(ds))
        Assert.Equal("F-1", f.NumeroFactura)
        Assert.Equal("Peña S.L.", f.Nombre)
        ' "100,00" comes back exactly as stored. The text is copied, not re-read as a number under
        ' the invariant culture.
        Assert.Equal("100,00", Assert.Single(f.Conceptos).Importe)
        Assert.Equal({"Ana", "Luis"}, f.Arquitectos.Select(Function(a) a.Nombre))
        Assert.Equal("Promociones Sur", Assert.Single(f.Promotores).Promotor)
    End Sub

    ''' <summary>
    ''' A header table alone still gives one record, and its three lists are empty, not Nothing. In
    ''' contrast, the entity overload below leaves Arquitectos and Promotores as Nothing when no
    ''' document is linked.
    ''' </summary>
    <Fact>
    Public Sub RellenaFacturaSinTablasDeLineasDejaListasVacias()
        Dim ds As New DataSet
        Tabla(ds, "cabecera", "Serie", {"A"})

        Dim f = Assert.Single(Factura.RellenaFactura(ds))
        Assert.Equal("A", f.Serie)
        Assert.Empty(f.Conceptos)
        Assert.Empty(f.Arquitectos)
        Assert.Empty(f.Promotores)
    End Sub

    ''' <summary>
    ''' The first invoice has a linked document, work, architect, promoter and detail line. The
    ''' second has only a number, series, address and QR link, which shows what the fill does when
    ''' those parts are missing.
    ''' </summary>
    <Fact>
    Public Sub RellenaFacturaDesdeFacturasEmitidasDaUnRegistroPorFactura()
        Dim Documento As New Documentos With {.Documento = "Proyecto", .idTipoDocumento = 1, .TiposDocumentos = New TiposDocumentos With {.Descripcion = "Básico"},
            .Trabajos = New Trabajos With {.NumeroExpediente = "E-1", .DescripcionTrabajo = "Vivienda", .TipoDomicilio = "Calle", .Domicilio = "Sol 2",
                .Municipios = New Municipios With {.Nombre = "Cáceres", .Provincias = New Provincias With {.Nombre = "Cáceres"}}}}
        Documento.ArqInter.Add(New ArqInter With {.Colegiados = New Colegiados With {.Nombre = "Ana", .Apellidos = "Núñez", .NIF = "1A"}})
        Documento.Propiedades.Add(New Propiedades With {.Entidades = New Entidades With {.RazonSocial = "Promociones Sur"}})
        Dim Completa As New facturasemitidas With {.NumeroFactura = "7", .seriesfacturas = New seriesfacturas With {.Codigo = "A"},
            .FechaFactura = #12/16/2026#, .EnlaceQR = "qr", .Domicilio = "Mayor 1", .Enumeraciones = New Enumeraciones With {.Descripcion = "Calle"},
            .BaseImponible1 = 1000D, .PorcentajeIVA1 = 21D, .PorcentajeIVA2 = 10D, .idDocumento = 3, .Documentos = Documento}
        Completa.detallesfacturasemitidas.Add(New detallesfacturasemitidas With {.Descripcion = "Honorarios", .Cantidad = 2D, .Importe = 500D})
        Dim Sola As New facturasemitidas With {.NumeroFactura = "8", .seriesfacturas = New seriesfacturas With {.Codigo = "B"}, .Domicilio = "Sol 3", .EnlaceQR = "qr"}

        Dim l = Factura.RellenaFactura(New List(Of facturasemitidas) From {Completa, Sola})

        Assert.Equal({"7", "8"}, l.Select(Function(f) f.NumeroFactura))
        With l(0)
            Assert.Equal("A", .Serie)
            ' FechaFactura comes out as day, month name and year under the invariant culture.
            Assert.Equal("16 December 2026", .Fecha)
            ' Direccion joins Enumeraciones.Descripcion ("Calle") and Domicilio with a space. The
            ' second invoice has no Enumeraciones and keeps just "Sol 3".
            Assert.Equal("Calle Mayor 1", .Direccion)
            ' BaseImponible1 = 1000 gives a thousands separator and two decimals: "1,000.00".
            Assert.Equal("1,000.00", .BIM1)
            ' The expected "10 %" matches PorcentajeIVA2 (10), not PorcentajeIVA1 (21). The second
            ' invoice, with both at zero, gives "0 %".
            Assert.Equal("10 %", .IVA)
            ' Emplazamiento joins the work's TipoDomicilio and Domicilio: "Calle" + "Sol 2".
            Assert.Equal("Calle Sol 2", .Emplazamiento)
            Assert.Equal("Cáceres", .ProvinciaEmplazamiento)
            Assert.Equal("Básico", .TipoDoc)
            ' idTipoDocumentoSOLDEREL is not set, so the internal document type is an empty string
            ' rather than Nothing.
            Assert.Equal("", .TipoDocInterno)
            Assert.Equal("qr", .EnlaceQR)
            ' The architect's Nombre and Apellidos are joined, and the same "Ana Núñez" appears in
            ' both Apellidos and Nombre of the record.
            Assert.Equal("Ana Núñez", Assert.Single(.Arquitectos).Apellidos)
            Assert.Equal("Ana Núñez", .Arquitectos(0).Nombre)
            Assert.Equal("Promociones Sur", Assert.Single(.Promotores).Nombre)
            ' Cantidad 2 prints without decimals and Importe 500 prints with two, so the two
            ' amounts are formatted differently.
            Assert.Equal({"2", "Honorarios", "500.00"}, {.Conceptos(0).Cantidad, .Conceptos(0).Concepto, .Conceptos(0).Importe})
        End With
        With l(1)
            Assert.Null(.Denominacion)
            Assert.Null(.Arquitectos)
            Assert.Null(.Promotores)
            Assert.Empty(.Conceptos)
            Assert.Equal("Sol 3", .Direccion)
            ' Without a FechaFactura the date is "", and EnlaceQR is also "" here even though it
            ' was set to "qr".
            Assert.Equal("", .Fecha)
            Assert.Equal("", .EnlaceQR)
            Assert.Equal("0 %", .IVA)
        End With
    End Sub

    <Fact>
    Public Sub RellenaDatosReclamacionUneLosRecibosPorCIF()
        Dim ds As New DataSet
        Dim Cabecera = Tabla(ds, "Cabecera", "Nombre,CIF,SinPropiedad", {"Ana", "O'Brien", "x"}, {DBNull.Value, "B2", "y"})
        Cabecera.Columns.Add("Total", GetType(Integer))
        Cabecera.Rows(0)("Total") = 40
        Tabla(ds, "Recibos", "Concepto,Importe,CIF,Causa", {"Cuota 1", "10", "O'Brien"}, {"Cuota 2", "20", "B2"}, {"Cuota 3", "30", "O'Brien"})

        Dim l = Reclamacion.RellenaDatosReclamacion(ds)

        Assert.Equal({"O'Brien", "B2"}, l.Select(Function(r) r.CIF))
        ' A DBNull Nombre comes back as "". So does the unset Total of the second row, while the
        ' first row's integer 40 becomes "40".
        Assert.Equal({"Ana", ""}, l.Select(Function(r) r.Nombre))
        Assert.Equal({"40", ""}, l.Select(Function(r) r.Total))
        Assert.Equal({"Cuota 1", "Cuota 3"}, l(0).Desgloses.Select(Function(d) d.Concepto))
        ' Causa is given no value in any receipt row, and it comes back as "".
        Assert.Equal({"20", ""}, {Assert.Single(l(1).Desgloses).Importe, l(1).Desgloses(0).Causa})
    End Sub

    <Fact>
    Public Sub RellenaDatosReclamacionSinRecibosLanzaConLaCausaDentro()
        Dim ds As New DataSet
        Tabla(ds, "Cabecera", "CIF", {"B1"})

        Dim ex = Assert.Throws(Of Exception)(Function() Reclamacion.RellenaDatosReclamacion(ds))
        Assert.IsType(Of NullReferenceException)(ex.InnerException)
    End Sub
End Class
