Imports Mellaria.SAF.Server
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Public Class FormulaParserTests
    <Fact>
    Public Sub EvaluatesArithmeticWithShortNames()
        Dim lServer As New TestServer
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ParamsValue(lParams, "SAFServer") = lServer.Server
        ParamsValue(lParams, "Amount") = 100D
        Dim lParser As ISAFParserCallback = New Mellaria.SAF.SAFWages.WQExprParser
        lParser.Init(lParams)
        Assert.Equal(2.5D * 100D - 3D, CDec(lParser.Evaluate("2.5*S - (1+2)")))
        Assert.Equal(1D, CDec(lParser.Evaluate("S >= 100")))
    End Sub

    <Fact>
    Public Sub BadFormulaGivesNothingAndTheErrorText()
        Dim lServer As New TestServer
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ParamsValue(lParams, "SAFServer") = lServer.Server
        Dim lParser As ISAFParserCallback = New Mellaria.SAF.SAFWages.WQExprParser
        lParser.Init(lParams)
        Assert.Null(lParser.Evaluate("2*(3+"))
        Assert.Contains("Formula error", CStr(ParamsValue(lParams, "Error")))
        Assert.Null(lParser.Evaluate("1/0"))
        Assert.Contains("Division by zero", CStr(ParamsValue(lParams, "Error")))
    End Sub
End Class

Public Class WDAccountTests
    <Fact>
    Public Sub NewDocumentTakesItsDefaultsAndIsRegistered()
        Dim lServer As New TestServer
        Dim lID As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        Dim lDoc As ISAFObject = lServer.Server.InitObject("WDAccount", "", "ID=" & lID)
        Assert.Equal("WDAccount", CStr(lDoc.Field("DocName")))
        Assert.Equal("WDocument", CStr(lDoc.Field("REFTYPE")))
        Assert.Equal(" ", CStr(lDoc.Field("WRPersonIDs")))
        Assert.NotEqual("", CStr(lDoc.Field("DocGUID")))
        Assert.Equal("WDAccount", CStr(lServer.Scalar("SELECT DocName FROM GDocument WHERE ID=" & lID)))
    End Sub

    <Fact>
    Public Sub CertifiedDocumentIsNeitherChangedNorDeleted()
        Dim lServer As New TestServer
        Dim lID As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#)
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WDocument SET IsCertified=1 WHERE ID=" & lID)
        Dim lDoc As ISAFObject = lServer.Server.InitObject("WDAccount", "", "ID=" & lID)
        lDoc.Field("Description") = "changed"
        Assert.False(lDoc.Update())
        Assert.Equal("Err_ChangeCertifiedDoc", Mellaria.SAF.Host.Program.Refusal(lDoc))
        lDoc.CancelUpdate()
        Dim lError As Exception = Assert.ThrowsAny(Of Exception)(Sub() lDoc.Delete())
        Assert.Contains("Err_DeleteCertifiedDoc", lError.Message)
        Assert.Equal(1, CInt(lServer.Scalar("SELECT COUNT(*) FROM WDAccount WHERE ID=" & lID)))
    End Sub
End Class

Public Class WRHolidayTests
    <Fact>
    Public Sub WorkdayCountLeavesOutWeekendsAndHolidays()
        Dim lServer As New TestServer
        lServer.Add("WRHoliday", "Code", "H1", "Name", "New Year", "BeginDate", #1/1/2024#)
        lServer.Add("WRHoliday", "Code", "H2", "Name", "Spring Day", "BeginDate", #5/1/2024#)
        lServer.Add("WRHoliday", "Code", "H3", "Name", "Ascension", "BeginDate", #5/9/2024#)
        Dim lResult As ISAFParams = lServer.Run("WRHoliday", "WorkdayCount", 0, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        Assert.Equal(21, CInt(ParamsValue(lResult, "WorkDays")))
        Assert.Equal(8, CInt(ParamsValue(lResult, "FreeDays")))
        Assert.Equal(2, CInt(ParamsValue(lResult, "HoliDays")))
    End Sub
End Class
