' Report class for the testwithhyperlink.rpt layout, after the pattern of incomingpayment.vb.
Public Class testwithhyperlink
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "testwithhyperlink.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.testwithhyperlink.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
