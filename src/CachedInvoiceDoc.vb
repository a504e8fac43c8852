' Wraps the report definition stored in the resource named InvoiceDoc.rpt in a typed class, and
' adds a component that hands that report to the Crystal Reports caching engine. InvoiceDoc fixes
' the resource name and exposes seven report sections by position. CachedInvoiceDoc answers the
' ICachedReport settings with the library's default constants. It builds a fresh InvoiceDoc
' whenever the cache asks for one. The report's layout and data come from the .rpt resource, not
' from this code.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Public Class InvoiceDoc
    Inherits ReportClass
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The getter always returns the same name, so every instance loads the same .rpt resource, and
    ''' any value assigned to this property is dropped.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Return "InvoiceDoc.rpt"
        End Get
        Set(ByVal Value As String)
            ' do nothing
        End Set
    End Property
#Region " Report Section's Method "
    ''' <summary>
    ''' The Browsable and hidden-serialization attributes keep these section accessors out of the
    ''' designer's property grid and out of generated designer code.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            ' Each SectionN property returns Sections(i) by its position in the report definition,
            ' not by the number in its name. For example, Section6 reads index 2 and Section3
            ' reads index 3. If sections in the .rpt are added, removed or reordered, these
            ' accessors will return a different section than before.
            Return ReportDefinition.Sections(0)
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return ReportDefinition.Sections(1)
        End Get
    End Property
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Section6() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return ReportDefinition.Sections(2)
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return ReportDefinition.Sections(3)
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section7() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return ReportDefinition.Sections(4)
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return ReportDefinition.Sections(5)
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return ReportDefinition.Sections(6)
        End Get
    End Property

#End Region

End Class

<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedInvoiceDoc
  Inherits System.ComponentModel.Component
  Implements CrystalDecisions.ReportSource.ICachedReport

  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' All three cache settings return a library default constant, and their setters ignore the
  ''' assigned value, so setting them on an instance changes nothing. They are Overridable, so a
  ''' subclass can supply other values.
  ''' </summary>
  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
        Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_ISCACHEABLE
    End Get
    Set(ByVal Value As Boolean)
        End Set
  End Property

  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
        Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_SHAREDBLOGONINFO
    End Get
    Set(ByVal Value As Boolean)
        End Set
  End Property

  Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
        Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal Value As TimeSpan)
        End Set
  End Property

  ''' <summary>
  ''' Each call builds a new InvoiceDoc, so the caching engine receives a separate report object
  ''' every time it creates one. Copying Site gives the report the same container site as this
  ''' component.
  ''' </summary>
  Public Overridable Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
      Dim rpt As New InvoiceDoc()
      rpt.Site = Site
      Return rpt
  End Function

    ''' <summary>
    ''' Returning Nothing supplies no custom key, so the engine falls back to the default key
    ''' described below.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing
        ' The key should be identical for identical requests and different for different
        ' ones. The key should be as short as possible.
        ' By default, ReportName + ParameterFields are used as the cache key, you can construct
        ' your own key from the values of request parameter,
        ' ie. key = YourMethodToGetKeyFromRequest(request)
        Return key
    End Function


End Class
