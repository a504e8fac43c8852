' Stand-in for the report engine, which is the maker's and needs Windows: only the members that
' CRWebSamples calls. A report file is plain text: a section name a line, and for a report that reads
' the database itself a line with its connection (server and database) and a line with its SELECT.
' Reports come out as a plain PDF or HTML table of their data: the column names, then a line a row.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        PortableDocFormat
    End Enum
    Public Enum PaperOrientation
        DefaultPaperOrientation
    End Enum
    Public Enum PaperSize
        DefaultPaperSize
    End Enum
    Public Enum PaperSource
        Upper
    End Enum
    Public Enum PrinterDuplex
        [Default]
    End Enum
    Public Class ExportOptions
    End Class
    Public Class RequestContext
    End Class
End Namespace

Namespace CrystalDecisions.ReportSource
    Public Interface ICachedReport
        Property IsCacheable As Boolean
        Property ShareDBLogonInfo As Boolean
        Property CacheTimeOut As TimeSpan
        Function CreateReport() As ReportDocument
        Function GetCustomizedCacheKey(request As RequestContext) As String
    End Interface
    Public Class CachedReportConstants
        Public Const DEFAULT_ISCACHEABLE As Boolean = True
        Public Const DEFAULT_SHAREDBLOGONINFO As Boolean = False
        Public Shared ReadOnly DEFAULT_TIMEOUT As TimeSpan = TimeSpan.FromMinutes(10)
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class Section
        Public Name As String
    End Class
    Public Class ReportDefinition
        Public ReadOnly Sections As New List(Of Section)
    End Class
    ''' <summary>
    ''' These print settings are only stored and nothing in this stub reads them, whereas the report
    ''' engine applies print options when it prints.
    ''' </summary>
    Public Class PrintOptions
        Public PaperOrientation As PaperOrientation, PaperSize As PaperSize, PaperSource As PaperSource, PrinterDuplex As PrinterDuplex
    End Class

    Public Class ReportDocument
        Inherits Component
        Public ReadOnly PrintOptions As New PrintOptions, ReportDefinition As New ReportDefinition
        Protected Connection, Query As String
        Private Data As DataSet, Logon As String

        Public Sub SetDataSource(ds As DataSet)
            Data = ds
        End Sub

        ''' <summary>Lets go of the report's data.</summary>
        Public Sub Close()
            Data = Nothing
        End Sub

        Public Sub SetDatabaseLogon(user As String, password As String)
            Logon = ";User Id=" & user & ";Password=" & password
        End Sub

        ''' <summary>The report's data: the DataSet given, else what its own SELECT reads.</summary>
        Friend Function Table() As DataTable
            If Data IsNot Nothing Then Return Data.Tables(0)
            Dim t As New DataTable
            Using da As New SqlDataAdapter(Query, Connection & Logon)
                da.Fill(t)
            End Using
            Return t
        End Function

        ''' <summary>
        ''' The format argument is ignored, so every export here is the same one-page PDF listing
        ''' the data, unlike the report engine, which writes the format asked for and lays out the
        ''' report's own design.
        ''' </summary>
        Public Function ExportToStream(format As ExportFormatType) As Stream
            Dim t = Table(), text As New StringBuilder("BT /F1 9 Tf 11 TL 30 810 Td")
            Dim lines = {String.Join(" | ", t.Columns.Cast(Of DataColumn))}.Concat(t.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" | ", r.ItemArray)))
            For Each l In lines
                text.Append(" (" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
            Next
            text.Append(" ET")
            Dim objs = {"<</Type/Catalog/Pages 2 0 R>>", "<</Type/Pages/Kids[3 0 R]/Count 1>>",
                "<</Type/Page/Parent 2 0 R/MediaBox[0 0 595 842]/Resources<</Font<</F1 4 0 R>>>>/Contents 5 0 R>>",
                "<</Type/Font/Subtype/Type1/BaseFont/Courier>>", "<</Length " & text.Length & ">>stream" & vbLf & text.ToString() & vbLf & "endstream"}
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf), xref As New StringBuilder("xref" & vbLf & "0 6" & vbLf & "0000000000 65535 f " & vbLf)
            For i = 0 To 4
                xref.Append(pdf.Length.ToString("D10") & " 00000 n " & vbLf)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            pdf.Append(xref.ToString() & "trailer<</Size 6/Root 1 0 R>>" & vbLf & "startxref" & vbLf & pdf.Length & vbLf & "%%EOF")
            Return New MemoryStream(Encoding.GetEncoding(28591).GetBytes(pdf.ToString()))
        End Function
    End Class

    ''' <summary>A typed report: its report file is the embedded resource of its assembly that ResourceName names.</summary>
    Public Class ReportClass
        Inherits ReportDocument
        Public Overridable Property ResourceName As String

        Public Sub New()
            Dim file = New StreamReader(Me.GetType().Assembly.GetManifestResourceStream(ResourceName)).ReadToEnd()
            For Each l In file.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If l.StartsWith("SELECT") Then
                    Query = l
                ElseIf l.Contains("=") Then
                    Connection = l
                Else
                    ReportDefinition.Sections.Add(New Section With {.Name = l})
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace CrystalDecisions.Web
    Public Class CrystalReportViewer
        Inherits WebControl
        ''' <summary>A ReportDocument, or an ICachedReport whose reports the ASP.NET cache keeps.</summary>
        Public Property ReportSource As Object

        ''' <summary>
        ''' The report comes out as a GridView of its data table, unlike the real viewer, which
        ''' renders the formatted report pages.
        ''' </summary>
        Protected Overrides Sub Render(w As HtmlTextWriter)
            Dim rpt = TryCast(ReportSource, ReportDocument), cached = TryCast(ReportSource, ICachedReport)
            If cached IsNot Nothing Then
                Dim key = If(cached.GetCustomizedCacheKey(New RequestContext), cached.GetType().FullName)
                rpt = HttpRuntime.Cache(key)
                If rpt Is Nothing Then
                    rpt = cached.CreateReport()
                    If cached.IsCacheable Then HttpRuntime.Cache.Insert(key, rpt, Nothing, Date.UtcNow + cached.CacheTimeOut, Caching.Cache.NoSlidingExpiration)
                End If
            End If
            Dim grid As New GridView With {.ID = ID, .DataSource = rpt.Table()}
            grid.DataBind()
            grid.RenderControl(w)
        End Sub
    End Class
End Namespace
