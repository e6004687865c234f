' Generates the payroll rows of one WDAccount document and returns its ID through the parameter
' set. It reads the document's period and ID filters, then selects every active person paired with
' a matching pay account. For each pair it works out days, hours and an amount from the holiday
' calendar, a formula, or the account's tariff, and inserts the rows. It then subtracts what other
' documents dated in the period already hold, drops rows that net to zero and renumbers the rest.
' An optional callback supplies confirmation, an input dialog, progress and messages, and every
' exit, normal or not, passes through Err_Label.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WDAccount
	Implements ISAFObject
	Implements ISAFCallback

	'called formulas
	'		Wages.WorkdayCount(BeginDate,EndDate,HourCount,WorkDays)

    Function CreateWDAccountAll(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        Dim rs, rsT, rsH, rs1, rsD, rsP As ISAFObject
        Dim Position As Integer
        Dim FieldName As String
        Dim DocID, IDWRPayAccount, IDWRPerson As Integer
        Dim DayCount, HourCount, Amount, Rate, Quantity, ResDayCount, ResHours, ResAmount, DayRate, WorkDays As Decimal
        Dim BeginDate, EndDate, LastDate, EndDateWork, DocDate, MonthBeginDate, MonthEndDate As Date
        Dim PayRows() As Date
        Dim EndRows() As Date
        Dim wp, ParserParams As SAFParamsTypeLib.ISAFParams
        Dim pExpr As WQExprParser
        Dim WorkerSubType As Boolean
        Dim bCancel As Boolean
        Dim Result As Object
        Dim MaxHours, ResHourCount, WorkHours As Integer
        Dim sErr As String = ""
        Dim hcb As ISAFCallback = Nothing
        Dim FilterOrder, FilterOrder1, RVariablesFn As String
        Dim RVariables() As String
        Dim SLastDate As Integer

        ' Any runtime error from here on jumps to Err_Label. That includes the error raised by
        ' IDList for a malformed ID list. With bCancel still False, the user then sees a generic
        ' creation error.
        On Error GoTo Err_Label
        Dim UserID As Integer = mSAFConnect.UserID

        'document ID
        DocID = ParamsValue(pParams, "ID", "1")

        ' The callback is optional. Without it no confirmation, dialog, progress or message is
        ' shown, and existing rows are replaced silently.
        If pParams.Exists("CallBack") Then
            hcb = ParamsValue(pParams, "CallBack")
        End If

        'check for existing document rows
        rsT = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM WDocumentRow WHERE IDWDocument=" & DocID, "", "", "", SAFRecordSetType.saftypeDynamic)
        ' Confirmation is asked only when rows already exist and a callback is present. Answering
        ' No jumps to Err_Label with bCancel set, so no error message follows.
        If CInt(rsT.Field("c")) > 0 And Not hcb Is Nothing Then
            If hcb.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_WagesCreateDocConfirm", SAFLanguageEnum.saflangCurrent, SAFLanguageEnum.saflangDefault), SAFMsgBoxStyle.MsgBoxYesNo Or SAFMsgBoxStyle.MsgBoxQuestion, "", "", 0) = SAFMsgBoxResult.MsgBoxNo Then
                bCancel = True
                GoTo Err_Label
            End If
        End If
        rsT = Nothing

        Randomize()

        SLastDate = "9" & Format(Int((99999 * Rnd()) + 1), "00000")

        ' These 16 dimension field names drive the per-row SQL built in the loop below. The
        ' document's value wins over the person's and account's values for each of them.
        ReDim RVariables(15)

        RVariables(0) = "IDGRCompany"
        RVariables(1) = "IDGRProject"
        RVariables(2) = "IDGRDepartment"
        RVariables(3) = "IDDRStore"
        RVariables(4) = "IDWorker"
        RVariables(5) = "IDGARegister1"
        RVariables(6) = "IDGARegister2"
        RVariables(7) = "IDGARegister3"
        RVariables(8) = "IDGARegister4"
        RVariables(9) = "IDGARegister5"
        RVariables(10) = "IDGBRegister1"
        RVariables(11) = "IDGBRegister2"
        RVariables(12) = "IDGBRegister3"
        RVariables(13) = "IDGBRegister4"
        RVariables(14) = "IDGBRegister5"
        RVariables(15) = "IDExpenseAccount"

        'container document data
        rs1 = mSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, DocDate, PayoutDate, WRPayAccountIDs, WRPayAccountCatIDs, WRPersonIDs, EREmployeeCatIDs" & vbCrLf & _
            "	, IDExpenseAccount, IDGRCompany, NULL AS IDGRArticle, IDGRProject, IDGRDepartment, IDDRStore, IDWorker" & vbCrLf & _
            "	, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf & _
            "FROM WDAccount WHERE ID=" & DocID, "", "", "", SAFRecordSetType.saftypeReadOnly)
        ' When no document with this ID exists, the code ends without creating anything. With
        ' bCancel False, this path reports the generic creation error.
        If rs1.EOF Then
            rs1 = Nothing
            GoTo Err_Label
        End If
        With rs1
            DocDate = .Field("DocDate")
            ' Dates before 1900 count as unset. The period then becomes the whole month of
            ' DocDate: day 1 through the last day, for example day 1 to day 30 for a 30-day month.
            If CDate(.Field("BeginDate")) < #1/1/1900# Or CDate(.Field("EndDate")) < #1/1/1900# Then
                BeginDate = DateSerial(Year(DocDate), Month(DocDate), 1)
                EndDate = DateSerial(Year(DocDate), Month(DocDate), 1).AddMonths(1).AddDays(-1)
            Else
                BeginDate = .Field("BeginDate")
                EndDate = .Field("EndDate")
            End If

            ' Each ID list is validated and normalised by IDList before it is placed in the SQL.
            ' An empty account list leaves FilterOrder empty, and the check below rejects that
            ' case.
            FilterOrder = If(Trim(CStr(.Field("WRPayAccountIDs"))) = "", "", " AND A.ID IN (" & IDList(CStr(.Field("WRPayAccountIDs"))) & ")")
            If CStr(.Field("WRPayAccountCatIDs")) <> "" Then
                FilterOrder = FilterOrder & " AND EXISTS(SELECT * FROM WRPayAccountCatRel X WHERE A.ID=X.IDWRPayAccount AND X.IDWRPayAccountCat IN (" & IDList(CStr(.Field("WRPayAccountCatIDs"))) & "))"
            End If

            ' Person filters use alias P and pay-account filters use alias A. Both strings are
            ' appended unchanged to the WHERE clause of the person/account query.
            FilterOrder1 = If(Trim(CStr(.Field("WRPERSONIDS"))) = "", "", " AND P.ID IN (" & IDList(CStr(.Field("WRPERSONIDS"))) & ")")
            If CStr(.Field("EREmployeeCatIDs")) <> "" Then
                FilterOrder1 = FilterOrder1 & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN (" & IDList(CStr(.Field("EREmployeeCatIDs"))) & "))"
            End If
        End With

        ' Persons whose RECORD_STATE is 'A' are always excluded, even when no person or category
        ' IDs were given.
        FilterOrder1 = FilterOrder1 & " AND P.RECORD_STATE<>'A'"

        'order filter
        If FilterOrder = "" Then
            If Not hcb Is Nothing Then
                hcb.MsgBox(1001, mSAFConnect.Parent.Translate("Err_MissingPayAccount", SAFLanguageEnum.saflangCurrent, SAFLanguageEnum.saflangDefault), SAFMsgBoxStyle.MsgBoxOkOnly Or SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
            GoTo Err_Label
        End If

        wp = mSAFConnect.Parent.newISAFParams
        ' The dialog appears only with a callback and without the NoUI flag. The zero values
        ' offered mean "not overridden": in the calculation, a non-zero DayCount, HourCount,
        ' Amount or Quantity replaces the computed value for every row.
        If Not hcb Is Nothing And Not CBool(ParamsValue(pParams, "NoUI")) Then
            ParamsValue(wp, "BeginDate") = BeginDate
            ParamsValue(wp, "BeginDate", "DateFormat") = True
            ParamsValue(wp, "BeginDate", "DefaultValue") = BeginDate
            ParamsValue(wp, "EndDate") = EndDate
            ParamsValue(wp, "EndDate", "DateFormat") = True
            ParamsValue(wp, "EndDate", "DefaultValue") = EndDate
            ParamsValue(wp, "DayCount") = 0
            ParamsValue(wp, "DayCount", "DefaultValue") = 0
            ParamsValue(wp, "HourCount") = 0
            ParamsValue(wp, "HourCount", "DefaultValue") = 0
            ParamsValue(wp, "Amount") = 0
            ParamsValue(wp, "Amount", "DefaultValue") = 0
            ParamsValue(wp, "Amount", "NumericFormat") = True
            ParamsValue(wp, "Quantity") = 0
            ParamsValue(wp, "Quantity", "DefaultValue") = 0
            ParamsValue(wp, "Quantity", "NumericFormat") = True

            ' If the user cancels, the method ends quietly. If the user confirms, the edited dates
            ' replace the document's period for the whole run, including the later subtraction of
            ' other documents.
            If hcb.InputBox(1001, wp, SAFMsgBoxStyle.MsgBoxOkCancel, mSAFConnect.Parent.Translate("CreateWDAccountAll", SAFLanguageEnum.saflangCurrent, SAFLanguageEnum.saflangDefault)) Then
                BeginDate = ParamsValue(wp, "BeginDate")
                EndDate = ParamsValue(wp, "EndDate")
                DayCount = ParamsValue(wp, "DayCount")
                HourCount = ParamsValue(wp, "HourCount")
                Amount = ParamsValue(wp, "Amount")
                Quantity = ParamsValue(wp, "Quantity")
            Else
                bCancel = True
                GoTo Err_Label
            End If
        End If
        wp = Nothing

        If Not hcb Is Nothing Then
            ' The progress bar is set up for 8 steps. Each later SAFprogresIncrease advances it by
            ' one.
            hcb.Notify(1001, enuSAFNotifies.SAFprogresInit, "", 8)
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If

        ' All existing rows of the document are removed before regeneration. Rows are never merged
        ' or updated in place.
        mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & DocID, SQLExecuteEnum.sqlexecRowCount)

        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If
        On Error Resume Next
        ' Dropping the per-user temporary table may fail harmlessly, so errors are ignored for
        ' that statement only. Normal error handling resumes immediately after it.
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpPayAccountList_" & UserID & "', N'U') IS NOT NULL DROP TABLE tmpPayAccountList_" & UserID, SQLExecuteEnum.sqlexecRowCount)
        On Error GoTo Err_Label
        ' The table name carries the user ID, so concurrent users get separate tables.
        ' SortPayAccount fills it with AccountID/SortNo pairs, and those pairs fix the order of
        ' accounts within each person.
        mSAFConnect.ExecuteSQL("CREATE TABLE tmpPayAccountList_" & UserID & " (AccountID int, SortNo int)", SQLExecuteEnum.sqlexecRowCount)
        SortPayAccount(False, "tmpPayAccountList_" & UserID)
        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If

        ' This user option chooses whether the IDWorker column of the person query comes from
        ' P.IDEREmployee or P.IDWorker.
        WorkerSubType = mSAFConnect.GetUserOption(0, "Wages", "PersonIsWorker", 0, False)
        ' This query produces one row per person and pay-account pair, using a cross join narrowed
        ' by the filters. A person must have started by DocDate. Their end and freeze dates must
        ' each be the zero date (meaning open) or on or after DocDate. The ORDER BY groups a
        ' person's accounts together.
        rsP = mSAFConnect.Parent.InitObject("SELECT P.ID AS IDWRPerson, A.ID AS IDWRpayAccount, A.Type AS TariffCount, P.WorkDayHours, P.WorkEndDate AS WEnd" & vbCrLf & _
            "	, P.IDExpenseAccount, P.IDGRCompany, NULL AS IDGRArticle, P.IDGRProject, P.IDGRDepartment, P.IDDRStore" & vbCrLf & _
            "	, " & If(WorkerSubType, "P.IDEREmployee", "P.IDWorker") & " as IDWorker" & vbCrLf & _
            "	, P.IDGARegister1, P.IDGARegister2, P.IDGARegister3, P.IDGARegister4, P.IDGARegister5, P.IDGBRegister1, P.IDGBRegister2, P.IDGBRegister3, P.IDGBRegister4, P.IDGBRegister5" & vbCrLf & _
            "FROM WRPerson P, WRPayAccount A, tmpPayAccountList_" & UserID & " T" & vbCrLf & _
            "WHERE A.ID=T.AccountID" & FilterOrder1 & FilterOrder & vbCrLf & _
            "	AND P.WorkBeginDate<=" & SQLDate(DocDate, False, False) & vbCrLf & _
            "	AND (P.WorkEndDate=cast('1899-12-30T00:00:00' as datetime) OR P.WorkEndDate>=" & SQLDate(DocDate, False, False) & ") and (P.EmplFreezeDate=cast('1899-12-30T00:00:00' as datetime) OR P.EmplFreezeDate>=" & SQLDate(DocDate, False, False) & ")" & vbCrLf & _
            "ORDER BY P.ID, T.SortNo, A.ID", "", "", "", SAFRecordSetType.saftypeReadOnly)
        ' If no person matches, the code skips straight to Done_Label. This is a normal finish
        ' with an empty document, and no error is shown.
        If rsP.EOF Then
            GoTo Done_Label
        End If

        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If

        ' The WRHoliday object's WorkdayCount method takes BeginDate/EndDate, and optionally
        ' IDWRPerson and Calendar, in a parameter set. It writes WorkDays and HourCount back into
        ' that same set.
        rsD = mSAFConnect.Parent.NewObject("WRHoliday")

        ' The filter "0 = 1" opens an empty dynamic recordset of WDocumentRow. It is used only to
        ' add new rows.
        rs = mSAFConnect.Parent.InitObject("WDocumentRow", "", "0 = 1", "", SAFRecordSetType.saftypeDynamic)

        MonthBeginDate = DateSerial(Year(BeginDate), Month(BeginDate), 1)
        MonthEndDate = DateSerial(Year(BeginDate), Month(BeginDate), 1).AddMonths(1).AddDays(-1)

        wp = mSAFConnect.Parent.newISAFParams
        ParamsValue(wp, "BeginDate") = MonthBeginDate
        ParamsValue(wp, "EndDate") = MonthEndDate
        rsD.Execute("WorkdayCount", wp, 0)
        WorkDays = ParamsValue(wp, "WorkDays")
        WorkHours = ParamsValue(wp, "HourCount")
        wp = Nothing

        ' ParserParams is handed to the parser at Init and stays shared for the whole loop. Before
        ' each Evaluate, the code writes that formula's inputs into it. After a failure, the code
        ' reads the Error entry from it. Values such as Days and Hours are not cleared between
        ' evaluations.
        ParserParams = mSAFConnect.Parent.newISAFParams
        ParamsValue(ParserParams, "SAFServer") = mSAFConnect.Parent
        ParamsValue(ParserParams, "QueryTable") = "WQList"
        pExpr = New WQExprParser
        pExpr.Init(ParserParams)

        'data source rows cycle
        Do While Not rsP.EOF 'rows
            'create container document dynamic part
            RVariablesFn = ""

            ' This builds the select-list tail for the account query. Take IDGRProject: if the
            ' document sets 5, the result is ", 5 AS IDGRProject". If the document has 0 and the
            ' person has 12, it is ", isnull(PA.IDGRProject,12) as IDGRProject". If both are 0, it
            ' is ", isnull(PA.IDGRProject,A.IDGRProject) as IDGRProject".
            For Position = 0 To UBound(RVariables)
                FieldName = RVariables(Position)
                If CDec(rs1.Field(FieldName)) <> 0 Then
                    'if default for document
                    RVariablesFn = RVariablesFn & ", " & CStr(rs1.Field(FieldName)) & " AS " & FieldName
                Else
                    RVariablesFn = RVariablesFn & ", isnull(PA." & FieldName & "," & If(CLng(rsP.Field(FieldName)) = 0, "A." & FieldName, CStr(rsP.Field(FieldName))) & ") as " & FieldName
                End If
            Next Position

            IDWRPerson = rsP.Field("IDWRPerson")
            IDWRPayAccount = rsP.Field("IDWRPayAccount")

            ' This fetches one account row, left-joined to the person's account assignment whose
            ' validity overlaps the period. The zero date marks an open end. If no assignment
            ' exists, all PA columns are NULL. Formulas F, F3 and F5 come from the person's
            ' assignment, while F2, F4 and F6 are the account's defaults.
            rsT = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.NotSaveWorkTime, PA.Quantity, PA.TariffType, PA.IDWRPayAccount, PA.IDWRPerson, PA.Amount, PA.BeginDate, PA.EndDate" & vbCrLf & _
                "	, PA.IDBRAccount, isnull(PA.IDWRIncome,A.IDWRIncome) as IDWRIncome, isnull(PA.IDWROECD,A.IDWROECD) as IDWROECD, PA.IDGRArticle" & vbCrLf & _
                "	, F.Formula, F2.Formula AS AFormula, F3.Formula AS DFormula, F4.Formula AS DAFormula, F5.Formula AS HFormula, F6.Formula AS HAFormula" & RVariablesFn & vbCrLf & _
                "FROM WRPayAccount A" & vbCrLf & _
                "	LEFT JOIN (SELECT * FROM WRPersonAccount PA" & vbCrLf & _
                "			WHERE PA.IDWRPerson=" & IDWRPerson & vbCrLf & _
                "				AND (PA.BeginDate=cast('1899-12-30T00:00:00' as datetime) OR PA.BeginDate<=" & SQLDate(EndDate, False, False) & ")" & vbCrLf & _
                "				AND (PA.EndDate=cast('1899-12-30T00:00:00' as datetime) OR PA.EndDate>=" & SQLDate(BeginDate, False, False) & ")) PA ON A.ID=PA.IDWRPayAccount" & vbCrLf & _
                "	LEFT JOIN WRFormula F ON PA.IDWRFormula=F.ID" & vbCrLf & _
                "	LEFT JOIN WRFormula F2 ON A.IDWRFormula=F2.ID" & vbCrLf & _
                "	LEFT JOIN WRFormula F3 ON PA.IDDayFormula=F3.ID" & vbCrLf & _
                "	LEFT JOIN WRFormula F4 ON A.IDDayFormula=F4.ID" & vbCrLf & _
                "	LEFT JOIN WRFormula F5 ON PA.IDHourFormula=F5.ID" & vbCrLf & _
                "	LEFT JOIN WRFormula F6 ON A.IDHourFormula=F6.ID" & vbCrLf & _
                "WHERE A.ID=" & IDWRPayAccount, "", "", "", SAFRecordSetType.saftypeReadOnly)

            With rsT
                ' These defaults apply only when the pair is skipped below. Otherwise they are
                ' overwritten by the period bounds.
                LastDate = #12/30/1899#
                EndDateWork = #12/30/1899#

                MaxHours = 0
                ResAmount = 0

                ' A Quantity override from the dialog replaces the person's quantity. The
                ' resulting rate is written to every row and passed to each formula.
                If Quantity = 0 Then
                    Rate = .Field("Quantity")
                Else
                    Rate = Quantity
                End If

                ' A pair produces no row when the dialog gave no overrides, the assignment amount
                ' is zero and none of the six formulas is filled.
                If Amount = 0 And DayCount = 0 And HourCount = 0 And CDec(.Field("Amount")) = 0 And CStr(.Field("DFormula")) = "" And CStr(.Field("DAFormula")) = "" And CStr(.Field("HFormula")) = "" And CStr(.Field("HAFormula")) = "" And CStr(.Field("Formula")) = "" And CStr(.Field("AFormula")) = "" Then
                    GoTo NextRow
                End If

                LastDate = BeginDate
                EndDateWork = EndDate
                ' Exactly one period, from BeginDate to EndDate, is set up, so the loop below runs
                ' once per pair.
                ReDim PayRows(0)
                PayRows(0) = LastDate
                ReDim EndRows(0)
                EndRows(0) = EndDateWork
                For Position = 0 To UBound(PayRows)
                    LastDate = PayRows(Position)
                    EndDateWork = EndRows(Position)

                    MonthBeginDate = DateSerial(Year(BeginDate), Month(BeginDate), 1)
                    MonthEndDate = DateSerial(Year(BeginDate), Month(BeginDate), 1).AddMonths(1).AddDays(-1)

                    ' This gets the month's working days and hours for this person. The Calendar
                    ' flag is added for tariff counts C and A. The results feed DayRate and the
                    ' default monthly divisor used for amounts.
                    wp = mSAFConnect.Parent.newISAFParams
                    ParamsValue(wp, "BeginDate") = MonthBeginDate
                    ParamsValue(wp, "EndDate") = MonthEndDate
                    ParamsValue(wp, "IDWRPerson") = IDWRPerson
                    If CStr(rsP.Field("TariffCount")) = "C" Or CStr(rsP.Field("TariffCount")) = "A" Then
                        ParamsValue(wp, "Calendar") = True
                    End If
                    rsD.Execute("WorkdayCount", wp, 0)
                    WorkDays = ParamsValue(wp, "WorkDays")
                    WorkHours = ParamsValue(wp, "HourCount")
                    wp = Nothing

                    ' The hours per day fall back in a fixed order: the person's value, then the
                    ' user option, then 8.
                    MaxHours = rsP.Field("WorkDayHours")
                    If MaxHours = 0 Then
                        MaxHours = mSAFConnect.GetUserOption(0, "Wages", "WorkDayHours", 0, False)
                    End If
                    If MaxHours = 0 Then
                        MaxHours = 8
                    End If

                    ' This is the month's expected hours, used as the divisor for tariff P. For
                    ' example, 21 working days × 8 hours − 4 = 164.
                    DayRate = (WorkDays * MaxHours) - WorkHours

                    ResHourCount = 0
                    ' Tariff count A counts calendar days inclusive: a period from day 1 to day 31
                    ' gives 30 + 1 = 31. Tariff count C also subtracts WRHoliday records whose
                    ' BeginDate lies in the period. Any other value takes both days and hours from
                    ' WorkdayCount for this person.
                    If CStr(rsP.Field("TariffCount")) = "A" Then
                        ResDayCount = DateDiff(DateInterval.Day, LastDate, EndDateWork) + 1
                    ElseIf CStr(rsP.Field("TariffCount")) = "C" Then
                        ResDayCount = DateDiff(DateInterval.Day, LastDate, EndDateWork) + 1
                        rsH = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM WRHoliday" & vbCrLf & _
                            "WHERE BeginDate BETWEEN " & SQLDate(LastDate, False, False) & " AND " & SQLDate(EndDateWork, False, False), "", "", "", SAFRecordSetType.saftypeReadOnly)
                        If Not rsH.EOF Then
                            ResDayCount = ResDayCount - CDec(rsH.Field("c"))
                        End If
                        ' The holiday count recordset is released explicitly before it is cleared.
                        rsH.Attributes(ISAFObjectAttributeEnum.safattrReleaseObject) = True
                        rsH = Nothing
                    Else
                        wp = mSAFConnect.Parent.newISAFParams
                        ParamsValue(wp, "BeginDate") = LastDate
                        ParamsValue(wp, "EndDate") = EndDateWork
                        ParamsValue(wp, "IDWRPerson") = IDWRPerson
                        rsD.Execute("WorkdayCount", wp, 0)
                        ResDayCount = ParamsValue(wp, "WorkDays")
                        ResHourCount = ParamsValue(wp, "HourCount")
                        wp = Nothing
                    End If

                    'day rate value
                    If DayCount <> 0 Then
                        ResDayCount = DayCount
                    ElseIf Trim(CStr(.Field("DFormula"))) <> "" Or Trim(CStr(.Field("DAFormula"))) <> "" Then
                        ' The Filter setting keeps this document's own rows out of formula
                        ' lookups. Since those rows were deleted earlier, this mainly guards
                        ' against reading partial results.
                        ParamsValue(ParserParams, "Filter") = "IDWDocument <> " & DocID
                        ParamsValue(ParserParams, "WRPERSONIDS") = IDWRPerson
                        ParamsValue(ParserParams, "IDWRPayAccount") = IDWRPayAccount
                        ParamsValue(ParserParams, "BeginDate") = LastDate
                        ParamsValue(ParserParams, "EndDate") = EndDateWork
                        ParamsValue(ParserParams, "DocDate") = DocDate
                        ParamsValue(ParserParams, "AmountField") = "DayCount"
                        ParamsValue(ParserParams, "Quantity") = Rate
                        ParamsValue(ParserParams, "Amount") = .Field("Amount")

                        If Trim(CStr(.Field("DFormula"))) = "" Then
                            Result = pExpr.Evaluate(Trim(CStr(.Field("DAFormula"))), False)
                        Else
                            Result = pExpr.Evaluate(Trim(CStr(.Field("DFormula"))), False)
                        End If
                        ' A formula that evaluates to Nothing aborts the whole run. The parser's
                        ' Error text becomes the message shown to the user.
                        If IsNothing(Result) Then
                            sErr = ParamsValue(ParserParams, "Error")
                            GoTo Err_Label
                        End If
                        ResDayCount = Result
                    End If

                    'hour rate value
                    If HourCount <> 0 Then
                        ResHours = HourCount
                    ElseIf Trim(CStr(.Field("HFormula"))) <> "" Or Trim(CStr(.Field("HAFormula"))) <> "" Then
                        ParamsValue(ParserParams, "Filter") = "IDWDocument <> " & DocID
                        ParamsValue(ParserParams, "WRPERSONIDS") = IDWRPerson
                        ParamsValue(ParserParams, "IDWRPayAccount") = IDWRPayAccount
                        ParamsValue(ParserParams, "BeginDate") = LastDate
                        ParamsValue(ParserParams, "EndDate") = EndDateWork
                        ParamsValue(ParserParams, "DocDate") = DocDate
                        ParamsValue(ParserParams, "AmountField") = "HourCount"
                        ParamsValue(ParserParams, "Quantity") = Rate
                        ParamsValue(ParserParams, "Amount") = .Field("Amount")

                        If Trim(CStr(.Field("HFormula"))) = "" Then
                            Result = pExpr.Evaluate(Trim(CStr(.Field("HAFormula"))), False)
                        Else
                            Result = pExpr.Evaluate(Trim(CStr(.Field("HFormula"))), False)
                        End If
                        If IsNothing(Result) Then
                            sErr = ParamsValue(ParserParams, "Error")
                            GoTo Err_Label
                        End If
                        ResHours = Result
                    Else
                        ResHours = (ResDayCount * MaxHours) - ResHourCount
                    End If

                    'amount value
                    If Amount <> 0 Then
                        ResAmount = Amount
                    ElseIf Not (Trim(CStr(.Field("Formula"))) = "" And Trim(CStr(.Field("AFormula"))) = "") Then
                        ResAmount = .Field("Amount")

                        ParamsValue(ParserParams, "Filter") = "IDWDocument <> " & DocID
                        ParamsValue(ParserParams, "WRPERSONIDS") = IDWRPerson
                        ParamsValue(ParserParams, "IDWRPayAccount") = IDWRPayAccount
                        ParamsValue(ParserParams, "BeginDate") = LastDate
                        ParamsValue(ParserParams, "EndDate") = EndDateWork
                        ParamsValue(ParserParams, "DocDate") = DocDate
                        ParamsValue(ParserParams, "Days") = ResDayCount
                        ParamsValue(ParserParams, "Hours") = ResHours
                        ParamsValue(ParserParams, "AmountField") = "AmountBase"
                        ParamsValue(ParserParams, "Quantity") = Rate
                        ParamsValue(ParserParams, "Amount") = ResAmount

                        If Trim(CStr(.Field("Formula"))) = "" Then
                            Result = pExpr.Evaluate(Trim(CStr(.Field("AFormula"))), False)
                        Else
                            Result = pExpr.Evaluate(Trim(CStr(.Field("Formula"))), False)
                        End If
                        If IsNothing(Result) Then
                            sErr = ParamsValue(ParserParams, "Error")
                            GoTo Err_Label
                        End If
                        ResAmount = Result
                    Else
                        ' These tariff amounts apply without a formula. For T, hours × amount: 160
                        ' × 12.5 = 2000. For P, amount ÷ DayRate × hours: 3280 ÷ 164 × 82 = 1640.
                        ' Otherwise, amount ÷ WorkDays × days: 2100 ÷ 21 × 10 = 1000.
                        If CStr(.Field("TariffType")) = "T" Then
                            ResAmount = CDec(.Field("Amount")) * ResHours
                        ElseIf CStr(.Field("TariffType")) = "P" Then
                            ResAmount = (CDec(.Field("Amount")) / DayRate) * ResHours
                        Else
                            ResAmount = (CDec(.Field("Amount")) / WorkDays) * ResDayCount
                        End If
                    End If
                    ResAmount = Round(ResAmount, 2)

                    ' A non-zero MinValue on the account rounds the amount to the nearest multiple
                    ' of it, working in hundredths. With MinValue 0.05, 123.37 gives 12337 Mod 5 =
                    ' 2, which is below 2.5, so the result is 123.35. The value 123.38 gives 3,
                    ' which is 2.5 or more, so 0.02 is added to reach 123.40.
                    rsH = mSAFConnect.Parent.InitObject("SELECT MinValue FROM WRPayAccount WHERE ID=" & IDWRPayAccount, "", "", "", SAFRecordSetType.saftypeReadOnly)
                    If Not rsH.EOF Then
                        If CDec(rsH.Field("MinValue")) <> 0 Then
                            If (ResAmount * 100) Mod (CDec(rsH.Field("MinValue")) * 100) < ((CDec(rsH.Field("MinValue")) * 100) / 2) Then
                                ResAmount = ResAmount - (((ResAmount * 100) Mod (CDec(rsH.Field("MinValue")) * 100)) / 100)
                            Else
                                ResAmount = ResAmount + (((CDec(rsH.Field("MinValue")) * 100) - ((ResAmount * 100) Mod (CDec(rsH.Field("MinValue")) * 100))) / 100)
                            End If
                        End If
                    End If
                    rsH.Attributes(ISAFObjectAttributeEnum.safattrReleaseObject) = True
                    rsH = Nothing

                    rs.AddNew()
                    rs.Field("Amount") = ResAmount
                    rs.Field("Quantity") = Rate
                    ' Accounts flagged NotSaveWorkTime store only the amount and quantity, with no
                    ' days or hours.
                    If Not CBool(.Field("NotSaveWorkTime")) Then
                        rs.Field("DayCount") = ResDayCount
                        rs.Field("HourCount") = ResHours
                    End If
                    rs.Field("BeginDate") = LastDate
                    rs.Field("EndDate") = EndDateWork
                    rs.Field("IDWRPayAccount") = IDWRPayAccount
                    rs.Field("IDWRPerson") = IDWRPerson
                    rs.Field("IDBRAccount") = .Field("IDBRAccount")
                    rs.Field("IDWRIncome") = .Field("IDWRIncome")
                    rs.Field("IDWROECD") = .Field("IDWROECD")
                    rs.Field("IDExpenseAccount") = .Field("IDExpenseAccount")
                    rs.Field("IDGRArticle") = .Field("IDGRArticle")

                    ' These dimension values come from the SQL built from RVariables. Each already
                    ' follows the precedence order of document, then assignment, then person, then
                    ' account.
                    rs.Field("IDGRCompany") = .Field("IDGRCompany")
                    rs.Field("IDGRProject") = .Field("IDGRProject")
                    rs.Field("IDGRDepartment") = .Field("IDGRDepartment")
                    rs.Field("IDDRStore") = .Field("IDDRStore")
                    rs.Field("IDWorker") = .Field("IDWorker")
                    rs.Field("IDGARegister1") = .Field("IDGARegister1")
                    rs.Field("IDGARegister2") = .Field("IDGARegister2")
                    rs.Field("IDGARegister3") = .Field("IDGARegister3")
                    rs.Field("IDGARegister4") = .Field("IDGARegister4")
                    rs.Field("IDGARegister5") = .Field("IDGARegister5")
                    rs.Field("IDGBRegister1") = .Field("IDGBRegister1")
                    rs.Field("IDGBRegister2") = .Field("IDGBRegister2")
                    rs.Field("IDGBRegister3") = .Field("IDGBRegister3")
                    rs.Field("IDGBRegister4") = .Field("IDGBRegister4")
                    rs.Field("IDGBRegister5") = .Field("IDGBRegister5")

                    rs.Field("IDWDocument") = DocID
                    rs.Update()
                Next Position
