' Stand-in for DevExpress.XtraRichEdit (not served here): a plain DOCX mail merge on the served
' DocumentFormat.OpenXml package. Each record gets its own copy of the template's body, in its own
' section, with every MERGEFIELD (simple or complex) replaced by the record's property of that
' name; ExportToPdf writes the document's paragraphs as PDF.
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraRichEdit.API.Native
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Namespace DevExpress.XtraRichEdit
    Public Enum DocumentFormat
        OpenXml
    End Enum

    Public Class RichEditDocumentServerOptions
        Public ReadOnly Property MailMerge As New MailMergeOptions
    End Class

    Public Class RichEditDocumentServer
        Implements IDisposable
        Private Contenido As Byte()
        Public ReadOnly Property Options As New RichEditDocumentServerOptions

        Public Sub LoadDocument(stream As Stream, documentFormat As DocumentFormat)
            Dim Copia As New MemoryStream
            stream.CopyTo(Copia)
            Contenido = Copia.ToArray()
        End Sub

        Public Function CreateMailMergeOptions() As MailMergeOptions
            Return New MailMergeOptions
        End Function

        ''' <summary>
        ''' DevExpress honours MergeMode. This stub ignores it and always gives each record its own
        ''' section; it also ignores documentFormat and always writes DOCX.
        ''' </summary>
        Public Sub MailMerge(mergeOptions As MailMergeOptions, stream As Stream, documentFormat As DocumentFormat)
            Using Copia As New MemoryStream
                Copia.Write(Contenido, 0, Contenido.Length)
                Using Docx = WordprocessingDocument.Open(Copia, True)
                    Dim Cuerpo = Docx.MainDocumentPart.Document.Body
                    Dim Seccion = Cuerpo.Elements(Of SectionProperties).LastOrDefault()
                    Dim Plantilla = Cuerpo.ChildElements.Where(Function(x) x IsNot Seccion).ToList()
                    Dim Lista = Registros(If(mergeOptions.DataSource, Options.MailMerge.DataSource)).Cast(Of Object).ToList()
                    Cuerpo.RemoveAllChildren()
                    For i = 0 To Lista.Count - 1
                        ' Every record but the last ends in a section break; the body's own section properties close the last.
                        If i > 0 Then Cuerpo.Append(New Paragraph(New ParagraphProperties(If(Seccion?.CloneNode(True), New SectionProperties))))
                        For Each El In Plantilla
                            Cuerpo.Append(Fusiona(El.CloneNode(True), Lista(i)))
                        Next
                    Next
                    If Seccion IsNot Nothing Then Cuerpo.Append(Seccion)
                End Using
                Copia.Position = 0
                Copia.CopyTo(stream)
            End Using
        End Sub

        Private Shared Function Fusiona(El As OpenXmlElement, Registro As Object) As OpenXmlElement
            For Each Campo In El.Descendants(Of SimpleField).ToList()
                Dim Propiedad = Nombre(Campo.Instruction.Value)
                If Propiedad Is Nothing Then Continue For
                Campo.InsertBeforeSelf(New Run(New Text(Valor(Registro, Propiedad))))
                Campo.Remove()
            Next
            ' A complex field runs from its "begin" field character to its "end"; its first run keeps the value.
            Dim Runs As List(Of Run) = Nothing
            For Each R In El.Descendants(Of Run).ToList()
                Dim Tipo = R.GetFirstChild(Of FieldChar)?.FieldCharType?.InnerText
                If Tipo = "begin" Then Runs = New List(Of Run)
                If Runs Is Nothing Then Continue For
                Runs.Add(R)
                If Tipo <> "end" Then Continue For
                Dim Campo = Nombre(String.Concat(Runs.SelectMany(Function(x) x.Elements(Of FieldCode)).Select(Function(x) x.Text)))
                If Campo IsNot Nothing Then
                    Runs(0).RemoveAllChildren(Of FieldChar)()
                    Runs(0).AppendChild(New Text(Valor(Registro, Campo)))
                    Runs.Skip(1).ToList().ForEach(Sub(x) x.Remove())
                End If
                Runs = Nothing
            Next
            Return El
        End Function

        Private Shared Function Nombre(Instruccion As String) As String
            Dim M = Regex.Match(Instruccion, "^\s*MERGEFIELD\s+""?([^""\s\\]+)")
            Return If(M.Success, M.Groups(1).Value, Nothing)
        End Function

        ''' <summary>
        ''' Unlike the DevExpress export, only each paragraph's plain text reaches the PDF, one line
        ''' per paragraph, with none of the document's formatting, images or page layout.
        ''' </summary>
        Public Sub ExportToPdf(stream As Stream)
            Using Docx = WordprocessingDocument.Open(New MemoryStream(Contenido), False)
                Dim Bytes = Comun.Pdf(Docx.MainDocumentPart.Document.Body.Descendants(Of Paragraph).Select(Function(p) p.InnerText))
                stream.Write(Bytes, 0, Bytes.Length)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Contenido = Nothing
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraRichEdit.API.Native
    Public Enum MergeMode
        NewSection
    End Enum

    Public Class MailMergeOptions
        Public Property DataSource As Object
        Public Property MergeMode As MergeMode
    End Class
End Namespace
