' Builds PDF reports in two ways: an RDLC LocalReport fed from an XML DataSet, and DevExpress
' helpers in Informes that fill layouts or Word OpenXml templates with caller data. Button1_Click
' loads ds from XML and reads two tables in it: TablasCabecera, which says which table binds to
' which report dataset, and Parametros, which holds the report's parameters. It then renders to
' PDF bytes. While rendering, the report raises SubreportProcessing, and rptSubinformes reads
' TablasLineas from the same ds to bind each subreport's tables. FusionaPlantillaENPDF runs
' FusionaPlantillaConDatos first and then converts the merged stream to PDF.
Imports DevExpress.XtraReports.Parameters
Imports InformesSOLDEREL.Informes
Imports Microsoft.Reporting.WinForms
Imports tsMiembros
Imports PKICOAS
Imports System.IO
Public Class Form1
    ''' <summary>
    ''' Shared between Button1_Click, which fills it, and rptSubinformes, which reads it during
    ''' Render, so its tables must stay loaded until rendering finishes.
    ''' </summary>
    Dim ds As DataSet = New DataSet()
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim ReportViewer1 As LocalReport = New LocalReport()
        Dim Fichero = "C:\tmp\prueba.xml"
        ' Clear empties the rows first so that a second click does not append the XML rows to
        ' those already loaded.
        ds.Clear()
        ds.ReadXml(Fichero)
        Dim p As List(Of ReportParameter) = New List(Of ReportParameter)()
        ' The handler must be attached before Render, because subreports ask for their data only
        ' while the main report is being rendered; without it they get no data sources.
        AddHandler ReportViewer1.SubreportProcessing, AddressOf rptSubinformes
        ReportViewer1.ReportPath = "C:\jalberen.tfs\Clientes\SOLDEREL\InformesSOLDEREL\rptTrabajosArquitectos.rdlc"
        'Cargamos las tablas en los orígenes de datos del informe
        For i As Integer = 0 To ds.Tables.Item("TablasCabecera").Rows.Count - 1
            Dim r = ds.Tables.Item("TablasCabecera").Rows(i)
            ' Each TablasCabecera row maps a report dataset name (NombreEnInforme) to a DataSet
            ' table (NombreEnDs). For example, a row holding "DataSet1" and "Arquitectos" binds
            ' table Arquitectos under the name DataSet1.
            ReportViewer1.DataSources.Add(New ReportDataSource(ds.Tables.Item("TablasCabecera").Rows(i)("NombreEnInforme").ToString(), ds.Tables.Item(r("NombreEnDs"))))
        Next
        'Cargamos los parámetros
        For i As Integer = 0 To ds.Tables.Item("Parametros").Rows.Count - 1
            ' Each Parametros row supplies a parameter name and value; the value is turned into
            ' text because ReportParameter takes string values.
            p.Add(New ReportParameter(ds.Tables.Item("Parametros").Rows(i)("Nombre"), ds.Tables.Item("Parametros").Rows(i)("Valor").ToString()))
        Next
        ' Parameters are set before Render so the report is processed with them.
        ReportViewer1.SetParameters(p)
        ' Render returns the PDF as a byte array; the Nothing arguments leave device settings at
        ' their defaults and ignore the output details.
        Dim res = ReportViewer1.Render("PDF", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        UtilsBArray.Array2Fichero(res, "", "c:\tmp\prueba.pdf", True)
    End Sub

    ''' <summary>
    ''' Runs once per subreport instance. Every TablasLineas row whose NombreSubInforme equals
    ''' e.ReportPath, ignoring case, adds one data source, so several matching rows bind several
    ''' tables.
    ''' </summary>
    Private Sub rptSubinformes(sender As Object, e As SubreportProcessingEventArgs)
        For i As Integer = 0 To ds.Tables.Item("TablasLineas").Rows.Count - 1
            If e.ReportPath.ToUpper = ds.Tables.Item("TablasLineas").Rows(i)("NombreSubInforme").ToString.ToUpper Then
                ' The rptsipromotores subreport receives only the rows for its own expediente, not
                ' the whole table.
                If e.ReportPath.ToLower.Contains("rptsipromotores") Then
                    ' Takes the first value of the subreport's first parameter as the expediente
                    ' key; the subreport must declare that parameter first.
                    Dim Expediente = e.Parameters.Item(0).Values(0)
                    Dim NombreDS = ds.Tables.Item("TablasLineas").Rows(i)("NombreEnDs").ToString
                    'Debemos de hacer un filtro
                    Dim datarows = ds.Tables(NombreDS).AsEnumerable().Where(Function(r) r.Field(Of String)("Expediente") = Expediente)

                    ' CopyToDataTable copies the matching rows into a new table with the same
                    ' columns; with no match an empty copy of the table is used rather than an error.
                    Dim dt = If(datarows.Any, datarows.CopyToDataTable, ds.Tables(NombreDS).Clone)
                    ' The data source name comes from the same TablasLineas row as the table name.
                    e.DataSources.Add(New ReportDataSource(ds.Tables.Item("TablasLineas").Rows(i)("NombreEnInforme").ToString(), dt))
                Else
                    Dim r = ds.Tables.Item("TablasLineas").Rows(i)
                    e.DataSources.Add(New ReportDataSource(ds.Tables.Item("TablasLineas").Rows(i)("NombreEnInforme").ToString(), ds.Tables.Item(r("NombreEnDs"))))
                End If
            End If
        Next
    End Sub

End Class

''' <summary>
''' Plain holders whose properties are all strings, including Cantidad and Importe.
''' </summary>
Public Class ConceptoFactura
    Property Descripcion As String
    Property Concepto As String
    Property Cantidad As String
    Property Importe As String
End Class

Public Class Arquitecto
    Property Nombre As String
    Property Apellidos As String
    Property Direccion As String
    Property CodigoPostal As String
    Property Poblacion As String
    Property Provincia As String
    Property CIF As String
    Property Arquitecto As String

End Class

Public Class Promotor
    Property Nombre As String
    Property Apellidos As String

    Property Promotor As String

End Class

Public Class Informes
    ''' <summary>
    ''' Decodes the template bytes as UTF-8 text and writes them into a memory stream. The stream is
    ''' rewound before FromStream because after writing its position is at the end.
    ''' </summary>
    Public Shared Sub GeneraPDF(Plantilla As Byte(), Datasource As Object, FicheroDestino As String)
        Try
            Dim Documento As DevExpress.XtraReports.UI.XtraReport = New DevExpress.XtraReports.UI.XtraReport()
            ' get a stream from a byte array
            Dim TextoXml As String = System.Text.Encoding.UTF8.GetString(Plantilla)

            Using sw As New StreamWriter(New MemoryStream())
                ' write array to the stream
                sw.Write(TextoXml)

                ' flush array to the stream
                sw.Flush()

                ' rewind and load the report from the stream
                sw.BaseStream.Seek(0, SeekOrigin.Begin)
                Documento = DevExpress.XtraReports.UI.XtraReport.FromStream(sw.BaseStream, True)
            End Using
            Dim RP As Parameter
            Try
                ' First throws when the layout has no parameter named Fecha. The empty Catch makes
                ' that parameter optional.
                RP = (From p As Parameter In Documento.Parameters() Where p.Name = "Fecha").First
                ' Sets Fecha to the current date and time and hides it, so it is not offered for
                ' input.
                RP.Value = Now
                RP.Visible = False
            Catch ex As Exception

            End Try
            Documento.DataSource = Datasource
            ' CreateDocument builds the pages from the data source before they are exported.
            Documento.CreateDocument()
            Documento.ExportToPdf(FicheroDestino)
        Catch ex As Exception
            'Si el documento contine fields no convertirá
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as the file overload. The returned stream's position sits after the PDF bytes, so
    ''' callers must rewind it or use ToArray.
    ''' </summary>
    Public Shared Function GeneraPDF(Plantilla As Byte(), Datasource As Object) As MemoryStream
        Try
            Dim Documento As DevExpress.XtraReports.UI.XtraReport = New DevExpress.XtraReports.UI.XtraReport()
            ' get a stream from a byte array
            Dim TextoXml As String = System.Text.Encoding.UTF8.GetString(Plantilla)

            Using sw As New StreamWriter(New MemoryStream())
                ' write array to the stream
                sw.Write(TextoXml)

                ' flush array to the stream
                sw.Flush()

                ' rewind and load the report from the stream
                sw.BaseStream.Seek(0, SeekOrigin.Begin)
                Documento = DevExpress.XtraReports.UI.XtraReport.FromStream(sw.BaseStream, True)
            End Using
            Dim RP As Parameter
            Try
                RP = (From p As Parameter In Documento.Parameters() Where p.Name = "Fecha").First
                RP.Value = Now
                RP.Visible = False
            Catch ex As Exception

            End Try
            Documento.DataSource = Datasource
            Documento.CreateDocument()

            Dim msPDF As MemoryStream = New MemoryStream
            Documento.ExportToPdf(msPDF)
            Return msPDF
        Catch ex As Exception
            'Si el documento contine fields no convertirá
            Throw New Exception(ex.Message, ex)
        End Try

    End Function
    ''' <summary>
    ''' Loads an OpenXml template and mail-merges Datos into it, using NewSection so each record
    ''' gets its own section. The result is written as OpenXml to a new stream. A splash screen is
    ''' shown only when MostrarProgreso is set, and Finally closes it even on error.
    ''' </summary>
    Public Shared Function FusionaPlantillaConDatos(Plantilla As Byte(), Datos As Object, Optional MostrarProgreso As Boolean = False) As MemoryStream
        Try
            If MostrarProgreso Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(Windows.WindowStartupLocation.CenterScreen)
            If MostrarProgreso Then DevExpress.Xpf.Core.DXSplashScreen.SetState("Fusionando datos ...")
            Using doc = New DevExpress.XtraRichEdit.RichEditDocumentServer
                doc.LoadDocument(New MemoryStream(Plantilla), DevExpress.XtraRichEdit.DocumentFormat.OpenXml)

                Dim mergeOptions As DevExpress.XtraRichEdit.API.Native.MailMergeOptions = doc.CreateMailMergeOptions
                mergeOptions.DataSource = Datos
                mergeOptions.MergeMode = DevExpress.XtraRichEdit.API.Native.MergeMode.NewSection
                ' The data source is set both in the merge options and in the document's
                ' mail-merge options.
                doc.Options.MailMerge.DataSource = Datos

                Dim Mstr As New MemoryStream
                doc.MailMerge(mergeOptions, Mstr, DevExpress.XtraRichEdit.DocumentFormat.OpenXml)

                ' Using disposes only doc; Mstr is returned open, positioned after the merged
                ' bytes.
                Return Mstr
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If MostrarProgreso Then If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try

    End Function

    Public Shared Function FusionaPlantillaENPDF(Plantilla As Byte(), Datos As Object, Optional MostrarProgreso As Boolean = False) As Byte()
        Try

            ' The merge is called without MostrarProgreso, so only the PDF step shows a splash
            ' screen.
            Dim MmsDataFusionado = FusionaPlantillaConDatos(Plantilla, Datos)

            If MostrarProgreso Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(Windows.WindowStartupLocation.CenterScreen)
            If MostrarProgreso Then DevExpress.Xpf.Core.DXSplashScreen.SetState("Generando PDF ...")
            ' Rewinds the merged stream, because its position is at the end after the merge wrote
            ' to it.
            MmsDataFusionado.Seek(0, SeekOrigin.Begin)
            Using doc = New DevExpress.XtraRichEdit.RichEditDocumentServer
                doc.LoadDocument(MmsDataFusionado, DevExpress.XtraRichEdit.DocumentFormat.OpenXml)
                ' Closes the splash once loading is done; Finally closes it again only if it is
                ' still active.
                If MostrarProgreso Then DevExpress.Xpf.Core.DXSplashScreen.Close()

                Dim Pdf As New MemoryStream
                doc.ExportToPdf(Pdf)
                ' ToArray copies the whole buffer whatever the stream's position.
                Return Pdf.ToArray
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If MostrarProgreso Then If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try

    End Function
End Class