' Skipped pairs jump here. The loop moves on to the next person/account row without adding a row.
NextRow:
                rsP.NextRec()
            End With
        Loop

        rs = Nothing
        pExpr = Nothing
        ParserParams = Nothing

        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If

        On Error Resume Next
        ' This per-user table collects totals from all other WDAccount documents dated within the
        ' period. The totals are grouped by pay account, person, worker, account, income and OECD
        ' code.
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpWDAccountRows" & UserID & "', N'U') IS NOT NULL DROP TABLE tmpWDAccountRows" & UserID, SQLExecuteEnum.sqlexecRowCount)
        On Error GoTo Err_Label
        mSAFConnect.ExecuteSQL("CREATE TABLE tmpWDAccountRows" & UserID & " (IDWRPayAccount int, IDWRPerson int, IDWorker int" & vbCrLf & _
            "	, IDBRAccount int, IDWRIncome int, IDWROECD int, PayoutDate datetime" & vbCrLf & _
            "	, DayCount int, HourCount int, Amount money, AccountAmount money" & vbCrLf & _
            "	, Quantity decimal(19,5), TaxFreeAmount decimal(19,5))", SQLExecuteEnum.sqlexecNoCount)
        mSAFConnect.ExecuteSQL("INSERT INTO tmpWDAccountRows" & UserID & "(IDWRPayAccount, IDWRPerson, IDWorker, IDBRAccount, IDWRIncome, IDWROECD, DayCount, HourCount, Amount, AccountAmount, Quantity, TaxFreeAmount)" & vbCrLf & _
            "SELECT R.IDWRPayAccount, R.IDWRPerson, R.IDWorker, R.IDBRAccount, R.IDWRIncome, R.IDWROECD" & vbCrLf & _
            "	, SUM(R.DayCount), SUM(R.HourCount), SUM(R.AmountBase), SUM(R.AccountAmountBase)" & vbCrLf & _
            "	, SUM(R.Quantity), SUM(R.TaxFreeAmountBase)" & vbCrLf & _
            "FROM WDAccount D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument" & vbCrLf & _
            "WHERE (D.DocDate BETWEEN " & SQLDate(BeginDate, False, False) & " AND " & SQLDate(EndDate, False, False) & ") AND D.ID<>" & DocID & vbCrLf & _
            "GROUP BY R.IDWRPayAccount, R.IDWRPerson, R.IDWorker, R.IDBRAccount, R.IDWRIncome, R.IDWROECD", SQLExecuteEnum.sqlexecNoCount)
        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If
        ' This subtracts those totals from the matching rows of this document. NULL keys count as
        ' equal. If this document computed 1000 and earlier documents in the period hold 600, the
        ' row keeps 400. Rows with no counterpart keep their full values.
        mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf & _
            "SET DayCount=R.DayCount-T.DayCount, HourCount=R.HourCount-T.HourCount, Amount=R.Amount-T.Amount" & vbCrLf & _
            "	, AccountAmount=R.AccountAmount-T.AccountAmount, Quantity=R.Quantity-T.Quantity, TaxFreeAmount=R.TaxFreeAmount-T.TaxFreeAmount" & vbCrLf & _
            "from WDocumentRow R, tmpWDAccountRows" & UserID & " T" & vbCrLf & _
            "WHERE R.IDWDocument=" & DocID & vbCrLf & _
            "	AND R.IDWRPayAccount=T.IDWRPayAccount AND R.IDWRPerson=T.IDWRPerson" & vbCrLf & _
            "	AND (R.IDWorker=T.IDWorker OR (R.IDWorker IS NULL AND T.IDWorker IS NULL))" & vbCrLf & _
            "	AND (R.IDBRAccount=T.IDBRAccount OR (R.IDBRAccount IS NULL AND T.IDBRAccount IS NULL))" & vbCrLf & _
            "	AND (R.IDWRIncome=T.IDWRIncome OR (R.IDWRIncome IS NULL AND T.IDWRIncome IS NULL))" & vbCrLf & _
            "	AND (R.IDWROECD=T.IDWROECD OR (R.IDWROECD IS NULL AND T.IDWROECD IS NULL))", SQLExecuteEnum.sqlexecNoCount)
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpWDAccountRows" & UserID & "', N'U') IS NOT NULL DROP TABLE tmpWDAccountRows" & UserID, SQLExecuteEnum.sqlexecRowCount)
        ' Rows that net to zero in amount, account amount, tax-free amount and quantity are
        ' removed after the subtraction.
        mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & DocID & " AND Amount=0 AND AccountAmount=0 AND TaxFreeAmount=0 AND Quantity=0", SQLExecuteEnum.sqlexecNoCount)
        ' The remaining rows are renumbered 1..n, ordered by pay-account code and then person
        ' code.
        mSAFConnect.ExecuteSQL("update R" & vbCrLf & _
            "set SortNo=R1.SortNo" & vbCrLf & _
            "from WDocumentRow R" & vbCrLf & _
            "    inner join (select R.ID, row_number() over (order by A.Code, P.Code) as SortNo" & vbCrLf & _
            "            from WDocumentRow R" & vbCrLf & _
            "                inner join WRPayAccount A on A.ID=R.IDWRPayAccount" & vbCrLf & _
            "                inner join WRPerson P on P.ID=R.IDWRPerson" & vbCrLf & _
            "            where R.IDWDocument=" & DocID & ") R1 on R.ID=R1.ID" & vbCrLf & _
            "where R.IDWDocument=" & DocID, SQLExecuteEnum.sqlexecRowCount)
        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If

        ' The document is reopened so that its AfterUpdate runs with IsCreated set. If the
        ' document has disappeared, the run ends with the generic error.
        rs = mSAFConnect.Parent.InitObject("WDAccount", "", "ID=" & DocID, "", SAFRecordSetType.saftypeDynamic)
        With rs
            If .EOF Then
                GoTo Err_Label
            End If
            ParserParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(ParserParams, "ID", "1") = .Field("ID")
            ParamsValue(ParserParams, "IsCreated") = True
            .Execute("AfterUpdate", ParserParams, 0)
            ' A creation log entry is written only when the audit setting checked here returns 8.
            ' The entry carries the document number and DocDate as an OLE date number.
            If mSAFConnect.GetAudit(0, "Document", "WDAccount", 0, 8) = 8 Then
                mSAFConnect.WriteLog(LogActionEnum.logCreate, "WDAccount", .Field("ID"), "WDAccount", .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate()))
            End If
            ParamsValue(pParams, "TargetID", 1) = .Field("ID")
        End With
        rs = Nothing

        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
        End If

