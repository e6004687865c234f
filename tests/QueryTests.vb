Imports Mellaria.SAF.SAFTypeLibNET

Public Class WQJobTests
    ''' <summary>A person paid 1500 in May 2024 and a list of all wage rows.</summary>
    Private Function List(ByVal pServer As TestServer) As Integer
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "P1", "WorkDays", "12345", "WorkBeginDate", #1/1/2020#)
        Dim lSalary As Integer = pServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        Dim lDoc As Integer = pServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayAccount", lSalary, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "Amount", 1500)
        Return pServer.Add("WQList", "Code", "L1", "Name", "Wages")
    End Function

    <Fact>
    Public Sub StatementSumsItsListsAndComputesItsFormulas()
        Dim lServer As New TestServer
        Dim lList As Integer = List(lServer)
        Dim lStatement As Integer = lServer.Add("WQStatement", "Code", "S1", "Name", "Statement")
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 1, "ReportVar", "GROSS", "QuantField", "Amount", "IDWQList", lList)
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 2, "ReportVar", "DAYS", "QuantField", "PeriodCalendarDays")
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 3, "ReportVar", "NET", "Formula", "GROSS - DAYS * 10")
        lServer.Run("WQStatement", "MakeQuery", lStatement, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#)
        Dim lAmounts As ISAFObject = lServer.Server.InitObject("SELECT Amount FROM WPStatmAmount WHERE IDWQStatement=" & lStatement & " ORDER BY SortNo")
        Dim lValues As New List(Of Decimal)
        Do While Not lAmounts.EOF
            lValues.Add(CDec(lAmounts.Field("Amount")))
            lAmounts.NextRec()
        Loop
        Assert.Equal(New Decimal() {1500, 31, 1190}, lValues.ToArray())
    End Sub

    <Fact>
    Public Sub AfterUpdateReportsABadFormulaOnly()
        Dim lServer As New TestServer
        Dim lStatement As Integer = lServer.Add("WQStatement", "Code", "S1", "Name", "Statement")
        lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 1, "ReportVar", "GROSS", "QuantField", "Amount")
        Dim lNet As Integer = lServer.Add("WQStatementRow", "IDWQStatement", lStatement, "SortNo", 2, "ReportVar", "NET", "Formula", "Round(GROSS * 0.8, 2)")
        lServer.Run("WQStatement", "AfterUpdate", lStatement)
        Assert.DoesNotContain("MsgBox", lServer.Host.Output.ToString())
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WQStatementRow SET Formula='GROSS * (0.8' WHERE ID=" & lNet)
        lServer.Run("WQStatement", "AfterUpdate", lStatement)
        Assert.Contains("Error in formula definiton", lServer.Host.Output.ToString())
    End Sub
End Class
