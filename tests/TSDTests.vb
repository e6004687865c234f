Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' The tests share Payout, which writes one resident's May 2024 payout; each test then runs
''' MakeReport on a declaration record and reads the annex tables it fills.
''' </summary>
Public Class WPTSDJobTests
    ''' <summary>A resident paid 1000 in May 2024 with income tax 200, social tax 330 and unemployment insurance 16.</summary>
    Private Sub Payout(ByVal pServer As TestServer)
        Dim lEmployee As Integer = pServer.Add("EREmployee", "SurName", "Smith", "IdentityCode", "38001010000")
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "Smith", "IDEREmployee", lEmployee, "IsResident", True, "Workload", 1, "WorkBeginDate", #1/1/2020#)
        pServer.Add("WRIncome", "Code", "10", "Name", "Wage")
        Dim lPayout As Integer = pServer.Add("WDPayout", "DocDate", #5/15/2024#)
        ' Each pair holds the letter used as a holdback's code, name and Type, followed by that
        ' holdback's amount.
        For Each lHoldback As Object() In New Object()() {New Object() {"T", 200}, New Object() {"O", 330}, New Object() {"I", 16}}
            Dim lID As Integer = pServer.Add("WRPayHoldback", "Code", lHoldback(0), "Name", lHoldback(0), "Type", lHoldback(0))
            ' All three rows repeat AccountAmount 1000 for the same person and payout.
            pServer.Add("WDocumentRow", "IDWDocument", lPayout, "IDWRPerson", lPerson, "IDWRPayHoldback", lID, "Amount", lHoldback(1), "AccountAmount", 1000, "TSDReasoning", "")
        Next
    End Sub

    <Fact>
    Public Sub MakeReportFillsTheAnnexesFromPayoutsAndRegisters()
        Dim lServer As New TestServer
        Payout(lServer)
        ' The April register carries 50 in c7331_MvMmDivKasutamata, and the May register holds
        ' 1000 in c3900_Kasum.
        lServer.Add("WRTSD_15", "YearNum", 2024, "MonthNum", 4, "c7331_MvMmDivKasutamata", 50)
        lServer.Add("WRTSD_15", "YearNum", 2024, "MonthNum", 5, "c3900_Kasum", 1000)
        Dim lTSD As Integer = lServer.Add("WPTSD_15", "DocDate", #5/31/2024#)
        lServer.Run("WPTSD_15", "MakeReport", lTSD)
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT * FROM WPTSDL1_15 WHERE IDWPTSD_15=" & lTSD)
        ' Annex 1 reports the income 1000 once, though three rows carry AccountAmount 1000, beside
        ' the holdbacks 330, 16 and 200 in column order.
        Assert.Equal(New Decimal() {1000, 330, 16, 200}, New Decimal() {CDec(lRow.Field("c1030_Summa")), CDec(lRow.Field("c1100_Sm")), CDec(lRow.Field("c1130_Tk")), CDec(lRow.Field("c1170_Tm"))})
        Assert.Equal(140D, CDec(lServer.Scalar("SELECT c3350_Tm FROM WPTSDL3_15 WHERE IDWPTSD_15=" & lTSD)))
        ' The main record's c110_Tm repeats the income tax of 200.
        Assert.Equal(200D, CDec(lServer.Scalar("SELECT c110_Tm FROM WPTSD_15 WHERE ID=" & lTSD)))
        ' April's unused dividend carry is both the start and, with nothing used, the year-end figure.
        Assert.Equal(50D, CDec(lServer.Scalar("SELECT c7302_MvMmDivYa FROM WPTSDL7_15 WHERE IDWPTSD_15=" & lTSD)))
    End Sub

    <Fact>
    Public Sub WPTSMMakeReportSumsThePeriodsPayouts()
        Dim lServer As New TestServer
        Payout(lServer)
        Dim lTSM As Integer = lServer.Add("WPTSM", "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "IDSAFUser", 1, "IDSAFShortCut", 1, "IDSAFForms", 1)
        lServer.Run("WPTSM", "MakeReport", lTSM)
        ' Sums over this report's rows give tax 200 and income 1000.
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT SUM(L1V6) AS Tax, SUM(L1V7) AS Income FROM WPTaxReturnRow WHERE IDWPTSM=" & lTSM)
        Assert.Equal(200D, CDec(lRow.Field("Tax")))
        Assert.Equal(1000D, CDec(lRow.Field("Income")))
        ' A non-resident's other holdbacks come in the reference currency like the rest of the row.
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P2", "Name", "Berg", "IDEREmployee", lServer.Add("EREmployee", "SurName", "Berg"), "IsResident", False, "WorkBeginDate", #1/1/2020#)
        Dim lPayout As Integer = lServer.Add("WDPayout", "DocDate", #5/20/2024#)
        Dim lOECD As Integer = lServer.Add("WROECD", "Code", "FI", "Name", "FI")
        For Each lHoldback As Object() In New Object()() {New Object() {"T2", "T", 100}, New Object() {"I2", "I", 16}}
            Dim lID As Integer = lServer.Add("WRPayHoldback", "Code", lHoldback(0), "Name", lHoldback(0), "Type", lHoldback(1), "TaxPercent", 10)
            lServer.Add("WDocumentRow", "IDWDocument", lPayout, "IDWRPerson", lPerson, "IDWROECD", lOECD, "IDWRPayHoldback", lID, "Amount", lHoldback(2), "AccountAmount", 1000)
        Next
        ' Dividing the base amounts by 4 into the reference columns makes reference values
        ' recognisable: 16 becomes 4 and 1000 becomes 250.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WDocumentRow SET AmountRef=AmountBase/4, AccountAmountRef=AccountAmountBase/4")
        ' RptCurMode REF reruns the report from the reference columns.
        lServer.Run("WPTSM", "MakeReport", lTSM, "RptCurMode", "REF")
        lRow = lServer.Server.InitObject("SELECT L2V13, L2V14 FROM WPTaxReturnRow WHERE IDWPTSM=" & lTSM & " AND IDWRPerson=" & lPerson)
        ' L2V13 holds the other holdback, 16 / 4 = 4, and L2V14 holds the income, 1000 / 4 = 250.
        Assert.Equal(New Decimal() {4, 250}, New Decimal() {CDec(lRow.Field("L2V13")), CDec(lRow.Field("L2V14"))})
    End Sub

    <Fact>
    Public Sub TSMSubTypeKeepsTheCategoryFilter()
        Dim lServer As New TestServer
        Payout(lServer)
        Dim lCategory As Integer = lServer.Add("EREmployeeCat", "Category", "Staff")
        ' IDEREmployee 1 is the employee that Payout added.
        lServer.Add("EREmployeeCatRel", "IDEREmployee", 1, "IDEREmployeeCat", lCategory)
        ' EREmployeeCatIDs keeps the category ID as text.
        Dim lTSD As Integer = lServer.Add("WPTSD_15", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EREmployeeCatIDs", CStr(lCategory))
        lServer.Run("WPTSD_15", "MakeReport", lTSD, "ReportSubType", "TSM")
        ' The filter still holds under subtype TSM, so the tax of 200 for the employee in the
        ' category is reported.
        Assert.Equal(200D, CDec(lServer.Scalar("SELECT c1170_Tm FROM WPTSDL1_15 WHERE IDWPTSD_15=" & lTSD)))
    End Sub

    <Fact>
    Public Sub MakeReportRunTwiceGivesTheSameAnnexes()
        Dim lServer As New TestServer
        Payout(lServer)
        Dim lRegister As Integer = lServer.Add("WRTSD_15", "YearNum", 2024, "MonthNum", 5)
        ' IDWRIncome 1 is the wage income from Payout, and the inner Add creates company C1.
        lServer.Add("WRTSDL3_2_15", "IDWRTSD_15", lRegister, "IDWRIncome", 1, "IDGRCompany", lServer.Add("GRCompany", "Code", "C1"), "c3120_Tulu", 900)
        ' IDGRCompany 1 is the company C1 added on the line above.
        lServer.Add("WRTSDL7_200_15", "IDWRTSD_15", lRegister, "IDGRCompany", 1, "IDWROECD", lServer.Add("WROECD", "Code", "EE", "Name", "EE"), "c7250_Summa", 400)
        Dim lTSD As Integer = lServer.Add("WPTSD_15", "DocDate", #5/31/2024#)
        Dim lFigures As String = ""
        For lRun As Integer = 1 To 2
            lServer.Run("WPTSD_15", "MakeReport", lTSD)
            ' The sums of two annexes and the row count of a third are joined with || into one
            ' string.
            Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT (SELECT SUM(c3200_VKokku) FROM WPTSDL3_15) || '/' || (SELECT SUM(c7290_MvVm) FROM WPTSDL7_15) || '/' || (SELECT COUNT(*) FROM WPTSDL7_200_15) AS Figures")
            ' On the second run the figures must equal the first run's, so a rerun replaces the
            ' annex rows rather than adding to them.
            If lRun = 2 Then Assert.Equal(lFigures, CStr(lRow.Field("Figures")))
            lFigures = CStr(lRow.Field("Figures"))
        Next
        ' Deleting the declaration and its register takes their rows with them.
        lServer.Server.InitObject("WPTSD_15", "", "ID=" & lTSD).Delete()
        lServer.Server.InitObject("WRTSD_15", "", "ID=" & lRegister).Delete()
        ' The four counts are joined, so "0000" needs every one of them to be zero.
        Assert.Equal("0000", CStr(lServer.Scalar("SELECT (SELECT COUNT(*) FROM WPTSDL3_15) || (SELECT COUNT(*) FROM WPTSDL7_200_15) || (SELECT COUNT(*) FROM WRTSDL3_2_15) || (SELECT COUNT(*) FROM WRTSDL7_200_15)")))
    End Sub
End Class
