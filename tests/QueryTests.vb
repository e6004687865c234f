Imports Mellaria.SAF.SAFTypeLibNET

Public Class WQJobTests
    ''' <summary>A person paid 1500 in May 2024 and a list of all wage rows.</summary>
    Private Function List(ByVal pServer As TestServer) As Integer
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "P1", "WorkDays", "12345", "WorkBeginDate", #1/1/2020#)
        Dim lSalary As Integer = pServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        Dim lDoc As Integer = pServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lSalary, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "Amount", 1500)
        ' The list has no WQListRow yet, so it carries no conditions and covers every wage row.
        Return pServer.Add("WQList", "Code", "L1", "Name", "Wages")
    End Function

    <Fact>
    Public Sub StatementSumsItsListsAndComputesItsFormulas()
        Dim lServer As New TestServer
        Dim lList As Integer = List(lServer)
        Dim lStatement As Integer = lServer.Add("WQStatement", "Code", "S1", "Name", "Statement")
        ' GROSS sums Amount over list L1, DAYS takes PeriodCalendarDays, and NET is computed from
        ' the two by its formula.
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 1, "ReportVar", "GROSS", "QuantField", "Amount", "IDWQList", lList)
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 2, "ReportVar", "DAYS", "QuantField", "PeriodCalendarDays")
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 3, "ReportVar", "NET", "Formula", "GROSS - DAYS * 10")
        ' For May, GROSS is 1500 and DAYS is 31, so NET is 1500 − 31 × 10 = 1190.
        Assert.Equal(New Decimal() {1500, 31, 1190}, Amounts(lServer, lStatement))
    End Sub

    ''' <summary>Runs the statement over May 2024 and gives its amounts in row order.</summary>
    Private Function Amounts(ByVal pServer As TestServer, ByVal pStatement As Integer) As Decimal()
        ' MakeQuery writes one WPStatmAmount row per statement row, and these are read back in
        ' SortNo order.
        pServer.Run("WQStatement", "MakeQuery", pStatement, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        Dim lAmounts As ISAFObject = pServer.Server.InitObject("SELECT Amount FROM WPStatmAmount WHERE IDWQStatement=" & pStatement & " ORDER BY SortNo")
        Dim lValues As New List(Of Decimal)
        ' The loop reads Amount on the current row, then NextRec moves on until EOF, which keeps
        ' row order in the array.
        Do While Not lAmounts.EOF
            lValues.Add(CDec(lAmounts.Field("Amount")))
            lAmounts.NextRec()
        Loop
        Return lValues.ToArray()
    End Function

    <Fact>
    Public Sub StatementFormulasTakeBasicsFormsAndValues()
        Dim lServer As New TestServer
        Dim lList As Integer = List(lServer)
        Dim lStatement As Integer = lServer.Add("WQStatement", "Code", "S1", "Name", "Statement")
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 1, "ReportVar", "Sal", "QuantField", "Amount", "IDWQList", lList)
        ' With Sal 1500: IIf(1500 > 1000, 1, 0) = 1, Int(1500 / 7) = 214 and 1500 Mod 7 = 2, so
        ' Mix = 217.
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 2, "ReportVar", "Mix", "Formula", "IIf(Sal > 1000, 1, 0) + Int(Sal / 7) + (Sal Mod 7)", "Description", "Int(Sal / 7)")
        ' A comparison alone as a formula gives −1, the Basic value of True, for 1500 > 1000.
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 3, "ReportVar", "Big", "Formula", "Sal > 1000")
        Assert.Equal(New Decimal() {1500, 217, -1}, Amounts(lServer, lStatement))
        ' The description is stored as written.
        Assert.Equal("Int(Sal / 7)", CStr(lServer.Scalar("SELECT Description FROM WPStatmAmount WHERE Name='Mix'")))
    End Sub

    <Fact>
    Public Sub HavingConditionRefusesTheListByName()
        Dim lServer As New TestServer
        Dim lList As Integer = List(lServer)
        ' A HAVING condition on SUM(Amount) is expected to make MakeQuery throw, with a message
        ' that names HAVING.
        lServer.Add("WQListRow", "IDWQList", lList, "SortNo", 1, "Field", "SUM(Amount)", "Condition", "HAVING", "Argument", "> 2000")
        Dim lError As Exception = Assert.ThrowsAny(Of Exception)(Sub() lServer.Run("WQList", "MakeQuery", lList, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#))
        Assert.Contains("HAVING", lError.Message)
    End Sub

    <Fact>
    Public Sub AfterUpdateReportsABadFormulaOnly()
        Dim lServer As New TestServer
        Dim lStatement As Integer = lServer.Add("WQStatement", "Code", "S1", "Name", "Statement")
        ' GROSS has a QuantField but no list, which is enough for AfterUpdate to check the
        ' formulas.
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 1, "ReportVar", "GROSS", "QuantField", "Amount")
        Dim lNet As Integer = lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 2, "ReportVar", "NET", "Formula", "Round(GROSS * 0.8, 2)")
        ' With a valid formula, AfterUpdate is expected to leave no MsgBox text in the host
        ' output.
        lServer.Run("WQStatement", "AfterUpdate", lStatement)
        Assert.DoesNotContain("MsgBox", lServer.Host.Output.ToString())
        ' SQL leaves the parenthesis unclosed. The second AfterUpdate must report the row name NET
        ' and the parser's complaint.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WQStatementRow SET Formula='GROSS * (0.8' WHERE ID=" & lNet)
        lServer.Run("WQStatement", "AfterUpdate", lStatement)
        Assert.Contains("Error in formula definiton: NET - Expecting )", lServer.Host.Output.ToString())
    End Sub

    ''' <summary>A report of the list narrowed by a condition row to the salary account, beside a bonus row.</summary>
    Private Function Report(ByVal pServer As TestServer) As Integer
        Dim lList As Integer = List(pServer)
        Dim lBonus As Integer = pServer.Add("WRPayAccount", "Code", "BONUS", "Name", "Bonus")
        ' The bonus row uses document 1 and person 1 directly, and so relies on List's document
        ' and person being the first of their kinds on this server.
        pServer.Add("WDocumentRow", "IDWDocument", 1, "IDWRPerson", 1, "IDWRPayAccount", lBonus, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "Amount", 200)
        ' The condition IDWRPayAccount In "1" keeps only the salary account's rows. The next
        ' test's sum of 1500 shows that the 200 bonus is left out.
        pServer.Add("WQListRow", "IDWQList", lList, "SortNo", 1, "Field", "IDWRPayAccount", "Condition", "In", "Argument", "1")
        Report = pServer.Add("WQReport", "IDWQList", lList, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "IDSAFUser", 1, "IDSAFShortCut", 1, "IDSAFForms", 1)
        pServer.Run("WQReport", "MakeReport", Report)
    End Function

    <Fact>
    Public Sub ReportTakesTheListsRowsThatMeetItsConditions()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer)
        Assert.Equal(1500D, CDec(lServer.Scalar("SELECT SUM(Amount) FROM WQReportRow WHERE IDWQReport=" & lReport)))
    End Sub

    <Fact>
    Public Sub DeletedListTakesItsConditionRows()
        Dim lServer As New TestServer
        Report(lServer)
        ' Deleting list 1 is expected to succeed and to remove its WQListRow conditions with it.
        Assert.True(lServer.Server.InitObject("WQList", "", "ID=1").Delete())
        Assert.Equal(0L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WQListRow")))
    End Sub

    <Fact>
    Public Sub ReportSwitchBaseRefFieldsShowsTheReferenceAmounts()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer)
        ' SQL writes AmountRef = 750, half of 1500. After the switch, Amount can read 750 only if
        ' it was copied from AmountRef.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WQReportRow SET AmountRef=750")
        lServer.Run("WQReport", "SwitchBaseRefFields", lReport, "RptCurMode", "REF")
        Assert.Equal(750D, CDec(lServer.Scalar("SELECT Amount FROM WQReportRow")))
    End Sub

    ' Two rows of the kind under parent 1, SortNo 1 and 2.
    Private Function TwoRows(ByVal pServer As TestServer, ByVal pKind As String, ByVal pParentField As String) As Integer()
        ' lIDs(1) declares an array of two elements, indexes 0 and 1.
        Dim lIDs(1) As Integer
        For i As Integer = 0 To 1
            ' Statement rows need a ReportVar. WQListRow and WQStatmCondition rows get the same
            ' IDWRPayAccount In "1" condition.
            If pKind = "WQStatementRow" Then
                lIDs(i) = pServer.Add(pKind, pParentField, 1, "SortNo", i + 1, "ReportVar", "V" & i)
            Else
                lIDs(i) = pServer.Add(pKind, pParentField, 1, "SortNo", i + 1, "Field", "IDWRPayAccount", "Condition", "In", "Argument", "1")
            End If
        Next
        Return lIDs
    End Function

    <Theory>
    <InlineData("WQListRow", "IDWQList")>
    <InlineData("WQStatementRow", "IDWQStatement")>
    <InlineData("WQStatmCondition", "IDWQStatementRow")>
    Public Sub MoveRowTakesTheRowUpAmongItsSiblings(ByVal pKind As String, ByVal pParentField As String)
        Dim lServer As New TestServer
        Dim lIDs As Integer() = TwoRows(lServer, pKind, pParentField)
        ' This opens the siblings under parent 1 sorted by SortNo. Find places the set on the
        ' second row, the one MoveRow should move.
        Dim lRows As ISAFObject = lServer.Server.InitObject(pKind, "SortNo", pParentField & "=1")
        lRows.Find("ID=" & lIDs(1))
        Dim lParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = lServer.Server.newISAFParams()
        ' Parameter OB passes the positioned record set itself, so MoveRow acts on its current
        ' row.
        Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "OB") = lRows
        Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Direction") = "Up"
        Assert.True(CBool(lRows.Execute("MoveRow", lParams)))
        ' Moving up swaps the two SortNo values: the second row gets 1 and the first gets 2.
        Assert.Equal(1, CInt(lServer.Scalar("SELECT SortNo FROM " & pKind & " WHERE ID=" & lIDs(1))))
        Assert.Equal(2, CInt(lServer.Scalar("SELECT SortNo FROM " & pKind & " WHERE ID=" & lIDs(0))))
    End Sub

    <Theory>
    <InlineData("WQListRow", "IDWQList")>
    <InlineData("WQStatmCondition", "IDWQStatementRow")>
    Public Sub UpdateTableStrucGivesOldConditionsTheirCodes(ByVal pKind As String, ByVal pParentField As String)
        Dim lServer As New TestServer
        lServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        TwoRows(lServer, pKind, pParentField)
        ' Codes is emptied so that any value found afterwards must come from UpdateTableStruc.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE " & pKind & " SET Codes=''")
        ' Both options are set before the run, with LastStrucChange and CodeToID stored as given.
        lServer.SetOption("Database", "LastStrucChange", 39000)
        lServer.SetOption("SAFQuery", "CodeToID", 1)
        lServer.Run(pKind, "UpdateTableStruc", 0, "Action", "Update_View")
        ' Argument "1" refers to the SALARY account, so the first row's Codes is expected to hold
        ' its code.
        Assert.Equal("SALARY", CStr(lServer.Scalar("SELECT Codes FROM " & pKind & " WHERE SortNo=1")))
    End Sub

    <Fact>
    Public Sub PersonCountCountsEachPersonsOwnRows()
        Dim lServer As New TestServer
        Dim lFirst As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "P1")
        Dim lSecond As Integer = lServer.Add("WRPerson", "Code", "P2", "Name", "P2")
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#)
        ' Only the second person has a row, so the first person's count must come out as 0 rather
        ' than be missing.
        lServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lSecond, "Amount", 1500)
        Dim lList As Integer = lServer.Add("WQList", "Code", "L1", "Name", "Wages")
        Dim lStatement As Integer = lServer.Add("WQStatement", "Code", "S1", "Name", "Statement")
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 1, "ReportVar", "PEOPLE", "QuantField", "PersonCount", "IDWQList", lList)
        ' IsGrouping WRPerson makes MakeQuery write one amount row per person, which the queries
        ' below select by IDWRPerson.
        lServer.Run("WQStatement", "MakeQuery", lStatement, "IsGrouping", "WRPerson", "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        Assert.Equal(0D, CDec(lServer.Scalar("SELECT Amount FROM WPStatmAmount WHERE IDWRPerson=" & lFirst)))
        Assert.Equal(1D, CDec(lServer.Scalar("SELECT Amount FROM WPStatmAmount WHERE IDWRPerson=" & lSecond)))
    End Sub

    <Fact>
    Public Sub ConditionWithoutFieldIsRefused()
        Dim lServer As New TestServer
        Dim lRow As ISAFObject = lServer.Server.InitObject("WQListRow", "", "0=1")
        lRow.AddNew()
        lRow.Field("IDWQList") = 1
        lRow.Field("Condition") = "="
        lRow.Field("Argument") = "1"
        ' A condition row with no Field makes Update return False and stores nothing, so the table
        ' stays empty.
        Assert.False(lRow.Update())
        Assert.Equal(0L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WQListRow")))
    End Sub
End Class
