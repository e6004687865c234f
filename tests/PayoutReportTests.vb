Imports Mellaria.SAF.SAFTypeLibNET

Public Class WPReportJobTests
    ''' <summary>A holdback document paying a person 1680 to the bank, and a report of holdbacks made from it.</summary>
    Private Function Report(ByVal pServer As TestServer) As Integer
        ' The owning company with a default bank account, the Owner option pointing at it, the
        ' cash desk and the doc type and series options form the setup that the CreateBankOutgo
        ' and CreateCashOutgo cases run on.
        Dim lCompany As Integer = pServer.Add("GRCompany", "Name", "Owner", "LocationAddr", "Street 1")
        pServer.Add("GRBankAccount", "IDGRCompany", lCompany, "Name", "Main", "IsDefault", True)
        pServer.SetOption("Owner", "GRCompany", lCompany)
        pServer.Add("VRCashDesk", "Code", "DESK")
        ' Both VDBankOut and VDCashOut get doc type 1 and series 1, so either command in the
        ' theory below finds its options set.
        For Each lKind As String In New String() {"VDBankOut", "VDCashOut"}
            pServer.SetOption(lKind, "GRDocType", 1)
            pServer.SetOption(lKind, "GRDocSeries", 1)
        Next
        Dim lEmployee As Integer = pServer.Add("EREmployee", "SurName", "Smith", "FirstName", "Ann")
        ' BankAccNo "EE11" is the value MakeReportTakesTheHoldbackRows expects on the report row,
        ' which shows the row takes it from the person.
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "Smith", "IDEREmployee", lEmployee, "BankAccNo", "EE11")
        Dim lBank As Integer = pServer.Add("WRPayHoldback", "Code", "BANK", "Name", "Bank", "Type", "P")
        ' PayoutDate 5 June 2024 is the date the outgo test later expects on the voucher's
        ' GDocument row.
        Dim lDoc As Integer = pServer.Add("WDHoldback", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#, "IDGRCurrency", 1)
        pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayHoldback", lBank, "IDGRCompany", lCompany, "Amount", 1680)
        ' Assigning to Report sets the function's result to the new WPReport ID, which MakeReport
        ' then receives.
        Report = pServer.Add("WPReport", "Type", "H")
        pServer.Run("WPReport", "MakeReport", Report)
    End Function

    <Fact>
    Public Sub MakeReportTakesTheHoldbackRows()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer)
        ' The document has a single holdback row, so the one report row read here should carry its
        ' 1680 and the person's account number.
        Dim lRow As ISAFObject = lServer.Server.InitObject("SELECT * FROM WPReportRow WHERE IDWPReport=" & lReport)
        Assert.Equal(1680D, CDec(lRow.Field("Amount")))
        Assert.Equal("EE11", CStr(lRow.Field("BankAccNo")))
    End Sub

    ''' <summary>
    ''' The theory runs once per outgo command; pVoucher names both the voucher table and the
    ''' DocName expected in GDocument.
    ''' </summary>
    <Theory>
    <InlineData("CreateBankOutgo", "VDBank")>
    <InlineData("CreateCashOutgo", "VDCash")>
    Public Sub OutgoMakesTheVoucherAndLinksTheRows(ByVal pCommand As String, ByVal pVoucher As String)
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer)
        lServer.Run("WPReport", pCommand, lReport)
        ' There is no WHERE clause because each test's server holds only the voucher that this
        ' command made.
        Dim lVoucher As ISAFObject = lServer.Server.InitObject("SELECT * FROM " & pVoucher)
        Assert.False(lVoucher.EOF)
        Assert.Equal("WDHoldback 1", CStr(lVoucher.Field("Explanation")))
        Assert.Equal(#6/5/2024#, CDate(lServer.Scalar("SELECT DocDate FROM GDocument WHERE DocName='" & pVoucher & "'")))
        Assert.Equal(1680D, CDec(lServer.Scalar("SELECT Amount FROM VDVoucherRow WHERE IDVDVoucher=" & CInt(lVoucher.Field("ID")))))
        ' The voucher row's own ID must equal the IDVDVoucherRow written back into the holdback's
        ' WDocumentRow, which links the two rows.
        Assert.Equal(lServer.Scalar("SELECT ID FROM VDVoucherRow"), lServer.Scalar("SELECT IDVDVoucherRow FROM WDocumentRow"))
    End Sub
    <Fact>
    Public Sub SwitchBaseRefFieldsShowsTheReferenceAmounts()
        Dim lServer As New TestServer
        Dim lReport As Integer = Report(lServer)
        ' SQL writes AmountRef = 840, half of 1680. After the switch to REF mode, Amount can read
        ' 840 only if it was copied from AmountRef.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WPReportRow SET AmountRef=840")
        lServer.Run("WPReport", "SwitchBaseRefFields", lReport, "RptCurMode", "REF")
        Assert.Equal(840D, CDec(lServer.Scalar("SELECT Amount FROM WPReportRow")))
    End Sub

    <Fact>
    Public Sub ReportWithItsPeriodReversedIsRefused()
        Dim lServer As New TestServer
        ' The filter "0=1" opens the object with no rows, which gives an empty set to AddNew on.
        Dim lReport As ISAFObject = lServer.Server.InitObject("WPReport", "", "0=1")
        lReport.AddNew()
        lReport.Field("DocBegDate") = #5/31/2024#
        lReport.Field("DocEndDate") = #5/1/2024#
        ' Begin 31 May after end 1 May: Update is expected to return False rather than throw, and
        ' Program.Refusal gives the message key.
        Assert.False(lReport.Update())
        Assert.Equal("Err_IncorrectPeriod", Mellaria.SAF.Host.Program.Refusal(lReport))
    End Sub
End Class


Public Class WPPayrollTaxJobTests
    ''' <summary>Social tax 330 at 33 % paid in May 2024 on 1000, where the month's minimum base is 3000.</summary>
    Private Function PayrollTax(ByVal pServer As TestServer, ByVal pOtherPersons As Integer) As Integer
        Dim lPerson As Integer = pServer.Add("WRPerson", "Code", "P1", "Name", "P1", "CountSocialSPayment", True, "WorkBeginDate", #1/1/2020#)
        Dim lTax As Integer = pServer.Add("WRPayHoldback", "Code", "SM", "Name", "Social", "Type", "O", "TaxPercent", 33)
        pServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lTax)
        ' The minimum base of 3000 has applied since 1 Jan 2024. With AccountAmount 1000 the
        ' expected addition is (3000 − 1000) × 33 % = 660.
        pServer.Add("WRPayHoldbackMin", "IDWRPayHoldback", lTax, "BeginDate", #1/1/2024#, "Amount", 3000)
        Dim lDoc As Integer = pServer.Add("WDHoldback", "DocDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayHoldback", lTax, "Amount", 330, "AccountAmount", 1000)
        ' The extra rows point at person IDs 101, 102 and so on, for which no WRPerson is added.
        ' They only raise the number of persons on the document.
        For i As Integer = 1 To pOtherPersons
            pServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", 100 + i, "IDWRPayHoldback", lTax, "Amount", 330, "AccountAmount", 1000)
        Next
        PayrollTax = pServer.Add("WPPayrollTax", "PayoutDate", #5/31/2024#)
        pServer.Run("WPPayrollTax", "MakeReport", PayrollTax)
    End Function

    <Fact>
    Public Sub MakeReportAddsTheTaxUpToTheMinimumBase()
        Dim lServer As New TestServer
        Dim lTax As Integer = PayrollTax(lServer, 0)
        Assert.Equal(660D, CDec(lServer.Scalar("SELECT SUM(Amount) FROM WPPayrollTaxRow WHERE IDWPPayrollTax=" & lTax)))
        ' Execute calls MakeReport a second time on the report that is already made, passing its
        ' ID as parameter "ID", and expects True.
        Dim lParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = lServer.Server.newISAFParams()
        Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "ID", "1") = lTax
        Assert.True(CBool(lServer.Server.InitObject("WPPayrollTax", "", "ID=" & lTax).Execute("MakeReport", lParams)))
    End Sub

    <Fact>
    Public Sub MakeReportStopsAboveTheLicensedPersons()
        Dim lServer As New TestServer
        PayrollTax(lServer, 5)
        ' With five extra persons, six in total, MakeReport is expected to write
        ' Mes_AllowedPersons to the host output and to add no rows.
        Assert.Contains("Mes_AllowedPersons", lServer.Host.Output.ToString())
        Assert.Equal(0L, CLng(lServer.Scalar("SELECT COUNT(*) FROM WPPayrollTaxRow")))
    End Sub
End Class
