Imports Mellaria.SAF.Host

''' <summary>The example host's commands, as the README starts them, on a test database.</summary>
Public Class HostTests
    <Fact>
    Public Sub HostDoesItsPartOfSavesListsAndDeletes()
        Dim lServer As New TestServer
        Dim lHost As Func(Of String, Integer) = Function(pArgs) Program.Main((lServer.DatabaseFile & " " & pArgs).Split(" "c))
        ' A save runs the record's AfterUpdate: the annex's reference amount is there at once.
        lServer.SetOption("GRCurrency", "RefCurrency", 2)
        lServer.Add("GRCurrencyRate", "IDGRCurrency", 2, "RateDate", #1/1/2000#, "Rate", 4)
        Assert.Equal(0, lHost("add WPTaxReturnL6T4 V5=100"))
        Assert.Equal(25D, CDec(lServer.Scalar("SELECT V5REF FROM WPTaxReturnL6T4")))
        ' A row is added among its document's rows.
        Dim lDoc As Integer = lServer.Add("WDHoldback", "DocDate", #5/31/2024#, "BeginDate", #5/1/2024#, "EndDate", #5/31/2024#, "PayoutDate", #6/5/2024#)
        For i As Integer = 1 To 3
            Assert.Equal(0, lHost("add WDocumentRow IDWDocument=" & lDoc & " Amount=10 IDVDVoucherRow=1"))
        Next
        Assert.Equal(6L, CLng(lServer.Scalar("SELECT SUM(SortNo) FROM WDocumentRow")))
        ' Kinds without an ID are listed; the host fills its own fields of a report.
        Assert.Equal(0, lHost("list SAFOption"))
        Assert.Equal(0, lHost("add WQReport IDWQList=1 BeginDate=2024-05-01 EndDate=2024-05-31"))
        ' Answering No to the holdback's question refuses the delete.
        Assert.Equal(1, lHost("delete WDHoldback " & lDoc & " --answer=No"))
        Assert.Equal(lDoc, CInt(lServer.Scalar("SELECT ID FROM WDHoldback")))
    End Sub
End Class
