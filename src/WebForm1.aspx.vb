Partial Public Class WebForm1
    Inherits System.Web.UI.Page


#Region " Web Forms Designer Generated Code "

    'This call is required by the Web Forms Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        masterDetail1 = New MasterDetail

        '
        'masterDetail1
        '
        '

        masterDetail1.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.DefaultPaperOrientation

        masterDetail1.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize

        masterDetail1.PrintOptions.PaperSource = CrystalDecisions.Shared.PaperSource.Upper

        masterDetail1.PrintOptions.PrinterDuplex = CrystalDecisions.Shared.PrinterDuplex.Default

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Forms Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Forms Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Logon is set on every request, postbacks included, before the viewer gets the report, so its
    ''' database reads use these credentials.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set database log on information.
        masterDetail1.SetDatabaseLogon("CRReports", "<password>")

        ' Bind the report to the CrystalReportViewer1
        CrystalReportViewer1.ReportSource = masterDetail1

    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        masterDetail1.Close()
        masterDetail1.Dispose()
    End Sub

End Class
