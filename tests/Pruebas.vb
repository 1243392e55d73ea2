Imports UglyToad.PdfPig

Module Pruebas
    ''' <summary>A table of text columns, named in one comma-separated string, with its rows.</summary>
    Function Tabla(ds As DataSet, Nombre As String, Columnas As String, ParamArray Filas As Object()()) As DataTable
        Dim t = ds.Tables.Add(Nombre)
        For Each c In Columnas.Split(","c)
            t.Columns.Add(c)
        Next
        For Each f In Filas
            t.Rows.Add(f)
        Next
        Return t
    End Function

    ''' <summary>The words of every page of a PDF, joined by single spaces.</summary>
    Function TextoPdf(Pdf As Byte()) As String
        Using Documento = PdfDocument.Open(Pdf)
            Return String.Join(" ", Documento.GetPages().SelectMany(Function(p) p.GetWords()).Select(Function(w) w.Text))
        End Using
    End Function
End Module
