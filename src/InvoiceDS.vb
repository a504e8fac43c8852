''' <summary>
''' The invoice of one order, as GetInvoiceForCustomer_sp returns it: a row for each order line.
''' </summary>
Public Class InvoiceDS
    Inherits DataSet
    Public Sub New()
        DataSetName = "InvoiceDS"
        With Tables.Add("GetInvoiceForCustomer_sp").Columns
            .Add("CustomerID")
            .Add("CompanyName")
            .Add("OrderID", GetType(Integer))
            .Add("ProductName")
            .Add("Quantity", GetType(Integer))
            .Add("UnitPrice", GetType(Decimal))
        End With
    End Sub
End Class
