' An ASP.NET page that lets a user pick a customer and one of that customer's orders from two
' drop-down lists, then sends the invoice report for that pair to the browser as a PDF. On the
' first request the customer list is filled from the Customers table, and the orders list is then
' filled for whichever customer is selected. Changing the customer refills the orders list. The
' report object is built during Init and closed and disposed during Unload, so each request gets
' its own instance.
Imports System.Web
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient


Public Class Document
    Inherits System.Web.UI.Page

    Protected WithEvents invoiceDoc1 As InvoiceDoc
    Protected WithEvents cmbCustomer As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblCustomer As System.Web.UI.WebControls.Label
    Protected WithEvents lblOrderID As System.Web.UI.WebControls.Label
    Protected WithEvents cmbOrders As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnRunReport As System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Read once from the "Northwind" configuration entry and shared by every query on the page.
    ''' </summary>
    Private Shared ReadOnly DB_CONNECTION As String = ConfigurationManager.ConnectionStrings("Northwind").ConnectionString


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.invoiceDoc1 = New InvoiceDoc()
        Me.invoiceDoc1.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.DefaultPaperOrientation
        Me.invoiceDoc1.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
        Me.invoiceDoc1.PrintOptions.PaperSource = CrystalDecisions.Shared.PaperSource.Upper
        Me.invoiceDoc1.PrintOptions.PrinterDuplex = CrystalDecisions.Shared.PrinterDuplex.Default
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'put user code to initialize the page here
        If (Not (Page.IsPostBack)) Then

            ' Fill combo box with the list of customers
            Dim daCustomer As New SqlDataAdapter("SELECT CustomerID, CompanyName FROM Customers", DB_CONNECTION)
            Dim dsCustomers As New DataSet("Customers")
            daCustomer.Fill(dsCustomers)
            ' With no DataMember set, the list binds to the first table of the DataSet.
            cmbCustomer.DataSource = dsCustomers
            cmbCustomer.DataTextField = "CompanyName"
            cmbCustomer.DataValueField = "CustomerID"
            cmbCustomer.DataBind()
            daCustomer.Dispose()
            dsCustomers.Dispose()

            ' Must follow DataBind, because the query uses the selected customer, which is the
            ' first bound item until the user picks another.
            GetOrdersForCustomer()

        End If
    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' Releases the report created in InitializeComponent at the end of each request.
        invoiceDoc1.Close()
        invoiceDoc1.Dispose()
    End Sub

    Private Sub btnRunReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunReport.Click
        Dim daInvoice As New SqlDataAdapter("GetInvoiceForCustomer_sp", DB_CONNECTION)
        Dim dsInvoice As New InvoiceDS
        Dim strmReportStream As Stream
        Dim objCmd As SqlCommand
        objCmd = daInvoice.SelectCommand
        objCmd.CommandType = CommandType.StoredProcedure
        objCmd.Parameters.Add("@CustomerID", cmbCustomer.SelectedValue)
        objCmd.Parameters.Add("@OrderID", cmbOrders.SelectedValue)
        objCmd = Nothing
        ' Renames the adapter's default result table "Table" so the rows land in the typed dataset
        ' table of this name, where the report reads them.
        daInvoice.TableMappings.Add("Table", "GetInvoiceForCustomer_sp")
        daInvoice.Fill(dsInvoice)
        invoiceDoc1.SetDataSource(dsInvoice)
        strmReportStream = invoiceDoc1.ExportToStream(ExportFormatType.PortableDocFormat)
        Response.ClearContent()
        Response.ClearHeaders()
        Response.ContentType = "application/pdf"

        ' VB declares the upper bound, hence Length - 1; a 1000-byte stream gives indices 0 to
        ' 999.
        Dim bytBuffer(CInt(strmReportStream.Length) - 1) As Byte
        strmReportStream.Read(bytBuffer, 0, CInt(strmReportStream.Length))
        strmReportStream.Close()
        Response.BinaryWrite(bytBuffer)

        ' Stops page processing so no page markup is written after the PDF bytes.
        Response.End()
    End Sub

    Private Sub cmbCustomer_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCustomer.SelectedIndexChanged
        ' Keeps the order list in step with the newly chosen customer.
        GetOrdersForCustomer()
    End Sub

    Private Sub GetOrdersForCustomer()
        Dim da As New SqlDataAdapter("SELECT OrderID FROM Orders WHERE customerid = @CustomerID", DB_CONNECTION)
        Dim ds As New DataSet("Orders")
        da.SelectCommand.Parameters.Add("@CustomerID", cmbCustomer.SelectedValue)
        da.Fill(ds)
        cmbOrders.DataSource = ds
        cmbOrders.DataTextField = "OrderID"
        cmbOrders.DataValueField = "OrderID"
        cmbOrders.DataBind()
        da.Dispose()
        ds.Dispose()
    End Sub


End Class
