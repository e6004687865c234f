Imports Mellaria.SAF.SAFTypeLibNET

Public Class WPPersonRowsJobTests
    <Fact>
    Public Sub MakeReportAddsChangesAndDeletesThePersonsRows()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "P1")
        Dim lSalary As Integer = lServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        Dim lHourly As Integer = lServer.Add("WRPayAccount", "Code", "HOURLY", "Name", "Hourly")
        ' Action "A" adds an account row from BEGINDATE with AMOUNT 2100 for the persons in
        ' WRPERSONIDS. These are given as a string of IDs, here a single one.
        Dim lAdd As Integer = lServer.Add("WPPersonRows", "ACTION", "A", "IDWRPAYACCOUNT", lSalary, "BEGINDATE", #1/1/2024#, "AMOUNT", 2100, "WRPERSONIDS", CStr(lPerson))
        lServer.Run("WPPersonRows", "MakeReport", lAdd)
        Assert.Equal(2100D, CDec(lServer.Scalar("SELECT Amount FROM WRPersonAccount WHERE IDWRPayAccount=" & lSalary)))
        ' The salary becomes an hourly tariff from July at the person's own amount.
        Dim lChange As Integer = lServer.Add("WPPersonRows", "ACTION", "C", "IDAPAYACCOUNT", lSalary, "IDWRPAYACCOUNT", lHourly, "DOCDATE", #6/15/2024#, "BEGINDATE", #7/1/2024#, "PERSONTARIFF", True)
        lServer.Run("WPPersonRows", "MakeReport", lChange)
        ' The old row ends the day before the new BEGINDATE: 1 July 2024 minus one day is 30 June
        ' 2024.
        Assert.Equal(#6/30/2024#, CDate(lServer.Scalar("SELECT EndDate FROM WRPersonAccount WHERE IDWRPayAccount=" & lSalary)))
        ' BeginDate is compared with the text '2024-07-01 00:00:00', so this query depends on the
        ' test database storing dates in that form.
        Assert.Equal(2100D, CDec(lServer.Scalar("SELECT Amount FROM WRPersonAccount WHERE IDWRPayAccount=" & lHourly & " AND BeginDate='2024-07-01 00:00:00'")))
        ' Action "D" on the hourly account removes the hourly row. Only the ended salary row
        ' remains, hence a count of 1.
        Dim lDelete As Integer = lServer.Add("WPPersonRows", "ACTION", "D", "IDAPAYACCOUNT", lHourly, "DOCDATE", #8/1/2024#)
        lServer.Run("WPPersonRows", "MakeReport", lDelete)
        Assert.Equal(1L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WRPersonAccount")))
    End Sub

    <Fact>
    Public Sub ChangeTakesEachPersonsTariffFromTheRowItEnds()
        Dim lServer As New TestServer
        Dim lSalary As Integer = lServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        Dim lHourly As Integer = lServer.Add("WRPayAccount", "Code", "HOURLY", "Name", "Hourly")
        For Each lTariff As Integer In New Integer() {1500, 1700}
            ' The inner Add creates the person and returns its ID, which becomes IDWRPerson of the
            ' salary row.
            lServer.Add("WRPersonAccount", "IDWRPerson", lServer.Add("WRPerson", "Code", "P" & lTariff, "Name", "P"), "IDWRPayAccount", lSalary, "BeginDate", #1/1/2024#, "Amount", lTariff)
        Next
        Dim lChange As Integer = lServer.Add("WPPersonRows", "ACTION", "C", "IDAPAYACCOUNT", lSalary, "IDWRPAYACCOUNT", lHourly, "DOCDATE", #6/15/2024#, "BEGINDATE", #6/1/2024#, "PERSONTARIFF", True)
        lServer.Run("WPPersonRows", "MakeReport", lChange)
        ' Rows are ordered by IDWRPerson, so the text reads "1500,1700" only when each amount
        ' follows its own person. The CAST to INT drops decimals so the text compares exactly.
        Assert.Equal("1500,1700", CStr(lServer.Scalar("SELECT GROUP_CONCAT(CAST(Amount AS INT)) FROM (SELECT Amount FROM WRPersonAccount WHERE IDWRPayAccount=" & lHourly & " ORDER BY IDWRPerson)")))
    End Sub
End Class

Public Class WPPersonalAccountJobTests
    ''' <summary>A person paid 2100 for May 2024, with May's calendar: 1 May a holiday, weekdays 8 hours.</summary>
    Private Function Account(ByVal pServer As TestServer) As Integer
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "P1")
        Dim lSalary As Integer = pServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        For lDay As Integer = 1 To 31
            Dim lDate As New Date(2024, 5, lDay)
            ' lWork is 1 on weekdays from 2 May on and 0 on weekends and on 1 May. May 2024 starts
            ' on a Wednesday, so it has 23 weekdays, of which 22 are work days.
            Dim lWork As Integer = If(lDay > 1 AndAlso lDate.DayOfWeek <> DayOfWeek.Saturday AndAlso lDate.DayOfWeek <> DayOfWeek.Sunday, 1, 0)
            ' Days go straight into SAFDay and the two person calendar tables by SQL, with @p0…
            ' parameters filled from the object array in order.
            pServer.Server.SAFConnect.ExecuteSQL("INSERT INTO SAFDay (SAFDate) VALUES (@p0)", , New Object() {lDate})
            ' 1 May gets CalendarDay 0 and Holiday 1, and every other day gets CalendarDay 1 and
            ' Holiday 0.
            pServer.Server.SAFConnect.ExecuteSQL("INSERT INTO Q_PersonCalendarDays (IDWRPerson, SAFDate, CalendarDay, Holiday) VALUES (@p0, @p1, @p2, @p3)", , New Object() {lPerson, lDate, If(lDay = 1, 0, 1), If(lDay = 1, 1, 0)})
            ' RestHours is 8 on each work day, so the month holds 22 × 8 = 176 hours.
            pServer.Server.SAFConnect.ExecuteSQL("INSERT INTO Q_PersonWorkdays (IDWRPerson, SAFDate, Workdays, Holidays, RestHours) VALUES (@p0, @p1, @p2, 0, @p3)", , New Object() {lPerson, lDate, lWork, lWork * 8})
        Next
        Dim lDoc As Integer = pServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lSalary, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "Amount", 2100)
        ' The report period, 1–31 May, matches the period of the document and its row.
        Account = pServer.Add("WPPersonalAccount", "DocBegDate", #5/1/2024#, "DocEndDate", #5/31/2024#, "IDSAFUser", 1, "IDSAFShortCut", 1, "IDSAFForms", 1)
        pServer.Run("WPPersonalAccount", "MakeReport", Account)
    End Function

    <Fact>
    Public Sub MakeReportGivesThePersonsRowsWithTheirDays()
        Dim lServer As New TestServer
        Dim lAccount As Integer = Account(lServer)
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT * FROM WPReportRow WHERE IDWPPersonalAccount=" & lAccount)
        ' Expected values: AAmount 2100, TDays 22 work days, THours 176 and CDays 31, all of May's
        ' days.
        Assert.Equal(New Decimal() {2100, 22, 176, 31}, New Decimal() {CDec(lRow.Field("AAmount")), CDec(lRow.Field("TDays")), CDec(lRow.Field("THours")), CDec(lRow.Field("CDays"))})
    End Sub

    <Fact>
    Public Sub SwitchBaseRefFieldsShowsTheReferenceAmounts()
        Dim lServer As New TestServer
        Dim lAccount As Integer = Account(lServer)
        ' SQL writes AAmountRef = 1050, half of 2100. After the switch, AAmount can read 1050 only
        ' if it was copied from the reference field.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WPReportRow SET AAmountRef=1050")
        lServer.Run("WPPersonalAccount", "SwitchBaseRefFields", lAccount, "RptCurMode", "REF")
        Assert.Equal(1050D, CDec(lServer.Scalar("SELECT AAmount FROM WPReportRow")))
    End Sub
End Class

Public Class WPINF14JobTests
    ''' <summary>A person with a car from 2024 paid 1200 on the car account in May, with a 300 course and a loan in June.</summary>
    Private Function Report(ByVal pServer As TestServer, ByVal pBegin As Date, ByVal pEnd As Date) As Integer
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "P1")
        Dim lCar As Integer = pServer.Add("WRPayAccount", "Code", "CAR", "Name", "Car")
        pServer.Add("WRPersonAuto", "IDWRPerson", lPerson, "BeginDate", #1/1/2024#)
        pServer.Add("WRPersonINFEducation", "IDWRPerson", lPerson, "Description", "Course", "Amount", 300, "PayoutDate", #6/10/2024#)
        ' The loan of 5000 is paid on 10 June, so it falls inside both the year run and the
        ' April–June quarter run.
        pServer.Add("WRINF14Loan", "c22300_laenu_saaja_regKood", "10000001", "c22330_laenu_summa", 5000, "PayoutDate", #6/10/2024#)
        ' One SAFDay row is added per day from pBegin to pEnd inclusive: 366 for leap year 2024,
        ' and 30 + 31 + 30 = 91 for the quarter.
        Dim lDay As Date = pBegin
        Do While lDay <= pEnd
            pServer.Server.SAFConnect.ExecuteSQL("INSERT INTO SAFDay (SAFDate) VALUES (@p0)", , New Object() {lDay})
            lDay = lDay.AddDays(1)
        Loop
        Dim lDoc As Integer = pServer.Add("WDAccount", "DocDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lCar, "Amount", 1200)
        ' WRPayAccountAIDs holds the car account ID as a string, which is what the A columns of
        ' the rows are checked against.
        Report = pServer.Add("WPINF14", "BeginDate", pBegin, "EndDate", pEnd, "WRPayAccountAIDs", CStr(lCar))
        pServer.Run("WPINF14", "MakeReport", Report)
    End Function

    <Fact>
    Public Sub YearsReportGivesTheCarRowsAndEducation()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer, #1/1/2024#, #12/31/2024#)
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT * FROM WPINF14Row WHERE IDWPINF14=" & lReport)
        ' Expected values: MonthCountA 1 for the single month paid, AmountA 1200 and
        ' ExceededAmountA 200.
        Assert.Equal(New Decimal() {1, 1200, 200}, New Decimal() {CDec(lRow.Field("MonthCountA")), CDec(lRow.Field("AmountA")), CDec(lRow.Field("ExceededAmountA"))})
        ' The 300 course paid on 10 June is expected in WPINF14Education for the year run.
        Assert.Equal(300D, CDec(lServer.Scalar("SELECT Amount FROM WPINF14Education WHERE IDWPINF14=" & lReport)))
    End Sub

    <Fact>
    Public Sub AccountWithoutPayoutDateCountsInItsDocumentsMonth()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer, #1/1/2024#, #12/31/2024#)
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P2", "Name", "P2")
        lServer.Add("WRPersonAuto", "IDWRPerson", lPerson, "BeginDate", #1/1/2024#)
        ' The second person's 5000 is on account 1, in a WDAccount dated 30 April that has no
        ' PayoutDate.
        lServer.Add("WDocumentRow", "IDWDocument", lServer.Add("WDAccount", "DocDate", #4/30/2024#), "IDWRPerson", lPerson, "IDWRPayAccount", 1, "Amount", 5000)
        ' WRPayAccountNIDs is set by SQL after the first run, and MakeReport then runs again on
        ' the same report. The April document month lies inside the year, so AmountN should be
        ' 5000.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WPINF14 SET WRPayAccountNIDs='1'")
        lServer.Run("WPINF14", "MakeReport", lReport)
        Assert.Equal(5000D, CDec(lServer.Scalar("SELECT AmountN FROM WPINF14Row WHERE IDWRPerson=" & lPerson)))
    End Sub

    <Fact>
    Public Sub QuartersReportGivesTheLoans()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer, #4/1/2024#, #6/30/2024#)
        Assert.Equal(5000D, CDec(lServer.Scalar("SELECT c22330_laenu_summa FROM WPINF14Loan WHERE IDWPINF14=" & lReport)))
        ' In the quarter run, the loan is expected but no WPINF14Row at all.
        Assert.Equal(0L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WPINF14Row")))
    End Sub

    <Fact>
    Public Sub SwitchBaseRefFieldsShowsTheReferenceAmounts()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer, #1/1/2024#, #12/31/2024#)
        ' SQL writes AmountARef = 75. After the switch, AmountA can read 75 only if it was taken
        ' from the reference field.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WPINF14Row SET AmountARef=75")
        lServer.Run("WPINF14", "SwitchBaseRefFields", lReport, "RptCurMode", "REF")
        Assert.Equal(75D, CDec(lServer.Scalar("SELECT AmountA FROM WPINF14Row")))
    End Sub
End Class
