' Stand-in for DevExpress XtraReports (not served here): a report holds parameters and bands of
' labels, read from the template's layout XML or set by the designer; CreateDocument writes the
' labels' text, with [Field], [Parameters.Name] and ?Name filled in, once per band and once per
' record in the detail band; ExportToPdf writes those lines as PDF.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.DataAccess.ObjectBinding
Imports DevExpress.Drawing
Imports DevExpress.XtraReports.Parameters

Namespace DevExpress.XtraReports.UI
    Public Class XtraReport
        Inherits Component
        Implements ISupportInitialize

        Public ReadOnly Property Parameters As New List(Of Parameter)
        Public ReadOnly Property Bands As New List(Of Band)
        Public ReadOnly Property ComponentStorage As New List(Of IComponent)
        Public Property DataSource As Object
        Public Property Font As DXFont
        Public Property Version As String
        Private ReadOnly Documento As New List(Of String)

        ''' <summary>Reads the layout XML from the stream's current position: its parameters (by Name) and its bands (ControlType ending in Band) with their labels.</summary>
        Public Shared Function FromStream(stream As Stream, loadState As Boolean) As XtraReport
            ' loadState is ignored. Only parameter names and the text of XRLabel controls are
            ' read; positions, styles, every other control and any stored parameter value are
            ' dropped.
            Dim Informe As New XtraReport
            For Each El In XElement.Load(stream).Descendants()
                Dim Tipo = If(El.Attribute("ControlType")?.Value, "")
                If El.Parent.Name.LocalName = "Parameters" Then Informe.Parameters.Add(New Parameter With {.Name = El.Attribute("Name").Value})
                If Not Tipo.EndsWith("Band") Then Continue For
                Dim Banda = If(Tipo = "DetailBand", New DetailBand, New Band)
                For Each Etiqueta In El.Descendants().Where(Function(x) x.Attribute("ControlType")?.Value = "XRLabel")
                    Dim Enlace = Etiqueta.Descendants().FirstOrDefault(Function(x) x.Attribute("PropertyName")?.Value = "Text")
                    Banda.Textos.Add(If(Enlace?.Attribute("Expression")?.Value, If(Etiqueta.Attribute("Text")?.Value, "")))
                Next
                Informe.Bands.Add(Banda)
            Next
            Return Informe
        End Function

        Public Sub CreateDocument()
            ' An ObjectDataSource stands for the records it holds.
            Dim Datos = If(TypeOf DataSource Is ObjectDataSource, CType(DataSource, ObjectDataSource).DataSource, DataSource)
            Documento.Clear()
            For Each Banda In Bands
                For Each Registro In If(TypeOf Banda Is DetailBand, Registros(Datos), New Object() {Nothing})
                    Documento.AddRange(Banda.Textos.Select(Function(t) Rellena(t, Registro)))
                Next
            Next
        End Sub

        Private Function Rellena(Texto As String, Registro As Object) As String
            Return Regex.Replace(Texto, "\[Parameters\.(\w+)\]|\?(\w+)|\[(\w+)\]",
                Function(m) If(m.Groups(3).Success, Valor(Registro, m.Groups(3).Value), Parameters.FirstOrDefault(Function(p) p.Name = m.Groups(1).Value & m.Groups(2).Value)?.Value?.ToString()))
        End Function

        ''' <summary>
        ''' XtraReport.ExportToPdf builds the document itself when CreateDocument has not run. Both
        ''' overloads here write only the lines of the last CreateDocument call, so without that
        ''' call the PDF is one empty page.
        ''' </summary>
        Public Sub ExportToPdf(path As String)
            File.WriteAllBytes(path, Comun.Pdf(Documento))
        End Sub

        Public Sub ExportToPdf(stream As Stream)
            Dim Bytes = Comun.Pdf(Documento)
            stream.Write(Bytes, 0, Bytes.Length)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class Band
        Public Property Name As String
        Public ReadOnly Property Textos As New List(Of String)
    End Class

    Public Class DetailBand
        Inherits Band
    End Class

    Public Class TopMarginBand
        Inherits Band
    End Class

    Public Class BottomMarginBand
        Inherits Band
    End Class
End Namespace

Namespace DevExpress.XtraReports.Parameters
    Public Class Parameter
        Public Property Name As String
        Public Property Value As Object
        Public Property Visible As Boolean = True
    End Class
End Namespace

Namespace DevExpress.DataAccess.ObjectBinding
    Public Class ObjectDataSource
        Inherits Component
        Implements ISupportInitialize

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property DataSource As Object
        Public Property Name As String

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.Drawing
    Public Class DXFont
        Public Sub New(familyName As String, size As Single)
        End Sub
    End Class
End Namespace
