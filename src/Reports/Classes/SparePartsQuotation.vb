' Report class for the SparePartsQuotation.rpt layout, after the pattern of incomingpayment.vb.
Public Class SparePartsQuotation
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "SparePartsQuotation.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.SparePartsQuotation.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
