' Private helpers that return an empty string whatever the inputs, or snap an amount to the
' nearest multiple of a minimum step.
Partial Public Class WDHoldback
    Implements SAFTypeLibNET.ISAFObject

#Region "Private Methods"

    Private Function CalculateK3Rows(ByVal DocID As Integer, ByVal PayoutDate As Date, ByVal RegSELECT As String, Optional ByVal DocName As String = "") As String
        Dim strRet As String
        strRet = ""
        CalculateK3Rows = strRet
    End Function

    Private Function ApproxAmount(ByVal Amount As Decimal, ByVal MinValue As Decimal) As Decimal
        ' A zero step would make the Mod below divide by zero, so plain two-decimal rounding is
        ' used instead.
        If MinValue = 0 Then
            Return CDec(ServFunctions.SAFServFunctions.Round(Amount, 2))
        End If

        ' Works in hundredths: for 12.37 with step 0.05, 1237 Mod 5 = 2, below 2.5, so 12.35 is
        ' returned; a remainder of exactly half rounds up.
        If ((Amount * 100) Mod (MinValue * 100)) < ((MinValue * 100) / 2) Then
            Return (Amount - ((Amount * 100) Mod (MinValue * 100)) / 100)
        Else
            Return (Amount + ((MinValue * 100) - ((Amount * 100) Mod (MinValue * 100))) / 100)
        End If
    End Function

#End Region

End Class
