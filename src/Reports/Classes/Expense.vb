' Report class for the Expense.rpt layout, after the pattern of incomingpayment.vb.
Public Class Expense
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "Expense.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.Expense.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
