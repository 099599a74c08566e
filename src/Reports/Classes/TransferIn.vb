' Report class for the TransferIn.rpt layout, after the pattern of incomingpayment.vb.
Public Class TransferIn
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "TransferIn.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.TransferIn.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