' A successful run, or one with no matching persons, arrives here. Setting bCancel prevents an
' error message, and ReturnID echoes the input ID.
Done_Label:
        bCancel = True
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")

Err_Label:
        ' For this specific error number, the error's own description is shown instead of the
        ' generic creation message.
        If Err.Number = -2147220883 Then
            sErr = Err.Description
        End If
        Err.Clear()
        ' Errors are ignored during cleanup, so a failing callback cannot hide the original
        ' outcome.
        On Error Resume Next

        ' Every path that reaches here without bCancel and without a message gets the generic
        ' creation error. This includes a missing document, a missing pay-account filter and
        ' runtime errors.
        If Not bCancel And sErr = "" Then
            sErr = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.saflangCurrent, SAFLanguageEnum.saflangDefault)
        End If

        rsP = Nothing
        wp = Nothing

        ' Progress is always completed when a callback exists. A message appears only when sErr is
        ' filled.
        If Not hcb Is Nothing Then
            hcb.Notify(1001, enuSAFNotifies.SAFprogresIncrease, "", Nothing)
            If sErr <> "" Then
                hcb.MsgBox(1001, sErr, SAFMsgBoxStyle.MsgBoxOkOnly Or SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
            hcb.Notify(1001, enuSAFNotifies.SAFprogresDone, "", Nothing)
        End If

    End Function

    'comma-separated list of numeric IDs, rebuilt from its parsed values
    Private Function IDList(ByVal Value As String) As String
        ' Each piece is trimmed and must parse as a whole number with an optional sign. An empty
        ' piece, as in "1,,2", also fails. Failure raises error 5, which lands in the caller's
        ' Err_Label. Success returns canonical digits, so " 3, 07 ,-2" becomes "3,7,-2".
        Dim Parts() As String = Split(Trim(Value), ",")
        Dim Number As Long
        For i As Integer = 0 To UBound(Parts)
            If Not Long.TryParse(Trim(Parts(i)), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, Number) Then
                Err.Raise(5)
            End If
            Parts(i) = Number.ToString(Globalization.CultureInfo.InvariantCulture)
        Next i
        Return Join(Parts, ",")
    End Function

End Class
