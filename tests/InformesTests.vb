Imports System.IO
Imports System.Text
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports UglyToad.PdfPig

''' <summary>
''' These tests cover the Informes module's PDF and DOCX helpers and the xrARListadoPYF report,
''' mostly by comparing the text read back from the PDFs produced.
''' </summary>
Public Class InformesTests
    ''' <summary>
    ''' The header band prints the Fecha parameter. The first detail label's Text binding,
    ''' [Concepto], takes the place of its literal "Concepto", while the second label keeps its
    ''' literal text with the [Importe] field.
    ''' </summary>
    Private Const Plantilla = "<XtraReportsLayoutSerializer ControlType=""DevExpress.XtraReports.UI.XtraReport"" Name=""Informe"">
  <Parameters><Item1 Name=""Fecha"" /></Parameters>
  <Bands>
    <Item1 ControlType=""ReportHeaderBand"" Name=""Cabecera""><Controls><Item1 ControlType=""XRLabel"" Text=""Fecha: [Parameters.Fecha]"" /></Controls></Item1>
    <Item2 ControlType=""DetailBand"" Name=""Detalle""><Controls>
      <Item1 ControlType=""XRLabel"" Text=""Concepto""><ExpressionBindings><Item1 PropertyName=""Text"" Expression=""[Concepto]"" /></ExpressionBindings></Item1>
      <Item2 ControlType=""XRLabel"" Text=""[Importe] €"" />
    </Controls></Item2>
  </Bands>
</XtraReportsLayoutSerializer>"

    Private ReadOnly Conceptos As New List(Of ConceptoFactura) From {
        New ConceptoFactura With {.Concepto = "Proyecto básico", .Importe = "100"},
        New ConceptoFactura With {.Concepto = "Dirección de obra", .Importe = "200"}}

    <Fact>
    Public Sub GeneraPDFRellenaCadaRegistroYLaFecha()
        ' Both overloads are run, the one writing to a file path and the one returning a stream,
        ' and both outputs must read the same.
        Dim Fichero = Path.GetTempFileName()
        Informes.GeneraPDF(Encoding.UTF8.GetBytes(Plantilla), Conceptos, Fichero)
        Dim Stream = Informes.GeneraPDF(Encoding.UTF8.GetBytes(Plantilla), Conceptos)

        For Each Pdf In {File.ReadAllBytes(Fichero), Stream.ToArray()}
            ' Dots are escaped because some cultures' short date contains them, and dots are regex
            ' metacharacters. The pattern pins the header's date and both concepts in list order.
            Assert.Matches("^Fecha: " & Date.Today.ToString("d").Replace(".", "\.") & " .* Proyecto básico 100 € Dirección de obra 200 €$", TextoPdf(Pdf))
        Next
    End Sub

    <Fact>
    Public Sub GeneraPDFSinParametroFechaTambienExporta()
        ' With no Fecha parameter in the layout, the placeholder fills with nothing and the export
        ' still succeeds. A single ConceptoFactura, not a list, still gives one detail row.
        Dim Pdf = Informes.GeneraPDF(Encoding.UTF8.GetBytes(Plantilla.Replace("<Item1 Name=""Fecha"" />", "")), Conceptos(0)).ToArray()

        Assert.Equal("Fecha: Proyecto básico 100 €", TextoPdf(Pdf))
    End Sub

    <Fact>
    Public Sub XrARListadoPYFSeCreaConSusBandasYExporta()
        Using Informe As New xrARListadoPYF
            ' The bands come from the report's own designer code, in this order.
            Assert.Equal({"TopMargin", "BottomMargin", "Detail"}, Informe.Bands.Select(Function(b) b.Name))
            ' datosperitos has no properties, so one record gives a detail band with every field
            ' left empty.
            Informe.DataSource = New List(Of datosperitos) From {New datosperitos}
            Informe.CreateDocument()
            Dim Pdf As New MemoryStream
            Informe.ExportToPdf(Pdf)

            Using Documento = PdfDocument.Open(Pdf.ToArray())
                Assert.Equal(1, Documento.NumberOfPages)
            End Using
        End Using
    End Sub

    Private Shared ReadOnly Registros As New List(Of Reclamacion) From {
        New Reclamacion With {.Nombre = "Ana Núñez", .CIF = "B1"},
        New Reclamacion With {.Nombre = "Luis Peña", .CIF = "B2"}}

    ''' <summary>A DOCX whose first paragraph holds a simple MERGEFIELD and whose second a complex one.</summary>
    Private Shared Function Docx() As Byte()
        ' The first paragraph keeps the trailing space of "Sr. " so the merged text reads "Sr. Ana
        ' Núñez". The complex field's code carries a double space and a MERGEFORMAT switch, which
        ' the merge has to step over to find CIF.
        Dim ms As New MemoryStream
        Using Documento = WordprocessingDocument.Create(ms, WordprocessingDocumentType.Document)
            Documento.AddMainDocumentPart().Document = New Document(New Body(
                New Paragraph(New Run(New Text("Sr. ") With {.Space = SpaceProcessingModeValues.Preserve}), New SimpleField(New Run(New Text("«Nombre»"))) With {.Instruction = " MERGEFIELD Nombre "}),
                New Paragraph(New Run(New FieldChar With {.FieldCharType = FieldCharValues.Begin}), New Run(New FieldCode(" MERGEFIELD  CIF \* MERGEFORMAT ")),
                    New Run(New FieldChar With {.FieldCharType = FieldCharValues.Separate}), New Run(New Text("«CIF»")), New Run(New FieldChar With {.FieldCharType = FieldCharValues.End})),
                New SectionProperties()))
        End Using
        ' The array is taken after the Using block, because disposing the WordprocessingDocument
        ' is what writes the package into the stream.
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' The merge runs with and without the progress display, and in both cases the splash must be
    ''' closed afterwards.
    ''' </summary>
    <Theory, InlineData(False), InlineData(True)>
    Public Sub FusionaPlantillaConDatosDaUnaSeccionPorRegistro(MostrarProgreso As Boolean)
        Dim Fusionado = Informes.FusionaPlantillaConDatos(Docx(), Registros, MostrarProgreso)

        Assert.False(DXSplashScreen.IsActive)
        Using Documento = WordprocessingDocument.Open(New MemoryStream(Fusionado.ToArray()), False)
            Dim Cuerpo = Documento.MainDocumentPart.Document.Body
            ' Each record contributes its two paragraphs. The empty paragraph between them carries
            ' the section break that ends the first record's section.
            Assert.Equal({"Sr. Ana Núñez", "B1", "", "Sr. Luis Peña", "B2"}, Cuerpo.Elements(Of Paragraph).Select(Function(p) p.InnerText))
            Assert.NotNull(Cuerpo.Elements(Of Paragraph)(2).Descendants(Of SectionProperties).Single())
            ' There are two SectionProperties in all: the copy inside the break paragraph, and the
            ' body's own one that closes the last record.
            Assert.Equal(2, Cuerpo.Descendants(Of SectionProperties).Count())
        End Using
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub FusionaPlantillaENPDFDaLosValoresDeCadaRegistro(MostrarProgreso As Boolean)
        Dim Pdf = Informes.FusionaPlantillaENPDF(Docx(), Registros, MostrarProgreso)

        Assert.False(DXSplashScreen.IsActive)
        ' The merged document, turned to PDF, shows the values of both records in order.
        Assert.Equal("Sr. Ana Núñez B1 Sr. Luis Peña B2", TextoPdf(Pdf))
    End Sub
End Class
