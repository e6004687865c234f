' Returns a fixed value chosen only by the calendar year of the period date, falling from 26
' before 2005 to 21 after 2007.
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WPTaxReturn
    Implements ISAFObject

    Private Function GetTax(ByVal PeriodDate As Date) As Double
        If Year(PeriodDate) < 2005 Then
            GetTax = 26
        ElseIf Year(PeriodDate) = 2005 Then
            GetTax = 24
        ElseIf Year(PeriodDate) = 2006 Then
            GetTax = 23
        ElseIf Year(PeriodDate) = 2007 Then
            GetTax = 22
        Else
            ' Every year after 2007 lands here, so later years all get 21.
            GetTax = 21
        End If
    End Function


End Class
