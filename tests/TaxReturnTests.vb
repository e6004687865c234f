Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' The TaxReturn helper builds a resident's payout and runs MakeReport on a new WPTaxReturn; the
''' tests then check the rows it writes or run further commands on that return.
''' </summary>
Public Class WPTaxReturnJobTests
    ''' <summary>A resident paid 1000 in May 2011: tax 200 with 100 tax-free, and 20 of another holdback.</summary>
    Private Function TaxReturn(ByVal pServer As TestServer, ByVal pDocDate As Date) As Integer
        Dim lEmployee As Integer = pServer.Add("EREmployee", "SurName", "Smith", "IdentityCode", "38001010000")
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "Smith", "IDEREmployee", lEmployee, "IsResident", True, "IsTaxFreeIncome", True)
        Dim lIncome As Integer = pServer.Add("WRIncome", "Code", "10", "Name", "Wage")
        ' The tax holdback links to the wage income.
        Dim lTax As Integer = pServer.Add("WRPayHoldback", "Code", "TAX", "Name", "Tax", "Type", "T", "IDWRIncome", lIncome)
        Dim lOther As Integer = pServer.Add("WRPayHoldback", "Code", "UNI", "Name", "Union", "Type", "I")
        ' The payout lies 16 days before the return's date (May 15 for May 31), so it falls in the
        ' same month.
        Dim lPayout As Integer = pServer.Add("WDPayout", "DocDate", pDocDate.AddDays(-16))
        pServer.Add("WDocumentRow", "IDWDocument", lPayout, "IDWRPerson", lPerson, "IDWRPayHoldback", lTax, "IDWRIncome", lIncome, "Amount", 200, "AccountAmount", 1000, "TaxFreeAmount", 100)
        ' The other holdback row carries only an amount of 20.
        pServer.Add("WDocumentRow", "IDWDocument", lPayout, "IDWRPerson", lPerson, "IDWRPayHoldback", lOther, "Amount", 20)
        TaxReturn = pServer.Add("WPTaxReturn", "DocDate", pDocDate, "EmpOrder", "N")
        pServer.Run("WPTaxReturn", "MakeReport", TaxReturn)
    End Function

    <Fact>
    Public Sub MakeReportSumsTheMonthsPayouts()
        Dim lServer As New TestServer
        Dim lReturn As Integer = TaxReturn(lServer, #5/31/2011#)
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT SUM(L1V3_1) AS TaxFree, SUM(L1V6) AS Tax, SUM(L1V7) AS Income, SUM(L1V8) AS Other FROM WPTaxReturnRow WHERE IDWPTaxReturn=" & lReturn)
        ' Tax-free 100, tax 200, income 1000 and the other holdback 20 all come from the two
        ' payout rows.
        Assert.Equal(New Decimal() {100, 200, 1000, 20}, New Decimal() {CDec(lRow.Field("TaxFree")), CDec(lRow.Field("Tax")), CDec(lRow.Field("Income")), CDec(lRow.Field("Other"))})
        ' MakeReport marks the return as holding annex 1 data.
        Assert.True(CBool(lServer.Scalar("SELECT L1Data FROM WPTaxReturn WHERE ID=" & lReturn)))
    End Sub

    <Theory>
    <InlineData("CountTaxReturnExtras", "WPTaxReturnExtras2", 2008)>
    <InlineData("CountTaxReturnExtras_09", "WPTaxRetExtras2_09", 2009)>
    <InlineData("CountTaxReturnExtras_11", "WPTaxRetExtras2_09", 2011)>
    Public Sub ExtrasSumTheReturnsRowsForTheirYearsForm(ByVal pCommand As String, ByVal pTable As String, ByVal pYear As Integer)
        Dim lServer As New TestServer
        Dim lReturn As Integer = TaxReturn(lServer, New Date(pYear, 5, 31))
        ' Emptying the table first leaves only the row that pCommand writes.
        lServer.Server.SAFConnect.ExecuteSQL("DELETE FROM " & pTable)
        ' The dividend tax ratio 250 / (1200 - 200) is written as 0.25 under a comma-decimal locale.
        lServer.Add("WPTaxReturnL7T1", "IncomeTax", 250, "NetProfit", 1200, "FundEmission", 200, "YearNum", pYear)
        ' The current culture is saved here and restored after the run.
        Dim lCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' The et-EE culture uses a comma as its decimal separator.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("et-EE")
        lServer.Run("WPTaxReturn", pCommand, lReturn)
        Globalization.CultureInfo.CurrentCulture = lCulture
        Dim lExtras As ISAFObject = lServer.Server.InitObject("SELECT XVKMAKS, XVTMAKS, L7K FROM " & pTable & " WHERE IDWPTaxReturn=" & lReturn)
        ' XVKMAKS takes the other holdback of 20, and XVTMAKS takes the tax of 200.
        Assert.Equal(20D, CDec(lExtras.Field("XVKMAKS")))
        Assert.Equal(200D, CDec(lExtras.Field("XVTMAKS")))
        ' CDec reads back 0.25, so the ratio survives the comma-decimal culture as a number.
        Assert.Equal(0.25D, CDec(lExtras.Field("L7K")))
    End Sub

    <Fact>
    Public Sub ExtrasKeepTheCategoryFilter()
        Dim lServer As New TestServer
        Dim lReturn As Integer = TaxReturn(lServer, #5/31/2011#)
        Dim lCategory As Integer = lServer.Add("EREmployeeCat", "Category", "Staff")
        ' Employee ID 1 is the one that TaxReturn added.
        lServer.Add("EREmployeeCatRel", "IDEREmployee", 1, "IDEREmployeeCat", lCategory)
        ' The SQL update sets the return's category filter directly, both by ID and by name.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WPTaxReturn SET EREmployeeCatIDs='" & lCategory & "', EREmployeeCtgr='Staff'")
        lServer.Server.SAFConnect.ExecuteSQL("DELETE FROM WPTaxRetExtras2_09")
        lServer.Run("WPTaxReturn", "CountTaxReturnExtras_11", lReturn)
        ' With the filter set, the other holdback of 20 for the employee in the category still
        ' lands in XVKMAKS.
        Assert.Equal(20D, CDec(lServer.Scalar("SELECT XVKMAKS FROM WPTaxRetExtras2_09 WHERE IDWPTaxReturn=" & lReturn)))
    End Sub

    <Theory>
    <InlineData("WPTaxReturnL6T4", "WPTaxReturnL6T4", "V5")>
    <InlineData("WPTaxRetINF1_09", "WPTaxRetINF1Row_09", "V8")>
    Public Sub AnnexAfterUpdateFillsTheReferenceAmounts(ByVal pKind As String, ByVal pTable As String, ByVal pColumn As String)
        Dim lServer As New TestServer
        ' Currency 2 becomes the reference currency, with a single rate of 4 from 2000.
        lServer.SetOption("GRCurrency", "RefCurrency", 2)
        lServer.Add("GRCurrencyRate", "IDGRCurrency", 2, "RateDate", #1/1/2000#, "Rate", 4)
        Dim lAnnex As Integer = lServer.Add(pKind)
        ' When the annex table is the kind itself, the amount is set on the annex row; otherwise a
        ' child row linked through ID plus the kind is inserted with it.
        lServer.Server.SAFConnect.ExecuteSQL(If(pKind = pTable, "UPDATE " & pTable & " SET " & pColumn & "=100", "INSERT INTO " & pTable & " (ID" & pKind & ", " & pColumn & ") VALUES (" & lAnnex & ", 100)"))
        lServer.Run(pKind, "AfterUpdate", lAnnex)
        ' AfterUpdate fills the column with REF appended as the amount divided by the rate: 100 /
        ' 4 = 25.
        Assert.Equal(25D, CDec(lServer.Scalar("SELECT " & pColumn & "REF FROM " & pTable)))
    End Sub

    <Fact>
    Public Sub UpdateTableStrucMakesTheL3View()
        Dim lServer As New TestServer
        lServer.Add("WPTaxReturn", "DocDate", #5/31/2011#)
        ' The view is dropped so that only UpdateTableStruc can bring it back.
        lServer.Server.SAFConnect.ExecuteSQL("DROP VIEW C_TaxReturnL3")
        lServer.Run("WPTaxReturn", "UpdateTableStruc", 0, "Action", "Update_View")
        ' MonthNum 5 comes from the return's May DocDate.
        Assert.Equal(5, CInt(lServer.Scalar("SELECT MonthNum FROM C_TaxReturnL3")))
    End Sub

    <Fact>
    Public Sub AnnexDatesAndAmountsKeepTheirTypes()
        Dim lServer As New TestServer
        Dim lReturn As Integer = lServer.Add("WPTaxReturn", "DocDate", #5/31/2009#)
        lServer.Add("WPTaxReturnL6T5", "V1", "Smith", "V5", #5/10/2009#, "V6", 1000, "V7", 100, "V9", 50)
        lServer.Run("WPTaxReturn", "CountTaxReturnExtras_09", lReturn)
        ' L6T5V10 is 150, matching V7 100 plus V9 50, while V6 1000 does not enter it.
        Assert.Equal(150D, CDec(lServer.Scalar("SELECT L6T5V10 FROM WPTaxRetExtras2_09 WHERE IDWPTaxReturn=" & lReturn)))
        lServer.Run("WPTaxReturnL7T3", "AfterUpdate", lServer.Add("WPTaxReturnL7T3", "V1", "A", "V5", #5/10/2009#, "V6", 250))
        ' AfterUpdate keeps the amount V6 at 250.
        Assert.Equal(250D, CDec(lServer.Scalar("SELECT V6 FROM WPTaxReturnL7T3")))
    End Sub

    <Fact>
    Public Sub OldL7T4KeepsItsColumnsThroughUpdateTableStruc()
        Dim lServer As New TestServer
        lServer.Server.SAFConnect.ExecuteSQL("DROP TABLE WPTaxReturnL7T4")
        ' The table is replaced with an old layout in which V6 and V7 are int.
        lServer.Server.SAFConnect.ExecuteSQL("CREATE TABLE WPTaxReturnL7T4 (ID INTEGER PRIMARY KEY, V1 nvarchar(255), V2 nvarchar(255), V3 nvarchar(255), V4 money, V5 datetime, V6 int, V7 int)")
        lServer.Server.SAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnL7T4 (V1, V2, V3, V4, V5, V6, V7) VALUES ('Firm', 'EE', 'Dividend', 300, '2009-05-10 00:00:00', 40, 60)")
        ' Setting LastStrucChange back makes the structure update treat the table as old.
        lServer.SetOption("Database", "LastStrucChange", 38000)
        lServer.Run("WPTaxReturnL7T4", "UpdateTableStruc", 0, "Action", "Update_Table")
        lServer.Run("WPTaxReturnL7T3", "UpdateTableStruc", 0, "Action", "Update_View")
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT * FROM WPTaxReturnL7T3")
        Assert.Equal("Dividend", CStr(lRow.Field("V3")))
        ' The old V4, V6 and V7 appear in the view as V4, V6 and V8.
        Assert.Equal(New Decimal() {300, 40, 60}, New Decimal() {CDec(lRow.Field("V4")), CDec(lRow.Field("V6")), CDec(lRow.Field("V8"))})
    End Sub

    <Fact>
    Public Sub ReturnWithoutDocDateIsRefused()
        Dim lServer As New TestServer
        Dim lReturn As ISAFObject = lServer.Server.InitObject("WPTaxReturn", "", "0=1")
        lReturn.AddNew()
        lReturn.Field("DocDate") = #12/30/1899#
        ' 12/30/1899 counts as no date, so Update is refused.
        Assert.False(lReturn.Update())
        Assert.Equal("DocDateErr_MustHaveAValue", Mellaria.SAF.Host.Program.Refusal(lReturn))
    End Sub
End Class
