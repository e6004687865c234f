Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class WDHoldback
    Implements ISAFObject

    ''' <summary>
    ''' Fills the rows of document DocID and returns an error text, or "". HoldbackFilter
    ''' narrows the source documents (alias D) or the deduction types (alias H).
    ''' A payout takes the rows of the holdback documents that GDocRel links to it.
    ''' A holdback document takes the rows of the period's account documents, then one row per
    ''' person and deduction type: the person's fixed amount, else the formula (the person's, else
    ''' the type's; S is the counted amount) or TaxPercent of the counted amounts (pay accounts
    ''' that WRPayAccountRel does not exclude, less the tax-free amount when asked and less the
    ''' deductions that WRPayHoldbackRel says the type does not count), rounded to MinValue.
    ''' Deduction types are taken in SortPayHoldback's order, so a deduction that others count
    ''' is there before them.
    ''' </summary>
    Private Function CreateHoldbackRows(ByVal DocID As Integer, ByVal CallBack As ISAFCallback, ByVal BeginDate As Date, ByVal EndDate As Date, ByVal PayoutDate As Date,
                                        ByVal DocName As String, ByVal HoldbackFilter As String, ByVal PersonFilter As String, ByVal FixedAmount As Decimal,
                                        ByVal FixedQuantity As Decimal, ByVal IsTaxFreeIncome As Boolean, ByVal FromSourceDoc As Boolean) As String
        ' The same list serves as the insert column list and, with each ", " replaced by ", R.",
        ' as the select list. A column added here must exist in WDocumentRow and must keep the ",
        ' " separator, or it will not be copied from the source row.
        Const RowColumns As String = "DayCount, HourCount, Description, SortNo, Amount, AmountBase, AmountRef, AccountAmount, AccountAmountBase, AccountAmountRef" &
            ", TaxFreeAmount, TaxFreeAmountBase, TaxFreeAmountRef, Quantity, BeginDate, EndDate, IDWRPerson, IDWRPayAccount, IDWRPayHoldback, IDWorker" &
            ", IDGRDepartment, IDGRProject, IDGRArticle, IDGRCompany, IDDRStore, IDBRAccount, IDInterimAccount, IDExpenseAccount, IDWRIncome, IDWROECD, NoPayout" &
            ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
        ' Payouts copy rows from holdback documents; any other DocName copies rows from account
        ' documents.
        Dim SourceDoc As String = If(DocName = "WDPayout", "WDHoldback", "WDAccount")
        ' The SQL below refers to these by position: @p0 DocID, @p1 BeginDate, @p2 EndDate, @p3
        ' PayoutDate, @p4 FixedAmount, @p5 FixedQuantity. The per-row insert keeps the same first
        ' six positions, so this order must not change.
        Dim Period() As Object = {DocID, BeginDate, EndDate, PayoutDate, FixedAmount, FixedQuantity}
        ' A real table named per user, so two users running this at once do not share a list; it
        ' is dropped on success and in the error handler.
        Dim HoldbackList As String = "tmpPayHoldbackList_" & mSAFConnect.UserID
        ' A filter that mentions "D." is treated as a document filter, and then no type filter is
        ' applied; Option Compare Text makes the search case-insensitive. Otherwise the whole
        ' filter is a type filter on alias H, so " AND H.ID IN (3,4)" becomes TypeFilter and
        ' DocFilter stays empty.
        Dim DocFilter As String = If(InStr(HoldbackFilter, "D.") > 0, HoldbackFilter, "")
        Dim TypeFilter As String = If(DocFilter = "", HoldbackFilter, "")
        Dim Rows As ISAFObject
        Dim ParserParams As SAFParamsTypeLib.ISAFParams, Parser As WQExprParser
        On Error GoTo Err_Handler

        ' For a payout, a document filter is cut down to its part from the first " AND R." on.
        ' Appending " AND R." to the searched text makes a filter without it yield "", so D.
        ' conditions never reach this query. A holdback document copies only pay account rows of
        ' account documents dated in the period, and its type filter is not used here.
        ' PersonFilter may use aliases R and P, which both joins provide.
        mSAFConnect.ExecuteSQL("INSERT INTO WDocumentRow (IDWDocument, " & RowColumns & ")" & vbCrLf &
            "SELECT @p0, R." & Replace(RowColumns, ", ", ", R.") & vbCrLf &
            "FROM " & SourceDoc & " D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument INNER JOIN WRPerson P ON P.ID=R.IDWRPerson" & vbCrLf &
            "   LEFT JOIN WRPayHoldback H ON H.ID=R.IDWRPayHoldback" & vbCrLf &
            If(DocName = "WDPayout", "WHERE D.ID IN (SELECT IDPrevDoc FROM GDocRel WHERE IDNextDoc=@p0)" & If(DocFilter = "", TypeFilter, Mid(DocFilter, InStr(DocFilter & " AND R.", " AND R."))),
               "WHERE D.DocDate BETWEEN @p1 AND @p2 AND R.IDWRPayAccount IS NOT NULL" & DocFilter) & PersonFilter, , Period)
        ' A payout only copies rows: no deduction is computed and CalculateK3Rows is not run.
        If DocName = "WDPayout" Then Return ""

        ' Removes a table left behind by an earlier run that failed before its drop.
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & HoldbackList & "', N'U') IS NOT NULL DROP TABLE " & HoldbackList)
        ' SortPayHoldback fills the list, and its SortNo drives the ORDER BY of the person query,
        ' so deductions are taken type by type.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & HoldbackList & " (HoldbackID int, SortNo int, HoldbackLevel smallint, [Type] nvarchar(10), TaxPercent money)")
        SortPayHoldback(False, HoldbackList)
        If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.saftProgress)
        ' One parser serves every formula. Each key it reads is set again before each Evaluate, so
        ' values from the previous person do not carry over to the next.
        ParserParams = mSAFConnect.Parent.newISAFParams
        ParamsValue(ParserParams, "SAFServer") = mSAFConnect.Parent
        ParamsValue(ParserParams, "QueryTable") = "WQList"
        Parser = New WQExprParser
        Parser.Init(ParserParams)

        ' One record per person and deduction type assigned in WRPersonHoldback, limited to
        ' persons that already have rows in this document after the copy and that pass
        ' PersonFilter. An assignment counts when it is in force on the payout date (@p3); a null
        ' end date or the zero OLE date counts as open-ended. The person's own formula wins over
        ' the type's.
        Rows = mSAFConnect.Parent.InitObject("SELECT P.ID AS IDWRPerson, H.ID AS IDWRPayHoldback, H.TaxPercent, H.MinValue, PH.Amount AS PHAmount, T.SortNo, ISNULL(F.Formula, F2.Formula) AS Formula" & vbCrLf &
            "FROM WRPerson P INNER JOIN WRPersonHoldback PH ON PH.IDWRPerson=P.ID INNER JOIN WRPayHoldback H ON H.ID=PH.IDWRPayHoldback" & vbCrLf &
            "   INNER JOIN " & HoldbackList & " T ON T.HoldbackID=H.ID LEFT JOIN WRFormula F ON F.ID=PH.IDWRFormula LEFT JOIN WRFormula F2 ON F2.ID=H.IDWRFormula" & vbCrLf &
            "WHERE EXISTS (SELECT * FROM WDocumentRow R WHERE R.IDWDocument=@p0 AND R.IDWRPerson=P.ID" & PersonFilter & ")" & vbCrLf &
            "   AND (PH.BeginDate IS NULL OR PH.BeginDate<=@p3) AND (PH.EndDate IS NULL OR PH.EndDate=cast('1899-12-30T00:00:00' as datetime) OR PH.EndDate>=@p3)" & TypeFilter & vbCrLf &
            "ORDER BY T.SortNo, P.ID", "", "", "", SAFRecordSetType.slForwardOnly, Period)
        Do While Not Rows.EOF
            Dim Amount As Decimal
            ' A non-zero FixedAmount from the caller goes to every person for every type, ahead of
            ' the person's own amount and any computation.
            If FixedAmount <> 0 Then
                Amount = FixedAmount
            ElseIf CDec(Rows.Field("PHAmount")) <> 0 Then
                Amount = CDec(Rows.Field("PHAmount"))
            Else
                ' Pay account rows add their Amount, less TaxFreeAmount when asked, unless
                ' WRPayAccountRel excludes that account for this type. Deduction rows already
                ' inserted for this person subtract their Amount when WRPayHoldbackRel links them
                ' to this type. With IsTaxFreeIncome, pay rows of 1000 (100 tax-free) and 200 and
                ' a linked earlier deduction of 150 give 1000 - 100 + 200 - 150 = 950.
                Dim Counted As ISAFObject = mSAFConnect.Parent.InitObject("SELECT SUM(CASE WHEN R.IDWRPayAccount IS NULL THEN -R.Amount ELSE R.Amount" & If(IsTaxFreeIncome, " - R.TaxFreeAmount", "") & " END) AS Base" & vbCrLf &
                    "FROM WDocumentRow R WHERE R.IDWDocument=@p0 AND R.IDWRPerson=@p1" & vbCrLf &
                    "   AND ((R.IDWRPayAccount IS NOT NULL AND NOT EXISTS (SELECT * FROM WRPayAccountRel REL WHERE REL.IDWRPayHoldback=@p2 AND REL.IDNotCountWRPayAccount=R.IDWRPayAccount))" & vbCrLf &
                    "       OR EXISTS (SELECT * FROM WRPayHoldbackRel REL WHERE REL.IDNotCountHoldback=@p2 AND REL.IDWRPayHoldback=R.IDWRPayHoldback))", "", "", "", SAFRecordSetType.slForwardOnly,
                    New Object() {DocID, Rows.Field("IDWRPerson"), Rows.Field("IDWRPayHoldback")})
                If Trim(CStr(Rows.Field("Formula"))) = "" Then
                    ' With no formula, the base times TaxPercent is used, and a negative base
                    ' counts as 0: a base of 950 at 10 percent passes 95 to ApproxAmount together
                    ' with MinValue.
                    Amount = ApproxAmount(Math.Max(CDec(Counted.Field("Base")), 0D) * CDec(Rows.Field("TaxPercent")) / 100, CDec(Rows.Field("MinValue")))
                Else
                    ' The filter text excludes this document's own rows. The other keys give the
                    ' formula the person, the type, the period, the payout date and the clamped
                    ' base.
                    ParamsValue(ParserParams, "Filter") = "IDWDocument <> " & DocID
                    ParamsValue(ParserParams, "WRPERSONIDS") = Rows.Field("IDWRPerson")
                    ParamsValue(ParserParams, "IDWRPayHoldback") = Rows.Field("IDWRPayHoldback")
                    ParamsValue(ParserParams, "BeginDate") = BeginDate
                    ParamsValue(ParserParams, "EndDate") = EndDate
                    ParamsValue(ParserParams, "DocDate") = PayoutDate
                    ParamsValue(ParserParams, "AmountField") = "AmountBase"
                    ParamsValue(ParserParams, "Amount") = Math.Max(CDec(Counted.Field("Base")), 0D)
                    Dim Result As Object = Parser.Evaluate(Trim(CStr(Rows.Field("Formula"))), False)
                    ' A formula that yields nothing raises an error carrying the parser's Error
                    ' text. The handler returns that text and drops the list, but does not remove
                    ' rows already inserted.
                    If IsNothing(Result) Then Err.Raise(vbObjectError + 1, , mSAFConnect.Parent.Translate("Err_FormulaDefinition", 2, 1) & ": " & CStr(ParamsValue(ParserParams, "Error")))
                    Amount = ApproxAmount(CDec(Result), CDec(Rows.Field("MinValue")))
                End If
            End If
            ' A zero result, whether fixed, computed or rounded, adds no row.
            If Amount <> 0 Then
                ' SortNo numbers the new row after every row already in the document. Amount and
                ' AmountBase get the same value and Quantity gets FixedQuantity. The parameter
                ' positions match Period, plus the person at @p6, the type at @p7 and the amount
                ' at @p8.
                mSAFConnect.ExecuteSQL("INSERT INTO WDocumentRow (IDWDocument, IDWRPerson, IDWRPayHoldback, Amount, AmountBase, Quantity, BeginDate, EndDate, SortNo)" & vbCrLf &
                    "VALUES (@p0, @p6, @p7, @p8, @p8, @p5, @p1, @p2, (SELECT COUNT(*) + 1 FROM WDocumentRow WHERE IDWDocument=@p0))", ,
                    New Object() {DocID, BeginDate, EndDate, PayoutDate, FixedAmount, FixedQuantity, Rows.Field("IDWRPerson"), Rows.Field("IDWRPayHoldback"), Amount})
            End If
            Rows.NextRec()
        Loop
        mSAFConnect.ExecuteSQL("DROP TABLE " & HoldbackList)
        ' K3 rows are computed only after every deduction row exists; their result becomes this
        ' function's error text.
        Return CalculateK3Rows(DocID, PayoutDate, "", DocName)

Err_Handler:
        ' Sets the return value before cleanup; Resume Next keeps a failing drop from raising
        ' again.
        CreateHoldbackRows = Err.Description
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & HoldbackList & "', N'U') IS NOT NULL DROP TABLE " & HoldbackList)
    End Function

End Class
