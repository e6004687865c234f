Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class WDHoldback
    ''' <summary>
    ''' Recomputes the generated rows of one WDHoldback document from its net S or V rows. After the
    ''' confirmation and optional dialog it either hands the work to the stored procedure or grosses
    ''' up each person here by trial passes. Both routes finish with currency conversion,
    ''' AfterUpdate and logging. Results reach the caller through pParams (HoldbackOK, ReturnID,
    ''' TargetID) and through the callback; the function value itself is not assigned.
    ''' </summary>
    Public Function CreateBrutoAmounts(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        Dim IDPerson As Integer
        ' Running taxable base of the current row inside a pass: the gross less the minimum, then
        ' less related amounts and bracket widths. It is not reset per person or per pass.
        Dim AvailableTaxFreeAmount As Decimal
        ' Sum of AccountAmount booked for the T3 holdback in the payout month; any positive value
        ' zeroes the minimum.
        Dim lSalaryAmount As Decimal
        Dim DurationBegin As Decimal
        Dim DurationEnd As Decimal
        Dim HoldbackRate As Decimal
        Dim AccountRegisters As Boolean
        Dim HoldbackID As Integer
        Dim CreatePayoutRow As Boolean
        ' The T3 minimum as read, kept apart because MinAmount and MinAmountS are later capped or
        ' scaled; each T3 row in a pass restarts from it.
        Dim MAmount As Decimal
        Dim RowAmount As Decimal
        Dim NewAmount1 As Decimal
        Dim SarmuAmount1 As Decimal
        ' Month counter for the tax-free build-up, later reused as a count of holdbacks added to
        ' sHoldbackList.
        Dim z1 As Integer
        ' Index of the current pass into OldAmount and AvailableAmount; the array bound ends the
        ' pass loop.
        Dim UH As Integer
        Dim NewAmount As Decimal
        Dim wAmount As Decimal
        Dim OldAmount() As Decimal
        Dim lHoldbackDate As Date
        Dim lIDAccount As Integer
        Dim sHoldbackList As String
        Dim CreateAmountRow1 As Boolean
        Dim CreateAmountRow As Boolean
        Dim lHoldbackDateEnd As Date
        ' Message shown at the end; it stays empty on success or a quiet exit.
        Dim sErr As String = ""
        Dim str2 As String
        Dim sFieldName As String
        Dim IsCalculated As Boolean
        Dim sWhereStr As String
        Dim sPersonWhere As String
        Dim lIDDocument As Integer
        Dim SarmuAmount As Decimal
        ' Step of the fine adjustment, one cent.
        Dim CurRate As Decimal
        Dim NewBeginDate As Date
        Dim objWRPayHoldbackZ As SAFTypeLibNET.ISAFObject
        Dim objWRPayHoldbackZ1 As SAFTypeLibNET.ISAFObject
        Dim ISAFCallback As SAFTypeLibNET.ISAFCallback = Nothing
        Dim lField As SAFTypeLibNET.ISAFField
        Dim lFields As SAFTypeLibNET.ISAFFields
        Dim obj0 As SAFTypeLibNET.ISAFObject
        ' Both names start empty so Err_ drops no table before one has been named.
        Dim sList1 As String = ""
        Dim sList2 As String = ""
        ' Errors, early exits and normal completion all reach Err_, which drops the work
        ' tables and reports a message.
        On Error GoTo Err_

        Dim objParams1 As SAFParamsTypeLib.ISAFParams
        Dim objParams2 As SAFParamsTypeLib.ISAFParams
        Dim objWDocumentRows As SAFTypeLibNET.ISAFObject
        Dim ObjWRPayHoldback As SAFTypeLibNET.ISAFObject
        Dim objWDocumentRowsZ As SAFTypeLibNET.ISAFObject
        Dim sPaidList As String
        Dim AvailableAmount() As Decimal
        Dim AfterY2018 As Date
        Dim z As Integer
        Dim lRate As Decimal
        Dim lCurRate As Integer
        Dim sColumns As String
        Dim HasPayHoldbackDate As Boolean
        Dim MinAmount As Decimal
        Dim MinAmountS As Decimal
        Dim TaxPercent As Decimal
        ' Suffix that makes the work table names per user.
        Dim mUserID As Integer = mSAFConnect.UserID
        Dim HasOpenPayHoldback As Boolean
        Dim bWhereStr As String

        ' The document ID comes from the first ID entry and is concatenated into every query
        ' below, so it must be numeric.
        lIDDocument = ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1")
        ' A callback is optional; without it there is no confirmation, no dialog, no progress and
        ' no message, and recomputation runs without asking.
        If pParams.Exists("CallBack") Then
            ISAFCallback = ServFunctions.SAFServFunctions.ParamsValue(pParams, "CallBack")
        End If

        ' Rows other than S and V mean the document was computed before. Declining keeps them
        ' and ends without an error message.
        objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C" & vbCrLf & _
                                             "FROM WDocumentRow R with (nolock) INNER JOIN WRPayHoldback H ON H.ID=R.IDWRPayHoldback" & vbCrLf & _
                                             "WHERE IDWDocument=" & lIDDocument & " AND H.Type<>N'S' AND H.Type<>N'V'", "", "", "")
        If CInt(objWRPayHoldbackZ.Field("c")) > 0 And Not ISAFCallback Is Nothing Then
            ' Answering No leaves the earlier rows in place; any other answer goes on, and those
            ' rows are deleted further down.
            If ISAFCallback.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_WagesCreateDocConfirm", SAFLanguageEnum.slDefault, SAFLanguageEnum.slUserSetting), SAFMsgBoxStyle.smbQuestion + SAFMsgBoxStyle.smbYesNo, "", "", 0) = SAFMsgBoxResult.smrNo Then
                ' CreatePayoutRow = True marks an intended stop, so Err_ adds no generic
                ' error.
                CreatePayoutRow = True
                GoTo Err_
            End If
        End If
        objWRPayHoldbackZ = Nothing

        ' Reads the document header; only the period, payout date, company and the two filter
        ' lists are used here.
        obj0 = mSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, DocDate, PayoutDate, IDGRCompany, WRPayHoldbackIDs, WRPayHoldbackCatIDs" & vbCrLf & _
                                             "FROM WDHoldback D" & vbCrLf & _
                                             "WHERE ID=" & lIDDocument, "", "", "")
        With obj0
            If Not .EOF Then
                ' An unset begin or end date falls back to the calendar month of DocDate, or
                ' of today when DocDate is also unset. AddMonths(1).AddDays(-1) gives the true
                ' last day of any month, including February.
                If CDate(.Field("BeginDate")) < #1/1/1900# Or CDate(.Field("EndDate")) < #1/1/1900# Then
                    ' A DocDate below 1900 counts as unset, since the empty-date marker falls
                    ' there.
                    If CDate(.Field("DocDate")) < #1/1/1900# Then
                        lHoldbackDate = DateSerial(Year(Today), Month(Today), 1)
                        lHoldbackDateEnd = DateSerial(Year(Today), Month(Today), 1).AddMonths(1).AddDays(-1)
                    Else
                        lHoldbackDate = DateSerial(Year(CDate(.Field("DocDate"))), Month(CDate(.Field("DocDate"))), 1)
                        lHoldbackDateEnd = DateSerial(Year(CDate(.Field("DocDate"))), Month(CDate(.Field("DocDate"))), 1).AddMonths(1).AddDays(-1)
                    End If
                Else
                    ' When both dates are set they are used unchanged.
                    lHoldbackDate = .Field("BeginDate")
                    lHoldbackDateEnd = .Field("EndDate")
                End If
                ' The payout date decides the stored procedure route, the date on which
                ' holdbacks must be active, and the months of the tax-free minimum.
                AfterY2018 = .Field("PayoutDate")
                ' A company of 0 lets each row take its company from the person holdback or
                ' the holdback.
                lIDAccount = .Field("IDGRCompany")

                ' The ID list is stripped to digits, commas and spaces before going into IN().
                ' An empty list adds no filter.
                bWhereStr = If(Trim(CStr(.Field("WRPayHoldbackIDs"))) = "", "", " AND H.ID IN (" & Regex.Replace(Trim(CStr(.Field("WRPayHoldbackIDs"))), "[^0-9, ]", "") & ")")
                ' The category filter gets the same cleaning and keeps only holdbacks linked to
                ' one of the listed categories; both filters combine with AND.
                If CStr(.Field("WRPayHoldbackCatIDs")) <> "" Then
                    bWhereStr = bWhereStr & vbCrLf & vbTab & "AND EXISTS(SELECT * FROM WRPayHoldbackCatRel X with (nolock) WHERE H.ID=X.IDWRPayHoldback AND X.IDWRPayHoldbackCat IN (" & Regex.Replace(Trim(CStr(.Field("WRPayHoldbackCatIDs"))), "[^0-9, ]", "") & "))"
                End If
            Else
                ' A missing document reaches Err_ with no message set and CreatePayoutRow False,
                ' so the generic creation error is shown.
                GoTo Err_
            End If
        End With

        'Izveido parametrus sarakstam
        objParams1 = mSAFConnect.Parent.newISAFParams

        ' The period and tax-free dialog appears only with a callback and without NoUI;
        ' otherwise the document's dates stand.
        If Not ISAFCallback Is Nothing And Not CBool(ServFunctions.SAFServFunctions.ParamsValue(pParams, "NoUI")) Then
            ' The dialog is prefilled with the document period, and the same values serve as
            ' defaults.
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "BeginDate") = lHoldbackDate
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "BeginDate", "DateFormat") = True
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "BeginDate", "DefaultValue") = lHoldbackDate
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "EndDate") = lHoldbackDateEnd
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "EndDate", "DateFormat") = True
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "EndDate", "DefaultValue") = lHoldbackDateEnd
            ' An array value makes the field a choice list with Yes as the default; the answer is
            ' compared to Yes below.
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "IsTaxFreeIncome") = New Object() {"Yes", "No"}
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "IsTaxFreeIncome", "DefaultValue") = "Yes"
            ServFunctions.SAFServFunctions.ParamsValue(objParams1, "IsTaxFreeIncome", "Translate") = True
            ' Cancel ends quietly, like declining the confirmation.
            If Not ISAFCallback.InputBox(1001, objParams1, SAFMsgBoxStyle.smbOKCancel, "") Then
                CreatePayoutRow = True
                GoTo Err_
            End If

            ' The dialog's answers replace the period for this run only; the header dates are not
            ' written back here.
            lHoldbackDate = ServFunctions.SAFServFunctions.ParamsValue(objParams1, "BeginDate")
            lHoldbackDateEnd = ServFunctions.SAFServFunctions.ParamsValue(objParams1, "EndDate")
            ' Trim removes padding; any answer other than Yes leaves the minimum lookup off.
            AccountRegisters = Trim(ServFunctions.SAFServFunctions.ParamsValue(objParams1, "IsTaxFreeIncome")) = "Yes"
        End If

        If Not ISAFCallback Is Nothing Then
            ' Sets the progress range to 8; the Progress notifies that follow mark the stages of
            ' the run.
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMax, "", 8)

            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
        End If

        ' Payouts after 2017 are computed wholly by the stored procedure. Its output parameter
        ' 6 returns a message key, and empty means success. Both routes meet at
        ' ExitCalculation for currency conversion, AfterUpdate and logging.
        If Year(AfterY2018) > 2017 Then
            'Aprēķina brutoatalgojuma summas
            objParams2 = mSAFConnect.Parent.newISAFParams
            ServFunctions.SAFServFunctions.ParamsValue(objParams2, "Name") = "WDHoldback_CreateBrutoAmounts"
            ' Parameter 2 passes the dialog's tax-free answer as 1 or 0, and parameters 3 and 4
            ' pass the period, which the dialog may have changed; parameter 5 is passed as 0.
            ServFunctions.SAFServFunctions.AddSPParams(objParams2, 1, 3, 1, lIDDocument, 20)   '@IDDocument
            ServFunctions.SAFServFunctions.AddSPParams(objParams2, 2, 3, 1, IIf(AccountRegisters, 1, 0), 0)   '@AccountRegister2019
            ServFunctions.SAFServFunctions.AddSPParams(objParams2, 3, 135, 1, lHoldbackDate, 0)   '@BeginDate
            ServFunctions.SAFServFunctions.AddSPParams(objParams2, 4, 135, 1, lHoldbackDateEnd, 0)   '@EndDate
            ServFunctions.SAFServFunctions.AddSPParams(objParams2, 5, 3, 1, 0, 0)   '@IDWRPerson
            ServFunctions.SAFServFunctions.AddSPParams(objParams2, 6, 200, 2, Nothing, 255)
            ' A raised error here goes to Err_ through the active handler.
            mSAFConnect.Execute("ExecuteSP", objParams2)
            str2 = ServFunctions.SAFServFunctions.ParamsValue(objParams2, "SPParams", "6", "Value")   '@Error
            objParams2 = Nothing
            If str2 = "" Then
                GoTo ExitCalculation
            Else
                ' The key is translated for the user and shown at Err_, so ExitCalculation and the
                ' header processing are skipped.
                sErr = mSAFConnect.Parent.Translate(str2, SAFLanguageEnum.slDefault, SAFLanguageEnum.slUserSetting)
                GoTo Err_
            End If
        End If

        ' Table names are per user so parallel runs do not share a list. A table left by an
        ' earlier run is dropped first, ignoring errors, and both tables are dropped again at
        ' Err_.
        sList1 = "tmpPayHoldbackList_" & mUserID
        ' Errors are ignored only around the drop, so a missing table is no failure; the handler
        ' is restored before CREATE, whose failure ends the run.
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sList1 & "', N'U') IS NOT NULL DROP TABLE " & sList1, SQLExecuteEnum.sqlAdministrate)
        On Error GoTo Err_
        ' Both work tables use this layout; the queries below join on HoldbackID and order by
        ' SortNo.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & sList1 & " (HoldbackID int, SortNo int, HoldbackLevel smallint, [Type] nvarchar(10), TaxPercent money)", SQLExecuteEnum.sqlAdministrate)

        ' The lists are filled by SortPayHoldback, and the queries below order holdbacks by
        ' T.SortNo from them.
        SortPayHoldback(True, sList1)
        If Not ISAFCallback Is Nothing Then
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
        End If

        ' Removes earlier computed rows. The S and V rows are the net input and are kept.
        mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow" & vbCrLf & _
                  "WHERE IDWDocument=" & lIDDocument & vbCrLf & _
                      vbTab & "AND EXISTS (SELECT * FROM WRPayHoldback H with (nolock) WHERE H.ID=WDocumentRow.IDWRPayHoldback AND H.Type<>N'S' and H.Type<>N'V')", SQLExecuteEnum.sqlAdministrate)

        ' The empty record set is opened only to learn WRPerson's columns. Each listed
        ' analytic field that exists there is taken from the document, else from the person
        ' holdback.
        objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("WRPerson", "", "0=1", "")
        lFields = objWRPayHoldbackZ.Fields

        ' The article is carried over only for holdbacks with AccountRegisters set and a zero
        ' person amount.
        sColumns = ", case when H.AccountRegisters=1 and PH.Amount=0 then R.IDGRArticle else NULL end as IDGRArticle"
        For Each lField In lFields
            sFieldName = lField.Name
            If sFieldName = "IDGRProject" Or sFieldName = "IDGRDepartment" Or sFieldName = "IDGRArticle" Or sFieldName = "IDDRStore" Or _
               sFieldName = "IDWorker" Or sFieldName = "IDGARegister1" Or sFieldName = "IDGARegister2" Or sFieldName = "IDGARegister3" Or sFieldName = "IDGARegister4" Or sFieldName = "IDGARegister5" Or _
               sFieldName = "IDGBRegister1" Or sFieldName = "IDGBRegister2" Or sFieldName = "IDGBRegister3" Or sFieldName = "IDGBRegister4" Or sFieldName = "IDGBRegister5" Then
                sColumns = sColumns & ", isnull(D." & sFieldName & ",PH." & sFieldName & ") as " & sFieldName
            End If
        Next lField
        objWRPayHoldbackZ = Nothing
        obj0 = Nothing

        'Nolasam visus aprēķināmos ieturējumus
        objWDocumentRows = mSAFConnect.Parent.InitObject("select R.IDWRPerson, R.IDWRIncome, R.IDWROECD" & vbCrLf & _
                                              "   , (select count(X.ID) from WDocumentRow X with (nolock) where X.IDWDocument=" & lIDDocument & " and X.IDWRPerson=R.IDWRPerson and (H.Type=N'S' or H.Type=N'V')) as S_Count" & vbCrLf & _
                                              "   , case when H.Type in(N'O',N'F',N'E') then coalesce(PH.IDExpenseAccount,H.IDExpenseAccount,R.IDExpenseAccount) else R.IDBRAccount end as IDExpenseAccount" & vbCrLf & _
                                              "   , " & If(lIDAccount = 0, "isnull(PH.IDGRCompany,H.IDGRCompany)", CStr(lIDAccount)) & " as IDGRCompany" & vbCrLf & _
                                              "   , R.DayCount, R.HourCount, R.AmountBase AS Amount, R.AccountAmountBase AS AccountAmount, R.Quantity, R.TaxFreeAmountBase as TaxFreeAmount, H.Type, T.SortNo" & vbCrLf & _
                                              "   , case when H.Type=N'S' or H.Type=N'V' then R.IDWRPayHoldback else PH.IDWRPayHoldback end as IDWRPayHoldback" & vbCrLf & _
                                              "   , PH.Amount AS PHAmount, H.TaxPercent, T.SortNo, PH.BeginDate, H.AccountRegisters, H.Name" & sColumns & vbCrLf & _
                                              "from WDHoldback D" & vbCrLf & _
                                              "   inner join WDocumentRow R with (nolock) on D.ID=R.IDWDocument" & vbCrLf & _
                                              "   inner join WRPersonHoldback PH with (nolock) on R.IDWRPerson=PH.IDWRPerson" & vbCrLf & _
                                              "   inner join WRPayHoldback H with (nolock) on H.ID=PH.IDWRPayHoldback" & vbCrLf & _
                                              "   inner join " & sList1 & " T on H.ID=T.HoldbackID" & vbCrLf & _
                                              "where D.ID=" & lIDDocument & _
                                              "   and not exists(select * from WRPayAccountRel REL with (nolock) inner join WRPayAccount A with (nolock) on A.ID=REL.IDNotCountWRPayAccount where A.ID=R.IDWRPayAccount and H.ID=REL.IDWRPayHoldback)" & vbCrLf & _
                                              "   and (PH.BeginDate=cast('1899-12-30T00:00:00' as datetime) or PH.BeginDate<=" & SQLDate(AfterY2018, False, True) & ")" & _
                                              " and (PH.EndDate=cast('1899-12-30T00:00:00' as datetime) or PH.EndDate>=" & SQLDate(AfterY2018, False, True) & ")" & vbCrLf & _
                                              "   and PH.IDWRFormula is null and H.IDWRFormula is null" & vbCrLf & _
                                              "   and ((H.Type<>N'S' and H.Type<>N'V') or exists(select * from WRPayHoldbackRel X with (nolock) where H.ID=X.IDNotCountHoldback))" & vbCrLf & _
                                              "order by R.IDWRPerson, T.SortNo", "", "", "")

        ' Nothing to compute is reported as an error rather than an empty document.
        If objWDocumentRows.EOF Then
            ' The query above yields one row per input row of the document and active person
            ' holdback without a formula, ordered by person and SortNo. S or V holdbacks take part
            ' only when named as IDNotCountHoldback, and for them the row's own holdback ID is
            ' returned. If none remain, there is nothing to gross up.
            sErr = mSAFConnect.Parent.Translate("Err_NoHoldbackRows", SAFLanguageEnum.slDefault, SAFLanguageEnum.slUserSetting)
            GoTo Err_
        End If
        If Not ISAFCallback Is Nothing Then
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
        End If

        ' A second list with the same layout, filled by the other SortPayHoldback mode, orders the
        ' holdbacks for the rows built in each pass.
        sList2 = "tmpPayHoldbackList2_" & mUserID
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sList2 & "', N'U') IS NOT NULL DROP TABLE " & sList2, SQLExecuteEnum.sqlAdministrate)
        On Error GoTo Err_
        mSAFConnect.ExecuteSQL("CREATE TABLE " & sList2 & " (HoldbackID int, SortNo int, HoldbackLevel smallint, [Type] nvarchar(10), TaxPercent money)", SQLExecuteEnum.sqlAdministrate)

        SortPayHoldback(False, sList2)
        If Not ISAFCallback Is Nothing Then
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
        End If

        sWhereStr = ""
        ReDim OldAmount(30)
        ReDim AvailableAmount(30)
        sPaidList = ""

        ' z is the last month whose minimum is built up month by month. When the period ends
        ' before the payout date, the payout month is left out here and added once later; with a
        ' payout in month 3 after the period, the loop runs from the start month to month 2.
        If lHoldbackDateEnd < AfterY2018 Then
            z = Month(AfterY2018) - 1
        Else
            z = Month(AfterY2018)
        End If

        ' Empty updatable set used only to append new rows.
        objWDocumentRowsZ = mSAFConnect.Parent.InitObject("WDocumentRow", "", "0=1", "", dbUpdate)
        ' Loops over the candidate rows; only S or V rows start a calculation, and the others just
        ' advance.
        With objWDocumentRows
            Do While Not .EOF
                ' Only these values are reset per row; the duration bounds, MAmount and
                ' lSalaryAmount are set only inside the minimum branches.
                CreateAmountRow1 = False
                CreateAmountRow = False
                MinAmount = 0
                HoldbackRate = 0
                ' 1899-12-30 is the empty-date marker; it makes the month loop start in
                ' January.
                NewBeginDate = #12/30/1899#
                ' CurRate is the step used when the net is within two steps of the target.
                CurRate = 0.01D
                IsCalculated = False
                ' A zero income or OECD ID stands for NULL, so rows are matched with IS NULL.
                sPersonWhere = " AND R.IDWRPerson=" & .Field("IDWRPerson") & _
                             If(CInt(.Field("IDWRIncome")) = 0, " AND R.IDWRIncome IS NULL", " AND R.IDWRIncome=" & .Field("IDWRIncome")) & _
                             If(CInt(.Field("IDWROECD")) = 0, " AND R.IDWROECD IS NULL", " AND R.IDWROECD=" & .Field("IDWROECD"))
                ' Only the S or V rows, which carry the net amount, are grossed up; other rows
                ' in this result set are passed over.
                If (CStr(.Field("Type")) = "S" Or CStr(.Field("Type")) = "V") And IDPerson <> CInt(.Field("IDWRPerson")) Then
                    ' An S_Count above 1 means the person has several net input rows in this
                    ' document, which one gross-up cannot serve, so the run stops. The specific
                    ' message is set only with a callback; otherwise the generic one applies.
                    If CInt(.Field("S_Count")) > 1 Then
                        If Not ISAFCallback Is Nothing Then
                            sErr = mSAFConnect.Parent.Translate("Mes_ManyHoldbackRows", SAFLanguageEnum.slDefault, SAFLanguageEnum.slUserSetting)
                        End If
                        GoTo Err_
                    Else
                    End If

                    ' Per-person state for the gross-up starts here.
                    sHoldbackList = ""
                    sPaidList = ""
                    NewAmount = 0
                    ' wAmount is the net target that every pass tries to reproduce.
                    wAmount = CDec(.Field("Amount"))
                    SarmuAmount = 0
                    ' Only when the user picked tax-free "Yes". Without UI, AccountRegisters
                    ' stays False and no minimum is looked up. A T3 holdback goes to the
                    ' graduated branch, and a T holdback goes to the month-by-month build-up.
                    If AccountRegisters Then
                        ' Aggregates without GROUP BY give one row. When a person has both a T and
                        ' a T3 minimum holdback, max(Type) returns T3 because 'T3' sorts after
                        ' 'T', so the graduated branch wins; HoldbackID is the lowest matching ID.
                        objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT MIN(PH.IDWRPayHoldback) AS HoldbackID, max(H.Type) as Type" & vbCrLf & _
                                      "FROM WRPayHoldbackMin M with (nolock) INNER JOIN WRPersonHoldback PH with (nolock) ON PH.IDWRPayHoldback=M.IDWRPayHoldback" & vbCrLf & _
                                      "   INNER JOIN WRPayHoldback H with (nolock) ON H.ID=PH.IDWRPayHoldback" & vbCrLf & _
                                      "WHERE PH.IDWRPerson=" & .Field("IDWRPerson") & " AND (H.Type=N'T' or H.Type=N'T3')" & vbCrLf & _
                                        "   AND (PH.BeginDate=cast('1899-12-30T00:00:00' as datetime) OR PH.BeginDate<=" & SQLDate(AfterY2018, False, True) & ")" & vbCrLf & _
                                        "   AND (PH.EndDate=cast('1899-12-30T00:00:00' as datetime) OR PH.EndDate>=" & SQLDate(AfterY2018, False, True) & ")", "", "", "")
                        If Not objWRPayHoldbackZ.EOF Then
                            HoldbackID = CInt(objWRPayHoldbackZ.Field("HoldbackID"))
                            If CStr(objWRPayHoldbackZ.Field("Type")) = "T3" Then
                                CreateAmountRow = True
                            Else
                                CreateAmountRow1 = True
                            End If
                        End If
                        objWRPayHoldbackZ = Nothing

                        If CreateAmountRow Then
                            ' The minimum row used is the latest one by ID that begins on or
                            ' before the payout date. Its amount counts only if the timesheet
                            ' for the period's month, or else the person, is flagged tax-free.
                            objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("select case when isnull(isnull(T.IsTaxFreeIncome,P.IsTaxFreeIncome),0)=1 then M.Amount else 0 end as MAmount" & vbCrLf & _
                                               "   , R.AccountAmount, R.TaxFreeAmount" & vbCrLf & _
                                               "   , M.DurationBegin, M.DurationEnd" & vbCrLf & _
                                               "   , isnull((select top 1 X.Amount from WRPersonHoldbackRate X with (nolock) where P.ID=X.IDWRPerson and X.BeginDate<=" & SQLDate(AfterY2018, False, True) & " and (X.EndDate>=" & SQLDate(AfterY2018, False, True) & " or X.EndDate=cast('1899-12-30T00:00:00' as datetime))),0) as HoldbackRate" & vbCrLf & _
                                               "from WRPerson P with (nolock)" & vbCrLf & _
                                               "   inner join (select max(ID) as ID" & vbCrLf & _
                                               "           from WRPayHoldbackMin with (nolock)" & vbCrLf & _
                                               "           where IDWRPayHoldback=" & HoldbackID & " and BeginDate<=" & SQLDate(AfterY2018, False, True) & ") M1 on 1=1" & vbCrLf & _
                                               "   inner join WRPayHoldbackMin M with (nolock) on M.ID=M1.ID" & vbCrLf & _
                                               "   left join (select IDWRPerson, max(IsTaxFreeIncome) as IsTaxFreeIncome" & vbCrLf & _
                                               "         from WRPersonTimeSheet with (nolock)" & vbCrLf & _
                                               "         where YearNum=" & Year(lHoldbackDate) & " and MonthNum=" & Month(lHoldbackDate) & vbCrLf & _
                                               "         group by IDWRPerson) T on P.ID=T.IDWRPerson" & vbCrLf & _
                                               "   left join (select B.IDWRPerson, sum(B.AccountAmount) as AccountAmount, sum(B.TaxFreeAmount) as TaxFreeAmount" & vbCrLf & _
                                               "           from WDHoldback A inner join WDocumentRow B with (nolock) on A.ID=B.IDWDocument" & vbCrLf & _
                                               "           where B.IDWRPayHoldback=" & HoldbackID & " and year(A.PayoutDate)=" & Year(AfterY2018) & " and month(A.PayoutDate)=" & Month(AfterY2018) & vbCrLf & _
                                               "           group by B.IDWRPerson) R on P.ID=R.IDWRPerson" & vbCrLf & _
                                               "where P.ID=" & .Field("IDWRPerson"), "", "", "")
                            ' DurationBegin and DurationEnd bound the graduated T3 scale. MAmount
                            ' is already 0 when neither the timesheet nor the person is flagged
                            ' tax-free. HoldbackRate comes from a rate row of the person active on
                            ' the payout date, or 0 when there is none.
                            If Not objWRPayHoldbackZ.EOF Then
                                DurationBegin = CDec(objWRPayHoldbackZ.Field("DurationBegin"))
                                DurationEnd = CDec(objWRPayHoldbackZ.Field("DurationEnd"))
                                lSalaryAmount = CDec(objWRPayHoldbackZ.Field("AccountAmount"))
                                MAmount = CDec(objWRPayHoldbackZ.Field("MAmount"))
                                MinAmount = CDec(objWRPayHoldbackZ.Field("MAmount"))
                                ' HoldbackRate is taken only when it is positive and not above
                                ' the minimum; otherwise the value set earlier stays.
                                If CDec(objWRPayHoldbackZ.Field("HoldbackRate")) <= CDec(objWRPayHoldbackZ.Field("MAmount")) And CDec(objWRPayHoldbackZ.Field("HoldbackRate")) > 0 Then
                                    HoldbackRate = CDec(objWRPayHoldbackZ.Field("HoldbackRate"))
                                End If
                                objWRPayHoldbackZ = Nothing
                            End If

                            ' Tax-free amounts already booked for this holdback in the payout
                            ' month, in any document, mean no minimum is granted again.
                            If lSalaryAmount > 0 Then
                                MinAmount = 0
                            End If
                        ElseIf CreateAmountRow1 Then
                            ' Finds the start date of the person's active T holdback, so the
                            ' build-up begins in that month rather than January; only the first
                            ' row read is used.
                            objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT PH.BeginDate" & vbCrLf & _
                                                                     "FROM WRPersonHoldback PH with (nolock) INNER JOIN WRPayHoldback H with (nolock) ON H.ID=PH.IDWRPayHoldback" & vbCrLf & _
                                                                     "WHERE H.TYpe=N'T' AND PH.IDWRPerson=" & .Field("IDWRPerson") & vbCrLf & _
                                                                          vbTab & "AND (PH.BeginDate=cast('1899-12-30T00:00:00' as datetime) OR PH.BeginDate<=" & SQLDate(AfterY2018, False, False) & ")" & vbCrLf & _
                                                                          vbTab & "AND (PH.EndDate=cast('1899-12-30T00:00:00' as datetime) OR PH.EndDate>=" & SQLDate(AfterY2018, False, False) & ")", "", "", "")
                            If Not objWRPayHoldbackZ.EOF Then
                                NewBeginDate = objWRPayHoldbackZ.Field("BeginDate")
                            End If
                            objWRPayHoldbackZ = Nothing

                            ' Builds up the unused monthly tax-free minimum from the
                            ' holdback's start month (January when open) to month z. Each
                            ' month adds its minimum if the person is flagged tax-free,
                            ' subtracts what payouts in that month already used, and never
                            ' goes below 0. Example with a 500 minimum and use of 500, 200,
                            ' 500: 0, then 300, then 300.
                            For z1 = If(NewBeginDate = #12/30/1899#, 1, Month(NewBeginDate)) To z
                                ' For month z1, the minimum row is the latest one beginning in the
                                ' period's year up to that month, or in an earlier year before the
                                ' period start. FAmount is the tax-free amount already used by
                                ' payouts in month z1 of the payout year. The tax-free flag comes
                                ' from that month's timesheet, else from the person.
                                objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT M.Amount AS MAmount" & vbCrLf & _
                                                                         vbTab & ", (SELECT isnull(SUM(R.TaxFreeAmountBase),0)" & vbCrLf & _
                                                                                    vbTab & vbTab & "FROM WDocumentRow R with (nolock) INNER JOIN WDHoldback D ON D.ID=R.IDWDocument" & vbCrLf & _
                                                                                    vbTab & vbTab & "WHERE R.IDWRPerson=" & .Field("IDWRPerson") & " AND R.IDWRPayHoldback=" & HoldbackID & vbCrLf & _
                                                                                            vbTab & vbTab & vbTab & "AND YEAR(D.PayoutDate)=" & Year(AfterY2018) & " AND MONTH(D.PayoutDate)=" & z1 & ") AS FAmount" & vbCrLf & _
                                                                         vbTab & ", (SELECT TOP 1 isnull(T.IsTaxFreeIncome,P.IsTaxFreeIncome)" & vbCrLf & _
                                                                                    vbTab & vbTab & "FROM WRPerson P with (nolock)" & vbCrLf & _
                                                                                    vbTab & vbTab & vbTab & "LEFT JOIN (SELECT ID, IDWRPerson, IsTaxFreeIncome FROM WRPersonTimeSheet with (nolock) WHERE YearNum=" & Year(lHoldbackDate) & " AND MonthNum=" & z1 & ") T ON P.ID=T.IDWRPerson" & vbCrLf & _
                                                                                    vbTab & vbTab & "WHERE P.ID=" & .Field("IDWRPerson") & ") AS IsTaxFreeIncome" & vbCrLf & _
                                                                         "FROM WRPayHoldbackMin M with (nolock)" & vbCrLf & _
                                                                         "WHERE M.IDWRPayHoldback=" & HoldbackID & vbCrLf & _
                                                                              vbTab & "AND M.BeginDate=(SELECT MAX(X.BeginDate) FROM WRPayHoldbackMin X with (nolock)" & vbCrLf & _
                                                                                         vbTab & vbTab & vbTab & "WHERE X.IDWRPayHoldback=" & HoldbackID & vbCrLf & _
                                                                                                vbTab & vbTab & vbTab & vbTab & "AND ((YEAR(X.BeginDate)=" & Year(lHoldbackDate) & " AND MONTH(X.BeginDate)<=" & z1 & ") OR " & vbCrLf & _
                                                                                                    vbTab & vbTab & vbTab & vbTab & vbTab & "(YEAR(X.BeginDate)<>" & Year(lHoldbackDate) & " AND X.BeginDate<" & SQLDate(lHoldbackDate, False, False) & ")))", "", "", "")
                                If Not objWRPayHoldbackZ.EOF Then
                                    If CBool(objWRPayHoldbackZ.Field("IsTaxFreeIncome")) Then
                                        MinAmount = MinAmount + CDec(objWRPayHoldbackZ.Field("MAmount"))
                                    End If
                                    If MinAmount < CDec(objWRPayHoldbackZ.Field("FAmount")) Then
                                        MinAmount = 0
                                    Else
                                        MinAmount = MinAmount - CDec(objWRPayHoldbackZ.Field("FAmount"))
                                    End If
                                End If
                                objWRPayHoldbackZ = Nothing
                            Next z1

                            ' Adds back this holdback's tax-free amounts from documents dated
                            ' inside the period but paid out after this payout date.
                            objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT isnull(SUM(R.TaxFreeAmountBase),0) AS MAmount" & vbCrLf & _
                                                                     "FROM WDocumentRow R with (nolock) INNER JOIN WDHoldback D ON D.ID=R.IDWDocument" & vbCrLf & _
                                                                     "WHERE R.IDWRPerson=" & .Field("IDWRPerson") & " AND R.IDWRPayHoldback=" & HoldbackID & vbCrLf & _
                                                                          vbTab & "AND (D.DocDate BETWEEN " & SQLDate(lHoldbackDate, False, False) & " AND " & SQLDate(lHoldbackDateEnd, False, False) & ")" & vbCrLf & _
                                                                          vbTab & "AND D.PayoutDate>" & SQLDate(AfterY2018, False, False), "", "", "")
                            ' SUM wrapped in isnull always yields a number, 0 when no such
                            ' document exists.
                            If Not objWRPayHoldbackZ.EOF Then
                                MinAmount = MinAmount + CDec(objWRPayHoldbackZ.Field("MAmount"))
                            End If
                            objWRPayHoldbackZ = Nothing

                            ' The payout month's own minimum counts only when the person is
                            ' flagged tax-free for that month.
                            If lHoldbackDateEnd < AfterY2018 Then
                                ' The payout month's minimum is the latest row beginning on or
                                ' before the payout date.
                                objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT M.Amount" & vbCrLf & _
                                                                         vbTab & ", (SELECT TOP 1 isnull(T.IsTaxFreeIncome,P.IsTaxFreeIncome)" & vbCrLf & _
                                                                                vbTab & vbTab & "FROM WRPerson P with (nolock)" & vbCrLf & _
                                                                                vbTab & vbTab & vbTab & "LEFT JOIN (SELECT ID, IDWRPerson, IsTaxFreeIncome FROM WRPersonTimeSheet with (nolock) WHERE YearNum=" & Year(AfterY2018) & " AND MonthNum=" & Month(AfterY2018) & ") T ON P.ID=T.IDWRPerson" & vbCrLf & _
                                                                                vbTab & vbTab & "WHERE P.ID=" & .Field("IDWRPerson") & ") AS IsTaxFreeIncome" & vbCrLf & _
                                                                         "FROM WRPayHoldbackMin M with (nolock)" & vbCrLf & _
                                                                         "WHERE M.IDWRPayHoldback=" & HoldbackID & vbCrLf & _
                                                                         vbTab & "AND M.BeginDate=(SELECT MAX(X.BeginDate) FROM WRPayHoldbackMin X with (nolock) WHERE X.IDWRPayHoldback=" & HoldbackID & " AND X.BeginDate<=" & SQLDate(AfterY2018, False, False) & ")", "", "", "")
                                If Not objWRPayHoldbackZ.EOF Then
                                    If CBool(objWRPayHoldbackZ.Field("IsTaxFreeIncome")) Then
                                        ' SarmuAmount records that month's minimum, and MinAmount
                                        ' grows by it.
                                        SarmuAmount = CDec(objWRPayHoldbackZ.Field("Amount"))
                                        MinAmount = MinAmount + SarmuAmount
                                    End If
                                End If
                                objWRPayHoldbackZ = Nothing
                            End If
                        End If
                    End If

                    ' MinAmountS keeps the uncapped minimum for the T3 branch. MinAmount is
                    ' capped at the net amount, so the tax-free part never exceeds the net
                    ' pay.
                    MinAmountS = MinAmount
                    If wAmount < MinAmount Then
                        MinAmount = wAmount
                    End If

                    ' Related holdbacks of the person, in list order, that take part in
                    ' grossing up. Dates up to the start of 1900, which include the empty
                    ' 1899-12-30, count as open.
                    objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("select H.ID, H.Name, H.Type, H.TaxPercent, PH.Amount" & vbCrLf & _
                                                                   "from WRPersonHoldback PH with (nolock)" & vbCrLf & _
                                                                   "   inner join WRPayHoldback H with (nolock) on H.ID=PH.IDWRPayHoldback" & vbCrLf & _
                                                                   "   inner join " & sList1 & " T ON H.ID=T.HoldbackID" & vbCrLf & _
                                                                   "where PH.IDWRPerson=" & .Field("IDWRPerson") & " and H.ID<>" & .Field("IDWRPayHoldback") & vbCrLf & _
                                                                   "   and exists(select * from WRPayHoldbackRel REL with (nolock) where H.ID=REL.IDWRPayHoldback)" & vbCrLf & _
                                                                   "   and (cast(PH.BeginDate as bigint)<2 or PH.BeginDate<=" & SQLDate(AfterY2018, False, True) & ") and (cast(PH.EndDate as bigint)<2 or PH.EndDate>=" & SQLDate(AfterY2018, False, True) & ")" & vbCrLf & _
                                                                   "   and PH.IDWRFormula is null and H.IDWRFormula is null" & vbCrLf & _
                                                                   "order by T.SortNo", "", "", "")

                    ' HasOpenPayHoldback marks that a T or T3 holdback has already been grossed up
                    ' for this person.
                    HasOpenPayHoldback = False
                    z1 = 0
                    Do While Not objWRPayHoldbackZ.EOF
                        TaxPercent = CDec(objWRPayHoldbackZ.Field("TaxPercent"))

                        ' Only the first T or T3 holdback is grossed up with the minimum;
                        ' later ones are skipped.
                        If (CStr(objWRPayHoldbackZ.Field("Type")) = "T" Or CStr(objWRPayHoldbackZ.Field("Type")) = "T3") And HasOpenPayHoldback Then
                            GoTo Next1
                        Else
                            If TaxPercent <> 0 Then
                                'Aprēķina neapliekamo minimumu uz algu
                                If CStr(objWRPayHoldbackZ.Field("Type")) = "T" Or CStr(objWRPayHoldbackZ.Field("Type")) = "T3" Then
                                    HasOpenPayHoldback = True
                                    ' Tax-free grossing for the first T or T3 holdback: only
                                    ' the part above the minimum is divided by (1 - percent).
                                    ' Example: net 1000, minimum 300, 20 % gives 700 / 0.8 +
                                    ' 300 = 1175. At 100 % the divisor becomes 1, so there is
                                    ' no division by zero.
                                    NewAmount = (wAmount - MinAmount) / If(TaxPercent = 100, 1D, 1 - TaxPercent / 100) + MinAmount
                                Else
                                    ' Other percentage holdbacks gross up the running amount in
                                    ' list order. Example: 1175 after a 20 % T holdback, then 10
                                    ' %, gives 1175 / 0.9 = 1305.56 once rounded. One met before
                                    ' any T holdback divides 0, so the SortNo order matters.
                                    NewAmount = NewAmount / If(TaxPercent = 100, 1D, 1 - TaxPercent / 100)
                                End If
                                ' Holdbacks in sHoldbackList get their rows rebuilt in every trial
                                ' pass; the rest are added only in the closing pass.
                                sHoldbackList = sHoldbackList & "," & objWRPayHoldbackZ.Field("ID")
                                z1 = z1 + 1
                            Else
                                ' A fixed amount not yet paid in the period is added whole and
                                ' joins sHoldbackList. A partly paid one adds only the
                                ' remainder and goes to sPaidList, which keeps it out of the
                                ' rows built below. Zero-percent, zero-amount holdbacks are
                                ' ignored.
                                If CDec(objWRPayHoldbackZ.Field("Amount")) <> 0 Then
                                    ' Sums this holdback's amounts for the person in documents
                                    ' dated inside the period, this document included.
                                    objWRPayHoldbackZ1 = mSAFConnect.Parent.InitObject("SELECT SUM(R.AmountBase) AS Amount" & vbCrLf & _
                                                                              "FROM WDHoldback D INNER JOIN WDocumentRow R with (nolock) ON D.ID=R.IDWDocument" & vbCrLf & _
                                                                              "WHERE R.IDWRPayHoldback=" & objWRPayHoldbackZ.Field("ID") & " AND R.IDWRPerson=" & .Field("IDWRPerson") & vbCrLf & _
                                                                                   vbTab & "AND (D.DocDate BETWEEN " & SQLDate(lHoldbackDate, False, False) & " AND " & SQLDate(lHoldbackDateEnd, False, False) & ")", "", "", "")
                                    If Not objWRPayHoldbackZ1.EOF Then
                                        If CDec(objWRPayHoldbackZ1.Field("Amount")) = 0 Then
                                            NewAmount = NewAmount + CDec(objWRPayHoldbackZ.Field("Amount"))
                                            sHoldbackList = sHoldbackList & "," & objWRPayHoldbackZ.Field("ID")
                                            z1 = z1 + 1
                                        Else
                                            ' Example: a fixed 50 with 20 already booked adds 30.
                                            NewAmount = NewAmount + CDec(objWRPayHoldbackZ.Field("Amount")) - CDec(objWRPayHoldbackZ1.Field("Amount"))
                                            sPaidList = sPaidList & "," & objWRPayHoldbackZ.Field("ID")
                                        End If
                                    End If
                                    objWRPayHoldbackZ1 = Nothing
                                End If
                            End If
                        End If
Next1:
                        objWRPayHoldbackZ.NextRec()
                    Loop
                    objWRPayHoldbackZ = Nothing
                    If sHoldbackList <> "" Then
                        ' Drops the leading comma, so ",5,7" becomes "5,7" for IN().
                        sHoldbackList = Mid(sHoldbackList, 2)
                    End If
                    If sPaidList <> "" Then
                        sPaidList = Mid(sPaidList, 2)
                    End If

                    ' Without any grossing holdback, the first guess is the net itself.
                    If NewAmount = 0 Then
                        NewAmount = wAmount
                    End If
                    If CurRate = 0 Then
                        CurRate = 0.01D
                    End If
                    ' OldAmount(UH) is the gross tried in pass UH and AvailableAmount(UH) is
                    ' the net it produced. Slots 0 and 1 seed the first comparison.
                    UH = 2
                    OldAmount(0) = 0
                    AvailableAmount(0) = 0
                    AvailableAmount(1) = 0
                    OldAmount(1) = Round(NewAmount, 2)

                    ' Each pass tries one gross amount and rebuilds the person's rows from it.
                    ' The loop stops when the net left by the previous pass equals wAmount
                    ' exactly, or once UH passes 29. With 31 slots and UH starting at 2, that
                    ' allows at most 28 trial passes before the closing pass at UH = 30. On
                    ' the closing pass sWhereStr keeps the rows already built and adds rows
                    ' only for holdbacks outside sHoldbackList, computed on the last tried
                    ' gross.
                    Do While Not IsCalculated
                        If AvailableAmount(UH - 1) = wAmount Or UH > UBound(OldAmount) - 1 Then
                            IsCalculated = True
                            ' On the closing pass, the row query keeps the S or V input row and
                            ' takes only holdbacks not rebuilt in the trial passes, because their
                            ' rows from the last pass remain.
                            sWhereStr = " AND R.IDWRPayHoldback=" & .Field("IDWRPayHoldback") & If(sHoldbackList = "", "", " AND H.ID NOT IN(" & sHoldbackList & ")")
                            ' NewAmount was set to the last tried gross after the previous pass,
                            ' so the closing rows use that same gross.
                            OldAmount(UH) = NewAmount
                        Else
                            ' Each trial pass first removes this person's generated rows,
                            ' keeping only the S or V input row, so rows never pile up across
                            ' passes.
                            mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow" & vbCrLf & _
                                                   "WHERE IDWDocument=" & lIDDocument & " AND IDWRPerson=" & .Field("IDWRPerson") & vbCrLf & _
                                                   vbTab & "AND IDWRPayHoldback<>" & .Field("IDWRPayHoldback"), SQLExecuteEnum.sqlAdministrate)
                            If UH > 2 Then
                                ' With no grossed holdback, the condition 1=0 returns no rows, so
                                ' a trial pass writes none and RowAmount stays at the gross.
                                sWhereStr = If(sHoldbackList = "", " AND 1=0", " AND H.ID IN(" & sHoldbackList & ")")
                                ' Adjusts the gross by the net error. A gap above 2 * CurRate
                                ' (0.02) moves the gross by the whole gap; a smaller gap moves
                                ' it one cent toward the target. Example: net target 1000,
                                ' last net 990, so gross rises by 10; last net 1000.01, so
                                ' gross falls by 0.01.
                                If Math.Abs(AvailableAmount(UH - 1) - wAmount) > CurRate * 2 Then
                                    OldAmount(UH) = OldAmount(UH - 1) + If(AvailableAmount(UH - 1) < wAmount, Math.Abs(AvailableAmount(UH - 1) - wAmount) / 1, -Math.Abs(AvailableAmount(UH - 1) - wAmount) / 1)
                                Else
                                    OldAmount(UH) = OldAmount(UH - 1) + If(AvailableAmount(UH - 1) < wAmount, CurRate, -CurRate)
                                End If
                            Else
                                ' The first trial pass tries the estimate from the percentage
                                ' formula.
                                sWhereStr = If(sHoldbackList = "", " AND 1=0", " AND H.ID IN(" & sHoldbackList & ")")
                                OldAmount(UH) = NewAmount
                            End If

                            ' RowAmount starts at the tried gross, and each generated row
                            ' subtracts its amount, so after the pass it is the net left. Example:
                            ' a gross of 1175 and one row of 175 leave 1000, which matches a
                            ' target of 1000 and stops the loop.
                            OldAmount(UH) = Round(OldAmount(UH), 2)
                            RowAmount = OldAmount(UH)

                        End If
                        ' Only the first O holdback in a pass gets a row; later O rows are
                        ' skipped.
                        HasPayHoldbackDate = False

                        ' Pairs each remaining document row of the person with the person's active
                        ' holdbacks from sList2, under this pass's sWhereStr, the document filter
                        ' and sPaidList. An S or V holdback appears only when it is the related
                        ' holdback of the row's own S or V holdback.
                        ObjWRPayHoldback = mSAFConnect.Parent.InitObject("select R.IDWRPerson, R.IDWRIncome, R.IDWROECD, H.Name" & vbCrLf & _
                                                                    "   , case when H.Type in ('O','F','E') then coalesce(PH.IDExpenseAccount,H.IDExpenseAccount,R.IDExpenseAccount) else R.IDBRAccount end as IDExpenseAccount" & vbCrLf & _
                                                                    "   , " & If(lIDAccount = 0, "isnull(PH.IDGRCompany,H.IDGRCompany)", CStr(lIDAccount)) & " as IDGRCompany" & vbCrLf & _
                                                                    "   , R.DayCount, R.HourCount, R.AmountBase AS Amount, R.AccountAmountBase AS AccountAmount, R.Quantity, R.TaxFreeAmountBase AS TaxFreeAmount, H.Type, T.SortNo" & vbCrLf & _
                                                                    "   , PH.IDWRPayHoldback, PH.Amount AS PHAmount, H.TaxPercent, T.SortNo, PH.BeginDate, H.AccountRegisters" & vbCrLf & _
                                                                    "   , (select count(X.IDWRPayHoldback) from WRPayHoldbackMin X with (nolock) where H.ID=X.IDWRPayHoldback) as MinimumCount" & vbCrLf & _
                                                                    "   " & sColumns & vbCrLf & _
                                                                    "from WDHoldback D inner join WDocumentRow R with (nolock) on D.ID=R.IDWDocument" & vbCrLf & _
                                                                    "   inner join WRPersonHoldback PH with (nolock) on R.IDWRPerson=PH.IDWRPerson" & vbCrLf & _
                                                                    "   inner join WRPayHoldback H with (nolock) on H.ID=PH.IDWRPayHoldback" & vbCrLf & _
                                                                    "   inner join " & sList2 & " T on H.ID=T.HoldbackID" & vbCrLf & _
                                                                    "where D.ID=" & lIDDocument & " and PH.IDWRPerson=" & .Field("IDWRPerson") & sWhereStr & bWhereStr & vbCrLf & _
                                                                    "   and not exists(select * from WRPayAccountRel REL with (nolock) inner join WRPayAccount A on A.ID=REL.IDNotCountWRPayAccount where A.ID=R.IDWRPayAccount and H.ID=REL.IDWRPayHoldback)" & vbCrLf & _
                                                                    "   and (cast(PH.BeginDate as bigint)<2 or PH.BeginDate<=" & SQLDate(AfterY2018, False, True) & ") and (cast(PH.EndDate as bigint)<2 or PH.EndDate>=" & SQLDate(AfterY2018, False, True) & ")" & vbCrLf & _
                                                                    "   and PH.IDWRFormula is null and H.IDWRFormula is null" & vbCrLf & _
                                                                    If(sPaidList = "", "", " and H.ID not in(" & sPaidList & ")") & vbCrLf & _
                                                                    "   and ((H.Type<>N'S' and H.Type<>N'V') or exists(select * from WRPayHoldbackRel X with (nolock) where H.ID=X.IDNotCountHoldback and R.IDWRPayHoldback=X.IDNotCountHoldback))" & vbCrLf & _
                                                                    "order by R.IDWRPerson, T.SortNo", "", "", "", dbSelect)

                        Do While Not ObjWRPayHoldback.EOF
                            If CStr(ObjWRPayHoldback.Field("Type")) = "O" And HasPayHoldbackDate Then
                                GoTo Next_Holdback
                            End If
                            ' A person holdback with a fixed amount uses it directly; only a
                            ' zero amount is computed from a percentage.
                            If CDec(ObjWRPayHoldback.Field("PHAmount")) = 0 Then
                                ' A holdback with minimum rows, other than O, is taxed on the
                                ' gross less the minimum.
                                If CDec(ObjWRPayHoldback.Field("MinimumCount")) > 0 And Not CStr(ObjWRPayHoldback.Field("Type")) = "O" Then
                                    SarmuAmount1 = 0
                                    NewAmount1 = 0
                                    If CStr(ObjWRPayHoldback.Field("Type")) = "T3" Then
                                        ' Each T3 row restarts from the minimum as read, so
                                        ' scaling in one pass does not build on the scaling of the
                                        ' pass before.
                                        MinAmountS = MAmount
                                        ' Graduated T3 minimum, used only when a duration
                                        ' bound is set. The full minimum applies up to
                                        ' DurationBegin, none from DurationEnd, and a linear
                                        ' share in between. Example: minimum 300, bounds 500
                                        ' and 1500, base 1000 gives 300 - 300 * 500 / 1000 =
                                        ' 150. A positive HoldbackRate below the result
                                        ' replaces it.
                                        If DurationBegin > 0 Or DurationEnd > 0 Then
                                            ' AvailableTaxFreeAmount here still holds the base
                                            ' left by the previous holdback or pass, not this
                                            ' holdback's own base.
                                            If AvailableTaxFreeAmount <= DurationBegin Then
                                                If HoldbackRate > 0 And HoldbackRate < MinAmountS Then
                                                    MinAmountS = HoldbackRate
                                                End If
                                            ElseIf AvailableTaxFreeAmount >= DurationEnd Then
                                                MinAmountS = 0
                                            Else
                                                MinAmountS = MinAmountS - (MinAmountS * (AvailableTaxFreeAmount - DurationBegin) / (DurationEnd - DurationBegin))
                                                If HoldbackRate > 0 And HoldbackRate < MinAmountS Then
                                                    MinAmountS = HoldbackRate
                                                End If
                                            End If
                                        End If

                                        ' The scaled minimum becomes MinAmount, again capped at
                                        ' the net amount.
                                        MinAmount = MinAmountS
                                        If wAmount < MinAmount Then
                                            MinAmount = wAmount
                                        End If
                                    End If

                                    ' Example: a gross of 1175 with a minimum of 300 leaves a base
                                    ' of 875.
                                    AvailableTaxFreeAmount = OldAmount(UH) - MinAmount
                                Else
                                    NewAmount1 = 0
                                    ' Without a minimum, the whole gross is the base.
                                    AvailableTaxFreeAmount = OldAmount(UH)
                                End If

                                ' Amounts of holdbacks that name this one as IDNotCountHoldback
                                ' are taken off the base, found in this document's rows for the
                                ' same person, income and OECD code. The payout date is matched
                                ' only when it is 1900 or later. The rows read are those present
                                ' when the query runs, so holdbacks that sort earlier are counted.
                                objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT R.Amount, REL.IDWRPayHoldback" & vbCrLf & _
                                                                         "FROM WRPayHoldbackRel REL with (nolock)" & vbCrLf & _
                                                                         vbTab & "INNER JOIN (SELECT R.IDWRPayHoldback, R.AmountBase AS Amount" & vbCrLf & _
                                                                         vbTab & vbTab & vbTab & "FROM WDocumentRow R with (nolock) INNER JOIN WDHoldback D ON D.ID=R.IDWDocument" & vbCrLf & _
                                                                         vbTab & vbTab & vbTab & "WHERE D.ID=" & lIDDocument & If(AfterY2018 < #1/1/1900#, "", " AND D.PayoutDate=" & SQLDate(AfterY2018, False, False)) & sPersonWhere & ") R ON R.IDWRPayHoldback=REL.IDWRPayHoldback" & vbCrLf & _
                                                                         "WHERE IDNotCountHoldback=" & ObjWRPayHoldback.Field("IDWRPayHoldback"), "", "", "")
                                Do While Not objWRPayHoldbackZ.EOF
                                    If CDec(ObjWRPayHoldback.Field("MinimumCount")) > 0 Then
                                        ' SarmuAmount1 totals these amounts only for minimum
                                        ' holdbacks, for the tax-free cap further down.
                                        SarmuAmount1 = SarmuAmount1 + CDec(objWRPayHoldbackZ.Field("Amount"))
                                    End If
                                    AvailableTaxFreeAmount = AvailableTaxFreeAmount - CDec(objWRPayHoldbackZ.Field("Amount"))

                                    objWRPayHoldbackZ.NextRec()
                                Loop
                                objWRPayHoldbackZ = Nothing

                                ' Bracket rows, in ascending Amount order, each take up to their
                                ' Amount of the base at their own percent; what remains is taxed
                                ' at the holdback percent. Example: brackets of 200 at 10 % and
                                ' 500 at 20 % on a base of 775 give 20 + 100 and leave 75, which
                                ' at 25 % adds 18.75, for 138.75.
                                objWRPayHoldbackZ = mSAFConnect.Parent.InitObject("SELECT R.Amount, R.TaxPercent" & vbCrLf & _
                                                                         "FROM WRPayHoldbackRow R with (nolock)" & vbCrLf & _
                                                                         "WHERE IDWRPayHoldback=" & ObjWRPayHoldback.Field("IDWRPayHoldback") & vbCrLf & _
                                                                         "ORDER BY R.Amount", "", "", "")
                                Do While Not objWRPayHoldbackZ.EOF
                                    ' Once the base is used up, the remaining brackets are
                                    ' skipped.
                                    If AvailableTaxFreeAmount = 0 Then
                                        Exit Do
                                    End If

                                    If AvailableTaxFreeAmount < CDec(objWRPayHoldbackZ.Field("Amount")) Then
                                        NewAmount1 = NewAmount1 + AvailableTaxFreeAmount * CDec(objWRPayHoldbackZ.Field("TaxPercent")) / 100
                                        AvailableTaxFreeAmount = 0
                                    Else
                                        NewAmount1 = NewAmount1 + CDec(objWRPayHoldbackZ.Field("Amount")) * CDec(objWRPayHoldbackZ.Field("TaxPercent")) / 100
                                        AvailableTaxFreeAmount = AvailableTaxFreeAmount - CDec(objWRPayHoldbackZ.Field("Amount"))
                                    End If

                                    objWRPayHoldbackZ.NextRec()
                                Loop
                                objWRPayHoldbackZ = Nothing

                                ' A minimum-based holdback gives no tax when the whole net
                                ' amount is tax-free. Otherwise the tax is the remaining base
                                ' times the holdback percent, rounded to cents.
                                If CDec(ObjWRPayHoldback.Field("MinimumCount")) > 0 And Not CStr(ObjWRPayHoldback.Field("Type")) = "O" And wAmount = MinAmount Then
                                    NewAmount1 = 0
                                Else
                                    NewAmount1 = NewAmount1 + Round(AvailableTaxFreeAmount * CDec(ObjWRPayHoldback.Field("TaxPercent")) / 100, 2)
                                End If
                            Else
                                ' A fixed person amount is used as is in every pass.
                                NewAmount1 = CDec(ObjWRPayHoldback.Field("PHAmount"))
                            End If

                            If CStr(ObjWRPayHoldback.Field("Type")) = "O" Then
                                HasPayHoldbackDate = True
                            End If

                            NewAmount1 = Round(NewAmount1, 2)
                            ' The input holdback's own result only feeds AvailableAmount and gets
                            ' no new row; after a trial pass, RowAmount replaces it.
                            If CInt(ObjWRPayHoldback.Field("IDWRPayHoldback")) = CInt(.Field("IDWRPayHoldback")) Then
                                AvailableAmount(UH) = NewAmount1
                            Else
                                RowAmount = RowAmount - NewAmount1

                                If CDec(ObjWRPayHoldback.Field("MinimumCount")) > 0 Then
                                    ' Keeps the tax-free amount written on the row from
                                    ' exceeding the gross less the related amounts already
                                    ' taken.
                                    If MinAmountS > OldAmount(UH) - SarmuAmount1 Then
                                        MinAmount = OldAmount(UH) - SarmuAmount1
                                    End If
                                End If

                                ' Each generated row gets the same amount in both amount columns;
                                ' at the end, the base columns are divided by the rate when the
                                ' currency matches.
                                objWDocumentRowsZ.AddNew()
                                objWDocumentRowsZ.Field("Amount") = NewAmount1
                                objWDocumentRowsZ.Field("AmountBase") = NewAmount1
                                ' TaxFreeAmount is filled only on T or T3 rows and only when a
                                ' minimum remains.
                                If (CStr(ObjWRPayHoldback.Field("Type")) = "T" Or CStr(ObjWRPayHoldback.Field("Type")) = "T3") And MinAmount <> 0 Then
                                    objWDocumentRowsZ.Field("TaxFreeAmount") = MinAmount
                                    objWDocumentRowsZ.Field("TaxFreeAmountBase") = MinAmount
                                End If
                                ' Day, hour and quantity come from the candidate input row; the
                                ' analytic IDs come from the paired holdback row.
                                objWDocumentRowsZ.Field("DayCount") = .Field("DayCount")
                                objWDocumentRowsZ.Field("HourCount") = .Field("HourCount")
                                objWDocumentRowsZ.Field("Quantity") = .Field("Quantity")
                                ' Rows carry the period used for this run, which may come from the
                                ' dialog.
                                objWDocumentRowsZ.Field("BeginDate") = lHoldbackDate
                                objWDocumentRowsZ.Field("EndDate") = lHoldbackDateEnd

                                objWDocumentRowsZ.Field("IDWRPayHoldback") = ObjWRPayHoldback.Field("IDWRPayHoldback")
                                objWDocumentRowsZ.Field("IDWRPerson") = .Field("IDWRPerson")
                                objWDocumentRowsZ.Field("IDExpenseAccount") = ObjWRPayHoldback.Field("IDExpenseAccount")
                                objWDocumentRowsZ.Field("IDWRIncome") = ObjWRPayHoldback.Field("IDWRIncome")
                                objWDocumentRowsZ.Field("IDWROECD") = ObjWRPayHoldback.Field("IDWROECD")
                                objWDocumentRowsZ.Field("IDGRCompany") = ObjWRPayHoldback.Field("IDGRCompany")
                                objWDocumentRowsZ.Field("IDWDocument") = lIDDocument
                                ' The article is written only for AccountRegisters holdbacks; the
                                ' selected column is already NULL unless the person amount is 0.
                                If CBool(ObjWRPayHoldback.Field("AccountRegisters")) Then
                                    objWDocumentRowsZ.Field("IDGRArticle") = ObjWRPayHoldback.Field("IDGRArticle")
                                End If
                                objWDocumentRowsZ.Field("IDGRProject") = ObjWRPayHoldback.Field("IDGRProject")
                                objWDocumentRowsZ.Field("IDGRDepartment") = ObjWRPayHoldback.Field("IDGRDepartment")
                                objWDocumentRowsZ.Field("IDDRStore") = ObjWRPayHoldback.Field("IDDRStore")
                                objWDocumentRowsZ.Field("IDWorker") = ObjWRPayHoldback.Field("IDWorker")
                                objWDocumentRowsZ.Field("IDGARegister1") = ObjWRPayHoldback.Field("IDGARegister1")
                                objWDocumentRowsZ.Field("IDGARegister2") = ObjWRPayHoldback.Field("IDGARegister2")
                                objWDocumentRowsZ.Field("IDGARegister3") = ObjWRPayHoldback.Field("IDGARegister3")
                                objWDocumentRowsZ.Field("IDGARegister4") = ObjWRPayHoldback.Field("IDGARegister4")
                                objWDocumentRowsZ.Field("IDGARegister5") = ObjWRPayHoldback.Field("IDGARegister5")
                                objWDocumentRowsZ.Field("IDGBRegister1") = ObjWRPayHoldback.Field("IDGBRegister1")
                                objWDocumentRowsZ.Field("IDGBRegister2") = ObjWRPayHoldback.Field("IDGBRegister2")
                                objWDocumentRowsZ.Field("IDGBRegister3") = ObjWRPayHoldback.Field("IDGBRegister3")
                                objWDocumentRowsZ.Field("IDGBRegister4") = ObjWRPayHoldback.Field("IDGBRegister4")
                                objWDocumentRowsZ.Field("IDGBRegister5") = ObjWRPayHoldback.Field("IDGBRegister5")
                                objWDocumentRowsZ.Update()
                            End If
Next_Holdback:
                            ObjWRPayHoldback.NextRec()
                        Loop
                        ' After a trial pass, the gross tried and the net left become the inputs
                        ' of the next comparison; the closing pass leaves both unchanged.
                        If Not IsCalculated Then
                            NewAmount = OldAmount(UH)
                            AvailableAmount(UH) = RowAmount
                        End If
                        UH = UH + 1
                    Loop
                    ' NewAmount now holds the last gross, which the update below writes as
                    ' AccountAmount on all of this person's rows in the document, the input row
                    ' included.
                    ObjWRPayHoldback = Nothing

                    'Labojam bruto pozīciju summu pēc brutoatlgojuma rēķināšanas
                    mSAFConnect.ExecuteSQL("UPDATE WDocumentRow" & vbCrLf & _
                                           "SET AccountAmount=" & SQLDouble(NewAmount) & _
                                               ", AccountAmountBase=" & SQLDouble(NewAmount) & vbCrLf & _
                                           "WHERE IDWDocument=" & lIDDocument & " AND IDWRPerson=" & .Field("IDWRPerson"))

                End If
                .NextRec()
            Loop
        End With
        objWDocumentRowsZ = Nothing

        If Not ISAFCallback Is Nothing Then
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
        End If

        'Izdzēšam pozīcijas ar 0 brutoatlgojuma un neapliekamās summas
        mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & lIDDocument & " AND Amount=0 AND TaxFreeAmount=0 AND Quantity=0", SQLExecuteEnum.sqlAdministrate)

        ' With a holdback or category filter, any row whose holdback falls outside it is
        ' removed, including input rows.
        If bWhereStr <> "" Then
            mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow" & vbCrLf & _
                      "WHERE IDWDocument=" & lIDDocument & vbCrLf & _
                          vbTab & "AND NOT EXISTS(SELECT * FROM WRPayHoldback H with (nolock) WHERE H.ID=WDocumentRow.IDWRPayHoldback" & bWhereStr & ")", SQLExecuteEnum.sqlAdministrate)
        End If
' Both the stored procedure route and the local route continue here.
ExitCalculation:
        If Not ISAFCallback Is Nothing Then
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
        End If

        ' lCurRate holds the reference currency ID. When the document is in that currency,
        ' amounts become Base / rate rounded to cents; for example, base 100 at rate 2 gives
        ' 50.00. A zero rate leaves the amounts unchanged.
        lCurRate = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
        ' The header is reopened for update; a missing header reaches Err_ with the generic
        ' message.
        objWDocumentRowsZ = mSAFConnect.Parent.InitObject("WDHoldback", "", "ID=" & lIDDocument, "", dbUpdate)
        With objWDocumentRowsZ
            If .EOF Then
                GoTo Err_
            End If
            objParams2 = mSAFConnect.Parent.newISAFParams
            ' The params for AfterUpdate carry the ID and the IsCreated and CreatedByWDAccount
            ' flags; CreateBrutoAmounts is added only in the currency branch.
            ServFunctions.SAFServFunctions.ParamsValue(objParams2, "ID", "1") = .Field("ID")
            ServFunctions.SAFServFunctions.ParamsValue(objParams2, "IsCreated") = True
            ServFunctions.SAFServFunctions.ParamsValue(objParams2, "CreatedByWDAccount") = True

            If CInt(.Field("IDGRCurrency")) = lCurRate Then
                ' The rate is the reference currency's rate on the document's DealDate.
                lRate = ServFunctions.SAFServFunctions.CurRate(mSAFConnect, lCurRate, CDate(.Field("DealDate")))
                ServFunctions.SAFServFunctions.ParamsValue(objParams2, "CreateBrutoAmounts") = True

                If lRate <> 0 Then
                    mSAFConnect.ExecuteSQL("UPDATE WDocumentRow" & vbCrLf & _
                                           "SET Amount=round(AmountBase/" & SQLDouble(lRate) & ",2)" & vbCrLf & _
                                           vbTab & ", AccountAmount=round(AccountAmountBase/" & SQLDouble(lRate) & ",2)" & vbCrLf & _
                                           vbTab & ", TaxFreeAmount=round(TaxFreeAmountBase/" & SQLDouble(lRate) & ",2)" & vbCrLf & _
                                           "WHERE IDWDocument=" & .Field("ID"), SQLExecuteEnum.sqlAdministrate)
                End If
            End If
            ' AfterUpdate runs on both routes and in both currency cases.
            .Execute("AfterUpdate", objParams2, 0)

            ' The log is written only when the audit setting for WDHoldback returns 8.
            If mSAFConnect.GetAudit(0, "Document", "WDHoldback", 0, 8) = 8 Then
                ' DocDate is passed as a whole-day OLE Automation number.
                mSAFConnect.WriteLog(LogActionEnum.sdalModify, "WDHoldback", .Field("ID"), "WDHoldback Created/Updated (from: WDAccount)", .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate))
            End If

            ' TargetID receives the document ID.
            ServFunctions.SAFServFunctions.ParamsValue(pParams, "TargetID", 1) = .Field("ID")
        End With
        objWDocumentRowsZ = Nothing

        If Not ISAFCallback Is Nothing Then
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
        End If

        ' Success flags for the caller. CreatePayoutRow = True keeps the generic error out.
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "HoldbackOK") = True
        ' ReturnID echoes the input ID.
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "ReturnID") = ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1")
        CreatePayoutRow = True
Err_:
        ' Only this error number keeps its own description as the message; other errors leave sErr
        ' as it was, and with sErr empty the generic message applies.
        If Err.Number = -2147220883 Then
            sErr = Err.Description
        End If
        ' Clearing first keeps the cleanup steps from seeing the earlier error.
        Err.Clear()
        ' Cleanup ignores its own errors so a failure here cannot jump back into Err_.
        On Error Resume Next
        ' Each table is dropped only once it has been named; IF OBJECT_ID skips a table that was
        ' never created.
        If Trim(sList1) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sList1 & "', N'U') IS NOT NULL DROP TABLE " & sList1, SQLExecuteEnum.sqlAdministrate)
        End If
        If Trim(sList2) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sList2 & "', N'U') IS NOT NULL DROP TABLE " & sList2, SQLExecuteEnum.sqlAdministrate)
        End If

        ' No message after success, cancel or a declined confirmation, because CreatePayoutRow
        ' is True in each.
        If CreatePayoutRow = False And sErr = "" Then
            sErr = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.slDefault, SAFLanguageEnum.slUserSetting)
        End If

        ' Recordsets and params are released on every exit path.
        objWDocumentRows = Nothing
        objParams1 = Nothing

        If Not ISAFCallback Is Nothing Then
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Progress, "", Nothing)
            ' Messages are shown only when UI is allowed; Ready is always sent when a callback
            ' exists.
            If sErr <> "" And Not CBool(ServFunctions.SAFServFunctions.ParamsValue(pParams, "NoUI")) Then
                ISAFCallback.MsgBox(1001, sErr, SAFMsgBoxStyle.smbExclamation + SAFMsgBoxStyle.smbOK, "", "", 0)
            End If
            ' Ready is sent last, after any message.
            ISAFCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Ready, "", Nothing)
        End If
    End Function
End Class
