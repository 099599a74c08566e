' Report class for the DTR.rpt layout, after the pattern of incomingpayment.vb.
Public Class DTR
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "DTR.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.DTR.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
