Imports Mellaria.SAF.Server
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Each test builds its own TestServer and adds records with Add, which returns the new record's ID
''' for use as a link in later records. It runs server commands with Run and checks the outcome
''' through Scalar queries, ISAFObject fields or the refusal code that Program.Refusal reads from an
''' object whose Update returned False.
''' </summary>
Public Class RegisterTests
    <Fact>
    Public Sub RegisterRecordsKeepTheirOwnRules()
        Dim lServer As New TestServer
        Dim lAccount As Integer = lServer.Add("WRPayAccount", "Code", "A1", "Name", "Salary")
        ' The filter 0=1 matches no row, so the object opens empty and AddNew starts a blank
        ' record without loading existing shifts.
        Dim lShift As ISAFObject = lServer.Server.InitObject("WRShift", "", "0=1")
        lShift.AddNew()
        lShift.Field("Name") = "Day" : lShift.Field("IDWRPayAccount") = lAccount
        ' The shift has a name and a pay account but no Code, so Update returns False instead of
        ' saving.
        Assert.False(lShift.Update())
        ' The refusal code is the field name followed by Err_MustHaveAValue;
        ' ReturnWithoutDocDateIsRefused shows the same pattern for DocDate.
        Assert.Equal("CodeErr_MustHaveAValue", Mellaria.SAF.Host.Program.Refusal(lShift))
        ' CancelUpdate drops the refused record before the valid shift S1 is added through Add.
        lShift.CancelUpdate()
        Dim lID As Integer = lServer.Add("WRShift", "Code", "S1", "Name", "Day", "IDWRPayAccount", lAccount)
        ' A shift's Code field is stored in the column DXCode, so the query reads that column.
        Assert.Equal("S1", CStr(lServer.Scalar("SELECT DXCode FROM WRShift WHERE ID=" & lID)))
        Dim lDuplicate As ISAFObject = lServer.Server.InitObject("WRShift", "", "0=1")
        lDuplicate.AddNew()
        lDuplicate.Field("Code") = "S1" : lDuplicate.Field("IDWRPayAccount") = lAccount
        ' The second shift repeats code S1 with the same pay account and sets no name, and Update
        ' refuses it.
        Assert.False(lDuplicate.Update())
        ' Contains rather than Equal lets the refusal carry text besides Err_NotUnique.
        Assert.Contains("Err_NotUnique", Mellaria.SAF.Host.Program.Refusal(lDuplicate))
    End Sub

    <Fact>
    Public Sub DuplicateCodeIsRefusedWithItsMessage()
        Dim lServer As New TestServer
        ' All eight kinds share one server; each kind is checked on its own C1 record, and the
        ' second record differs from the first only in name.
        For Each lKind As String In New String() {"WRHoliday", "WRSchedule", "WRFormula", "WRIncome", "WROECD", "WRPayAccountCat", "WQList", "WQStatement"}
            lServer.Add(lKind, "Code", "C1", "Name", "One")
            Dim lDuplicate As ISAFObject = lServer.Server.InitObject(lKind, "", "0=1")
            lDuplicate.AddNew()
            lDuplicate.Field("Code") = "C1" : lDuplicate.Field("Name") = "Two"
            Assert.False(lDuplicate.Update())
            Assert.Contains("Err_NotUnique", Mellaria.SAF.Host.Program.Refusal(lDuplicate))
        Next
    End Sub

    <Fact>
    Public Sub CreateNewYearMovesEasterAndPentecost()
        Dim lServer As New TestServer
        ' The 2024 dates follow Easter on March 31: Good Friday falls two days before it and
        ' Pentecost 49 days after, while New Year has a fixed date.
        Dim lFirst As Integer = lServer.Add("WRHoliday", "Code", "2024NY", "Name", "New Year", "BeginDate", #1/1/2024#)
        lServer.Add("WRHoliday", "Code", "2024GF", "Name", "Good Friday", "BeginDate", #3/29/2024#)
        lServer.Add("WRHoliday", "Code", "2024ES", "Name", "Easter", "BeginDate", #3/31/2024#)
        lServer.Add("WRHoliday", "Code", "2024PE", "Name", "Pentecost", "BeginDate", #5/19/2024#)
        ' This run goes through the host's dialog and produces the 2025 records checked below,
        ' whose codes replace the 2024 prefix.
        lServer.Run("WRHoliday", "CreateNewYear", lFirst)
        ' Moved holidays are recomputed from Easter 2025 on April 20: Good Friday falls on April
        ' 18 and Pentecost 49 days later on June 8, while New Year keeps its day and month.
        Assert.Equal(#4/18/2025#, CDate(lServer.Scalar("SELECT BeginDate FROM WRHoliday WHERE Code='2025GF'")))
        Assert.Equal(#4/20/2025#, CDate(lServer.Scalar("SELECT BeginDate FROM WRHoliday WHERE Code='2025ES'")))
        Assert.Equal(#6/8/2025#, CDate(lServer.Scalar("SELECT BeginDate FROM WRHoliday WHERE Code='2025PE'")))
        Assert.Equal(#1/1/2025#, CDate(lServer.Scalar("SELECT BeginDate FROM WRHoliday WHERE Code='2025NY'")))
        ' Run again for the same year: the unique codes refuse it.
        lServer.Run("WRHoliday", "CreateNewYear", lFirst)
        ' The refusal is written to the host output rather than raised as an exception.
        Assert.Contains("Err_YearExists", lServer.Host.Output.ToString())
        ' 8 is the four 2024 records plus the four 2025 records, so the refused run added nothing.
        Assert.Equal(8L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WRHoliday")))
        ' Without the dialog the new year is the one after the record's.
        lServer.Run("WRHoliday", "CreateNewYear", CInt(lServer.Scalar("SELECT ID FROM WRHoliday WHERE Code='2025NY'")), "NoUI", True)
        ' Starting from the 2025 New Year record with NoUI, the target year is 2026; Easter 2026
        ' is April 5, and 49 days later is May 24.
        Assert.Equal(#5/24/2026#, CDate(lServer.Scalar("SELECT BeginDate FROM WRHoliday WHERE Code='2026PE'")))
    End Sub

    <Fact>
    Public Sub WorkdayCountFollowsThePersonsWorkingTime()
        Dim lServer As New TestServer
        lServer.Add("WRHoliday", "Code", "H1", "Name", "Spring", "BeginDate", #5/1/2024#)
        ' The person starts work on May 10, after the May 1 holiday.
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "Anna", "WorkDays", "1234", "WorkBeginDate", #5/10/2024#)
        ' CountPersonWorkTime makes the count follow the person's WorkDays and WorkBeginDate
        ' instead of the whole range.
        Dim lResult As ISAFParams = lServer.Run("WRHoliday", "WorkdayCount", 0, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "IDWRPerson", lPerson, "CountPersonWorkTime", True)
        ' 12 working days and 10 free days add up to 22, the days from May 10 to May 31, so days
        ' before the work start count as neither.
        Assert.Equal(12, CInt(ParamsValue(lResult, "WorkDays")))
        Assert.Equal(10, CInt(ParamsValue(lResult, "FreeDays")))
    End Sub

    <Fact>
    Public Sub TimeSheetCountSumsDaysAndHoursOfASymbol()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "Anna")
        ' D2 and D3 hold plain hours, D6 and D7 hold hours followed by letters, and
        ' AdditionalHours adds 2.
        lServer.Add("WRPersonTimeSheet", "IDWRPerson", lPerson, "YearNum", 2024, "MonthNum", 5, "D2", "8", "D3", "7.5", "D6", "8A4B", "D7", "6A", "AdditionalHours", "2")
        Dim lAll As ISAFParams = lServer.Run("WRPersonTimeSheet", "TimeSheetCount", 0, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "IDWRPerson", lPerson)
        ' Without Symbol, 17.5 equals 8 + 7.5 from D2 and D3 plus the 2 additional hours over 2
        ' days, so the cells with letters add nothing here.
        Assert.Equal(2, CInt(ParamsValue(lAll, "Days")))
        Assert.Equal(17.5D, CDec(ParamsValue(lAll, "Hours")))
        ' From May 7 with Symbol A only D7 "6A" counts, since D6 lies before the range: 1 day and
        ' 6 hours, with no additional hours added.
        Dim lMarked As ISAFParams = lServer.Run("WRPersonTimeSheet", "TimeSheetCount", 0, "BeginDate", #5/7/2024#, "EndDate", #5/31/2024#, "IDWRPerson", lPerson, "Symbol", "A")
        Assert.Equal(1, CInt(ParamsValue(lMarked, "Days")))
        Assert.Equal(6D, CDec(ParamsValue(lMarked, "Hours")))
        ' A marked cell whose hours are no number is an error for the caller, not a short total.
        lServer.Add("WRPersonTimeSheet", "IDWRPerson", lPerson, "YearNum", 2024, "MonthNum", 6, "D3", "-A")
        ' ThrowsAny accepts any exception type, so the test fixes only that Run fails, not how it
        ' fails.
        Assert.ThrowsAny(Of Exception)(Sub() lServer.Run("WRPersonTimeSheet", "TimeSheetCount", 0, "BeginDate", #6/1/2024#, "EndDate", #6/30/2024#, "IDWRPerson", lPerson, "Symbol", "A"))
    End Sub

    <Fact>
    Public Sub TimeSheetCountTakesHolidaysAndTariffDays()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "Anna")
        lServer.Add("WRHoliday", "Code", "H1", "Name", "Spring", "BeginDate", #5/1/2024#)
        ' Only May 1 is a holiday, and D1 to D3 hold 8, 8 and 7.5 hours.
        lServer.Add("WRPersonTimeSheet", "IDWRPerson", lPerson, "YearNum", 2024, "MonthNum", 5, "D1", "8", "D2", "8", "D3", "7.5")
        For lDay As Integer = 1 To 3
            ' The calendar rows go in through SQL parameters; TariffDay is 1 for May 1 and 2 and 0
            ' for May 3.
            lServer.Server.SAFConnect.ExecuteSQL("INSERT INTO SAFDay (SAFDate) VALUES (@p0)", , New Object() {New Date(2024, 5, lDay)})
            lServer.Server.SAFConnect.ExecuteSQL("INSERT INTO Q_PersonCalendarDays (IDWRPerson, SAFDate, TariffDay) VALUES (@p0, @p1, @p2)", , New Object() {lPerson, New Date(2024, 5, lDay), If(lDay < 3, 1, 0)})
        Next
        Dim lHolidays As ISAFParams = lServer.Run("WRPersonTimeSheet", "TimeSheetCount", 0, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "IDWRPerson", lPerson, "Holidays", True)
        ' Days and hours are joined into one string so one assertion checks both: with Holidays
        ' only May 1 counts, giving 1 day of 8 hours.
        Assert.Equal("1 8", CStr(ParamsValue(lHolidays, "Days")) & " " & CStr(ParamsValue(lHolidays, "Hours")))
        Dim lTariff As ISAFParams = lServer.Run("WRPersonTimeSheet", "TimeSheetCount", 0, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "IDWRPerson", lPerson, "Tariff", True)
        ' With Tariff the tariff days May 1 and 2 count, giving 2 days and 8 + 8 hours; May 3 with
        ' 7.5 hours is left out.
        Assert.Equal("2 16", CStr(ParamsValue(lTariff, "Days")) & " " & CStr(ParamsValue(lTariff, "Hours")))
    End Sub

    <Fact>
    Public Sub ScheduleDocumentBuildsTheWageAccount()
        Dim lServer As New TestServer
        lServer.Add("WRHoliday", "Code", "H1", "Name", "Spring Day", "BeginDate", #5/1/2024#)
        lServer.Add("WRHoliday", "Code", "H2", "Name", "Ascension", "BeginDate", #5/9/2024#)
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "Anna", "WorkDayHours", 8, "WorkDays", "12345")
        Dim lAccount As Integer = lServer.Add("WRPayAccount", "Code", "A1", "Name", "Salary", "ScheduleRatio", 1)
        Dim lShift As Integer = lServer.Add("WRShift", "Code", "S1", "Name", "Day", "IDWRPayAccount", lAccount)
        Dim lDoc As Integer = lServer.Add("WRScheduleDoc", "SourceDocNo", "S1", "DocDate", #5/1/2024#)
        Dim lSP As Integer = lServer.Add("WRSchedulePerson", "IDWRScheduleDoc", lDoc, "IDWRPerson", lPerson)
        Dim lIncome As Integer = lServer.Add("WRIncome", "Code", "10", "Name", "Wages")
        ' The pay account is valid from the start of 2024, and its EndDate is the date that
        ' ReturnWithoutDocDateIsRefused shows being treated as having no value.
        lServer.Add("WRPersonAccount", "IDWRPerson", lPerson, "IDWRPayAccount", lAccount, "BeginDate", #1/1/2024#, "EndDate", #12/30/1899#, "Amount", 2100, "TariffType", "K", "IDWRIncome", lIncome)
        For lDay As Integer = 2 To 3
            ' Two schedule records, on May 2 and 3, each name the shift as both actual and planned
            ' shift.
            lServer.Add("WRScheduleRec", "IDWRPerson", lPerson, "IDWRSchedulePerson", lSP, "IDWRShift", lShift, "IDPlannedShift", lShift, "BeginDate", New Date(2024, 5, lDay), "ActualTime", #8:00:00 AM#)
        Next
        ' The Wages option SchedulePayAccount names the same pay account the shift uses.
        lServer.SetOption("Wages", "SchedulePayAccount", lAccount)
        ' Run again (the host answers Yes to making the document anew): one document with its rows.
        lServer.Run("WRScheduleDoc", "CreateWDAccount", lDoc)
        lServer.Run("WRScheduleDoc", "CreateWDAccount", lDoc)
        ' A single WDocument after two runs shows that the second run replaced the first document
        ' instead of adding one.
        Assert.Equal(1L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WDocument")))
        ' The row is found through WRSchedulePerson.IDWDocument, which links the schedule person
        ' to the document CreateWDAccount built.
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT R.HourCount, R.DayCount, R.Amount, R.IDWRIncome FROM WDocumentRow R INNER JOIN WRSchedulePerson SP ON SP.IDWDocument=R.IDWDocument WHERE SP.ID=" & lSP)
        ' 16 hours is the 2 scheduled days times the person's 8 hours.
        Assert.Equal(16D, CDec(lRow.Field("HourCount")))
        Assert.Equal(2D, CDec(lRow.Field("DayCount")))
        ' 200 matches 2100 spread over 21 days (the 23 Monday-to-Friday days of May 2024 less the
        ' two holidays), times the 2 scheduled days.
        Assert.Equal(200D, CDec(lRow.Field("Amount")))
        ' The income comes from the person's pay account record.
        Assert.Equal(lIncome, CInt(lRow.Field("IDWRIncome")))
    End Sub

    <Fact>
    Public Sub HoldbackCategoryRelationKeepsOneCategoryOfAKind()
        Dim lServer As New TestServer
        Dim lHoldback As Integer = lServer.Add("WRPayHoldback", "Code", "H1", "Name", "Union")
        ' The inner Add creates a first category with Category value Kind, and the relation ties
        ' it to the holdback.
        lServer.Add("WRPayHoldbackCatRel", "IDWRPayHoldback", lHoldback, "IDWRPayHoldbackCat", lServer.Add("WRPayHoldbackCat", "Category", "Kind"))
        ' A second category carries the same Category value.
        Dim lSameKind As Integer = lServer.Add("WRPayHoldbackCat", "Category", "Kind")
        Dim lRel As ISAFObject = lServer.Server.InitObject("WRPayHoldbackCatRel", "", "0=1")
        lRel.AddNew()
        lRel.Field("IDWRPayHoldback") = lHoldback : lRel.Field("IDWRPayHoldbackCat") = lSameKind
        ' Linking the holdback to the second category is refused with the exact code Err_CatRel.
        Assert.False(lRel.Update())
        Assert.Equal("Err_CatRel", Mellaria.SAF.Host.Program.Refusal(lRel))
    End Sub

    <Fact>
    Public Sub AggregateRecordsMergesIntoTheTarget()
        Dim lServer As New TestServer
        For Each lKind As String In New String() {"WRIncome", "WRPayAccountCat"}
            Dim lTarget As Integer = lServer.Add(lKind, "Code", "K1", "Name", "Kept")
            Dim lMerged As Integer = lServer.Add(lKind, "Code", "K2", "Name", "Merged")
            ' The holdback points at the merged record through the column ID plus the kind, and
            ' its code is the kind name, so the loop's two holdbacks don't share a code.
            Dim lRow As Integer = lServer.Add("WRPayHoldback", "Code", lKind, "Name", "H", "ID" & lKind, lMerged)
            lServer.Run(lKind, "AggregateRecords", lMerged, "TargetID", lTarget)
            ' After AggregateRecords the merged record no longer exists.
            Assert.Equal(0, CInt(lServer.Scalar("SELECT COUNT(*) FROM " & lKind & " WHERE ID=" & lMerged)))
        Next
        ' The literal 1 relies on the WRIncome target, the first WRIncome added, having ID 1; the
        ' holdback that pointed at the merged income now points at the target.
        Assert.Equal(1, CInt(lServer.Scalar("SELECT COUNT(*) FROM WRPayHoldback WHERE IDWRIncome=1")))
    End Sub

    <Fact>
    Public Sub AggregatedHoldbackLeavesNoLinkBehind()
        Dim lServer As New TestServer
        Dim lTarget As Integer = lServer.Add("WRPayHoldback", "Code", "H1", "Name", "Kept")
        Dim lMerged As Integer = lServer.Add("WRPayHoldback", "Code", "H2", "Name", "Merged")
        ' The person refers to the merged holdback in two columns.
        lServer.Add("WRPerson", "Code", "P1", "Name", "P1", "IDWRPayHoldback2", lMerged, "IDWRPayHoldback3", lMerged)
        ' A relation row refers to it through IDNotCountHoldback.
        lServer.Add("WRPayHoldbackRel", "IDWRPayHoldback", lTarget, "IDNotCountHoldback", lMerged)
        lServer.Run("WRPayHoldback", "AggregateRecords", lMerged, "TargetID", lTarget)
        ' Both counts are summed, so one assertion checks that no link to the merged ID remains in
        ' either table.
        Assert.Equal(0L, CLng(lServer.Scalar("SELECT (SELECT COUNT(*) FROM WRPerson WHERE " & lMerged & " IN (IDWRPayHoldback2, IDWRPayHoldback3)) + (SELECT COUNT(*) FROM WRPayHoldbackRel WHERE IDNotCountHoldback=" & lMerged & ")")))
    End Sub

    <Fact>
    Public Sub PayAccountRelationsOfAnOldDatabaseAreCarriedOver()
        Dim lServer As New TestServer
        ' Adding IDWRPayAccount gives WRPayAccountRel the shape of an older database.
        lServer.Server.SAFConnect.ExecuteSQL("ALTER TABLE WRPayAccountRel ADD COLUMN IDWRPayAccount INTEGER")
        ' Row 1 carries account 7, and row 2 carries NULL.
        lServer.Server.SAFConnect.ExecuteSQL("INSERT INTO WRPayAccountRel (ID, IDWRPayAccount, IDWRPayHoldback) VALUES (1, 7, 3), (2, NULL, 3)")
        ' Setting LastStrucChange back makes Setup treat the structure as old.
        lServer.SetOption("Database", "LastStrucChange", 38000)
        ' Setup runs for the assembly that holds WDAccount.
        lServer.Server.Setup(GetType(Mellaria.SAF.SAFWages.WDAccount).Assembly)
        ' The old IDWRPayAccount value 7 ends up in IDNotCountWRPayAccount.
        Assert.Equal(7, CInt(lServer.Scalar("SELECT IDNotCountWRPayAccount FROM WRPayAccountRel WHERE ID=1")))
        ' Row 2, with no account, is removed, leaving 1 row.
        Assert.Equal(1, CInt(lServer.Scalar("SELECT COUNT(*) FROM WRPayAccountRel")))
        ' The setup recorded its structure version: a later one leaves the edited link as it is.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WRPayAccountRel SET IDNotCountWRPayAccount=9")
        lServer.Server.Setup(GetType(Mellaria.SAF.SAFWages.WDAccount).Assembly)
        ' The second Setup leaves the edited 9 in place.
        Assert.Equal(9, CInt(lServer.Scalar("SELECT IDNotCountWRPayAccount FROM WRPayAccountRel WHERE ID=1")))
    End Sub
End Class
