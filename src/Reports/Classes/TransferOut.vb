' Report class for the TransferOut.rpt layout, after the pattern of incomingpayment.vb.
Public Class TransferOut
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "TransferOut.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.TransferOut.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
