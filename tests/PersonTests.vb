Imports Mellaria.SAF.SAFTypeLibNET

Public Class WPPersonRowsJobTests
    <Fact>
    Public Sub MakeReportAddsChangesAndDeletesThePersonsRows()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "P1")
        Dim lSalary As Integer = lServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        Dim lHourly As Integer = lServer.Add("WRPayAccount", "Code", "HOURLY", "Name", "Hourly")
        Dim lAdd As Integer = lServer.Add("WPPersonRows", "ACTION", "A", "IDWRPAYACCOUNT", lSalary, "BEGINDATE", #1/1/2024#, "AMOUNT", 2100, "WRPERSONIDS", CStr(lPerson))
        lServer.Run("WPPersonRows", "MakeReport", lAdd)
        Assert.Equal(2100D, CDec(lServer.Scalar("SELECT Amount FROM WRPersonAccount WHERE IDWRPayAccount=" & lSalary)))
        ' The salary becomes an hourly tariff from July at the person's own amount.
        Dim lChange As Integer = lServer.Add("WPPersonRows", "ACTION", "C", "IDAPAYACCOUNT", lSalary, "IDWRPAYACCOUNT", lHourly, "DOCDATE", #6/15/2024#, "BEGINDATE", #7/1/2024#, "PERSONTARIFF", True)
        lServer.Run("WPPersonRows", "MakeReport", lChange)
        Assert.Equal(#6/30/2024#, CDate(lServer.Scalar("SELECT EndDate FROM WRPersonAccount WHERE IDWRPayAccount=" & lSalary)))
        Assert.Equal(2100D, CDec(lServer.Scalar("SELECT Amount FROM WRPersonAccount WHERE IDWRPayAccount=" & lHourly & " AND BeginDate='2024-07-01 00:00:00'")))
        Dim lDelete As Integer = lServer.Add("WPPersonRows", "ACTION", "D", "IDAPAYACCOUNT", lHourly, "DOCDATE", #8/1/2024#)
        lServer.Run("WPPersonRows", "MakeReport", lDelete)
        Assert.Equal(1L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WRPersonAccount")))
    End Sub
End Class
