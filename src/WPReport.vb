Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The class is exposed to COM under this ProgId with ISAFObject as its default interface and no
''' generated class interface, so COM clients reach it through ISAFObject. The public report and
''' voucher methods are reached by name through ISAFObject_Execute.
''' </summary>
<ComVisible(True), ProgId("WPReport_NET.WPReport"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None)> _
Public Class WPReport
    Implements ISAFObject

    ''' <summary>
    ''' Connection to the host framework. It is set through the SAFConnect property, whose first
    ''' assignment also creates mData, so it must be assigned before any other member is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Generic data object that this class wraps. Navigation, field access, updates and unknown
    ''' Execute names are all forwarded to it, and InitFields defines its field list and query.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation message. IsValid writes it and the Attributes getter returns it for
    ''' SAFoaErrorDescription. A successful check leaves the previous text in place.
    ''' </summary>
    Private mErrorDescription As String = ""
#Region "Methods"

    '··············································

    Private Sub OnUpdate()

    End Sub

    '··············································

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Three periods are checked in order: document, payout and account. A period fails
            ' when its end date is filled in (not the 12/30/1899 zero date) and its begin date
            ' lies after the end date; for example begin on the 10th and end on the 1st of the
            ' same month. The first failing period stores the translated message and the later
            ' checks are skipped. All three share the same message key.
            If CDate(mData.Field("DocEndDate")) > #12/30/1899# AndAlso CDate(mData.Field("DocBegDate")) > CDate(mData.Field("DocEndDate")) Then
                ' The message is translated through the parent connection so the caller can show
                ' it by reading the SAFoaErrorDescription attribute.
                mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG)
                ISAFObject_IsValid = False
            ElseIf Not (CDate(mData.Field("PayoutEndDate")) = #12/30/1899#) And CDate(mData.Field("PayoutBegDate")) > CDate(mData.Field("PayoutEndDate")) Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG)
                ISAFObject_IsValid = False
            ElseIf Not (CDate(mData.Field("AccountEndDate")) = #12/30/1899#) And CDate(mData.Field("AccountBegDate")) > CDate(mData.Field("AccountEndDate")) Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG)
                ISAFObject_IsValid = False
            Else
                ' Reached only when none of the three periods is reversed. An empty end date
                ' disables the check for its period whatever the begin date is.
                ISAFObject_IsValid = True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the WPReportRow rows for one WPReport record. It reads the filter fields of the
    ''' header, composes a WHERE clause, and inserts matching WDocumentRow data either row by row or
    ''' summed by the IsGrouping mode. It then fills bank details and fallback accounts, adds
    ''' workday and calendar-day counts per person and period, and switches the currency fields. It
    ''' returns True only on full success. A refused progress notification sets "Cancelled" in
    ''' pParams instead.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams) As Object
        Dim pOK As Boolean

        ' Every letter-named string below holds one WHERE fragment that begins with " AND ".
        ' G_FROM and L_SELECT also carry plain WHERE conditions. All of them are joined in a fixed
        ' order into AccountSQL and appended after ReportType.
        Dim I_WHERE, J_WHERE, K_WHERE, A, B, C, D, E, F As String
        ' Starting each fragment as an empty string means an unused filter adds nothing to the
        ' final concatenation.
        A = "" : B = "" : C = "" : D = "" : E = "" : F = ""
        Dim G_FROM, H_WHERE As String
        G_FROM = "" : H_WHERE = ""
        Dim L_SELECT, N_SELECT, O_SELECT, Q_SELECT As String
        Dim GROUP_BY As String
        Dim RS As ISAFObject
        Dim CB As ISAFCallback
        Dim fWDays As Double
        Dim fHDays As Integer
        Dim fHours As Double
        Dim RepID As Long
        Dim ReportType As String
        Dim pP As ISAFParams
        Dim dd1 As Integer
        Dim fd1 As Double
        Dim dh1 As Integer
        Dim fd2 As Double
        Dim tcurid As Integer
        Dim ss As String
        Dim AccountSQL As String
        I_WHERE = "" : J_WHERE = "" : K_WHERE = ""
        L_SELECT = "" : N_SELECT = "" : O_SELECT = "" : Q_SELECT = "" : GROUP_BY = ""
        ' Return value stays False on every path except the success branch, so the error label and
        ' the cancel label both return False.
        MakeReport = False
        ' Any runtime error jumps to EXX: a failing SQL statement, a non-numeric entry in an ID
        ' list, or an unconvertible date. Because pOK is still False there, the callback shows the
        ' report error message.
        On Error GoTo EXX
        ' The callback is optional. Every later Notify or MsgBox call in this method checks it for
        ' Nothing, so the report can also run without a user interface.
        If pParams.Exists("CallBack") Then CB = SAFServFunctions.ParamsValue(pParams, "CallBack")
        If Not CB Is Nothing Then CB.Notify(1001, enuSAFNotifies.SAFglAll, "", 7)
        ' Only the first "ID" value is used. When the parameters hold no ID, no Case matches and
        ' control falls through to EXX with pOK False, which shows the error message when a
        ' callback exists.
        Select Case SAFServFunctions.ParamsCount(pParams, "ID")
            Case Is >= 1 'Generate one register only
                ' Fallback account ID taken from the user option. It fills the account filters for
                ' rows whose own account, pay-account account and holdback account are all empty,
                ' and the coalesce defaults applied after the insert.
                tcurid = mSAFConnect.GetUserOption(0, "Default_BRAccount", "WAccount", 0)
                RepID = CInt(SAFServFunctions.ParamsValue(pParams, "ID", "1"))
                ' Loads the full header record. All filter, type, sort and grouping choices below
                ' are read from this record through the With block.
                RS = mSAFConnect.Parent.InitObject("SELECT * FROM WPReport WHERE ID=" & RepID, , , , SAFRecordSetType.SAFDataAllFields)

                With RS
                    ' A missing header record goes straight to the error exit, so an unknown ID
                    ' produces the error message rather than an empty report.
                    If .EOF Then GoTo EXX
                    ' Notify returning False is treated as a cancel request. CAN records
                    ' "Cancelled" and returns False without showing the error message.
                    If Not CB Is Nothing AndAlso Not CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing) Then GoTo CAN
                    ' Old rows of this report are deleted before the new ones are inserted, so
                    ' running the report again replaces its content. If a later step fails, the
                    ' report is left with no rows rather than its previous ones.
                    Call mSAFConnect.ExecuteSQL("DELETE FROM WPReportRow WHERE IDWPReport=" & .Field("ID"), SQLExecuteEnum.SAFexImm)
                    If Not CB Is Nothing AndAlso Not CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing) Then GoTo CAN

                    'Advance filters
                    If Trim(.Field("WRPayAccountIDs")) <> "" Then _
                        J_WHERE = " AND (R.IDWRPayAccount IS NULL OR R.IDWRPayAccount IN (" & IDList(.Field("WRPayAccountIDs")) & "))"

                    ' The pay-account filters only constrain rows that have a pay account. Rows
                    ' with an empty IDWRPayAccount (holdback rows) pass through the IS NULL
                    ' branch. When both an ID list and a category list are given, they are
                    ' combined with AND.
                    If Trim(.Field("WRPayAccountCatIDs")) <> "" Then _
                        J_WHERE = J_WHERE & " AND (R.IDWRPayAccount IS NULL OR EXISTS (SELECT * FROM WRPayAccountCatRel REL WHERE R.IDWRPayAccount=REL.IDWRPayAccount AND REL.IDWRPayAccountCat IN (" & IDList(.Field("WRPayAccountCatIDs")) & ")))"

                    ' Holdback filters mirror the pay-account ones. Rows without a holdback pass,
                    ' and the holdback ID list and holdback category list must both match when
                    ' both are set.
                    If Trim(.Field("WRPayHoldbackIDs")) <> "" Then _
                        K_WHERE = " AND (R.IDWRPayHoldback IS NULL OR R.IDWRPayHoldback IN (" & IDList(.Field("WRPayHoldbackIDs")) & "))"

                    If Trim(.Field("WRPayHoldbackCatIDs")) <> "" Then _
                        K_WHERE = K_WHERE & " AND (R.IDWRPayHoldback IS NULL OR EXISTS (SELECT * FROM WRPayHoldbackCatRel REL WHERE R.IDWRPayHoldback=REL.IDWRPayHoldback AND REL.IDWRPayHoldbackCat IN (" & IDList(.Field("WRPayHoldbackCatIDs")) & ")))"

                    ' The person list restricts R.IDWRPERSON. IDList turns the stored text into a
                    ' comma list of integers before it is placed inside IN ( ).
                    If Trim(.Field("WRPERSONIDS")) <> "" Then _
                        I_WHERE = " AND R.IDWRPERSON IN (" & IDList(.Field("WRPERSONIDS")) & ")"

                    ' Matches employees linked to any of the listed categories through
                    ' EREmployeeCatRel. P is the WRPerson alias joined in the final INSERT.
                    If Trim(.Field("EREmployeeCatIDs")) <> "" Then _
                        I_WHERE = I_WHERE & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL WHERE P.IDEREmployee=REL.IDEREmployee AND REL.IDEREmployeeCat IN (" & IDList(.Field("EREmployeeCatIDs")) & "))"

                    ' Filters by category name rather than ID. Single quotes are doubled so the
                    ' name stays one SQL string literal, and the N prefix keeps it a Unicode
                    ' literal.
                    If Trim(.Field("EREmployeeCtgr")) <> "" Then _
                        I_WHERE = I_WHERE & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL INNER JOIN EREmployeeCat CAT ON CAT.ID=REL.IDEREmployeeCat WHERE P.IDEREmployee=REL.IDEREmployee AND CAT.Category=N'" & Replace(Trim(.Field("EREmployeeCtgr")), "'", "''") & "')"

                    ' A row passes the account filter when its own IDBRAccount is listed. If the
                    ' row has none, the account of its pay account (WDAccount documents) or
                    ' holdback (WDHoldback documents) is used. If that is empty too, tcurid is
                    ' used. Example: a WDAccount row with no account, a pay account with no
                    ' account, tcurid 7 and the list "7,9" passes through the last-but-one branch.
                    ' This is the same fallback order the coalesce updates later write into the
                    ' rows.
                    If Trim(.Field("BRAccountIDs")) <> "" Then _
                        A = " AND (R.IDBRAccount IN (" & IDList(.Field("BRAccountIDs")) & ") OR (A.DocName=N'WDAccount' AND R.IDBRAccount IS NULL AND PA.IDBRAccount IN(" & IDList(.Field("BRAccountIDs")) & ")) OR (A.DocName=N'WDHoldback' AND R.IDBRAccount IS NULL AND PH.IDBRAccount IN(" & IDList(.Field("BRAccountIDs")) & ")) OR (A.DocName=N'WDAccount' AND R.IDBRAccount IS NULL AND PA.IDBRAccount IS NULL AND " & tcurid & " IN(" & IDList(.Field("BRAccountIDs")) & ")) OR (A.DocName=N'WDHoldback' AND R.IDBRAccount IS NULL AND PH.IDBRAccount IS NULL AND " & tcurid & " IN(" & IDList(.Field("BRAccountIDs")) & ")))"
                    ' Same three-step fallback as the BRAccount filter, applied to the expense
                    ' account: the row's own account, then the pay account or holdback account,
                    ' then tcurid.
                    If Trim(.Field("ExpenseAccountIDs")) <> "" Then _
                        A = A & " AND (R.IDExpenseAccount IN (" & IDList(.Field("ExpenseAccountIDs")) & ") OR (A.DocName=N'WDAccount' AND R.IDExpenseAccount IS NULL AND PA.IDExpenseAccount IN(" & IDList(.Field("ExpenseAccountIDs")) & ")) OR (A.DocName=N'WDHoldback' AND R.IDExpenseAccount IS NULL AND PH.IDExpenseAccount IN(" & IDList(.Field("ExpenseAccountIDs")) & ")) OR (A.DocName=N'WDAccount' AND R.IDExpenseAccount IS NULL AND PA.IDExpenseAccount IS NULL AND " & tcurid & " IN(" & IDList(.Field("ExpenseAccountIDs")) & ")) OR (A.DocName=N'WDHoldback' AND R.IDExpenseAccount IS NULL AND PH.IDExpenseAccount IS NULL AND " & tcurid & " IN(" & IDList(.Field("ExpenseAccountIDs")) & ")))"
                    ' SQL evaluates AND before OR, so this reads as "DocName is WDAccount, or
                    ' (DocName is WDHoldback and the interim account matches)". Pay-account rows
                    ' are never restricted by interim account, and holdback rows fall back to the
                    ' holdback's interim account and then to tcurid. This matches the later update
                    ' that clears IDInterimAccount on pay-account rows.
                    If Trim(.Field("InterimAccountIDs")) <> "" Then _
                      A = A & " AND (A.DocName=N'WDAccount' OR A.DocName=N'WDHoldback' AND (R.IDInterimAccount IN (" & IDList(.Field("InterimAccountIDs")) & ") OR (R.IDInterimAccount IS NULL AND PH.IDInterimAccount IN (" & IDList(.Field("InterimAccountIDs")) & ")) OR (R.IDInterimAccount IS NULL AND PH.IDInterimAccount IS NULL AND " & tcurid & " IN (" & IDList(.Field("InterimAccountIDs")) & "))))"
                    ' The dimension filters (department, company, article, project, store, worker)
                    ' are plain IN lists on the row columns with no fallback. A row with a NULL
                    ' value in a filtered dimension is therefore excluded.
                    If Trim(.Field("GRDepartmentIDs")) <> "" Then _
                        E = " AND R.IDGRDepartment IN (" & IDList(.Field("GRDepartmentIDs")) & ")"
                    If Trim(.Field("GRCompanyIDs")) <> "" Then _
                        D = " AND R.IDGRCompany IN (" & IDList(.Field("GRCompanyIDs")) & ")"
                    If Trim(.Field("GRArticleIDs")) <> "" Then _
                        C = " AND R.IDGRArticle IN (" & IDList(.Field("GRArticleIDs")) & ")"
                    If Trim(.Field("GRProjectIDs")) <> "" Then _
                        F = " AND R.IDGRProject IN (" & IDList(.Field("GRProjectIDs")) & ")"
                    ' G_FROM carries the store condition. It is appended with the other fragments,
                    ' not placed in a FROM clause.
                    If Trim(.Field("DRStoreIDs")) <> "" Then _
                        G_FROM = " AND R.IDDRStore IN (" & IDList(.Field("DRStoreIDs")) & ")"
                    ' H_WHERE restricts R.IDWorker. Like the other dimension filters, it excludes
                    ' rows whose worker is empty once a list is given.
                    If Trim(.Field("WorkerIDs")) <> "" Then _
                        H_WHERE = " AND R.IDWorker IN (" & IDList(.Field("WorkerIDs")) & ")"

                    ' The header field name is built from the counter. For dd1 = 3 the header
                    ' field is "GARegister3IDs" and the fragment is " AND R.IDGARegister3 In
                    ' (...)". Only the registers with a non-blank list add a condition.
                    For dd1 = 1 To 5
                        If Trim(.Field("GARegister" & dd1 & "IDs")) <> "" Then _
                            L_SELECT = L_SELECT & " AND R.IDGARegister" & dd1 & " In (" & IDList(.Field("GARegister" & dd1 & "IDs")) & ")"

                    Next dd1
                    ' The five GB register filters are added to the same L_SELECT string as the GA
                    ' ones. A separate counter is used because dd1 is reused later as a holiday
                    ' count.
                    For dh1 = 1 To 5
                        If Trim(.Field("GBRegister" & dh1 & "IDs")) <> "" Then _
                            L_SELECT = L_SELECT & " AND R.IDGBRegister" & dh1 & " In (" & IDList(.Field("GBRegister" & dh1 & "IDs")) & ")"
                    Next dh1


                    ' The Type letter picks which documents are read. Any other value, blank
                    ' included, reads both WDAccount and WDHoldback. Option Compare Text makes
                    ' these comparisons case-insensitive, so "a" behaves like "A". ReportType
                    ' begins with a space because it is written directly after "WHERE".
                    If Trim(.Field("Type")) = "A" Then
                        ReportType = " A.DocName = 'WDAccount'"
                    ElseIf Trim(.Field("Type")) = "H" Then
                        ReportType = " A.DocName = 'WDHoldback'"
                    ElseIf Trim(.Field("Type")) = "P" Then
                        ReportType = " A.DocName = 'WDPayout'"
                    Else
                        ReportType = " A.DocName IN ('WDAccount','WDHoldback')"
                    End If

                    ' When CountCPayAccounts is off, rows whose holdback has Type F, O or E are
                    ' dropped. Rows without a holdback are unaffected because the EXISTS finds no
                    ' holdback for them.
                    If Not CBool(.Field("CountCPayAccounts")) Then K_WHERE = K_WHERE & " AND NOT EXISTS(SELECT * FROM WRPayHoldback X WHERE X.ID=R.IDWRPayHoldback AND X.Type IN('F','O','E'))"

                    ' Payout reports (Type P) filter A.DocDate by the payout period only. The
                    ' other types apply the document, payout and account periods to three
                    ' different columns. A date of 1/1/1900 or earlier, including the 12/30/1899
                    ' zero date, counts as "not set".
                    If Trim(.Field("Type")) = "P" Then
                        If CDate(.Field("PayoutBegDate")) > #1/1/1900# Then _
                            B = B & " AND A.DocDate>=" & SAFServFunctions.SQLDate(.Field("PayoutBegDate"), False)
                        If CDate(.Field("PayoutEndDate")) > #1/1/1900# Then _
                            B = B & " AND A.DocDate<=" & SAFServFunctions.SQLDate(.Field("PayoutEndDate"), False)

                    Else
                        If CDate(.Field("DocBegDate")) > #1/1/1900# Then _
                            B = B & " AND A.DocDate>=" & SAFServFunctions.SQLDate(.Field("DocBegDate"), False)
                        If CDate(.Field("DocEndDate")) > #1/1/1900# Then _
                            B = B & " AND A.DocDate<=" & SAFServFunctions.SQLDate(.Field("DocEndDate"), False)
                        If CDate(.Field("PayoutBegDate")) > #1/1/1900# Then _
                            B = B & " AND A.PayoutDate>=" & SAFServFunctions.SQLDate(.Field("PayoutBegDate"), False)
                        If CDate(.Field("PayoutEndDate")) > #1/1/1900# Then _
                            B = B & " AND A.PayoutDate<=" & SAFServFunctions.SQLDate(.Field("PayoutEndDate"), False)
                        ' The account period keeps only rows lying wholly inside it, because the
                        ' row's BeginDate is compared with the period start and its EndDate with
                        ' the period end. For example, a row covering the 25th to the 5th of the
                        ' next month is dropped by a period ending on the last day of the first
                        ' month.
                        If CDate(.Field("AccountBegDate")) > #1/1/1900# Then _
                            B = B & " AND R.BeginDate>=" & SAFServFunctions.SQLDate(.Field("AccountBegDate"), False)
                        If CDate(.Field("AccountEndDate")) > #1/1/1900# Then _
                            B = B & " AND R.EndDate<=" & SAFServFunctions.SQLDate(.Field("AccountEndDate"), False)
                    End If

                    ' For holdback and payout reports with CountPaidPayouts off, rows already
                    ' linked to a voucher row or carrying a SentTS are excluded. isnull turns a
                    ' NULL SentTS into the zero date, so both NULL and the zero date count as "not
                    ' sent". The condition is added to ReportType, not AccountSQL.
                    If Not CBool(.Field("CountPaidPayouts")) And (Trim(.Field("Type")) = "H" Or Trim(.Field("Type")) = "P") Then ReportType = ReportType & " AND R.IDVDVoucherRow IS NULL and isnull(R.SentTS,cast('1899-12-30T00:00:00' as datetime))=cast('1899-12-30T00:00:00' as datetime)"

                    ' A non-empty result from GetTableFilter is used directly as an ID list for
                    ' R.IDWRPERSON. Unlike the user-entered lists, it is not passed through
                    ' IDList.
                    ss = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "WRPerson", True, "", False, False))
                    If ss <> "" Then I_WHERE = I_WHERE & " AND R.IDWRPERSON IN (" & ss & ")"

                    Dim IncEmpl As Boolean
                    IncEmpl = False
                    ' IncEmpl is passed in as False. When it is True after the call, the condition
                    ' also admits employees with no category rows at all, in addition to those in
                    ' the returned categories.
                    ss = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, IncEmpl))
                    If ss <> "" Then I_WHERE = I_WHERE & " AND (EXISTS (SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN (" & ss & "))" & If(IncEmpl, " OR NOT EXISTS (SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee)", "") & ")"

                    ' The fixed concatenation order of all filter fragments. Since every fragment
                    ' starts with " AND ", the order does not change the meaning, and an empty
                    ' fragment simply drops out.
                    AccountSQL = B & J_WHERE & K_WHERE & I_WHERE & A & E & D & C & F & G_FROM & H_WHERE & L_SELECT
                    ' N_SELECT lists the target WPReportRow columns and Q_SELECT the matching
                    ' SELECT expressions. Every branch must keep the two lists in the same order
                    ' and with the same count, or the INSERT fails.
                    If Trim(.Field("Type")) = "P" Then

                        ' In the payout layout the PayOutDate column receives A.DocDate (Q_SELECT
                        ' selects A.DocDate twice), so payout reports show the document date in
                        ' both date columns.
                        N_SELECT = vbTab & ", IDWDocumentRow, IDWRPerson, IDWRPayAccount, IDWRPayHoldback, IDBRAccount, IDExpenseAccount, IDInterimAccount" & vbCrLf & vbTab & ", IDGRDepartment, IDGRCompany, IDGRArticle, IDGRProject, IDDRStore, IDWorker" & vbCrLf & vbTab & ", DocDate, PayOutDate, BeginDate, EndDate, IDWRIncome" & vbCrLf & vbTab & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
                        ' Amounts are split by whether the row has a holdback. Rows without one
                        ' fill the AAmount trio with zeros in the second trio; holdback rows do
                        ' the reverse. Example: a holdback row with Amount 100 gives AAmount 0 and
                        ' Amount 100. Quantity is rounded to 10 decimals.
                        Q_SELECT = vbTab & ", R.ID, R.IDWRPerson, R.IDWRPayAccount, R.IDWRPayHoldback, R.IDBRAccount, R.IDExpenseAccount, R.IDInterimAccount" & _
                            vbCrLf & vbTab & ", R.IDGRDepartment, R.IDGRCompany, R.IDGRArticle, R.IDGRProject, R.IDDRStore, R.IDWorker" & _
                            vbCrLf & vbTab & ", A.DocDate, A.DocDate, R.BeginDate, R.EndDate, R.IDWRIncome" & _
                            vbCrLf & vbTab & ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & _
                            vbCrLf & vbTab & ", case when R.IDWRPayHoldback is null then R.Amount else 0 end, case when R.IDWRPayHoldback is null then R.AmountBase else 0 end, case when R.IDWRPayHoldback is null then R.AmountRef else 0 end" & _
                            vbCrLf & vbTab & ", case when R.IDWRPayHoldback is null then 0 else R.Amount end, case when R.IDWRPayHoldback is null then 0 else R.AmountBase end, case when R.IDWRPayHoldback is null then 0 else R.AmountRef end" & _
                            vbCrLf & vbTab & ", R.AccountAmount, R.AccountAmountBase, R.AccountAmountRef, R.TaxFreeAmount, R.TaxFreeAmountBase, R.TaxFreeAmountRef" & _
                            vbCrLf & vbTab & ", round(R.Quantity,10), R.DayCount, R.HourCount"

                        ' Sort codes TL, NL, LT and LN set the order of person code or employee
                        ' name against holdback and pay-account codes, followed by the dates. Any
                        ' other value sorts by person code only.
                        If Trim(.Field("Sort")) = "TL" Then
                            O_SELECT = " ORDER BY P.Code, PH.Code, PA.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                        ElseIf Trim(.Field("Sort")) = "NL" Then
                            O_SELECT = " ORDER BY E.SurName, E.FirstName, PH.Code, PA.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                        ElseIf Trim(.Field("Sort")) = "LT" Then
                            O_SELECT = " ORDER BY PH.Code, PA.Code, P.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                        ElseIf Trim(.Field("Sort")) = "LN" Then
                            O_SELECT = " ORDER BY PH.Code, PA.Code, E.SurName, E.FirstName, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                        Else
                            O_SELECT = " ORDER BY P.Code"
                        End If
                    Else
                        ' A blank IsGrouping produces one report row per document row, with the
                        ' real A.PayOutDate unlike the payout layout. The ORDER BY choices are the
                        ' same as for Type P.
                        If (Trim(.Field("IsGrouping")) = "") Then
                            N_SELECT = vbTab & ", IDWDocumentRow, IDWRPerson, IDWRPayAccount, IDWRPayHoldback, IDBRAccount, IDExpenseAccount, IDInterimAccount" & vbCrLf & vbTab & ", IDGRDepartment, IDGRCompany, IDGRArticle, IDGRProject, IDDRStore, IDWorker" & vbCrLf & vbTab & ", DocDate, PayOutDate, BeginDate, EndDate, IDWRIncome" & vbCrLf & vbTab & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
                            Q_SELECT = vbTab & ", R.ID, R.IDWRPerson, R.IDWRPayAccount, R.IDWRPayHoldback, R.IDBRAccount, R.IDExpenseAccount, R.IDInterimAccount" & _
                                vbCrLf & vbTab & ", R.IDGRDepartment, R.IDGRCompany, R.IDGRArticle, R.IDGRProject, R.IDDRStore, R.IDWorker" & _
                                vbCrLf & vbTab & ", A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate, R.IDWRIncome" & _
                                vbCrLf & vbTab & ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & _
                                vbCrLf & vbTab & ", case when R.IDWRPayHoldback is null then R.Amount else 0 end, case when R.IDWRPayHoldback is null then R.AmountBase else 0 end, case when R.IDWRPayHoldback is null then R.AmountRef else 0 end" & _
                                vbCrLf & vbTab & ", case when R.IDWRPayHoldback is null then 0 else R.Amount end, case when R.IDWRPayHoldback is null then 0 else R.AmountBase end, case when R.IDWRPayHoldback is null then 0 else R.AmountRef end" & _
                                vbCrLf & vbTab & ", R.AccountAmount, R.AccountAmountBase, R.AccountAmountRef, R.TaxFreeAmount, R.TaxFreeAmountBase, R.TaxFreeAmountRef" & _
                                vbCrLf & vbTab & ", round(R.Quantity,10), R.DayCount, R.HourCount"
                            If Trim(.Field("Sort")) = "TL" Then
                                O_SELECT = " ORDER BY P.Code, PH.Code, PA.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                            ElseIf Trim(.Field("Sort")) = "NL" Then
                                O_SELECT = " ORDER BY E.SurName, E.FirstName, PH.Code, PA.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                            ElseIf Trim(.Field("Sort")) = "LT" Then
                                O_SELECT = " ORDER BY PH.Code, PA.Code, P.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                            ElseIf Trim(.Field("Sort")) = "LN" Then
                                O_SELECT = " ORDER BY PH.Code, PA.Code, E.SurName, E.FirstName, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
                            Else
                                O_SELECT = " ORDER BY P.Code"
                            End If
                        ElseIf (Trim(.Field("IsGrouping")) = "T") Then
                            ' Grouping "T" gives one summed row per person. SQL Server requires
                            ' non-aggregated ORDER BY columns to be in GROUP BY, so P.Code or the
                            ' employee names are added to GROUP BY whenever they are used for
                            ' sorting. An unknown sort code groups by person with no ORDER BY.
                            N_SELECT = ", IDWRPerson"
                            Q_SELECT = vbTab & ", R.IDWRPerson" & _
                                vbCrLf & vbTab & ", sum(case when R.IDWRPayHoldback is null then R.Amount else 0 end), sum(case when R.IDWRPayHoldback is null then R.AmountBase else 0 end), sum(case when R.IDWRPayHoldback is null then R.AmountRef else 0 end)" & _
                                vbCrLf & vbTab & ", sum(case when R.IDWRPayHoldback is null then 0 else R.Amount end), sum(case when R.IDWRPayHoldback is null then 0 else R.AmountBase end), sum(case when R.IDWRPayHoldback is null then 0 else R.AmountRef end)" & _
                                vbCrLf & vbTab & ", sum(R.AccountAmount), sum(R.AccountAmountBase), sum(R.AccountAmountRef), sum(R.TaxFreeAmount), sum(R.TaxFreeAmountBase), sum(R.TaxFreeAmountRef)" & _
                                vbCrLf & vbTab & ", round(sum(R.Quantity),10), sum(R.DayCount), sum(R.HourCount)"
                            If Trim(.Field("Sort")) = "TL" Or Trim(.Field("Sort")) = "LT" Then
                                O_SELECT = " ORDER BY P.Code"
                                GROUP_BY = " GROUP BY R.IDWRPerson, P.Code"
                            ElseIf Trim(.Field("Sort")) = "NL" Or Trim(.Field("Sort")) = "LN" Then
                                O_SELECT = " ORDER BY E.SurName, E.FirstName"
                                GROUP_BY = " GROUP BY R.IDWRPerson, E.SurName, E.FirstName"
                            Else
                                GROUP_BY = " GROUP BY R.IDWRPerson"
                            End If

                        ElseIf (Trim(.Field("IsGrouping")) = "L") Then
                            ' Grouping "L" gives one summed row per pay account and holdback pair
                            ' across all persons, ordered by holdback code and then pay-account
                            ' code. The Sort field is not consulted here.
                            N_SELECT = ", IDWRPayAccount, IDWRPayHoldback"
                            Q_SELECT = vbTab & ", R.IDWRPayAccount, R.IDWRPayHoldback" & _
                                vbCrLf & vbTab & ", sum(case when R.IDWRPayHoldback is null then R.Amount else 0 end), sum(case when R.IDWRPayHoldback is null then R.AmountBase else 0 end), sum(case when R.IDWRPayHoldback is null then R.AmountRef else 0 end)" & _
                                vbCrLf & vbTab & ", sum(case when R.IDWRPayHoldback is null then 0 else R.Amount end), sum(case when R.IDWRPayHoldback is null then 0 else R.AmountBase end), sum(case when R.IDWRPayHoldback is null then 0 else R.AmountRef end)" & _
                                vbCrLf & vbTab & ", sum(R.AccountAmount), sum(R.AccountAmountBase), sum(R.AccountAmountRef), sum(R.TaxFreeAmount), sum(R.TaxFreeAmountBase), sum(R.TaxFreeAmountRef)" & _
                                vbCrLf & vbTab & ", round(sum(R.Quantity),10), sum(R.DayCount), sum(R.HourCount)"
                            O_SELECT = " ORDER BY PH.Code, PA.Code"
                            GROUP_BY = " GROUP BY R.IDWRPayHoldback, PH.Code, R.IDWRPayAccount, PA.Code"
                        ElseIf (Trim(.Field("IsGrouping")) = "TL") Then
                            ' Grouping "TL" sums per person and pay-account/holdback pair. For
                            ' each sort code, GROUP BY is extended with exactly the code and name
                            ' columns its ORDER BY uses.
                            N_SELECT = ", IDWRPerson, IDWRPayAccount, IDWRPayHoldback"
                            Q_SELECT = vbTab & ", R.IDWRPerson, R.IDWRPayAccount, R.IDWRPayHoldback" & _
                                vbCrLf & vbTab & ", sum(case when R.IDWRPayHoldback is null then R.Amount else 0 end), sum(case when R.IDWRPayHoldback is null then R.AmountBase else 0 end), sum(case when R.IDWRPayHoldback is null then R.AmountRef else 0 end)" & _
                                vbCrLf & vbTab & ", sum(case when R.IDWRPayHoldback is null then 0 else R.Amount end), sum(case when R.IDWRPayHoldback is null then 0 else R.AmountBase end), sum(case when R.IDWRPayHoldback is null then 0 else R.AmountRef end)" & _
                                vbCrLf & vbTab & ", sum(R.AccountAmount), sum(R.AccountAmountBase), sum(R.AccountAmountRef), sum(R.TaxFreeAmount), sum(R.TaxFreeAmountBase), sum(R.TaxFreeAmountRef)" & _
                                vbCrLf & vbTab & ", round(sum(R.Quantity),10), sum(R.DayCount), sum(R.HourCount)"
                            If Trim(.Field("Sort")) = "TL" Then
                                O_SELECT = " ORDER BY P.Code, PH.Code, PA.Code"
                                GROUP_BY = " GROUP BY R.IDWRPerson, P.Code, R.IDWRPayHoldback, PH.Code, R.IDWRPayAccount, PA.Code"
                            ElseIf Trim(.Field("Sort")) = "NL" Then
                                O_SELECT = " ORDER BY E.SurName, E.FirstName, PH.Code, PA.Code"
                                GROUP_BY = " GROUP BY R.IDWRPerson, E.SurName, E.FirstName, R.IDWRPayHoldback, PH.Code, R.IDWRPayAccount, PA.Code"
                            ElseIf Trim(.Field("Sort")) = "LT" Then
                                O_SELECT = " ORDER BY PH.Code, PA.Code, P.Code"
                                GROUP_BY = " GROUP BY R.IDWRPayHoldback, PH.Code, R.IDWRPayAccount, PA.Code, R.IDWRPerson, P.Code"
                            ElseIf Trim(.Field("Sort")) = "LN" Then
                                O_SELECT = " ORDER BY PH.Code, PA.Code, E.SurName, E.FirstName"
                                GROUP_BY = " GROUP BY R.IDWRPayHoldback, PH.Code, R.IDWRPayAccount, PA.Code, R.IDWRPerson, E.SurName, E.FirstName"
                            Else
                                GROUP_BY = " GROUP BY R.IDWRPerson, R.IDWRPayHoldback, R.IDWRPayAccount"
                            End If
                        End If
                    End If

                    ' Appends the 15 amount column names that match the 15 amount expressions
                    ' ending every Q_SELECT variant: two trios of split amounts, six account and
                    ' tax-free amounts, then quantity, day count and hour count.
                    N_SELECT = N_SELECT & vbCrLf & vbTab & ", AAmount, AAmountBase, AAmountRef" & _
                        vbCrLf & vbTab & ", Amount, AmountBase, AmountRef" & _
                        vbCrLf & vbTab & ", AccountAmount, AccountAmountBase, AccountAmountRef, TaxFreeAmount, TaxFreeAmountBase, TaxFreeAmountRef" & _
                        vbCrLf & vbTab & ", Quantity, DayCount, HourCount"
                    If Not CB Is Nothing AndAlso Not CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing) Then GoTo CAN

                    ' Inserts the selected rows with the report ID and the current user in the
                    ' first two columns. Person and employee are inner joins, so document rows
                    ' without a person or employee are never reported. Pay account and holdback
                    ' are left joins that the filters, fallbacks and sort orders refer to as PA
                    ' and PH.
                    Call mSAFConnect.ExecuteSQL("INSERT INTO WPReportRow (IDWPReport, IDSAFUser" & vbCrLf & N_SELECT & ")" & vbCrLf & _
                    "SELECT " & .Field("ID") & ", " & mSAFConnect.UserID & vbCrLf & _
                    Q_SELECT & vbCrLf & _
                    "FROM WDocumentRow R INNER JOIN WDocument A ON R.IDWDocument=A.ID" & vbCrLf & vbTab & _
                    "INNER JOIN WRPerson P ON P.ID=R.IDWRPerson" & vbCrLf & vbTab & _
                    "INNER JOIN EREmployee E ON E.ID=P.IDEREmployee" & vbCrLf & vbTab & _
                    "LEFT JOIN WRPayAccount PA on R.IDWRPayAccount=PA.ID" & vbCrLf & vbTab & _
                    "LEFT JOIN WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbCrLf & _
                    "WHERE" & ReportType & AccountSQL & GROUP_BY & O_SELECT, SQLExecuteEnum.SAFexImm)

                    If Not CB Is Nothing AndAlso Not CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing) Then GoTo CAN
                    ' Rows without a holdback receive the person's primary bank account and bank.
                    ' Holdback rows are handled by the next statement in detailed mode and by the
                    ' matching statement in grouped modes.
                    mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf & _
                    "SET BankAccNo=P.BankAccNo, IDGRBank=P.IDGRBank" & vbCrLf & _
                    "from WPReportRow R, WRPerson P" & vbCrLf & _
                    "WHERE P.ID=R.IDWRPerson AND R.IDWRPayHoldback IS NULL AND R.IDWPReport=" & .Field("ID"))
                    ' In detailed mode holdback rows choose one of the person's three bank
                    ' accounts. Example: the person's IDWRPayHoldback is 4, IDWRPayHoldback2 is
                    ' 15, and the row's holdback is 15. The first CASE branch fails because 15
                    ' matches holdback2, so the ELSE branch picks BankAccNo2. IDGRBank chooses
                    ' among IDGRBank, 2 and 3 with its own condition. Empty accounts are then
                    ' filled from the holdback and finally from tcurid.
                    If Trim(.Field("IsGrouping")) = "" Then
                        mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf & "SET R.BankAccNo=case when (PH.ID IS NULL OR PH.ID=P.IDWRPayHoldback OR (((PH.ID<>P.IDWRPayHoldback2 AND NOT (P.IDWRPayHoldback2 IS NULL)) OR P.IDWRPayHoldback2 IS NULL) AND ((PH.ID<>P.IDWRPayHoldback3 AND NOT (P.IDWRPayHoldback3 IS NULL)) OR P.IDWRPayHoldback3 IS NULL)) AND P.IDWRPayHoldback IS NULL)" & vbCrLf & vbTab & vbTab & _
                        "then P.BankAccNo" & vbCrLf & vbTab & vbTab & _
                        "else case when PH.ID=P.IDWRPayHoldback2 OR P.IDWRPayHoldback2 IS NULL then P.BankAccNo2 else P.BankAccNo3 end end" & vbCrLf & vbTab & _
                        ", R.IDGRBank=case when (PH.ID IS NULL OR PH.ID=P.IDWRPayHoldback OR ((PH.ID<>P.IDWRPayHoldback2 OR P.IDWRPayHoldback2 IS NULL) AND (PH.ID<>P.IDWRPayHoldback3 OR P.IDWRPayHoldback3 IS NULL)))" & vbCrLf & vbTab & vbTab & _
                        "then P.IDGRBank" & vbCrLf & vbTab & vbTab & _
                        "else case when PH.ID=P.IDWRPayHoldback2 OR P.IDWRPayHoldback2 IS NULL then P.IDGRBank2 else P.IDGRBank3 end end" & vbCrLf & vbTab & _
                        ", R.IDBRAccount=coalesce(R.IDBRAccount,PH.IDBRAccount," & tcurid & ")" & vbCrLf & vbTab & _
                        ", R.IDExpenseAccount=coalesce(R.IDExpenseAccount,PH.IDExpenseAccount," & tcurid & ")" & vbCrLf & vbTab & _
                        ", R.IDInterimAccount=coalesce(R.IDInterimAccount,PH.IDInterimAccount," & tcurid & ")" & vbCrLf & _
                        "from WPReportRow R, WRPerson P, WRPayHoldback PH" & vbCrLf & _
                        "WHERE P.ID=R.IDWRPerson AND PH.ID=R.IDWRPayHoldback AND R.IDWPReport=" & .Field("ID"))
                        ' Pay-account rows fill empty BRAccount and ExpenseAccount from the pay
                        ' account and then from tcurid. Their interim account is cleared, matching
                        ' the interim filter that does not restrict WDAccount rows.
                        mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf & "SET R.IDBRAccount=coalesce(R.IDBRAccount,PA.IDBRAccount," & tcurid & ")" & vbCrLf & vbTab & _
                        ", R.IDExpenseAccount=coalesce(R.IDExpenseAccount,PA.IDExpenseAccount," & tcurid & ")" & vbCrLf & vbTab & _
                        ", R.IDInterimAccount=null" & vbCrLf & _
                        "from WPReportRow R, WRPayAccount PA" & vbCrLf & _
                        "WHERE PA.ID=R.IDWRPayAccount AND R.IDWPReport=" & .Field("ID"), SQLExecuteEnum.SAFexImm)
                    Else
                        ' Grouped modes only set the holdback rows' bank fields. In grouping "T"
                        ' no IDWRPayHoldback is inserted, so this join matches no rows and only
                        ' the earlier person bank update applies.
                        mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf & "SET R.BankAccNo=case when (PH.ID IS NULL OR PH.ID=P.IDWRPayHoldback OR (((PH.ID<>P.IDWRPayHoldback2 AND NOT (P.IDWRPayHoldback2 IS NULL)) OR P.IDWRPayHoldback2 IS NULL) AND ((PH.ID<>P.IDWRPayHoldback3 AND NOT (P.IDWRPayHoldback3 IS NULL)) OR P.IDWRPayHoldback3 IS NULL)) AND P.IDWRPayHoldback IS NULL)" & vbCrLf & vbTab & vbTab & _
                            "then P.BankAccNo" & vbCrLf & vbTab & vbTab & _
                            "else case when PH.ID=P.IDWRPayHoldback2 OR P.IDWRPayHoldback2 IS NULL then P.BankAccNo2 else P.BankAccNo3 end end" & vbCrLf & vbTab & _
                            ", R.IDGRBank=case when (PH.ID IS NULL OR PH.ID=P.IDWRPayHoldback OR ((PH.ID<>P.IDWRPayHoldback2 OR P.IDWRPayHoldback2 IS NULL) AND (PH.ID<>P.IDWRPayHoldback3 OR P.IDWRPayHoldback3 IS NULL)))" & vbCrLf & vbTab & vbTab & _
                            "then P.IDGRBank" & vbCrLf & vbTab & vbTab & _
                            "else case when PH.ID=P.IDWRPayHoldback2 OR P.IDWRPayHoldback2 IS NULL then P.IDGRBank2 else P.IDGRBank3 end end" & vbCrLf & _
                            "from WPReportRow R, WRPerson P, WRPayHoldback PH" & vbCrLf & _
                            "WHERE P.ID=R.IDWRPerson AND PH.ID=R.IDWRPayHoldback AND R.IDWPReport=" & .Field("ID"))
                    End If

                    If Not CB Is Nothing AndAlso Not CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing) Then GoTo CAN

                End With
                ' The second phase works per distinct person and period already stored in the
                ' report. It calls the WRHoliday object's WorkdayCount once without and once with
                ' the Calendar flag.
                RS = Nothing
                Dim pID As Integer
                Dim pBD As Date
                Dim pED As Date
                Dim RSH As ISAFObject
                RSH = mSAFConnect.Parent.NewObject("WRHoliday")
                RS = mSAFConnect.Parent.InitObject("select distinct IDWRPerson, BeginDate, EndDate from WPReportRow where IDWPReport=" & RepID, , , , SAFRecordSetType.SAFDataFastForward)
                With RS
                    Do While Not .EOF
                        ' In the grouped modes BeginDate and EndDate are not among the inserted
                        ' columns, so these reads take whatever the columns hold by default.
                        pID = .Field("IDWRPerson")
                        pBD = .Field("BeginDate")
                        pED = .Field("EndDate")
                        ' A fresh parameter set is used for each call, so the Calendar flag of the
                        ' second call cannot leak into the first. The first call's WorkDays,
                        ' HoliDays and HourCount become TDays, THolidays and THours.
                        pP = mSAFConnect.Parent.newISAFParams
                        SAFServFunctions.ParamsValue(pP, "BeginDate") = pBD
                        SAFServFunctions.ParamsValue(pP, "EndDate") = pED
                        Call RSH.Execute("WorkdayCount", pP)
                        fWDays = CDec(SAFServFunctions.ParamsValue(pP, "WorkDays"))
                        fHDays = CInt(SAFServFunctions.ParamsValue(pP, "HoliDays"))
                        fHours = CDec(SAFServFunctions.ParamsValue(pP, "HourCount"))
                        pP = Nothing
                        ' Second count with Calendar = True. Its results go to CDays, CHolidays
                        ' and CHours. dd1, no longer needed as a loop counter, holds the holiday
                        ' count.
                        pP = mSAFConnect.Parent.newISAFParams
                        SAFServFunctions.ParamsValue(pP, "BeginDate") = pBD
                        SAFServFunctions.ParamsValue(pP, "EndDate") = pED
                        SAFServFunctions.ParamsValue(pP, "Calendar") = True
                        Call RSH.Execute("WorkdayCount", pP)
                        fd2 = CDec(SAFServFunctions.ParamsValue(pP, "WorkDays"))
                        dd1 = CInt(SAFServFunctions.ParamsValue(pP, "HoliDays"))
                        fd1 = CDec(SAFServFunctions.ParamsValue(pP, "HourCount"))
                        pP = Nothing
                        ' All report rows of the same person and exact period get the same counts.
                        ' Since the loop reads distinct combinations, each group of rows is
                        ' updated once.
                        Call mSAFConnect.ExecuteSQL("update WPReportRow" & vbCrLf & _
                                                    "set TDays=" & SAFServFunctions.SQLDouble(fWDays) & ", THolidays=" & SAFServFunctions.SQLDouble(fHDays) & ", THours=" & SAFServFunctions.SQLDouble(fHours) & _
                                                      vbCrLf & "   , CDays=" & SAFServFunctions.SQLDouble(fd2) & ", CHolidays=" & SAFServFunctions.SQLDouble(dd1) & ", CHours=" & SAFServFunctions.SQLDouble(fd1) & vbCrLf & _
                                                    "where IDWPReport=" & RepID & " and IDWRPerson=" & pID & " and BeginDate=" & SAFServFunctions.SQLDate(pBD, , True) & _
                                                            " and EndDate=" & SAFServFunctions.SQLDate(pED, , True), SQLExecuteEnum.SAFexImm)
                        .NextRec()
                    Loop
                End With
                RS = Nothing
                If Not CB Is Nothing AndAlso Not CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing) Then GoTo CAN
                ' Switches the currency-dependent fields of this report's rows using the caller's
                ' parameters. A False result is treated as a failure and shows the error message.
                If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "WPReportRow", pParams, "IDWPReport=" & RepID) Then GoTo EXX

                ' The report ID is returned through the parameters so the caller can open or
                ' refresh the generated report.
                SAFServFunctions.ParamsValue(pParams, "ReturnID") = RepID
                ' Sets the class name the connection uses for admin logging to the row table.
                mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFCnAdmLogClass) = "WPReportRow"
                pOK = True
                MakeReport = True
        End Select

