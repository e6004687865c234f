Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Builds wage history on a fresh TestServer database and checks what the WPVacation object's
''' MakeReport and CreateWDHoldback commands write to WPVacationRow, WPVacationMonth, WPVacationYear
''' and WDocumentRow. Two builders, Vacation and VacationReport, add persons, pay accounts and
''' WDAccount rows through TestServer.Add. Each builder then creates a WPVacation record and runs
''' MakeReport on it, so every test that uses them starts from a computed report. Each test makes
''' its own TestServer, so literal person IDs and table-wide counts see only that test's data.
''' </summary>
Public Class WPVacationJobTests
    ''' <summary>A person paid 3000 a month in January to June 2024 with 5 days missed in March, sick from 17 July: 7 days rewarded at 80 %.</summary>
    Private Function Vacation(ByVal pServer As TestServer) As Integer
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "P1", "WorkBeginDate", #1/1/2020#)
        Dim lPay As Integer = pServer.Add("WRPayAccount", "Code", "PAY", "Name", "Pay", "Type", "A")
        Dim lSick As Integer = pServer.Add("WRPayAccount", "Code", "SICK", "Name", "Sick", "Type", "D")
        Dim lDisability As Integer = pServer.Add("WRDisability", "Code", "D", "IDRewardedPayAcc", lPay)
        ' 17 to 26 July is ten days, split into 7 rewarded at 80 % and 3 unrewarded.
        pServer.Add("WRPersonDisability", "IDWRPerson", lPerson, "IDWRDisability", lDisability, "DocDate", #7/17/2024#, "BeginDate", #7/17/2024#, "EndDate", #7/26/2024#, "RewardedPercent", 80, "RewardedDays", 7, "UnrewardedDays", 3)
        ' Fills the day table and the person's calendar for 1 January to 31 July straight by SQL.
        ' With Monday as the first weekday, Weekday returns 1 to 5 for Monday to Friday, so those
        ' days get TariffDay 1 and weekends get 0.
        Dim lDay As Date = #1/1/2024#
        Do While lDay <= #7/31/2024#
            pServer.Server.SAFConnect.ExecuteSQL("INSERT INTO SAFDay (SAFDate) VALUES (" & SQLDate(lDay, False, True) & ")")
            pServer.Server.SAFConnect.ExecuteSQL("INSERT INTO Q_PersonCalendarDays (IDWRPerson, SAFDate, TariffDay) VALUES (" & lPerson & ", " & SQLDate(lDay, False, True) & ", " & If(Weekday(lDay, FirstDayOfWeek.Monday) < 6, 1, 0) & ")")
            lDay = lDay.AddDays(1)
        Loop
        Dim lDoc As Integer = pServer.Add("WDAccount", "DocDate", #6/30/2024#, "BeginDate", #1/1/2024#, "EndDate", #6/30/2024#)
        For lMonth As Integer = 1 To 6
            Dim lBegin As New Date(2024, lMonth, 1)
            ' One 3000 row per month, each ending on the month's last day (February 2024 runs 1 to
            ' 29 February); six rows make the 18000 of earnings.
            pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lPay, "BeginDate", lBegin, "EndDate", lBegin.AddMonths(1).AddDays(-1), "DayCount", 21, "Amount", 3000)
        Next
        ' The sick row has no Amount and counts only through DayCount 5, on the account that the
        ' next step lists in MissedPAccountIDs.
        pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lSick, "BeginDate", #3/11/2024#, "EndDate", #3/15/2024#, "DayCount", 5)
        ' Account lists are passed as ID text, and the July window covers the disability's 17 July
        ' start.
        Vacation = pServer.Add("WPVacation", "BeginDateFrom", #7/1/2024#, "BeginDateTo", #7/31/2024#, "WRPayAccountIDs", CStr(lPay), "MissedPAccountIDs", CStr(lSick))
        pServer.Run("WPVacation", "MakeReport", Vacation)
    End Function

    <Fact>
    Public Sub MakeReportPaysTheRewardedDaysFromSixMonthsEarnings()
        Dim lServer As New TestServer
        Dim lVacation As Integer = Vacation(lServer)
        ' 18000 over 182 calendar days less 5 missed; 7 days at 80 %.
        Assert.Equal(101.69D, CDec(lServer.Scalar("SELECT DayAmount FROM WPVacationRow WHERE IDWPVacation=" & lVacation)))
        ' 569.49 is 18000 × 5.6 / 177 from the unrounded day pay; 101.69 × 5.6 would give 569.46,
        ' so the amount does not follow the stored DayAmount.
        Assert.Equal(569.49D, Math.Round(CDec(lServer.Scalar("SELECT VacationAmount FROM WPVacationRow WHERE IDWPVacation=" & lVacation)), 2))
        ' 177 is the 182 calendar days of January to June 2024 (February has 29) less the 5 missed
        ' March days.
        Assert.Equal(177D, CDec(lServer.Scalar("SELECT WorkDays FROM WPVacationRow WHERE IDWPVacation=" & lVacation)))
        Assert.Equal(1L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WPVacationMonth WHERE IDWPVacation=" & lVacation)))
    End Sub

    <Fact>
    Public Sub DeletedVacationTakesItsRows()
        Dim lServer As New TestServer
        Dim lVacation As Integer = Vacation(lServer)
        ' Delete goes through the object, not SQL, so the zero sum that follows shows the
        ' vacation's rows and month rows went with it; the sum can be zero only because this
        ' database holds no other vacation.
        Assert.True(lServer.Server.InitObject("WPVacation", "", "ID=" & lVacation).Delete())
        Assert.Equal(0L, CLng(lServer.Scalar("SELECT (SELECT COUNT(*) FROM WPVacation) + (SELECT COUNT(*) FROM WPVacationRow) + (SELECT COUNT(*) FROM WPVacationMonth)")))
    End Sub

    <Fact>
    Public Sub CreateWDHoldbackPaysTheVacationRows()
        Dim lServer As New TestServer
        Dim lVacation As Integer = Vacation(lServer)
        Dim lHoldback As Integer = lServer.Add("WRPayHoldback", "Code", "H1", "Name", "Hold", "Type", "O")
        ' IDWRPerson 1 is P1 from Vacation, the only person in this fresh database; the balance
        ' row links that person to the new holdback.
        lServer.Add("WRPersonVBalance", "IDWRPerson", 1, "BeginDate", #1/1/2024#, "IDWRPayHoldback", lHoldback)
        Dim lDoc As Integer = lServer.Add("WDHoldback", "DocDate", #7/31/2024#, "BeginDate", #7/1/2024#, "EndDate", #7/31/2024#, "PayoutDate", #8/5/2024#)
        ' The vacation ID goes both as the record ID and as the IDWPVacation parameter, next to
        ' the holdback document to fill.
        lServer.Run("WPVacation", "CreateWDHoldback", lVacation, "IDWDHoldback", lDoc, "IDWPVacation", lVacation)
        ' The unfiltered WPVacationRow query works because the report made exactly one row here.
        Assert.Equal(lServer.Scalar("SELECT VacationAmountBase FROM WPVacationRow"), lServer.Scalar("SELECT AmountBase FROM WDocumentRow WHERE IDWDocument=" & lDoc & " AND IDWRPayHoldback=" & lHoldback))
    End Sub

    <Fact>
    Public Sub VacationWithoutPayAccountsIsRefused()
        Dim lServer As New TestServer
        ' The 0=1 filter opens the kind with no rows, so AddNew starts a blank record;
        ' TestServer.Add is not used because it asserts that Update succeeds.
        Dim lVacation As ISAFObject = lServer.Server.InitObject("WPVacation", "", "0=1")
        lVacation.AddNew()
        lVacation.Field("BeginDateFrom") = #7/1/2024#
        lVacation.Field("BeginDateTo") = #7/31/2024#
        lVacation.Field("WRPayAccountIDs") = ""
        Assert.False(lVacation.Update())
        Assert.Contains("Err_MustHaveAValue", Mellaria.SAF.Host.Program.Refusal(lVacation))
    End Sub

    ''' <summary>Two persons paid 1000/1200 and 2000/2400 in May and June 2024, on vacation 8-12 and 15-19 July; P2 took 4-8 March too and keeps a balance of 28 days a year.</summary>
    Private Function VacationReport(ByVal pServer As TestServer, ByVal pBalance As Boolean) As Integer
        Dim lPay As Integer = pServer.Add("WRPayAccount", "Code", "PAY", "Name", "Pay", "Type", "A")
        Dim lDoc As Integer = pServer.Add("WDAccount", "DocDate", #6/30/2024#, "BeginDate", #5/1/2024#, "EndDate", #6/30/2024#)
        For lPerson As Integer = 1 To 2
            pServer.Add("WRPerson", "Code", "P" & lPerson, "Name", "P" & lPerson, "WorkBeginDate", #1/1/2020#)
            ' The loop counter doubles as the person ID, so persons must get IDs 1 and 2 in the
            ' order added; P1 earns 1000 and 1200, P2 2000 and 2400.
            pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lPay, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "Amount", 1000 * lPerson)
            pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lPay, "BeginDate", #6/1/2024#, "EndDate", #6/30/2024#, "Amount", 1200 * lPerson)
            ' 7 × p + 1 to 7 × p + 5 gives 8 to 12 July for P1 and 15 to 19 July for P2, five days
            ' each.
            pServer.Add("WRPersonVacation", "IDWRPerson", lPerson, "BeginDate", New Date(2024, 7, 7 * lPerson + 1), "EndDate", New Date(2024, 7, 7 * lPerson + 5))
        Next
        pServer.Add("WRPersonVacation", "IDWRPerson", 2, "BeginDate", #3/4/2024#, "EndDate", #3/8/2024#)
        pServer.Add("WRPersonVBalance", "IDWRPerson", 2, "BeginDate", #1/1/2024#, "TariffVacation", 28, "VacationBalance", 2)
        ' pBalance goes into CalculateBalance, so the two tests below differ only in that flag.
        VacationReport = pServer.Add("WPVacation", "Type", "V", "AccountBegDate", #5/1/2024#, "AccountEndDate", #6/30/2024#, "BeginDateFrom", #7/1/2024#, "BeginDateTo", #7/31/2024#, "WRPayAccountIDs", CStr(lPay), "CalculateBalance", pBalance, "VacationBalanceBegin", #1/1/2024#)
        pServer.Run("WPVacation", "MakeReport", VacationReport)
    End Function

    <Fact>
    Public Sub VacationReportPaysTheVacationDaysAtTheDayPayOfTheEarnings()
        Dim lServer As New TestServer
        VacationReport(lServer, False)
        ' 2200 and 4400 over the 61 days of May and June; 5 days each.
        Assert.Equal("V 5.0 36.07 180.35|V 5.0 72.13 360.65", CStr(lServer.Scalar("SELECT group_concat(VacationType || ' ' || VacationDays || ' ' || DayAmount || ' ' || VacationAmount, '|') FROM (SELECT * FROM WPVacationRow ORDER BY IDWRPerson)")))
        Assert.Equal(2L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WPVacationMonth")))
    End Sub

    <Fact>
    Public Sub VacationBalanceTakesTheTariffLessTheDaysUsed()
        Dim lServer As New TestServer
        Dim lVacation As Integer = VacationReport(lServer, True)
        ' 2 carried in + 28 - 5 used in March - 5 now.
        Assert.Equal("5.0 20.0", CStr(lServer.Scalar("SELECT UsedVacation || ' ' || VacationBalance FROM WPVacationRow WHERE IDWRPerson=2")))
        ' Only P2 has a balance record; its 2024 year row shows the 28-day tariff and 10 days
        ' taken, 5 in March and 5 in July.
        Assert.Equal("2 2024 28.0 10.0", CStr(lServer.Scalar("SELECT IDWRPerson || ' ' || YearNum || ' ' || TVacationDays || ' ' || VacationDays FROM WPVacationYear WHERE IDWPVacation=" & lVacation)))
    End Sub
End Class
