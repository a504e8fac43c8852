Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports CRWebSamples
Imports Xunit

''' <summary>
''' The pages over HTTP as ./start serves them, with Northwind.sql's data, and the report
''' classes in process.
''' </summary>
Public Class CRWebSamplesTests
    Private Const Address As String = "http://127.0.0.1:8080/"
    Private ReadOnly Client As New HttpClient

    ''' <summary>Posts Document.aspx back as a browser does: its hidden fields, and the values given.</summary>
    Private Function PostBack(ParamArray values As String()) As HttpResponseMessage
        ' Each postback first fetches a fresh page, so it starts from the state of a first load
        ' and not from an earlier test's post.
        Dim html = Client.GetStringAsync(Address & "Document.aspx").Result
        ' Only hidden inputs whose attributes come in the order type, name, id, value are matched,
        ' and each value is HTML-decoded so it is posted as the browser would send it.
        Dim form = Regex.Matches(html, "type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) Net.WebUtility.HtmlDecode(m.Groups(2).Value))
        ' The values arrive as name and value pairs: a name the page already has is overwritten
        ' and a new name is added; an odd count throws IndexOutOfRangeException on the missing
        ' value.
        For i = 0 To values.Length - 1 Step 2
            form(values(i)) = values(i + 1)
        Next
        Return Client.PostAsync(Address & "Document.aspx", New FormUrlEncodedContent(form)).Result
    End Function

    Private Shared Function Options(html As String, list As String) As String()
        ' The non-greedy match with Singleline stops at the first closing select tag, so the
        ' options of one list don't run into the next list.
        Dim listHtml = Regex.Match(html, "<select name=""" & list & """.*?</select>", RegexOptions.Singleline).Value
        ' Only values made of word characters are matched, so an option value containing spaces or
        ' punctuation would be left out.
        Return Regex.Matches(listHtml, "value=""(\w+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub FirstLoadListsTheCustomersAndTheFirstCustomersOrders()
        Dim html = Client.GetStringAsync(Address & "Document.aspx").Result
        Assert.Equal({"ALFKI", "ANATR", "BERGS", "PARIS"}, Options(html, "cmbCustomer"))
        Assert.Equal({"10643", "10692"}, Options(html, "cmbOrders"))
    End Sub

    <Fact>
    Public Sub ChoosingACustomerListsOnlyItsOrders()
        ' Setting __EVENTTARGET makes the post look like the customer list's own change event,
        ' while cmbOrders still holds an order of the first customer, which the reply must
        ' replace.
        Dim html = PostBack("__EVENTTARGET", "cmbCustomer", "cmbCustomer", "ANATR", "cmbOrders", "10643").Content.ReadAsStringAsync().Result
        Assert.Equal({"10308", "10625"}, Options(html, "cmbOrders"))
    End Sub

    <Fact>
    Public Sub RunReportSendsTheChosenOrdersInvoiceAsPdf()
        ' No __EVENTTARGET is sent, so the button's name and value in the form are what choose the
        ' run-report action.
        Dim reply = PostBack("cmbCustomer", "ALFKI", "cmbOrders", "10643", "btnRunReport", "Run Report")
        Dim pdf = Text.Encoding.ASCII.GetString(reply.Content.ReadAsByteArrayAsync().Result)
        Assert.Equal("application/pdf", reply.Content.Headers.ContentType.MediaType)
        Assert.StartsWith("%PDF", pdf)
        ' The stub exporter writes each row as its values joined by " | ", so a whole invoice line
        ' can be matched as one string in the PDF text.
        Assert.Contains("ALFKI | Alfreds Futterkiste | 10643 | Rossle Sauerkraut | 15 | 45.6", pdf)
        Assert.Contains("Spegesild", pdf)
        ' A product the test expects outside order 10643 must be absent, which checks that the
        ' report holds only the chosen order.
        Assert.DoesNotContain("Vegie-spread", pdf)
    End Sub

    <Fact>
    Public Sub WebForm1ShowsTheCustomersWithTheirOrders()
        Dim html = Client.GetStringAsync(Address & "WebForm1.aspx").Result
        ' The stub viewer renders a GridView, whose cells come out as adjacent td elements, so one
        ' row of data is matched as a single string.
        Assert.Contains("<td>ANATR</td><td>Ana Trujillo Emparedados</td><td>10625</td>", html)
        Assert.DoesNotContain("PARIS", html)
    End Sub

    <Fact>
    Public Sub PagesDisposeTheirReportsWhenTheyUnload()
        ' OnInit, OnUnload and the report members aren't public, so the test reaches them through
        ' reflection.
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each page As Object In {New Document, New WebForm1}
            page.GetType().GetMethod("OnInit", flags).Invoke(page, {EventArgs.Empty})
            Dim report As ComponentModel.Component = page.GetType().GetProperty(If(TypeOf page Is Document, "invoiceDoc1", "masterDetail1"), flags).GetValue(page)
            Dim disposed = False
            ' Component raises Disposed from Dispose, so the flag shows that OnUnload disposed the
            ' report rather than only closing it.
            AddHandler report.Disposed, Sub() disposed = True
            page.GetType().GetMethod("OnUnload", flags).Invoke(page, {EventArgs.Empty})
            Assert.True(disposed)
        Next
    End Sub

    <Fact>
    Public Sub CreateReportGivesANewInvoiceDocWithTheComponentsSite()
        Dim cached As New CachedInvoiceDoc
        ' Adding the component to a Container gives it a Site; without that both Sites would be
        ' Nothing and the Same check would prove nothing.
        Call New ComponentModel.Container().Add(cached)
        Dim first = cached.CreateReport(), second = cached.CreateReport()
        Assert.IsType(Of InvoiceDoc)(first)
        ' Each call must build its own report instead of handing back one shared instance.
        Assert.NotSame(first, second)
        Assert.Same(cached.Site, second.Site)
    End Sub

    <Fact>
    Public Sub InvoiceDocSectionsFollowTheReportsPositions()
        Dim rpt As New InvoiceDoc
        ' The stub's ReportClass constructor takes section names from the lines of the embedded
        ' report file.
        Assert.Equal("Section6", rpt.Section6.Name)
        Assert.Equal("Section7", rpt.Section7.Name)
    End Sub
End Class
