' Report class for the CRInventoryAging.rpt layout, after the pattern of incomingpayment.vb.
Public Class CRInventoryAging
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CRInventoryAging.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CRInventoryAging.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
