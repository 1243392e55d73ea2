' Helper shared by the report and mail-merge stand-ins of this folder: the records of a data
' source, a record's value by property name, and lines of text written as a plain PDF (A4,
' DejaVu Sans from Debian's fonts-dejavu-core) through the served PdfPig package.
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

Friend Module Comun
    Function Registros(Datos As Object) As IEnumerable
        If Datos Is Nothing Then Return New Object() {}
        If TypeOf Datos Is IEnumerable AndAlso Not TypeOf Datos Is String Then Return Datos
        Return New Object() {Datos}
    End Function

    Function Valor(Registro As Object, Nombre As String) As String
        Return If(Registro?.GetType().GetProperty(Nombre)?.GetValue(Registro), "").ToString()
    End Function

    Function Pdf(Lineas As IEnumerable(Of String)) As Byte()
        Using Documento As New PdfDocumentBuilder()
            Dim Fuente = Documento.AddTrueTypeFont(IO.File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"))
            Dim Pagina = Documento.AddPage(PageSize.A4)
            Dim Y = 800.0
            For Each Linea In Lineas
                If Y < 40 Then Pagina = Documento.AddPage(PageSize.A4) : Y = 800.0
                Pagina.AddText(If(Linea, ""), 10, New PdfPoint(40, Y), Fuente)
                Y -= 14
            Next
            Return Documento.Build()
        End Using
    End Function
End Module