' Both the success path (falling out of Select Case) and every error jump arrive here. Resume Next
' keeps the cleanup from raising. The error message appears only when pOK is False, and the
' progress display is then stopped.
EXX:    On Error Resume Next
        RS = Nothing
        If Not CB Is Nothing Then
            Call CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)
            If pOK = False Then Call CB.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation)
            Call CB.Notify(1001, enuSAFNotifies.SAFglStop, , Nothing)
        End If
        Exit Function

' A refused Notify leads here. MakeReport is still False, and "Cancelled" tells the caller that
' the run stopped on request, not because of an error.
CAN:    SAFServFunctions.ParamsValue(pParams, "Cancelled") = True
        Exit Function
    End Function

    ''' <summary>
    ''' Normalises a comma-separated ID text into a list of integers for SQL IN clauses. Blank
    ''' pieces are skipped, and each piece is parsed with invariant culture and written back. For
    ''' example " 007, ,12" becomes "7,12". A non-numeric piece throws, which MakeReport's error
    ''' handler catches. Callers use it only on fields whose trimmed text is not blank.
    ''' </summary>
    Private Function IDList(ByVal pValue As Object) As String
        Dim parts As New List(Of String)
        For Each s As String In CStr(pValue).Split(","c)
            If Trim(s) <> "" Then parts.Add(Long.Parse(Trim(s), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Returns Nothing and does nothing else; Execute routes "AfterUpdate" here instead of to
    ''' mData.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        AfterUpdate = Nothing

    End Function
    ''' <summary>
    ''' The "Update_View" branch is empty, so every action is forwarded to mData's UpdateTableStruc.
    ''' The function's own return value is Nothing.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then

        End If
        Call mData.Execute("UpdateTableStruc", pParams)
    End Function

    ''' <summary>
    ''' Sets the voucher type to bank outgo and runs CreateVoucher with the same parameters. m is
    ''' never assigned, so the return value is Nothing in every case. The outcome is visible only
    ''' through messages and the data written.
    ''' </summary>
    Public Function CreateBankOutgo(ByRef pParams As ISAFParams) As Object
        Dim m As Object

        SAFServFunctions.ParamsValue(pParams, "VTypeName") = "VDBankOut"
        Call CreateVoucher(pParams)
        CreateBankOutgo = m

    End Function
    ''' <summary>
    ''' Cash counterpart of CreateBankOutgo: sets "VDCashOut" and delegates, also returning Nothing.
    ''' </summary>
    Public Function CreateCashOutgo(ByRef pParams As ISAFParams) As Object
        Dim m As Object

        SAFServFunctions.ParamsValue(pParams, "VTypeName") = "VDCashOut"
        Call CreateVoucher(pParams)
        CreateCashOutgo = m

    End Function
    ''' <summary>
    ''' Turns the not-yet-vouchered rows of a report into outgoing bank or cash vouchers. It checks
    ''' the report, asks for the account, aggregation mode, date and texts, then creates one header
    ''' per currency, partner and date group with summed voucher rows. Each document row and its
    ''' related document rows are linked to their voucher row, and the headers are then finalised.
    ''' Headers are first written with a random far-future DocDate marker, so the finalising loop
    ''' and the rollback at EX can find exactly this run's documents.
    ''' </summary>
    Public Function CreateVoucher(ByRef Params As ISAFParams) As Object
        Dim IDUser, IDDocType, IDDocSeries As Integer
        Dim VTypeName, VGRDocType, SQL, SQL1, DocState, DocName As String
        Dim Currency1() As String
        Dim Currency2() As Integer
        Dim CB As ISAFCallback
        Dim RS, RS1, RS2 As ISAFObject
        Dim pP2 As ISAFParams
        Dim FULL_PERIOD As Date
        Dim I, J As Integer
        Dim ok As Boolean

        ' Every error, and every validation failure that jumps to EX, ends in the rollback block
        ' because ok stays False.
        On Error GoTo EX
        CreateVoucher = Nothing

        If Params.Exists("CallBack") Then CB = SAFServFunctions.ParamsValue(Params, "CallBack")
        If Not CB Is Nothing Then Call CB.Notify(1001, enuSAFNotifies.SAFglAll, , 8)

        ' Builds a marker day number: "9" followed by a five-digit random number from 1 to 99999.
        ' For example, Rnd() = 0.5 gives Int(49999.5 + 1) = 50000, and the text "950000" becomes
        ' 950000. Read as an OLE date, that day lies thousands of years after any real document
        ' date, so headers dated with it are distinguishable.
        Randomize()
        Dim SysDate As Integer
        SysDate = "9" & Format(Int((99999 * Rnd()) + 1), "00000")
        ' Current user ID, used for user options and written into IDSAFUser of each header.
        J = mSAFConnect.UserID
        VGRDocType = Trim(SAFServFunctions.ParamsValue(Params, "VTypeName"))

        Dim bMultilineCC As Boolean
        ' When this user option is on, voucher rows keep the project, department, store and
        ' register dimensions of the source rows instead of summing across them.
        bMultilineCC = mSAFConnect.GetUserOption(J, "VDVoucher", "RowsFromSourceDoc")
        Dim bPartialOut As Boolean
        ' With partial payouts enabled, the report must contain rows of WDPayout documents.
        ' Otherwise holdback or payout document rows are enough.
        bPartialOut = mSAFConnect.GetUserOption(0, "Wages", "PartialPayout")

        ' Only the two outgo types are accepted. Any other VTypeName returns Nothing at once,
        ' before any check or callback message.
        If VGRDocType = "VDCashOut" Then
            VTypeName = "VDCash"
        ElseIf VGRDocType = "VDBankOut" Then
            VTypeName = "VDBank"
        Else
            Exit Function
        End If
        ' Option key used for partner and aggregation settings, for example "WDPayout.VDBankOut".
        DocName = "WDPayout." & VTypeName & "Out"
        Dim CurMode As String
        CurMode = ""
        ' Only the first character of CurrencyMode is kept. "R" later selects the reference
        ' currency for the headers, and anything else, including an empty value, selects the base
        ' currency.
        RS = mSAFConnect.Parent.InitObject("SELECT CurrencyMode FROM WPReport WHERE ID=" & SAFServFunctions.ParamsValue(Params, "ID", "1"), , , , SAFRecordSetType.SAFDataFastForward)
        If Not RS.EOF Then CurMode = Left(RS.Field("CurrencyMode"), 1)

        RS = Nothing
        If bPartialOut Then
            RS = mSAFConnect.Parent.InitObject("SELECT COUNT(R.ID) AS C" & vbCrLf & "FROM WPReportRow R INNER JOIN WDocumentRow DR ON DR.ID=R.IDWDocumentRow" & vbCrLf & vbTab & "INNER JOIN WDPayout D ON D.ID=DR.IDWDocument" & vbCrLf & "WHERE R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1"), , , , SAFRecordSetType.SAFDataFastForward)
            ' Without payout rows the user is told the report type must be payout. MsgBox is
            ' called here without a Nothing check on the callback; both that error and the GoTo
            ' end at EX.
            If CInt(RS.Field("c")) = 0 Then CB.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_TypeMustBePayout", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation) : GoTo EX
            RS = Nothing
        Else
            RS = mSAFConnect.Parent.InitObject("SELECT COUNT(R.ID) AS C" & vbCrLf & "FROM WPReportRow R INNER JOIN WDocumentRow DR ON DR.ID=R.IDWDocumentRow" & vbCrLf & vbTab & "INNER JOIN WDocument D ON D.ID=DR.IDWDocument" & vbCrLf & "WHERE R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & vbCrLf & vbTab & "AND D.DocName IN('WDHoldback','WDPayout')", , , , SAFRecordSetType.SAFDataFastForward)
            If CInt(RS.Field("c")) = 0 Then CB.MsgBox(1001, mSAFConnect.Parent.Translate("Err_NoPayouts", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation) : GoTo EX
            RS = Nothing
        End If

        If Not CB Is Nothing Then Call CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)

        ' Refuses the whole run if any report row is already linked to a voucher row, so a report
        ' is vouchered all at once or not at all.
        RS = mSAFConnect.Parent.InitObject("SELECT COUNT(DR.ID) AS C" & vbCrLf & _
                "FROM WPReportRow R INNER JOIN WDocumentRow DR ON DR.ID=R.IDWDocumentRow" & vbCrLf & _
                "WHERE NOT (DR.IDVDVoucherRow IS NULL) AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1"), , , , SAFRecordSetType.SAFDataFastForward)
        If CInt(RS.Field("c")) <> 0 Then CB.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_VoucherExists", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation) : GoTo EX
        RS = Nothing

        If Not CB Is Nothing Then Call CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)

        ' Document type and series come from the user's options for the chosen outgo type. A zero
        ' value for either aborts with a translated message that names the type.
        IDDocType = mSAFConnect.GetUserOption(J, VGRDocType, "GRDocType")
        IDDocSeries = mSAFConnect.GetUserOption(J, VGRDocType, "GRDocSeries")
        If IDDocType = 0 Then
            If Not CB Is Nothing Then _
                CB.MsgBox(1001, mSAFConnect.Parent.Translate(VGRDocType, SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation)
            GoTo EX
        ElseIf IDDocSeries = 0 Then
            If Not CB Is Nothing Then _
                CB.MsgBox(1001, mSAFConnect.Parent.Translate(VGRDocType, SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation)
            GoTo EX
        End If

        If Not CB Is Nothing Then Call CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)

        Dim GRCompanyID, IDPartner As Integer
        Dim PartnerName, PartnerAddr, RefNo, Country, AccountName As String
        Dim PayBalCode, PayCost, InfoID As String

        ' The owner company is read from the global options. The partner defaults to the
        ' per-document option and falls back to the owner when that option is 0.
        GRCompanyID = mSAFConnect.GetOption(0, "Owner", "GRCompany")
        IDPartner = mSAFConnect.GetUserOption(0, DocName, "GRCompany")
        If IDPartner = 0 Then IDPartner = GRCompanyID

        DocState = ""
        InfoID = ""
        AccountName = ""
        SQL = ""
        ' Archived cash desks or bank accounts (RECORD_STATE 'A') are excluded unless the user may
        ' see archive registers. The same SQL string is appended to both queries below.
        If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "ShowArchiveRegisters")) Then
            SQL = " AND RECORD_STATE<>'A'"
        End If
        ' Option Compare Text makes this comparison case-insensitive, so VTypeName "VDCash"
        ' matches "VDCASH".
        If VTypeName = "VDCASH" Then
            DocState = ""
            InfoID = "VRCashDesk"
            RS = mSAFConnect.Parent.InitObject("SELECT * FROM VRCashDesk WHERE 1=1" & SQL, , , , SAFRecordSetType.SAFDataFastForward)
        ElseIf VTypeName = "VDBANK" Then
            ' Bank vouchers get DocState "H" unless the EmptyDocState option is non-zero, in which
            ' case the state is empty. Cash vouchers always start with an empty state.
            If CInt(mSAFConnect.GetUserOption(J, "WDPayout.VDBankOut", "EmptyDocState")) = 0 Then
                DocState = "H"
            Else
                DocState = ""
            End If
            InfoID = "GRBankAccount"
            ' Bank accounts of the owner company are aliased so Name reads as Code, letting the
            ' cash and bank branches share the same field names. Default accounts sort first.
            RS = mSAFConnect.Parent.InitObject("SELECT ID, Name AS Code, ReferenceNo" & vbCrLf & _
                "FROM GRBankAccount" & vbCrLf & _
                "WHERE IDGRCompany=" & GRCompanyID & SQL & vbCrLf & _
                "ORDER BY ABS(IsDefault) DESC")
        End If
        ' No cash desk or bank account means nothing can be paid from, so the run stops with the
        ' matching message.
        If RS.EOF Then
            If Not CB Is Nothing Then
                If VTypeName = "VDBank" Then
                    CB.MsgBox(1001, mSAFConnect.Parent.Translate("Err_BankMissing", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation)
                Else
                    CB.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CashMissing", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation)
                End If
            End If
            GoTo EX
        Else
            IDUser = RS.Field("ID")
        End If

        ReDim Currency1(RS.Count - 1)
        ReDim Currency2(RS.Count - 1)
        IDUser = 0

        ' The preselected account comes from the user option. If its ID is found in the loop,
        ' AccountName becomes its code and is offered as the default choice.
        IDUser = mSAFConnect.GetUserOption(J, VGRDocType, InfoID)
        While Not RS.EOF()
            If IDUser = CInt(RS.Field("ID")) Then
                AccountName = RS.Field("Code")
            End If
            Currency1(I) = RS.Field("Code")
            Currency2(I) = RS.Field("ID")
            I = I + 1
            RS.NextRec()
        End While
        RS = Nothing

        Dim SourceDocNo, Explanation As String
        Dim _ARegister, PartnerPrefix, OutPartnerPrefix As String
        OutPartnerPrefix = ""
        Explanation = "" : SourceDocNo = ""
        Dim _DocDate As Date
        _DocDate = #12/30/1899#
        Dim Info As String

        Country = ""
        PayBalCode = ""
        PayCost = ""

        ' Aggregation mode from the option, "GRCompany" when unset. The code also handles
        ' "EREmployee" and "Owner", which both fall into the fixed-partner branch.
        _ARegister = mSAFConnect.GetUserOption(J, DocName, "AggregateDoc", "GRCompany")
        Dim pP As ISAFParams
        pP = mSAFConnect.Parent.newISAFParams

        ' The input dialog is shown only when a callback exists. Without it, the option defaults
        ' are used: the preselected account, no source document number, no explanation, and the
        ' zero date meaning "use document dates".
        If Not CB Is Nothing Then
            SAFServFunctions.ParamsValue(pP, "AggregateDoc") = New Object() {"GRCompany", "EREmployee", "Owner"}
            SAFServFunctions.ParamsValue(pP, "AggregateDoc", "DefaultValue") = _ARegister
            SAFServFunctions.ParamsValue(pP, "AggregateDoc", "Translate") = True
            SAFServFunctions.ParamsValue(pP, InfoID) = Currency1
            SAFServFunctions.ParamsValue(pP, InfoID, "DefaultValue") = AccountName
            SAFServFunctions.ParamsValue(pP, InfoID, "MinValue") = AccountName
            SAFServFunctions.ParamsValue(pP, "SourceDocNo") = ""
            SAFServFunctions.ParamsValue(pP, "SourceDocNo", "DefaultValue") = ""
            SAFServFunctions.ParamsValue(pP, "DocDateValue") = ""
            SAFServFunctions.ParamsValue(pP, "DocDateValue", "DateFormat") = True
            SAFServFunctions.ParamsValue(pP, "DocDateValue", "DefaultValue") = ""
            SAFServFunctions.ParamsValue(pP, "Explanation") = ""
            SAFServFunctions.ParamsValue(pP, "Explanation", "DefaultValue") = ""
            ' Cancelling the dialog ends at EX before any voucher exists, so the rollback
            ' statements find nothing.
            If CB.InputBox(1001, pP) Then
                _ARegister = SAFServFunctions.ParamsValue(pP, "AggregateDoc")
                AccountName = SAFServFunctions.ParamsValue(pP, InfoID)
                SourceDocNo = SAFServFunctions.ParamsValue(pP, "SourceDocNo")
                ' The dialog date is taken only if it parses as a date. Otherwise _DocDate stays
                ' at the zero date and each voucher takes its date from its source documents.
                If IsDate(SAFServFunctions.ParamsValue(pP, "DocDateValue")) Then _DocDate = SAFServFunctions.ParamsValue(pP, "DocDateValue")
                Explanation = Trim(SAFServFunctions.ParamsValue(pP, "Explanation"))
                ' Maps the chosen code back to its ID. If no code matches, IDUser keeps the
                ' preselected value from the user option.
                For I = 0 To UBound(Currency1)
                    If Currency1(I) = AccountName Then
                        IDUser = Currency2(I)
                        Exit For
                    End If
                Next I
            Else
                GoTo EX
            End If
        End If 'Vali info kliendi kohta
        If Not CB Is Nothing Then Call CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)
        ' In company aggregation the partner columns come from each row's own company (alias C),
        ' and headers are grouped per company. Every report row must therefore carry a company, or
        ' the run stops.
        If _ARegister = "GRCompany" Then
            PartnerPrefix = ", C.ID AS IDPartner, C.Name AS PartnerName, C.LocationAddr AS PartnerAddr, C.ReferenceNo, C.Country, C.PaymentBalanceCode, C.PaymentCost"
            OutPartnerPrefix = ", C.ID, C.Name, C.LocationAddr, C.ReferenceNo, C.Country, C.PaymentBalanceCode, C.PaymentCost"
            Info = "X.IDGRCompany=C.ID"
            RS = mSAFConnect.Parent.InitObject("SELECT COUNT(DR.ID) AS C" & vbCrLf & _
                "FROM WPReportRow R INNER JOIN WDocumentRow DR ON DR.ID=R.IDWDocumentRow" & vbCrLf & _
                "WHERE DR.IDGRCompany IS NULL AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1"), , , , SAFRecordSetType.SAFDataFastForward)
            If CInt(RS.Field("c")) <> 0 Then
                CB.MsgBox(1001, mSAFConnect.Parent.Translate("Err_DocCompanyMissing", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation) : GoTo EX
            End If
            RS = Nothing
        Else
            ' For "Owner" and "EREmployee", one fixed company is the partner of every header. Its
            ' values are written into the SELECT as literals, with single quotes doubled. A
            ' missing company record ends at EX without a message.
            If _ARegister = "Owner" Then IDPartner = GRCompanyID
            Info = "X.IDGRCompany=" & IDPartner
            If _ARegister = "Owner" Then
                RS = mSAFConnect.Parent.InitObject("SELECT Name, LocationAddr, ReferenceNo, Country, PaymentBalanceCode, PaymentCost FROM GRCompany WHERE ID=" & GRCompanyID, , , , SAFRecordSetType.SAFDataFastForward)
            Else
                RS = mSAFConnect.Parent.InitObject("SELECT Name, LocationAddr, ReferenceNo, Country, PaymentBalanceCode, PaymentCost FROM GRCompany WHERE ID=" & IDPartner, , , , SAFRecordSetType.SAFDataFastForward)
            End If
            If RS.EOF Then GoTo EX
            PartnerName = RS.Field("Name")
            PartnerAddr = RS.Field("LocationAddr")
            RefNo = RS.Field("ReferenceNo")
            Country = RS.Field("Country")
            PayBalCode = RS.Field("PaymentBalanceCode")
            PayCost = RS.Field("PaymentCost")
            RS = Nothing
            PartnerPrefix = ", " & IDPartner & " as IDPartner, '" & Replace(PartnerName, "'", "''") & "' as PartnerName, '" & Replace(PartnerAddr, "'", "''") & "' as PartnerAddr" & _
                ", '" & Replace(RefNo, "'", "''") & "' as ReferenceNo, '" & Replace(Country, "'", "''") & "' as Country, '" & Replace(PayBalCode, "'", "''") & "' as PaymentBalanceCode, '" & Replace(PayCost, "'", "''") & "' as PaymentCost"
        End If

        Dim VRfld, VRfld1, IDfld As String
        VRfld1 = ""
        VRfld = ""
        IDfld = ""

        ' With multiline vouchers, IDfld adds the dimension columns to the SELECT and GROUP BY,
        ' VRfld1 adds them to the INSERT column list, and VRfld matches them back with NULL-safe
        ' equality when document rows are linked to their voucher row.
        If bMultilineCC Then
            IDfld = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore" & _
                ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5" & _
                ", R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
            VRfld1 = ", IDGRProject, IDGRDepartment, IDDRStore" & _
                ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5" & _
                ", IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            VRfld = " AND (R.IDGRProject=VR.IDGRProject OR (R.IDGRProject IS NULL AND VR.IDGRProject IS NULL))" & _
                vbCrLf & vbTab & "AND (R.IDGRDepartment=VR.IDGRDepartment OR (R.IDGRDepartment IS NULL AND VR.IDGRDepartment IS NULL))" & vbCrLf & _
                vbTab & "AND (R.IDDRStore=VR.IDDRStore OR (R.IDDRStore IS NULL AND VR.IDDRStore IS NULL))" & vbCrLf & _
                vbTab & "AND (R.IDGARegister1=VR.IDGARegister1 OR (R.IDGARegister1 IS NULL AND VR.IDGARegister1 IS NULL)) AND (R.IDGARegister2=VR.IDGARegister2 OR (R.IDGARegister2 IS NULL AND VR.IDGARegister2 IS NULL)) AND (R.IDGARegister3=VR.IDGARegister3 OR (R.IDGARegister3 IS NULL AND VR.IDGARegister3 IS NULL)) AND (R.IDGARegister4=VR.IDGARegister4 OR (R.IDGARegister4 IS NULL AND VR.IDGARegister4 IS NULL)) AND (R.IDGARegister5=VR.IDGARegister5 OR (R.IDGARegister5 IS NULL AND VR.IDGARegister5 IS NULL))" & vbCrLf & _
                vbTab & "AND (R.IDGBRegister1=VR.IDGBRegister1 OR (R.IDGBRegister1 IS NULL AND VR.IDGBRegister1 IS NULL)) AND (R.IDGBRegister2=VR.IDGBRegister2 OR (R.IDGBRegister2 IS NULL AND VR.IDGBRegister2 IS NULL)) AND (R.IDGBRegister3=VR.IDGBRegister3 OR (R.IDGBRegister3 IS NULL AND VR.IDGBRegister3 IS NULL)) AND (R.IDGBRegister4=VR.IDGBRegister4 OR (R.IDGBRegister4 IS NULL AND VR.IDGBRegister4 IS NULL)) AND (R.IDGBRegister5=VR.IDGBRegister5 OR (R.IDGBRegister5 IS NULL AND VR.IDGBRegister5 IS NULL))"
        End If
        ' Produces one row per currency, partner and (when no date was chosen) effective date;
        ' each row becomes one voucher header. The effective date is PayoutDate, or DocDate when
        ' the payout date is the zero date. Example: two payout documents with different payout
        ' dates give two headers. The partner's bank account and payer name are the top match by
        ' IsDefault, ShowInReport and ID.
        SQL1 = "select D.IDGRCurrency" & vbCrLf & _
                "   , " & If(_DocDate = #12/30/1899#, "case when D.PayoutDate=cast('1899-12-30T00:00:00' as datetime) then D.DocDate else D.PayoutDate end as DocDate, D.PayoutDate", SAFServFunctions.SQLDate(_DocDate, False, True) & " as DocDate, " & SAFServFunctions.SQLDate(_DocDate, False, True) & " as PayoutDate") & vbCrLf & _
                "   , sum(R.Amount) as Amount" & vbCrLf & _
                "   , (select top 1 X.ID from GRBankAccount X with (nolock)" & vbCrLf & _
                "       where " & Info & vbCrLf & _
                "       order by X.IsDefault desc, X.ShowInReport desc, X.ID) as IDPartnerBAcc" & vbCrLf & _
                "   , (select top 1 X.PayerName from GRBankAccount X with (nolock)" & vbCrLf & _
                "       where " & Info & vbCrLf & _
                "       order by X.IsDefault desc, X.ShowInReport desc, X.ID) as PayerName" & vbCrLf & _
                PartnerPrefix & vbCrLf & _
                "from WPReportRow R with (nolock)" & vbCrLf & _
                "   inner join WDocumentRow DR with (nolock) on DR.ID=R.IDWDocumentRow" & vbCrLf & _
                "   inner join WDocument D on D.ID=DR.IDWDocument" & vbCrLf & _
                "   left join WRPerson P with (nolock) on P.ID=R.IDWRPerson" & vbCrLf & _
                "   left join GRCompany C with (nolock) on C.ID=DR.IDGRCompany" & vbCrLf & _
                "where DR.IDVDVoucherRow is null and R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & vbCrLf & _
                "group by D.IDGRCurrency" & OutPartnerPrefix & vbCrLf & If(_DocDate = #12/30/1899#, ", case when D.PayoutDate=cast('1899-12-30T00:00:00' as datetime) then D.DocDate else D.PayoutDate end, D.PayoutDate", "")
        ' Lists only rows not yet linked to a voucher row, so an empty result means there is
        ' nothing left to pay.
        RS = mSAFConnect.Parent.InitObject(SQL1, , , , SAFRecordSetType.SAFDataFastForward)
        If RS.EOF Then CB.MsgBox(1001, mSAFConnect.Parent.Translate("Err_NoPayouts", SAFLanguageEnum.SAFdfRES, SAFLanguageEnum.SAFLNG), SAFMsgBoxStyle.SAFmsbExclamation) : GoTo EX

        ' Opens an empty updatable set with the condition 0=1; it is used only to add new headers.
        RS2 = mSAFConnect.Parent.InitObject(VTypeName, , "0=1", , SAFRecordSetType.SAFDataUpdatable)
        With RS2
            ' Logging is switched off while the headers are created in bulk and switched on again
            ' after the loop.
            Call .Execute("DisableLogging")
            While Not RS.EOF
                ' FULL_PERIOD is this group's effective date. The voucher-row statements below use
                ' it to pick the document rows that belong to this header.
                FULL_PERIOD = RS("DocDate")
                .AddNew()

                ' The header is saved with the random marker date. Its real date is set in the
                ' finalising loop, which finds this run's headers by that marker.
                .Field("DocDate") = Date.FromOADate(SysDate)
                .Field("IDEREmployee") = SAFServFunctions.GetEmployeeID(mSAFConnect)
                .Field("IDSAFUser") = J
                .Field("IDGRDocType") = IDDocType
                .Field("IDGRDocSeries") = IDDocSeries
                .Field("IsOutgo") = True
                .Field("DocState") = DocState
                .Field("DocName") = VTypeName
                .Field("ReferenceNo") = RS.Field("ReferenceNo")
                .Field("SourceDocNo") = SourceDocNo
                .Field("Explanation") = Explanation
                ' DealDate is the user's date when given, otherwise the group's payout date, or
                ' the document date when the payout date is empty.
                If _DocDate = #12/30/1899# Then
                    If CDate(RS.Field("PayoutDate")) = #12/30/1899# Then
                        .Field("DealDate") = FULL_PERIOD
                    Else
                        .Field("DealDate") = RS.Field("PayoutDate")
                    End If
                Else
                    .Field("DealDate") = _DocDate
                End If
                ' Cash vouchers point at the cash desk. Bank vouchers point at the owner's bank
                ' account and also copy the partner's country and payment codes.
                If InfoID = "VRCashDesk" Then
                    .Field("IDVRCashDesk") = IDUser
                Else
                    .Field("IDOwnerBAcc") = IDUser
                    .Field("Country") = RS.Field("Country")
                    .Field("PaymentBalanceCode") = RS.Field("PaymentBalanceCode")
                    .Field("PaymentCost") = RS.Field("PaymentCost")

                End If

                If CurMode = "R" Then
                    .Field("IDGRCurrency") = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency"))
                Else
                    .Field("IDGRCurrency") = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency"))
                End If
                .Field("IDPartner") = RS.Field("IDPartner")
                ' The partner bank account is set only when the subquery found one with a non-zero
                ' ID.
                If CInt(RS.Field("IDPartnerBAcc")) <> 0 Then .Field("IDPartnerBAcc") = RS.Field("IDPartnerBAcc")

                ' A payer name stored on the partner's bank account replaces the partner name on
                ' the voucher.
                If CStr(RS.Field("PayerName")) = "" Then
                    .Field("PartnerName") = RS.Field("PartnerName")
                Else
                    .Field("PartnerName") = RS.Field("PayerName")
                End If
                .Field("PartnerAddr") = RS.Field("PartnerAddr")
                ' After Update the new header ID is available through .Field("ID") and is used as
                ' both IDVDVoucher and IDSourceDoc of its rows.
                .Update()

                ' Employee aggregation: one voucher row per employee, article and account (plus
                ' dimensions when multiline), summing AmountBase. Article and account fall back to
                ' the holdback's values when the document row has none. The date condition limits
                ' the rows to this header's date group when no dialog date was given.
                If _ARegister = "EREmployee" Then
                    Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IsOutgo, IDGRCurrency" & vbCrLf & _
                        vbTab & ", IDGRCompany, IDWorker, IDGRArticle, IDBRAccount" & vbCrLf & _
                        vbTab & ", DocAmount, Amount" & VRfld1 & ")" & vbCrLf & _
                        "SELECT " & .Field("ID") & ", " & .Field("ID") & ", 1, " & RS.Field("IDGRCurrency") & vbCrLf & _
                        vbTab & ", " & RS.Field("IDPartner") & ", P.IDEREmployee, isnull(DR.IDGRArticle,H.IDGRArticle), isnull(DR.IDBRAccount,H.IDBRAccount)" & vbCrLf & _
                            vbTab & ", SUM(R.AmountBase), SUM(R.AmountBase)" & IDfld & vbCrLf & _
                        "FROM WPReportRow R INNER JOIN WDocumentRow DR ON DR.ID=R.IDWDocumentRow" & vbCrLf & vbTab & _
                        "INNER JOIN WDocument D ON D.ID=DR.IDWDocument" & vbCrLf & vbTab & _
                        "LEFT JOIN WRPayHoldback H ON H.ID=DR.IDWRPayHoldback" & vbCrLf & vbTab & _
                        "LEFT JOIN WRPerson P ON P.ID=DR.IDWRPerson" & vbCrLf & _
                        "WHERE DR.IDVDVoucherRow IS NULL AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & _
                        If(_DocDate = #12/30/1899#, If(CDate(RS.Field("PayoutDate")) = #12/30/1899#, " AND D.DocDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False), " AND D.PayoutDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False)), "") & vbCrLf & _
                        "GROUP BY P.IDEREmployee, isnull(DR.IDGRArticle,H.IDGRArticle), isnull(DR.IDBRAccount,H.IDBRAccount)" & IDfld, SQLExecuteEnum.SAFexImm)

                    ' Links each document row to the voucher row it was summed into, matching
                    ' worker, account, article and dimensions with the same holdback fallbacks.
                    ' The comma join with WRPayHoldback requires H.ID = DR.IDWRPayHoldback, so
                    ' only rows that have a holdback are linked by this statement.
                    Call mSAFConnect.ExecuteSQL("UPDATE DR" & vbCrLf & _
                        "SET IDVDVoucherRow=VR.ID, SentTS=NULL" & vbCrLf & _
                        "from WPReportRow R, WDocumentRow DR, VDVoucherRow VR, WDocument D, WRPayHoldback H" & vbCrLf & _
                        "WHERE DR.ID=R.IDWDocumentRow AND D.ID=DR.IDWDocument AND DR.IDVDVoucherRow IS NULL" & vbCrLf & _
                        vbTab & "AND H.ID=DR.IDWRPayHoldback AND VR.IDVDVoucher=" & .Field("ID") & _
                        If(_DocDate = #12/30/1899#, If(CDate(RS.Field("PayoutDate")) = #12/30/1899#, " AND D.DocDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False), " AND D.PayoutDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False)), "") & vbCrLf & _
                        vbTab & "AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & vbCrLf & _
                        vbTab & "AND (VR.IDWorker IS NULL OR EXISTS(SELECT * FROM WRPerson X WHERE VR.IDWorker=X.IDEREmployee AND X.ID=DR.IDWRPerson))" & vbCrLf & _
                        vbTab & "AND (VR.IDBRAccount=DR.IDBRAccount OR (DR.IDBRAccount IS NULL AND (H.IDBRAccount=VR.IDBRAccount OR H.IDBRAccount IS NULL)))" & vbCrLf & _
                        vbTab & "AND (VR.IDGRArticle=DR.IDGRArticle OR (DR.IDGRArticle IS NULL AND (H.IDGRArticle=VR.IDGRArticle OR H.IDGRArticle IS NULL)))" & VRfld, SQLExecuteEnum.SAFexImm)
                ElseIf _ARegister = "GRCompany" Then
                    ' Company aggregation: voucher rows are grouped per company, article and
                    ' account, and only rows whose company equals this header's partner are
                    ' summed, so each header gets its own company's rows.
                    Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IsOutgo, IDGRCurrency" & vbCrLf & _
                        vbTab & ", IDGRCompany, IDGRArticle, IDBRAccount" & vbCrLf & _
                        vbTab & ", DocAmount, Amount" & VRfld1 & ")" & vbCrLf & _
                        "SELECT " & .Field("ID") & ", " & .Field("ID") & ", 1, " & RS.Field("IDGRCurrency") & vbCrLf & _
                        vbTab & ", DR.IDGRCompany, isnull(DR.IDGRArticle,H.IDGRArticle), isnull(DR.IDBRAccount,H.IDBRAccount)" & vbCrLf & _
                            vbTab & ", SUM(R.AmountBase), SUM(R.AmountBase)" & IDfld & vbCrLf & _
                        "FROM WPReportRow R INNER JOIN WDocumentRow DR ON DR.ID=R.IDWDocumentRow" & vbCrLf & vbTab & _
                        "INNER JOIN WDocument D ON D.ID=DR.IDWDocument" & vbCrLf & vbTab & _
                        "LEFT JOIN WRPayHoldback H ON H.ID=DR.IDWRPayHoldback" & vbCrLf & _
                        "WHERE DR.IDVDVoucherRow IS NULL AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & vbCrLf & vbTab & _
                        "AND DR.IDGRCompany=" & RS.Field("IDPartner") & _
                        If(_DocDate = #12/30/1899#, If(CDate(RS.Field("PayoutDate")) = #12/30/1899#, " AND D.DocDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False), " AND D.PayoutDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False)), "") & vbCrLf & _
                        "GROUP BY DR.IDGRCompany, isnull(DR.IDGRArticle,H.IDGRArticle), isnull(DR.IDBRAccount,H.IDBRAccount)" & IDfld, SQLExecuteEnum.SAFexImm)

                    ' Links rows back by company, article and dimensions. As in the other link
                    ' statements, the join on WRPayHoldback limits it to rows with a holdback.
                    Call mSAFConnect.ExecuteSQL("UPDATE DR" & vbCrLf & _
                        "SET IDVDVoucherRow=VR.ID, SentTS=NULL" & vbCrLf & _
                        "from WPReportRow R, WDocumentRow DR, VDVoucherRow VR, WDocument D, WRPayHoldback H" & vbCrLf & _
                        "WHERE DR.ID=R.IDWDocumentRow AND D.ID=DR.IDWDocument AND DR.IDVDVoucherRow IS NULL" & vbCrLf & _
                        vbTab & "AND VR.IDVDVoucher=" & .Field("ID") & " AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & vbCrLf & _
                        vbTab & "AND H.ID=DR.IDWRPayHoldback AND VR.IDGRCompany=DR.IDGRCompany" & _
                        If(_DocDate = #12/30/1899#, If(CDate(RS.Field("PayoutDate")) = #12/30/1899#, " AND D.DocDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False), " AND D.PayoutDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False)), "") & vbCrLf & vbTab & _
                        "AND (VR.IDGRArticle=DR.IDGRArticle OR (DR.IDGRArticle IS NULL AND (H.IDGRArticle=VR.IDGRArticle OR H.IDGRArticle IS NULL)))" & VRfld, SQLExecuteEnum.SAFexImm)
                Else
                    ' Owner and other modes: the company column takes the header's IDPartner, and
                    ' rows are grouped only by article, account and dimensions.
                    Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IsOutgo, IDGRCurrency" & vbCrLf & _
                        vbTab & ", IDGRCompany, IDGRArticle, IDBRAccount" & vbCrLf & _
                        vbTab & ", DocAmount, Amount" & VRfld1 & ")" & vbCrLf & _
                        vbTab & "SELECT " & .Field("ID") & ", " & .Field("ID") & ", 1, " & RS.Field("IDGRCurrency") & vbCrLf & _
                        vbTab & ", " & .Field("IDPartner") & ", isnull(DR.IDGRArticle,H.IDGRArticle), isnull(DR.IDBRAccount,H.IDBRAccount)" & vbCrLf & _
                            vbTab & ", SUM(R.AmountBase), SUM(R.AmountBase)" & IDfld & vbCrLf & _
                        "FROM WPReportRow R INNER JOIN WDocumentRow DR ON DR.ID=R.IDWDocumentRow" & vbCrLf & vbTab & _
                        "INNER JOIN WDocument D ON D.ID=DR.IDWDocument" & vbCrLf & vbTab & _
                        "LEFT JOIN WRPayHoldback H ON H.ID=DR.IDWRPayHoldback" & vbCrLf & _
                        "WHERE DR.IDVDVoucherRow IS NULL AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & _
                        If(_DocDate = #12/30/1899#, If(CDate(RS.Field("PayoutDate")) = #12/30/1899#, " AND D.DocDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False), " AND D.PayoutDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False)), "") & vbCrLf & _
                        "GROUP BY isnull(DR.IDGRArticle,H.IDGRArticle), isnull(DR.IDBRAccount,H.IDBRAccount)" & IDfld, SQLExecuteEnum.SAFexImm)

                    ' Link-back for the fixed-partner mode matches article and dimensions within
                    ' this voucher and date group.
                    Call mSAFConnect.ExecuteSQL("UPDATE DR" & vbCrLf & _
                        "SET IDVDVoucherRow=VR.ID, SentTS=NULL" & vbCrLf & _
                        "from WPReportRow R, WDocumentRow DR, VDVoucherRow VR, WDocument D, WRPayHoldback H" & vbCrLf & _
                        "WHERE DR.ID=R.IDWDocumentRow AND D.ID=DR.IDWDocument AND DR.IDVDVoucherRow IS NULL" & vbCrLf & _
                        vbTab & "AND H.ID=DR.IDWRPayHoldback AND VR.IDVDVoucher=" & .Field("ID") & _
                        If(_DocDate = #12/30/1899#, If(CDate(RS.Field("PayoutDate")) = #12/30/1899#, " AND D.DocDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False), " AND D.PayoutDate=" & SAFServFunctions.SQLDate(FULL_PERIOD, False)), "") & vbCrLf & _
                        vbTab & "AND R.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & vbCrLf & _
                        vbTab & "AND (VR.IDGRArticle=DR.IDGRArticle OR (DR.IDGRArticle IS NULL AND (H.IDGRArticle=VR.IDGRArticle OR H.IDGRArticle IS NULL)))" & VRfld, SQLExecuteEnum.SAFexImm)
                End If
                ' Copies each new voucher link to the matching row of a related document found
                ' through GDocRel in either direction. A related row matches when person, holdback
                ' and every account, dimension and register agree, with NULLs counted equal; plain
                ' equality on IDWRPayHoldback means rows without a holdback never match. SentTS is
                ' cleared as on the source rows.
                SQL1 = "update R2" & vbCrLf & _
                    "set IDVDVoucherRow=R.IDVDVoucherRow, SentTS=NULL" & vbCrLf & _
                    "from WPReportRow PR with (nolock)" & vbCrLf & _
                    vbTab & "inner join WDocumentRow R with (nolock) on R.ID=PR.IDWDocumentRow" & vbCrLf & _
                    vbTab & "left join GDocRel REL1 on R.IDWDocument=REL1.IDPrevDoc" & vbCrLf & _
                    vbTab & "left join GDocRel REL2 on R.IDWDocument=REL2.IDNextDoc" & vbCrLf & _
                    vbTab & "left join WDocumentRow R2 on R2.IDWDocument=isnull(REL1.IDNextDoc,REL2.IDPrevDoc)" & vbCrLf & _
                    "where PR.IDWPReport=" & SAFServFunctions.ParamsValue(Params, "ID", "1") & vbCrLf & _
                    vbTab & "and R.IDVDVoucherRow is not null" & vbCrLf & _
                    vbTab & "and R.IDWRPerson=R2.IDWRPerson" & vbCrLf & _
                    vbTab & "and R.IDWRPayHoldback=R2.IDWRPayHoldback" & vbCrLf & _
                    vbTab & "and (R.IDWorker=R2.IDWorker or (R.IDWorker is null and R2.IDWorker is null))" & _
                        " and (R.IDGRDepartment=R2.IDGRDepartment or (R.IDGRDepartment is null and R2.IDGRDepartment is null))" & _
                        " and (R.IDGRProject=R2.IDGRProject or (R.IDGRProject is null and R2.IDGRProject is null))" & vbCrLf & _
                    vbTab & "and (R.IDGRArticle=R2.IDGRArticle or (R.IDGRArticle is null and R2.IDGRArticle is null))" & _
                        " and (R.IDGRCompany=R2.IDGRCompany or (R.IDGRCompany is null and R2.IDGRCompany is null))" & _
                        " and (R.IDDRStore=R2.IDDRStore or (R.IDDRStore is null and R2.IDDRStore is null))" & vbCrLf & _
                    vbTab & "and (R.IDBRAccount=R2.IDBRAccount or (R.IDBRAccount is null and R2.IDBRAccount is null))" & _
                        " and (R.IDInterimAccount=R2.IDInterimAccount or (R.IDInterimAccount is null and R2.IDInterimAccount is null))" & _
                        " and (R.IDExpenseAccount=R2.IDExpenseAccount or (R.IDExpenseAccount is null and R2.IDExpenseAccount is null))" & vbCrLf & _
                    vbTab & "and (R.IDWRIncome=R2.IDWRIncome or (R.IDWRIncome is null and R2.IDWRIncome is null))" & _
                        " and (R.IDWROECD=R2.IDWROECD or (R.IDWROECD is null and R2.IDWROECD is null))" & vbCrLf & _
                    vbTab & "and (R.IDGARegister1=R2.IDGARegister1 or (R.IDGARegister1 is null and R2.IDGARegister1 is null))" & _
                        " and (R.IDGARegister2=R2.IDGARegister2 or (R.IDGARegister2 is null and R2.IDGARegister2 is null))" & _
                        " and (R.IDGARegister3=R2.IDGARegister3 or (R.IDGARegister3 is null and R2.IDGARegister3 is null))" & _
                        " and (R.IDGARegister4=R2.IDGARegister4 or (R.IDGARegister4 is null and R2.IDGARegister4 is null))" & _
                        " and (R.IDGARegister5=R2.IDGARegister5 or (R.IDGARegister5 is null and R2.IDGARegister5 is null))" & vbCrLf & _
                    vbTab & "and (R.IDGBRegister1=R2.IDGBRegister1 or (R.IDGBRegister1 is null and R2.IDGBRegister1 is null))" & _
                        " and (R.IDGBRegister2=R2.IDGBRegister2 or (R.IDGBRegister2 is null and R2.IDGBRegister2 is null))" & _
                        " and (R.IDGBRegister3=R2.IDGBRegister3 or (R.IDGBRegister3 is null and R2.IDGBRegister3 is null))" & _
                        " and (R.IDGBRegister4=R2.IDGBRegister4 or (R.IDGBRegister4 is null and R2.IDGBRegister4 is null))" & _
                        " and (R.IDGBRegister5=R2.IDGBRegister5 or (R.IDGBRegister5 is null and R2.IDGBRegister5 is null))"
                Call mSAFConnect.ExecuteSQL(SQL1, SQLExecuteEnum.SAFexImm)
                RS.NextRec()
            End While
            ' Logging is switched back on once all headers and rows of this run exist.
            Call .Execute("EnableLogging") ' Aktiveerib logi

        End With
        RS = Nothing
        If Not CB Is Nothing Then
            CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)
            CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)
        End If
        ' Reloads exactly the headers carrying this run's marker date, so earlier vouchers are not
        ' touched by the finalising loop.
        RS2 = mSAFConnect.Parent.InitObject(VTypeName, , "DocDate=" & SAFServFunctions.SQLDate(SysDate), , SAFRecordSetType.SAFDataUpdatable)
        RS1 = mSAFConnect.Parent.NewObject("GDocument")
        With RS2
            While Not .EOF
                ' A blank explanation is filled from GDocument's GetExplanation, which receives a
                ' record set of the distinct document rows linked to this voucher and the outgo
                ' option name.
                If Trim(.Field("Explanation")) = "" Then
                    Explanation = ""
                    pP2 = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(pP2, "DocObj") = mSAFConnect.Parent.InitObject("SELECT DISTINCT WR.ID" & vbCrLf & _
                        "FROM VDVoucherRow R INNER JOIN WDocumentRow WR ON R.ID=WR.IDVDVoucherRow" & vbCrLf & _
                        "WHERE R.IDVDVoucher=" & .Field("ID"))
                    SAFServFunctions.ParamsValue(pP2, "OptionName") = "WDPayout." & VTypeName & "Out"
                    Explanation = RS1.Execute("GetExplanation", pP2)
                    .Field("Explanation") = Trim(Explanation)
                    pP2 = Nothing
                End If
                ' Replacing the marker with DealDate gives the voucher its real date. From this
                ' point the header no longer matches the rollback conditions at EX.
                .let_Field("DocDate", .Field("DealDate"))
                .Update()
                pP2 = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(pP2, "ID", "1") = .Field("ID")
                SAFServFunctions.ParamsValue(pP2, "IsCreated") = True
                ' AfterUpdate receives a fresh parameter set holding only the voucher ID; the
                ' IsCreated set built just before is replaced without being passed on.
                pP2 = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(pP2, "ID", "1") = .Field("ID")
                Call .Execute("AfterUpdate", pP2)
                ' A log entry is written only when GetAudit returns 8 for this voucher type.
                If mSAFConnect.GetAudit(0, "Document", VTypeName, , 8) = 8 Then
                    mSAFConnect.WriteLog(LogActionEnum.LogLogNew, VTypeName, .Field("ID"), VTypeName & " Added/Updated ID:" & .Field("ID") & vbCrLf & "From: WDocument")
                End If
                pP2 = Nothing
                .NextRec()
            End While
        End With
        If Not CB Is Nothing Then
            CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)
            CB.Notify(1001, enuSAFNotifies.SAFglPct, , Nothing)
        End If

        ' True is returned only after every header was finalised. ok lets the EX block skip the
        ' rollback.
        CreateVoucher = True
        ok = True

' Shared exit for success, validation stops and runtime errors. Resume Next keeps cleanup errors
' from escaping.
EX:
        On Error Resume Next
        If Not ok Then
            ' Rollback: document rows linked to voucher rows of headers still carrying the marker
            ' date are unlinked, those headers are removed from GDocument, and voucher rows left
            ' without a header are deleted. Headers that already received their real date are not
            ' matched and stay.
            Call mSAFConnect.ExecuteSQL("UPDATE WR" & vbCrLf & "SET IDVDVoucherRow=NULL" & vbCrLf & "from WDocumentRow WR, VDVoucherRow R, VDVoucher V" & vbCrLf & "WHERE V.DocDate=" & SAFServFunctions.SQLDate(SysDate) & " AND V.ID=R.IDVDVoucher AND R.ID=WR.IDVDVoucherRow")
            Call mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE DocDate=" & SAFServFunctions.SQLDate(SysDate))
            Call mSAFConnect.ExecuteSQL("DELETE FROM VDVoucherRow WHERE IDVDVoucher IS NULL", SQLExecuteEnum.SAFexImm)
        End If
        pP2 = Nothing
        RS1 = Nothing
        RS = Nothing
        pP = Nothing
        RS2 = Nothing
        ' ReturnID is set on every path, success or not, to the report ID from the parameters.
        SAFServFunctions.ParamsValue(Params, "ReturnID") = SAFServFunctions.ParamsValue(Params, "ID", "1")

        If Not CB Is Nothing Then
            CB.Notify(1001, enuSAFNotifies.SAFglPct)
            CB.Notify(1001, enuSAFNotifies.SAFglStop)
        End If

    End Function
    ''' <summary>
    ''' Re-runs the currency field switch on this report's rows with the caller's parameters. Errors
    ''' are suppressed and the return value is Nothing.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams) As Object
        On Error Resume Next
        Dim RepID As Integer
        RepID = SAFServFunctions.ParamsValue(pParams, "ID", "1")
        Call SAFServFunctions.SwitchCurFields(mSAFConnect, "WPReportRow", pParams, "IDWPReport = " & RepID)

    End Function
#End Region

    '··············································

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A call without parameters gets a new set, with pID stored as the "ID" value when it is
        ' non-zero, so the named methods can read the record ID the usual way.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes the Select Case comparison case-insensitive, so "makereport"
        ' also reaches MakeReport.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CreateBankOutgo"
                Return CreateBankOutgo(params)
            Case "CreateCashOutgo"
                Return CreateCashOutgo(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case "MakeReport"
                Return MakeReport(params)
        End Select
        ' Names not handled above fall through to the wrapped object, so its generic commands stay
        ' available.
        Return mData.Execute(name, params)
    End Function

    '··············································

    Private Sub InitFields()
        ' Defines the WPReport table structure on the wrapped object. The SAFConnect setter calls
        ' it once, when mData is created.
        Dim Fld As ISAFField
        With mData.Fields
            ' Clearing first means the field list holds exactly the fields added below.
            .Clear()
            Fld = .newField
            With Fld
                ' Auto-increment primary key. Reports and their rows refer to it through
                ' IDWPREPORT.
                .Name = "ID"
                .FType = SAFDataType.SAFdtLong
                .Attributes(ISAFFieldAttributeEnum.SAFfaAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFfaSystem) = True
                .IndexType = IndexTypeEnum.SAFixPrimary
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFdtInteger
                .Attributes(ISAFFieldAttributeEnum.SAFfaSystem) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "ACCOUNTBEGDATE"
                .FType = SAFDataType.SAFdtDate
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "ACCOUNTENDDATE"
                .FType = SAFDataType.SAFdtDate
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' The memo ID-list fields hold comma-separated IDs, which MakeReport turns into IN
                ' lists through IDList. A blank value disables that filter.
                .Name = "BRACCOUNTIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' When false or empty, MakeReport drops rows whose holdback has Type F, O or E.
                .Name = "COUNTCPAYACCOUNTS"
                .FType = SAFDataType.SAFdtBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' When false or empty, holdback and payout reports skip rows already linked to a
                ' voucher or sent.
                .Name = "COUNTPAIDPAYOUTS"
                .FType = SAFDataType.SAFdtBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "DOCBEGDATE"
                .FType = SAFDataType.SAFdtDate
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "DOCENDDATE"
                .FType = SAFDataType.SAFdtDate
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "DRSTOREIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "EREMPLOYEECATIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' Category name, matched exactly against EREmployeeCat.Category in MakeReport.
                .Name = "EREMPLOYEECTGR"
                .FType = SAFDataType.SAFdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFfaUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "EXPENSEACCOUNTIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GAREGISTER1IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GAREGISTER2IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GAREGISTER3IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GAREGISTER4IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GAREGISTER5IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GBREGISTER1IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GBREGISTER2IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GBREGISTER3IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GBREGISTER4IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GBREGISTER5IDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GRARTICLEIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GRCOMPANYIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GRDEPARTMENTIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "GRPROJECTIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "INTERIMACCOUNTIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' MakeReport recognises blank (detailed rows), "T", "L" and "TL".
                .Name = "ISGROUPING"
                .FType = SAFDataType.SAFdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFfaUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "PAYOUTBEGDATE"
                .FType = SAFDataType.SAFdtDate
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "PAYOUTENDDATE"
                .FType = SAFDataType.SAFdtDate
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' MakeReport recognises TL, NL, LT and LN; any other value falls back to sorting
                ' by person code.
                .Name = "SORT"
                .FType = SAFDataType.SAFdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFfaUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' Single letter checked against A, H and P; any other value reports account and
                ' holdback documents together.
                .Name = "TYPE"
                .FType = SAFDataType.SAFdtString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "WORKERIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "WRPAYACCOUNTCATIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "WRPAYACCOUNTIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "WRPAYHOLDBACKCATIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "WRPAYHOLDBACKIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "WRPERSONIDS"
                .FType = SAFDataType.SAFdtMemo
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' Read-only system field for the owning user; the SAFUSER link below resolves it.
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFdtLong
                .Attributes(ISAFFieldAttributeEnum.SAFfaSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFfaReadOnly) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFdtLong
                .Attributes(ISAFFieldAttributeEnum.SAFfaSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFfaReadOnly) = True
                .IndexType = IndexTypeEnum.SAFixIndex
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFdtLong
                .Attributes(ISAFFieldAttributeEnum.SAFfaSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFfaReadOnly) = True
                .IndexType = IndexTypeEnum.SAFixIndex
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' CreateVoucher reads only its first character, and "R" selects the reference
                ' currency for new vouchers.
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFdtString
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.SAFfaAllowNull) = True
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' Child link to the generated rows. Cascade delete removes a report's rows with
                ' the report, and the <?> in the query is filled from the report's ID.
                .Name = "WPREPORTROW"
                .FType = SAFDataType.SAFdtLink
                .LinkObject = "WPREPORTROW"
                .LinkAttributes = LinkAttributeEnum.SAFlaChildren Or LinkAttributeEnum.SAFlaCascadeDelete
                .LinkQuery = "IDWPREPORT=<?>"
                With .LinkProperty
                    .Name = "IDWPREPORT"
                    .Value = "ID"
                End With
            End With
            .Add(Fld)
            Fld = .newField
            With Fld
                ' Parent link from IDSAFUSER to the user record.
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFdtLink
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFlaParent
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(Fld)
        End With
        ' Base query of the wrapped object: every WPReport record.
        mData.Query = "SELECT * FROM WPREPORT"
    End Sub

    '··············································

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Type name reported to the framework for this object.
            Return "WPReport"
        End Get
    End Property

    ''' <summary>
    ''' Init and the navigation and record members below forward directly to mData, which holds the
    ''' records and the cursor.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' The OnUpdate hook runs first, then CheckIDFields on the wrapped data, and then the
        ' record is saved.
        OnUpdate()
        SAFServFunctions.CheckIDFields(mData)
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFfdForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Routes the let form through the Field setter so both forms share the dotted-name and
        ' object handling.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned by reference. A dotted name sets a field of
            ' a linked sub-object after deep update is enabled. Example: "WPREPORTROW.Amount"
            ' finds the dot at position 12, takes the sub-object from field "WPREPORTROW", and
            ' sets its "Amount". Plain names and values are set on mData directly.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFoaDeepUpdate, True)
                Dim I As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim SubObj As ISAFObject = mData.Field(Left(pIndex, I - 1))
                SubObj.Field(Mid(pIndex, I + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Some attributes are answered here instead of by mData: the ID index, the single child table
    ''' entry (table, key column, False), the stored error text, the copy and import flags (both
    ''' False) and the help context. All other attributes come from the wrapped object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim P As ISAFParams
            Dim V(,) As Object
            Select Case index
                Case ISAFObjectAttributeEnum.SAFoaIndexes
                    P = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(P, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(P, "Primary") = "ID"
                    Return P
                Case ISAFObjectAttributeEnum.SAFoaChildTables
                    ReDim V(0, 2)
                    V(0, 0) = "WPReportRow"
                    V(0, 1) = "IDWPREPORT"
                    V(0, 2) = False
                    Return V
                Case ISAFObjectAttributeEnum.SAFoaErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFoaCanCopy
                    Return False
                Case ISAFObjectAttributeEnum.SAFoaCanImport
                    Return False
                Case ISAFObjectAttributeEnum.SAFoaHelpContextID
                    Return 3126
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: object values are assigned by reference, and other
            ' values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The first assignment creates the wrapped object from the connection, makes this
            ' class its parent, and builds the field list. Later assignments only replace
            ' mSAFConnect; mData keeps the connection it was given first.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stores the parent object for the Parent getter.
            mParent = value
        End Set
    End Property

End Class
