Imports Mellaria.SAF.Server
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Public Class WDAccountJobTests
    ''' <summary>
    ''' Opens a document's rows ordered by SortNo and then ID, so a Field read straight after
    ''' opening always refers to the same row.
    ''' </summary>
    Private Function Rows(ByVal pServer As TestServer, ByVal pDoc As Integer) As ISAFObject
        Return pServer.Server.InitObject("SELECT * FROM WDocumentRow WHERE IDWDocument=" & pDoc & " ORDER BY SortNo, ID")
    End Function

    ''' <summary>
    ''' Employee P1 earns 2100, and the holiday falls on Wednesday 1 May. Of the 23 weekdays in May
    ''' 2024, 22 remain, and 176 is 22 days of 8 hours. The result's TargetID list names the account
    ''' document itself as its first entry.
    ''' </summary>
    <Fact>
    Public Sub CreateWDAccountBuildsRowsForTheMonth()
        Dim lServer As New TestServer
        lServer.Employee("P1", 2100)
        lServer.Add("WRHoliday", "Code", "H1", "Name", "Spring", "BeginDate", #5/1/2024#)
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        Dim lResult As ISAFParams = lServer.Run("WDAccount", "CreateWDAccount", lDoc)
        Dim lRow As ISAFObject = Rows(lServer, lDoc)
        Assert.Equal(2100D, CDec(lRow.Field("Amount")))
        Assert.Equal(22D, CDec(lRow.Field("DayCount")))
        Assert.Equal(176D, CDec(lRow.Field("HourCount")))
        Assert.Equal(lDoc, CInt(ParamsValue(lResult, "TargetID", "1")))
    End Sub

    ''' <summary>
    ''' The person account begins on 1 June while the document spans May and June, so the expected
    ''' 2100 is one month's amount, not two.
    ''' </summary>
    <Fact>
    Public Sub AccountStartingInALaterMonthIsPaidForItsOwnMonth()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Add("WRPerson", "Code", "P1", "Name", "P1", "WorkDays", "12345", "WorkBeginDate", #1/1/2020#)
        Dim lAccount As Integer = lServer.Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        lServer.Add("WRPersonAccount", "IDWRPerson", lPerson, "IDWRPayAccount", lAccount, "BeginDate", #6/1/2024#, "Amount", 2100)
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #6/30/2024#, "BeginDate", #5/1/2024#, "EndDate", #6/30/2024#, "PayoutDate", #7/5/2024#)
        lServer.Run("WDAccount", "CreateWDAccount", lDoc)
        Assert.Equal(2100D, CDec(Rows(lServer, lDoc).Field("Amount")))
    End Sub

    ''' <summary>
    ''' The account has Type A and TariffType T. The 3-hour short day on 9 May must not lower its
    ''' hours: 248 is all 31 days of May at 8 hours each.
    ''' </summary>
    <Fact>
    Public Sub CalendarDayAccountTakesNoHoursFromTheAccountBefore()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Employee("P1", 2100)
        lServer.Add("WRHoliday", "Code", "H1", "Name", "Short day", "BeginDate", #5/9/2024#, "HourCount", 3)
        Dim lAccount As Integer = lServer.Add("WRPayAccount", "Code", "STANDBY", "Name", "Standby", "Type", "A")
        lServer.Add("WRPersonAccount", "IDWRPerson", lPerson, "IDWRPayAccount", lAccount, "BeginDate", #1/1/2024#, "Amount", 10, "TariffType", "T")
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        lServer.Run("WDAccount", "CreateWDAccount", lDoc)
        Assert.Equal(248D, CDec(lServer.Scalar("SELECT HourCount FROM WDocumentRow WHERE IDWRPayAccount=" & lAccount)))
    End Sub

    ''' <summary>
    ''' The first document pays 2100. The monthly amount is then raised to 2500 by SQL. The second
    ''' document, for the same month and account list, is expected to pay only the 400 difference,
    ''' while the first keeps its 2100.
    ''' </summary>
    <Fact>
    Public Sub CreateWDAccountAllPaysOnlyWhatOtherDocumentsDidNot()
        Dim lServer As New TestServer
        lServer.Employee("P1", 2100)
        Dim lFirst As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#, "WRPayAccountIDs", "1")
        lServer.Run("WDAccount", "CreateWDAccountAll", lFirst)
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WRPersonAccount SET Amount=2500")
        Dim lSecond As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#, "WRPayAccountIDs", "1")
        lServer.Run("WDAccount", "CreateWDAccountAll", lSecond)
        Assert.Equal(2100D, CDec(Rows(lServer, lFirst).Field("Amount")))
        Assert.Equal(400D, CDec(Rows(lServer, lSecond).Field("Amount")))
    End Sub

    ''' <summary>
    ''' An income-type holdback of 20 % on 2100 gives 420. The payout is found through GDocRel. Its
    ''' rows are summed with account rows added and holdback rows subtracted, so the expected net is
    ''' 2100 - 420 = 1680.
    ''' </summary>
    <Fact>
    Public Sub CreateWDHoldbackMakesTheHoldbackAndItsPayout()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Employee("P1", 2100)
        Dim lTax As Integer = lServer.Add("WRPayHoldback", "Code", "TAX", "Name", "Tax", "Type", "I", "TaxPercent", 20)
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lTax)
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        lServer.Run("WDAccount", "CreateWDAccount", lDoc)
        Dim lResult As ISAFParams = lServer.Run("WDAccount", "CreateWDHoldback", lDoc)
        Dim lHoldback As Integer = CInt(ParamsValue(lResult, "TargetID"))
        Assert.Equal("WDHoldback", CStr(lServer.Scalar("SELECT DocName FROM WDocument WHERE ID=" & lHoldback)))
        Assert.Equal(420D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lHoldback & " AND IDWRPayHoldback=" & lTax)))
        Dim lPayout As Integer = CInt(lServer.Scalar("SELECT IDNextDoc FROM GDocRel WHERE IDPrevDoc=" & lHoldback))
        Assert.Equal(2100D - 420D, CDec(lServer.Scalar("SELECT SUM(CASE WHEN IDWRPayHoldback IS NULL THEN Amount ELSE -Amount END) FROM WDocumentRow WHERE IDWDocument=" & lPayout)))
    End Sub

    ''' <summary>
    ''' DocDate is changed in WDocument with SQL alone, so the new date can reach GDocument only
    ''' through AfterUpdate; the check therefore reads GDocument.
    ''' </summary>
    <Fact>
    Public Sub AfterUpdateHandsTheDocumentToTheDocumentService()
        Dim lServer As New TestServer
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#)
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WDocument SET DocDate='2024-06-30 00:00:00' WHERE ID=" & lDoc)
        lServer.Run("WDAccount", "AfterUpdate", lDoc)
        Assert.Equal(#6/30/2024#, CDate(lServer.Scalar("SELECT DocDate FROM GDocument WHERE ID=" & lDoc)))
    End Sub

    ''' <summary>
    ''' Row b starts at SortNo 2 and is made current with Find; moving it Up gives it SortNo 1. A
    ''' second Up with the same parameters is expected to return False, as b is then the first row.
    ''' </summary>
    <Fact>
    Public Sub MoveRowSwapsTheRowWithItsNeighbour()
        Dim lServer As New TestServer
        Dim lDoc As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#)
        Dim lA As Integer = lServer.Add("WDocumentRow", "IDWDocument", lDoc, "SortNo", 1, "Description", "a")
        Dim lB As Integer = lServer.Add("WDocumentRow", "IDWDocument", lDoc, "SortNo", 2, "Description", "b")
        Dim lRows As ISAFObject = lServer.Server.InitObject("WDocumentRow", "SortNo", "IDWDocument=" & lDoc)
        lRows.Find("ID=" & lB)
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ' MoveRow is handed the open recordset itself under OB, with its current row set by the
        ' Find above.
        ParamsValue(lParams, "OB") = lRows
        ParamsValue(lParams, "Direction") = "Up"
        Assert.True(CBool(lRows.Execute("MoveRow", lParams)))
        Assert.Equal(1, CInt(lServer.Scalar("SELECT SortNo FROM WDocumentRow WHERE ID=" & lB)))
        Assert.False(CBool(lRows.Execute("MoveRow", lParams)))
    End Sub
End Class

Public Class WDHoldbackJobTests
    ''' <summary>
    ''' Creates a WDHoldback covering May of pYear, paid out on 5 June, and returns its ID.
    ''' </summary>
    Private Function NewHoldback(ByVal pServer As TestServer, ByVal pYear As Integer) As Integer
        Return pServer.Add("WDHoldback", "DocDate", New Date(pYear, 5, 31), "BeginDate", New Date(pYear, 5, 1), "EndDate", New Date(pYear, 5, 31), "PayoutDate", New Date(pYear, 6, 5))
    End Function

    ''' <summary>
    ''' The account rows are set to 2103 after CreateWDAccount, so 20 % gives 420.6, and the test
    ''' expects the whole amount 421. The GRCurrency base currency option 7 must appear on the
    ''' holdback document. Its WDPayout is found through GDocRel joined to GDocument.
    ''' </summary>
    <Fact>
    Public Sub CreateWDHoldbackTakesTheMonthsAccountsAndDeductions()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Employee("P1", 2100)
        Dim lTax As Integer = lServer.Add("WRPayHoldback", "Code", "TAX", "Name", "Tax", "Type", "I", "TaxPercent", 20, "MinValue", 1)
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lTax)
        Dim lAccounts As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        lServer.Run("WDAccount", "CreateWDAccount", lAccounts)
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WDocumentRow SET Amount=2103")
        lServer.SetOption("GRCurrency", "BaseCurrency", 7)
        Dim lDoc As Integer = NewHoldback(lServer, 2024)
        lServer.Run("WDHoldback", "CreateWDHoldback", lDoc)
        Assert.Equal(421D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lDoc & " AND IDWRPayHoldback=" & lTax)))
        Assert.Equal("WDPayout", CStr(lServer.Scalar("SELECT G.DocName FROM GDocRel R INNER JOIN GDocument G ON G.ID=R.IDNextDoc WHERE R.IDPrevDoc=" & lDoc & " AND R.NextDocName='WDPayout'")))
        Assert.Equal(7, CInt(lServer.Scalar("SELECT IDGRCurrency FROM WDocument WHERE ID=" & lDoc)))
    End Sub

    ''' <summary>
    ''' The filter 0=1 opens an empty WDHoldback set to add into. With only DocDate given, the save
    ''' returns False, and GDocument must then hold no row at all, so nothing written before the
    ''' refusal may remain.
    ''' </summary>
    <Fact>
    Public Sub HoldbackRefusedOnSaveLeavesNoDocument()
        Dim lServer As New TestServer
        Dim lDoc As ISAFObject = lServer.Server.InitObject("WDHoldback", "", "0=1")
        lDoc.AddNew()
        lDoc.Field("DocDate") = #5/31/2024#
        Assert.False(lDoc.Update())
        Assert.Equal(0L, CLng(lServer.Scalar("SELECT COUNT(*) FROM GDocument")))
    End Sub

    ''' <summary>
    ''' The document gets one row more than SAFServer.AllowedPersons, each for its own new employee.
    ''' The run must write the Mes_AllowedPersons message to the host's output and leave HoldbackOK
    ''' unset in the result.
    ''' </summary>
    <Fact>
    Public Sub CreateWDHoldbackStopsAboveTheLicensedPersons()
        Dim lServer As New TestServer
        Dim lDoc As Integer = NewHoldback(lServer, 2024)
        For i As Integer = 1 To SAFServer.AllowedPersons + 1
            lServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lServer.Employee("P" & i, 1000), "Amount", 1)
        Next
        Dim lResult As ISAFParams = lServer.Run("WDHoldback", "CreateWDHoldback", lDoc)
        Assert.Contains("Mes_AllowedPersons", lServer.Host.Output.ToString())
        Assert.Null(ParamsValue(lResult, "HoldbackOK"))
    End Sub

    ''' <summary>
    ''' Only the net amount (type S) of 800 is on the document. The tax (type T, 20 %) is linked to
    ''' the net holdback as IDNotCountHoldback, and the host's dialog answers No to IsTaxFreeIncome.
    ''' At a flat 20 %, the gross is 800 / 0.8 = 1000 and the tax is 200.
    ''' </summary>
    <Fact>
    Public Sub CreateBrutoAmountsGrossesTheNetUp()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Employee("P1", 0)
        Dim lNet As Integer = lServer.Add("WRPayHoldback", "Code", "NET", "Name", "Net", "Type", "S")
        Dim lTax As Integer = lServer.Add("WRPayHoldback", "Code", "TAX", "Name", "Tax", "Type", "T", "TaxPercent", 20)
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lNet)
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lTax)
        lServer.Add("WRPayHoldbackRel", "IDWRPayHoldback", lTax, "IDNotCountHoldback", lNet)
        Dim lDoc As Integer = NewHoldback(lServer, 2017)
        lServer.Add("WDocumentRow", "IDWDocument", lDoc, "IDWRPerson", lPerson, "IDWRPayHoldback", lNet, "Amount", 800)
        lServer.Host.DialogValues("IsTaxFreeIncome") = "No"
        lServer.Run("WDHoldback", "CreateBrutoAmounts", lDoc)
        Assert.Equal(200D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lDoc & " AND IDWRPayHoldback=" & lTax)))
        Assert.Equal(1000D, CDec(lServer.Scalar("SELECT AccountAmount FROM WDocumentRow WHERE IDWDocument=" & lDoc & " AND IDWRPayHoldback=" & lTax)))
        ' Brackets of the tax: 10 % of the first 500, then 20 % of the next 1000; a base ending inside a bracket is taxed once.
        lServer.Add("WRPayHoldbackRow", "IDWRPayHoldback", lTax, "Amount", 500, "TaxPercent", 10)
        lServer.Add("WRPayHoldbackRow", "IDWRPayHoldback", lTax, "Amount", 1000, "TaxPercent", 20)
        ' With brackets, the first 500 gross carries 50 tax and leaves 450 net. The remaining 350
        ' net at 20 % needs 350 / 0.8 = 437.5 gross, with 87.5 tax. That gives gross 500 + 437.5 =
        ' 937.5 and tax 50 + 87.5 = 137.5, and 937.5 - 137.5 = 800.
        lServer.Run("WDHoldback", "CreateBrutoAmounts", lDoc)
        Assert.Equal(137.5D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lDoc & " AND IDWRPayHoldback=" & lTax)))
        Assert.Equal(937.5D, CDec(lServer.Scalar("SELECT AccountAmount FROM WDocumentRow WHERE IDWDocument=" & lDoc & " AND IDWRPayHoldback=" & lTax)))
    End Sub

    ''' <summary>
    ''' A fixed-amount holdback (type O) of 100 for the person must be written both to the document
    ''' and to its payout, which is found through GDocRel.
    ''' </summary>
    <Fact>
    Public Sub CreateFixedAmountsAndTheirPayout()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Employee("P1", 0)
        Dim lUnion As Integer = lServer.Add("WRPayHoldback", "Code", "UNION", "Name", "Union", "Type", "O")
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lUnion, "Amount", 100)
        Dim lDoc As Integer = NewHoldback(lServer, 2024)
        lServer.Run("WDHoldback", "CreateFixedAmounts", lDoc)
        Dim lPayout As Integer = CInt(lServer.Scalar("SELECT IDNextDoc FROM GDocRel WHERE IDPrevDoc=" & lDoc))
        Assert.Equal(100D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lDoc)))
        Assert.Equal(100D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lPayout)))
        ' The payout's rows are emptied, so only CreateWDPayout can put the 100 back.
        lServer.Server.SAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & lPayout)
        ' Another session's payout in the making keeps its relation row.
        lServer.Server.SAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDNextDoc, PrevDocName, NextDocName) VALUES (912345, 99, 'WDHoldback', 'WDPayout')")
        lServer.Run("WDHoldback", "CreateWDPayout", lDoc)
        ' The payout document found earlier gets its row back, and the other session's relation
        ' row must survive the run.
        Assert.Equal(100D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lPayout)))
        Assert.Equal(1L, CLng(lServer.Scalar("SELECT COUNT(*) FROM GDocRel WHERE SessionID=912345")))
        ' A call without a callback makes the rows anew.
        lServer.Server.SAFConnect.ExecuteSQL("UPDATE WRPersonHoldback SET Amount=150")
        ' The document's ID goes in at path ID/1, and Execute is called on the object directly.
        ' The rate raised to 150 must then show in the rewritten row.
        Dim lParams As ISAFParams = lServer.Server.newISAFParams()
        ParamsValue(lParams, "ID", "1") = lDoc
        lServer.Server.InitObject("WDHoldback", "", "ID=" & lDoc).Execute("CreateFixedAmounts", lParams)
        Assert.Equal(150D, CDec(lServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & lDoc)))
    End Sub

    ''' <summary>Runs CreateWDAccount and then CreateWDHoldback for May 2024 and returns the holdback document.</summary>
    Private Function HoldbackOfMay(ByVal pServer As TestServer) As Integer
        Dim lAccounts As Integer = pServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        pServer.Run("WDAccount", "CreateWDAccount", lAccounts)
        Return CInt(ParamsValue(pServer.Run("WDAccount", "CreateWDHoldback", lAccounts), "TargetID"))
    End Function

    ''' <summary>
    ''' Reads the Amount of one holdback's row on a document.
    ''' </summary>
    Private Function Amount(ByVal pServer As TestServer, ByVal pDoc As Integer, ByVal pHoldback As Integer) As Decimal
        Return CDec(pServer.Scalar("SELECT Amount FROM WDocumentRow WHERE IDWDocument=" & pDoc & " AND IDWRPayHoldback=" & pHoldback))
    End Function

    ''' <summary>
    ''' The pension is 2 % of 1000, which is 20. The relation row pairs the tax, as
    ''' IDNotCountHoldback, with the pension. The tax is expected as 20 % of 1000 - 20 = 980, which
    ''' is 196.
    ''' </summary>
    <Fact>
    Public Sub TaxLeavesOutTheHoldbackItDoesNotCount()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Employee("P1", 1000)
        Dim lPension As Integer = lServer.Add("WRPayHoldback", "Code", "PENSION", "Name", "Pension", "Type", "I", "TaxPercent", 2)
        Dim lTax As Integer = lServer.Add("WRPayHoldback", "Code", "TAX", "Name", "Tax", "Type", "I", "TaxPercent", 20)
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lPension)
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lTax)
        lServer.Add("WRPayHoldbackRel", "IDNotCountHoldback", lTax, "IDWRPayHoldback", lPension)
        Dim lDoc As Integer = HoldbackOfMay(lServer)
        Assert.Equal(196D, Amount(lServer, lDoc, lTax))
        Assert.Equal(20D, Amount(lServer, lDoc, lPension))
    End Sub

    ''' <summary>
    ''' Runs once through WDHoldback.CreateWDHoldback and once through WDAccount.CreateWDHoldback,
    ''' each on a fresh server. The SQL puts every account row on register 7 and sets NoPayout to 1
    ''' only for P1's rows, since SQLite gives the comparison as 1 or 0. The payout must then hold
    ''' P2's row alone, still on register 7.
    ''' </summary>
    <Fact>
    Public Sub PartialPayoutLeavesOutTheNoPayoutRowsAndKeepsTheRegisters()
        For Each lRoute As String In New String() {"WDHoldback", "WDAccount"}
            Dim lServer As New TestServer
            Dim lKept As Integer = lServer.Employee("P1", 1000)
            Dim lPaid As Integer = lServer.Employee("P2", 1200)
            Dim lAccount As Integer = lServer.Add("WDAccount", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
            lServer.Run("WDAccount", "CreateWDAccount", lAccount)
            lServer.Server.SAFConnect.ExecuteSQL("UPDATE WDocumentRow SET IDGARegister1=7, NoPayout=(IDWRPerson=" & lKept & ")")
            lServer.SetOption("Wages", "PartialPayout", 1)
            ' Only the WDHoldback route makes its own holdback and sets PartialPayout on it. The
            ' WDAccount route reads the new holdback's ID from TargetID afterwards.
            Dim lDoc As Integer = If(lRoute = "WDHoldback", NewHoldback(lServer, 2024), 0)
            If lRoute = "WDHoldback" Then lServer.Server.SAFConnect.ExecuteSQL("UPDATE WDocument SET PartialPayout=1 WHERE ID=" & lDoc)
            Dim lResult As ISAFParams = lServer.Run(lRoute, "CreateWDHoldback", If(lRoute = "WDHoldback", lDoc, lAccount))
            If lRoute = "WDAccount" Then lDoc = CInt(ParamsValue(lResult, "TargetID"))
            Dim lPayout As Integer = CInt(lServer.Scalar("SELECT IDNextDoc FROM GDocRel WHERE IDPrevDoc=" & lDoc))
            Assert.Equal(CStr(lPaid), CStr(lServer.Scalar("SELECT GROUP_CONCAT(IDWRPerson) FROM WDocumentRow WHERE IDWDocument=" & lPayout)))
            Assert.Equal(7, CInt(lServer.Scalar("SELECT IDGARegister1 FROM WDocumentRow WHERE IDWDocument=" & lPayout)))
        Next
    End Sub

    ''' <summary>
    ''' The formula S*0.1 applied to the counted amount of 1000 gives the expected 100.
    ''' </summary>
    <Fact>
    Public Sub HoldbackWithAFormulaTakesItsCountedAmountAsS()
        Dim lServer As New TestServer
        Dim lPerson As Integer = lServer.Employee("P1", 1000)
        Dim lFormula As Integer = lServer.Add("WRFormula", "Code", "F1", "Name", "Tenth", "Formula", "S*0.1")
        Dim lUnion As Integer = lServer.Add("WRPayHoldback", "Code", "UNION", "Name", "Union", "Type", "I", "IDWRFormula", lFormula)
        lServer.Add("WRPersonHoldback", "IDWRPerson", lPerson, "IDWRPayHoldback", lUnion)
        Assert.Equal(100D, Amount(lServer, HoldbackOfMay(lServer), lUnion))
    End Sub

    ''' <summary>
    ''' The two counts added must give 0: both the WDHoldback row and every WDocumentRow, including
    ''' the one added here, are gone.
    ''' </summary>
    <Fact>
    Public Sub DeleteRemovesTheHoldback()
        Dim lServer As New TestServer
        Dim lDoc As Integer = NewHoldback(lServer, 2024)
        lServer.Add("WDocumentRow", "IDWDocument", lDoc, "Amount", 10)
        Assert.True(lServer.Server.InitObject("WDHoldback", "", "ID=" & lDoc).Delete())
        Assert.Equal(0, CInt(lServer.Scalar("SELECT (SELECT COUNT(*) FROM WDHoldback WHERE ID=" & lDoc & ") + (SELECT COUNT(*) FROM WDocumentRow)")))
    End Sub

    ''' <summary>
    ''' FileSource is dropped, and UpdateTableStruc with Action Update_Table must add it back; the
    ''' name check ignores case. WDHoldback must still be readable and empty afterwards.
    ''' </summary>
    <Fact>
    Public Sub UpdateTableStrucWidensTheDocumentTable()
        Dim lServer As New TestServer
        lServer.Server.SAFConnect.ExecuteSQL("ALTER TABLE WDocument DROP COLUMN FileSource")
        lServer.Run("WDHoldback", "UpdateTableStruc", 0, "Action", "Update_Table")
        Assert.Equal(1, CInt(lServer.Scalar("SELECT COUNT(*) FROM pragma_table_info('WDocument') WHERE name='FILESOURCE' COLLATE NOCASE")))
        Assert.Equal(0, CInt(lServer.Scalar("SELECT COUNT(*) FROM WDHoldback")))
    End Sub
End Class
