<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class xrARListadoPYF
    Inherits DevExpress.XtraReports.UI.XtraReport

    'XtraReport overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Report Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Report Designer
    'It can be modified using the Report Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        TopMargin = New DevExpress.XtraReports.UI.TopMarginBand()
        BottomMargin = New DevExpress.XtraReports.UI.BottomMarginBand()
        Detail = New DevExpress.XtraReports.UI.DetailBand()
        ObjectDataSource1 = New DevExpress.DataAccess.ObjectBinding.ObjectDataSource(components)
        CType(ObjectDataSource1, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, ComponentModel.ISupportInitialize).BeginInit()
        '
        'TopMargin
        '
        TopMargin.Name = "TopMargin"
        '
        'BottomMargin
        '
        BottomMargin.Name = "BottomMargin"
        '
        'Detail
        '
        Detail.Name = "Detail"
        '
        'ObjectDataSource1
        '
        ObjectDataSource1.DataSource = GetType(bdCOASVD.datosperitos)
        ObjectDataSource1.Name = "ObjectDataSource1"
        '
        'xrARListadoPYF
        '
        Bands.AddRange({TopMargin, BottomMargin, Detail})
        ComponentStorage.AddRange(New ComponentModel.IComponent() {ObjectDataSource1})
        DataSource = ObjectDataSource1
        Font = New DevExpress.Drawing.DXFont("Arial", 9.75!)
        Version = "19.2"
        CType(ObjectDataSource1, ComponentModel.ISupportInitialize).EndInit()
        CType(Me, ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Friend WithEvents TopMargin As DevExpress.XtraReports.UI.TopMarginBand
    Friend WithEvents BottomMargin As DevExpress.XtraReports.UI.BottomMarginBand
    Friend WithEvents Detail As DevExpress.XtraReports.UI.DetailBand
    Friend WithEvents ObjectDataSource1 As DevExpress.DataAccess.ObjectBinding.ObjectDataSource
End Class
