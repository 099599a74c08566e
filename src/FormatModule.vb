Imports Microsoft.VisualBasic
Module FormatModule
    Dim iDecimalQty As Integer = 0             'change to 0 if mal pakita ang decimal
    Dim iDecimalAmount As Integer = 6           'change to 0 if mal pakita ang decimal
    Dim iDecimalPercent As Integer = 2          'change to 0 if mal pakita ang decimal
    Dim iDecimalDays As Integer = 0             'change to 0 if mal pakita ang decimal

    Function FormatQty(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = FormatNumber(iValue, iDecimalQty)
        End If
        Return mValue
    End Function

    Function FormatPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = FormatNumber(iValue, iDecimalAmount)
        End If
        Return mValue
    End Function

    Function FormatPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = FormatNumber(iValue, iDecimalPercent)
        End If
        Return mValue
    End Function

    Function FormatDays(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = FormatNumber(iValue, iDecimalDays)
        End If
        Return mValue
    End Function

End Module
