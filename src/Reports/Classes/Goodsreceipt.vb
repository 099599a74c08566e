' Report class for the Goodsreceipt.rpt layout, after the pattern of incomingpayment.vb.
Public Class Goodsreceipt
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "Goodsreceipt.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.Goodsreceipt.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
