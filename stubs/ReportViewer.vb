' Stand-in for Microsoft.Reporting.WinForms (ReportViewer's LocalReport, not served here): a plain
' RDLC reader that writes the report's text boxes, lists and subreports, in the order they stand
' in the file, as lines of a PDF.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Microsoft.Reporting.WinForms
    Public Class ReportDataSource
        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class ReportParameter
        Public Sub New(name As String, value As String)
            Me.Name = name
            Values.Add(value)
        End Sub

        Public Property Name As String
        Public ReadOnly Property Values As New List(Of String)
    End Class

    Public Class SubreportProcessingEventArgs
        Inherits EventArgs
        Public Property ReportPath As String
        Public ReadOnly Property Parameters As New List(Of ReportParameter)
        Public ReadOnly Property DataSources As New List(Of ReportDataSource)
    End Class

    Public Class LocalReport
        Public Property ReportPath As String
        Public ReadOnly Property DataSources As New List(Of ReportDataSource)
        Public Event SubreportProcessing As EventHandler(Of SubreportProcessingEventArgs)
        Private ReadOnly Parametros As New List(Of ReportParameter)

        Public Sub SetParameters(parameters As IEnumerable(Of ReportParameter))
            ' LocalReport.SetParameters sets each named parameter and replaces any earlier value.
            ' This stub only appends, so after a second call with the same name, Evalua still
            ' returns the first value.
            Parametros.AddRange(parameters)
        End Sub

        ''' <summary>Renders the report at ReportPath as PDF; subreports are read from its folder.</summary>
        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As String()) As Byte()
            ' LocalReport.Render renders the requested format and fills mimeType, encoding,
            ' fileNameExtension, streams and warnings. This stub ignores format and deviceInfo,
            ' always returns PDF bytes, and leaves every ByRef argument as it was passed.
            Dim Lineas As New List(Of String)
            Informe(ReportPath, DataSources, Parametros, Lineas)
            Return Comun.Pdf(Lineas)
        End Function

        Private Sub Informe(Ruta As String, Fuentes As List(Of ReportDataSource), Parametros As List(Of ReportParameter), Lineas As List(Of String))
            Elementos(XElement.Load(Ruta), Nothing, Path.GetDirectoryName(Ruta), Fuentes, Parametros, Lineas)
        End Sub

        Private Sub Elementos(Padre As XElement, Fila As DataRow, Carpeta As String, Fuentes As List(Of ReportDataSource), Parametros As List(Of ReportParameter), Lineas As List(Of String))
            For Each El In Padre.Elements()
                Select Case El.Name.LocalName
                    Case "Textbox"
                        Lineas.Add(String.Concat(El.Descendants().Where(Function(x) x.Name.LocalName = "Value").Select(Function(x) Evalua(x.Value, Fila, Parametros))))
                    Case "List", "Tablix"
                        ' Repeats its contents for each row of the data source that DataSetName names.
                        Dim Tabla As DataTable = Fuentes.First(Function(f) f.Name = Hijo(El, "DataSetName")).Value
                        For Each FilaLista As DataRow In Tabla.Rows
                            Elementos(El, FilaLista, Carpeta, Fuentes, Parametros, Lineas)
                        Next
                    Case "Subreport"
                        Dim Args As New SubreportProcessingEventArgs With {.ReportPath = Hijo(El, "ReportName")}
                        For Each P In El.Descendants().Where(Function(x) x.Name.LocalName = "Parameter")
                            Args.Parameters.Add(New ReportParameter(P.Attribute("Name").Value, Evalua(Hijo(P, "Value"), Fila, Parametros)))
                        Next
                        RaiseEvent SubreportProcessing(Me, Args)
                        Informe(Path.Combine(Carpeta, Hijo(El, "ReportName") & ".rdlc"), Args.DataSources, Args.Parameters, Lineas)
                    Case Else
                        Elementos(El, Fila, Carpeta, Fuentes, Parametros, Lineas)
                End Select
            Next
        End Sub

        Private Shared Function Hijo(El As XElement, Nombre As String) As String
            Return El.Elements().First(Function(x) x.Name.LocalName = Nombre).Value
        End Function

        ''' <summary>A literal, =Fields!Name.Value of the current row or =Parameters!Name.Value.</summary>
        Private Shared Function Evalua(Expresion As String, Fila As DataRow, Parametros As List(Of ReportParameter)) As String
            Dim M = Regex.Match(Expresion, "^=(Fields|Parameters)!(\w+)\.Value$")
            If Not M.Success Then Return Expresion
            If M.Groups(1).Value = "Fields" Then Return Fila(M.Groups(2).Value).ToString()
            Return Parametros.First(Function(p) p.Name = M.Groups(2).Value).Values(0)
        End Function
    End Class
End Namespace
