''' <summary>
''' The customers with their orders. MasterDetail.rpt reads them from the database itself.
''' </summary>
Public Class MasterDetail
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass
    Public Overrides Property ResourceName() As String
        Get
            Return "MasterDetail.rpt"
        End Get
        Set(ByVal Value As String)
            ' do nothing
        End Set
    End Property
End Class
