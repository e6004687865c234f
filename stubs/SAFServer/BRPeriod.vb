' Part of the SAF server stand-in: the accounting period object of another module, with the one
' command the wages module calls. A period row holds its dates; a row without dates stands for
' the month of the reference date.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.Server

    Public Class BRPeriodService
        Inherits SAFData

        Public Sub New(ByVal pConnect As SAFConnect)
            MyBase.New(pConnect, "BRPeriod")
            Query = "SELECT * FROM BRPeriod"
        End Sub

        ''' <summary>CalcPeriod gives the begin and end date of period params ID for params RefDate, as an array.</summary>
        Public Overrides Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
            If name <> "CalcPeriod" Then Return MyBase.Execute(name, params, pID)
            Dim lPeriod As ISAFObject = SAFConnect.Parent.InitObject("SELECT BeginDate, EndDate FROM BRPeriod WHERE ID=@p0", "", "", "", 0, New Object() {ServFunctions.ParamsValue(params, "ID", "1")})
            If lPeriod.EOF Then Return Nothing
            Dim lBegin As Date = CDate(lPeriod.Field("BeginDate")), lEnd As Date = CDate(lPeriod.Field("EndDate"))
            If lBegin.Year < 1900 Then
                Dim lRef As Date = CDate(ServFunctions.ParamsValue(params, "RefDate"))
                lBegin = New Date(lRef.Year, lRef.Month, 1)
                lEnd = lBegin.AddMonths(1).AddDays(-1)
            End If
            Return New Object() {lBegin, lEnd}
        End Function
    End Class

End Namespace
