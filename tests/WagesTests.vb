Imports Mellaria.SAF.Server
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Each test gives a new WQExprParser a params object carrying the server. Init must see that
''' object before Evaluate, since the parser reads named values from it and writes its errors back
''' into it.
''' </summary>
Public Class FormulaParserTests
    <Fact>
    Public Sub EvaluatesArithmeticWithShortNames()
        Dim lServer As New TestServer
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ParamsValue(lParams, "SAFServer") = lServer.Server
        ParamsValue(lParams, "Amount") = 100D
        Dim lParser As ISAFParserCallback = New Mellaria.SAF.SAFWages.WQExprParser
        lParser.Init(lParams)
        ' S reads the Amount parameter: 2.5 × 100 − 3 = 247; the comparison after it comes back as
        ' 1 for true.
        Assert.Equal(2.5D * 100D - 3D, CDec(lParser.Evaluate("2.5*S - (1+2)")))
        Assert.Equal(1D, CDec(lParser.Evaluate("S >= 100")))
    End Sub

    <Fact>
    Public Sub PowerGoesBeforeTheSignAndLeftToRight()
        Dim lServer As New TestServer
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ParamsValue(lParams, "SAFServer") = lServer.Server
        Dim lParser As ISAFParserCallback = New Mellaria.SAF.SAFWages.WQExprParser
        lParser.Init(lParams)
        ' -2^2 is -(2^2) = -4, not 4, and 2^3^2 is (2^3)^2 = 64, not 2^9 = 512.
        Assert.Equal(-4D, CDec(lParser.Evaluate("-2^2")))
        Assert.Equal(64D, CDec(lParser.Evaluate("2^3^2")))
    End Sub

    <Fact>
    Public Sub BadFormulaGivesNothingAndTheErrorText()
        Dim lServer As New TestServer
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ParamsValue(lParams, "SAFServer") = lServer.Server
        Dim lParser As ISAFParserCallback = New Mellaria.SAF.SAFWages.WQExprParser
        lParser.Init(lParams)
        ' A failed Evaluate returns Nothing and puts its message in the Error entry of the same
        ' params object given to Init; the second failure overwrites the first message.
        Assert.Null(lParser.Evaluate("2*(3+"))
        Assert.Contains("Formula error", CStr(ParamsValue(lParams, "Error")))
        Assert.Null(lParser.Evaluate("1/0"))
        Assert.Contains("Division by zero", CStr(ParamsValue(lParams, "Error")))
    End Sub

    <Fact>
    Public Sub FunctionsReadPersonsFormulasListsAndTheCalendar()
        Dim lServer As New TestServer
        ' The first formula doubles WorkDayHours 7.5 to 15, read for the person named in
        ' WRPERSONIDS.
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "P1", "WorkDays", "12345", "WorkDayHours", 7.5, "WorkBeginDate", #1/1/2020#)
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        lServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "Amount", 1500)
        lServer.Add("WQList", "Code", "L1", "Name", "Wages")
        lServer.Add("WRFormula", "Code", "F1", "Name", "Double", "Formula", "S*2")
        ' MONTH has no dates of its own, while JUNE lies wholly after the May row, so the two
        ' period forms below expect 1500 and 0.
        lServer.Add("BRPeriod", "Code", "MONTH")
        lServer.Add("BRPeriod", "Code", "JUNE", "BeginDate", #6/1/2024#, "EndDate", #6/30/2024#)
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ParamsValue(lParams, "SAFServer") = lServer.Server
        ParamsValue(lParams, "QueryTable") = "WQList"
        ParamsValue(lParams, "Amount") = 100D
        ParamsValue(lParams, "AmountField") = "Amount"
        ParamsValue(lParams, "WRPERSONIDS") = lPerson
        ParamsValue(lParams, "BeginDate") = #5/1/2024#
        ParamsValue(lParams, "EndDate") = #5/31/2024#
        ParamsValue(lParams, "DocDate") = #5/15/2024#
        Dim lParser As ISAFParserCallback = New Mellaria.SAF.SAFWages.WQExprParser
        lParser.Init(lParams)
        Assert.Equal(15D, CDec(lParser.Evaluate("WorkDayHours * 2")))
        ' F1 is stored as S*2, so with Amount 100 it yields 200.
        Assert.Equal(200D, CDec(lParser.Evaluate("F('F1')")))
        Assert.Equal(1500D, CDec(lParser.Evaluate("S('L1')")))
        Assert.Equal(1500D, CDec(lParser.Evaluate("S('L1', 'MONTH')")))
        Assert.Equal(0D, CDec(lParser.Evaluate("S('L1', 'JUNE')")))
        ' May 2024 starts on a Wednesday and has 23 weekdays and no holidays in this database,
        ' against 31 calendar days.
        Assert.Equal(23D, CDec(lParser.Evaluate("TD()")))
        Assert.Equal(31D, CDec(lParser.Evaluate("KD()")))
    End Sub
End Class


Public Class WDAccountTests
    <Fact>
    Public Sub NewDocumentTakesItsDefaultsAndIsRegistered()
        Dim lServer As New TestServer
        Dim lID As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        Dim lDoc As ISAFObject = lServer.Server.InitObject("WDAccount", "", "ID=" & lID)
        ' A new record gets DocName from its kind, REFTYPE WDocument, a single space as
        ' WRPersonIDs and a non-empty DocGUID, plus a GDocument row under the same ID.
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
        ' Certification is set straight in WDocument by SQL, so the WDAccount object must read the
        ' flag from that table.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WDocument SET IsCertified=1 WHERE ID=" & lID)
        Dim lDoc As ISAFObject = lServer.Server.InitObject("WDAccount", "", "ID=" & lID)
        lDoc.Field("Description") = "changed"
        Assert.False(lDoc.Update())
        Assert.Equal("Err_ChangeCertifiedDoc", Mellaria.SAF.Host.Program.Refusal(lDoc))
        ' CancelUpdate drops the pending edit before Delete is tried on the unchanged record.
        lDoc.CancelUpdate()
        ' Delete reports its refusal by throwing, unlike Update, which returns False.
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
        ' ID 0 runs the command without a record. May 2024 has 23 weekdays; the 1 and 9 May
        ' holidays both fall on weekdays, leaving 21. Its 8 weekend days count as free, and the 1
        ' January holiday lies outside the range.
        Dim lResult As ISAFParams = lServer.Run("WRHoliday", "WorkdayCount", 0, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        Assert.Equal(21, CInt(ParamsValue(lResult, "WorkDays")))
        Assert.Equal(8, CInt(ParamsValue(lResult, "FreeDays")))
        Assert.Equal(2, CInt(ParamsValue(lResult, "HoliDays")))
    End Sub
End Class
