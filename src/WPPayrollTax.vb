' Builds and stores a monthly payroll tax calculation for one WPPayrollTax header, and wraps a
' framework data object so that the header behaves as a COM-visible ISAFObject. MakeReport reads
' the header's period and ID filters and turns the filters into SQL fragments through IDList. It
' then deletes the header's old WPPayrollTaxRow records and rebuilds them from a per-person,
' per-holdback query, reporting progress and honouring cancellation through an optional callback.
' Execute routes the MakeReport and AfterUpdate names to this class and every other name to mData,
' which the SAFConnect setter creates and InitFields describes. SAFConnect must therefore be set
' before most other members are used, since they read mData.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Exposes the class to COM under a fixed ProgId with no generated class interface, so COM callers
''' see ISAFObject as the default interface and reach MakeReport and AfterUpdate through Execute.
''' </summary>
<System.Runtime.InteropServices.ProgId("WPPayrollTax_NET.WPPayrollTax"), _
 System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
 System.Runtime.InteropServices.ComVisible(True), _
 System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPPayrollTax
    Implements ISAFObject

#Region "Member variables"
    ''' <summary>
    ''' Connection supplied through the SAFConnect property; MakeReport uses its Parent for queries,
    ''' translations and server attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Framework data object that does the record work; it is created on the first SAFConnect
    ''' assignment and is the target of almost every ISAFObject member below.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Held for the Parent property; nothing else in the class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text copied from mData when IsValid finds the record invalid; Attributes returns
    ''' it for saObjectErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""
#End Region

    '----------------------------------------------------------------------------------------------------------------------
    ' MakeReport
    '----------------------------------------------------------------------------------------------------------------------
    Public Function MakeReport(ByRef pParams As ISAFParams)
        ' Stays Nothing when the caller passes no CallBack, so the progress calls below check it
        ' before use.
        Dim pCallBack As ISAFCallback = Nothing
        ' Set True on success and on the person-limit exit; Handler uses it to decide whether to
        ' show the generic report error.
        Dim result As Boolean
        Dim recSet As ISAFObject, recSet1 As ISAFObject, recSet2 As ISAFObject, recSetHead As ISAFObject
        Dim exp As String, PostFilter As String
        Dim cntID As Object
        ' Per-person running state for the main loop: curWPID is the person being processed,
        ' curMId the last row written for them, curWPAmount their rounded tax and currAmount the
        ' sum of rows written so far.
        Dim curMId As Integer, curWPID As Integer
        Dim WPAmount As Decimal, tmpAmount As Decimal, AAmount As Decimal, currAmount As Decimal
        Dim GROSSAmount As Decimal, TAXAmount As Decimal, TAXFREEAmount As Decimal, TAXFREEAmount1 As Decimal
        Dim curWPAmount As Decimal
        Dim camount As Decimal, crowCount As Decimal
        Dim endDate As Date, beginDate As Date, yearBeginDate As Date
        Dim mPayOutDate As Date, strSQL As String, strExp As String
        Dim strError As String = ""
        Dim DocRowCountByMonthSQL As String, DocRowAmountByMonthSQL As String
        Dim appName As Integer
        Dim col As Integer
        Dim strExpense As String
        Dim pAccFilter As String
        ' Left False on every exit except the success path, including the person-limit exit and
        ' cancellation.
        MakeReport = False
        ' Any runtime error, including one raised by IDList or a Decimal division by a zero
        ' TaxPercent, jumps to Handler with result still False, which leads to the generic report
        ' error.
        On Error GoTo Handler
        Dim UserID As Integer = Me.mSAFConnect.UserID

        ' ID of the WPPayrollTax header to calculate; it selects the header row, the rows to
        ' delete, and the IDWPPayrollTax of every row written.
        cntID = ParamsValue(pParams, "ID", "1")
        If pParams.Exists("CallBack") Then
            pCallBack = ParamsValue(pParams, "CallBack")
        End If

        ' A confidential server sets the allowed person count to 5; otherwise the count comes from
        ' the server's saCountPerson attribute, and a count of 0 skips the check.
        If CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.saConfidencial)) Then
            appName = 5
        Else
            appName = Me.mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.saCountPerson)
        End If

        If appName <> 0 Then
            ' Years arrive newest first; the two NextRec calls step to the third accounting year,
            ' and the day after its start becomes the date from which holdback persons are
            ' counted. With fewer than three years, yearBeginDate keeps its unset value.
            recSet = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC")
            With recSet
                If Not .EOF Then
                    .NextRec()
                    If Not .EOF Then
                        .NextRec()
                        If Not .EOF Then
                            yearBeginDate = .Field("AccYearBegin")
                            yearBeginDate = yearBeginDate.AddDays(1)
                        End If
                    End If
                End If
            End With
            recSet = Nothing

            ' An unset Date converts to OA date 0, so in that case every holdback person ever
            ' recorded is counted.
            If CLng(yearBeginDate.ToOADate) = 0 Then
                recSet = mSAFConnect.Parent.InitObject("SELECT DISTINCT R.IDWRPerson FROM WDHoldback D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument")
            Else
                recSet = mSAFConnect.Parent.InitObject("SELECT DISTINCT R.IDWRPerson FROM WDHoldback D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument WHERE D.DocDate>=" & SQLDate(yearBeginDate, False, False))
            End If

            ' More distinct persons than allowed ends the run after an information message; result
            ' is set True so Handler adds no error text, yet MakeReport stays False.
            If recSet.Count > appName Then
                pCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_AllowedPersons"), SAFMsgBoxStyle.Information)
                result = True
                GoTo Handler
            End If
            recSet = Nothing
        End If

        ' Stays empty unless the header lists missed pay accounts or their categories; a non-empty
        ' value switches on the day-count and missed-amount subqueries.
        PostFilter = ""

        ' Loads the header's period and filter lists; a missing header goes straight to Handler as
        ' a failure.
        recSetHead = mSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, PayoutDate, WRPayHoldbackIDs, WRPayHoldbackCatIDs, MissedPAccountIDs, MissedPAccountCatIDs, WRPersonIDs, EREmployeeCatIDs" & vbCrLf & _
        "FROM WPPayrollTax" & vbCrLf & _
        "WHERE ID=" & CStr(cntID))

        With recSetHead
            If Not .EOF Then
                ' The period is one whole calendar month: the month of PayoutDate, or the current
                ' month when PayoutDate is unset (before 1900). For a payout on the 15th of a
                ' 30-day month, beginDate is the 1st and endDate the 30th.
                If CDate(.Field("PayoutDate")) < #1/1/1900# Then
                    beginDate = DateSerial(Year(Today), Month(Today), 1)
                    endDate = DateSerial(Year(Today), Month(Today), 1).AddMonths(1).AddDays(-1)
                Else
                    beginDate = DateSerial(Year(.Field("PayoutDate")), Month(.Field("PayoutDate")), 1)
                    endDate = DateSerial(Year(.Field("PayoutDate")), Month(.Field("PayoutDate")), 1).AddMonths(1).AddDays(-1)
                End If

                ' Kept separately because the person-holdback validity test below uses the payout
                ' date itself, not the whole month.
                mPayOutDate = .Field("PayoutDate")

                ' pAccFilter filters holdbacks in the main query through alias H; strExpense
                ' applies the same holdback lists inside subqueries through alias X, so the two
                ' are built in step.
                pAccFilter = If(Trim(.Field("WRPayHoldbackIDs")) = "", "", " AND H.ID IN (" & IDList(.Field("WRPayHoldbackIDs")) & ")")
                strExpense = If(Trim(.Field("WRPayHoldbackIDs")) = "", "", " AND X.IDWRPayHoldback IN (" & IDList(.Field("WRPayHoldbackIDs")) & ")")
                If CStr(.Field("WRPayHoldbackCatIDs")) <> "" Then
                    pAccFilter = pAccFilter & " AND EXISTS(SELECT * FROM WRPayHoldbackCatRel X WHERE H.ID=X.IDWRPayHoldback AND X.IDWRPayHoldbackCat IN (" & IDList(.Field("WRPayHoldbackCatIDs")) & "))"
                    strExpense = strExpense & " AND EXISTS(SELECT * FROM WRPayHoldbackCatRel Z WHERE X.IDWRPayHoldback=Z.IDWRPayHoldback AND Z.IDWRPayHoldbackCat IN (" & IDList(.Field("WRPayHoldbackCatIDs")) & "))"
                End If

                ' Person filter on alias P from explicit person IDs and employee categories; an
                ' empty list adds no condition.
                exp = If(Trim(.Field("WRPERSONIDS")) = "", "", " AND P.ID IN (" & IDList(.Field("WRPERSONIDS")) & ")")
                If CStr(.Field("EREmployeeCatIDs")) <> "" Then
                    exp = exp & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN (" & IDList(.Field("EREmployeeCatIDs")) & "))"
                End If

                ' Missed-account conditions use alias X of WDocumentRow inside the two subqueries
                ' built below.
                If Trim(.Field("MissedPAccountIDs")) <> "" Then
                    PostFilter = " AND X.IDWRPayAccount IN(" & IDList(.Field("MissedPAccountIDs")) & ")"
                End If

                If Trim(.Field("MissedPAccountCatIDs")) <> "" Then
                    PostFilter = PostFilter & " AND EXISTS (SELECT * FROM WRPayAccountCatRel REL WHERE X.IDWRPayAccount=REL.IDWRPayAccount AND REL.IDWRPayAccountCat IN(" & IDList(.Field("MissedPAccountCatIDs")) & "))"
                End If
            Else
                GoTo Handler
            End If
        End With

        If Month(beginDate) <> Month(endDate) Or Year(beginDate) <> Year(endDate) Then
            strError = mSAFConnect.Parent.Translate("Err_DocDateOutOfRange")
            If CBool(ParamsValue(pParams, "NoUI")) Then
                pCallBack.MsgBox(1001, strError, SAFMsgBoxStyle.Exclamation)
            End If
            GoTo Handler
        End If

        If Trim(pAccFilter) <> "" Then
            strExp = pAccFilter
        End If

        If Not pCallBack Is Nothing Then
            pCallBack.Notify(1001, enuSAFNotifies.saNotifyMessage, "", 7)
            ' A False return from Notify means the user cancelled, and control goes to Handler7.
            If pCallBack.Notify(1001, enuSAFNotifies.saNotifyPercentLow, "", Nothing) = False Then GoTo Handler7
        End If

        ' Existing rows of this header are removed first, so each run rebuilds the calculation
        ' instead of adding to it.
        mSAFConnect.ExecuteSQL("DELETE FROM WPPayrollTaxRow WHERE IDWPPayrollTax=" & CStr(cntID), SQLExecuteEnum.saExecute)

        If Not pCallBack Is Nothing Then
            If pCallBack.Notify(1001, enuSAFNotifies.saNotifyPercentLow, "", Nothing) = False Then GoTo Handler7
        End If

        ' Without missed-account filters, both subqueries return one row with a null person; a
        ' null never matches in the joins, so MAmount and MissedPAAmount come back null from SQL.
        If PostFilter = "" Then
            DocRowCountByMonthSQL = "select null as IDWRPerson, 0 as DayCount"
            DocRowAmountByMonthSQL = "select null as IDWRPerson, 0 as Amount"
        Else
            ' Per person, counts SAFDay rows between the BeginDate and EndDate of each matching
            ' WDAccount row that starts in the period; the total becomes MAmount, the days taken
            ' off the prorated minimum.
            DocRowCountByMonthSQL = vbCrLf & _
            "           select R.IDWRPerson, sum(R.DayCount) as DayCount" & vbCrLf & _
            "           from GDocument D with (nolock)" & vbCrLf & _
            "               inner join (select X.IDWDocument, X.IDWRPerson" & vbCrLf & _
            "                               , isnull((select count(*) from SAFDay Z with (nolock) where Z.SAFDate between X.BeginDate and X.EndDate),0) as DayCount" & vbCrLf & _
            "                           from WDocumentRow X with (nolock)" & vbCrLf & _
            "                               left join (select X.IDNotCountWRPayAccount, count(*) as C" & vbCrLf & _
            "                                       from WRPayAccountRel X with (nolock)" & vbCrLf & _
            "                                       where 1=1" & strExpense & vbCrLf & _
            "                                       group by X.IDNotCountWRPayAccount) REL on X.IDWRPayAccount=REL.IDNotCountWRPayAccount" & vbCrLf & _
            "                           where X.BeginDate between " & SQLDate(CDate(beginDate), False, True) & " and " & SQLDate(CDate(endDate), False, True) & PostFilter & ") R on D.ID=R.IDWDocument" & vbCrLf & _
            "           where D.RefType=N'WDocument' and D.DocName=N'WDAccount'" & vbCrLf & _
            "           group by R.IDWRPerson"

            ' Per person, sums matching WDAccount row amounts in documents dated in the period; a
            ' row counts as 0 when its pay account appears as IDNotCountWRPayAccount in
            ' WRPayAccountRel under the holdback filter. The total becomes MissedPAAmount.
            DocRowAmountByMonthSQL = vbCrLf & _
            "           select R.IDWRPerson, sum(R.Amount) as Amount" & vbCrLf & _
            "           from GDocument D with (nolock)" & vbCrLf & _
            "               inner join (select X.IDWDocument, X.IDWRPerson" & vbCrLf & _
            "                               , case when isnull(REL.C,0)=0 then X.Amount else 0 end as Amount" & vbCrLf & _
            "                           from WDocumentRow X with (nolock)" & vbCrLf & _
            "                               left join (select X.IDNotCountWRPayAccount, count(*) as C" & vbCrLf & _
            "                                       from WRPayAccountRel X with (nolock)" & vbCrLf & _
            "                                       where 1=1" & strExpense & vbCrLf & _
            "                                       group by X.IDNotCountWRPayAccount) REL on X.IDWRPayAccount=REL.IDNotCountWRPayAccount" & vbCrLf & _
            "                           where 1=1" & PostFilter & ") R on D.ID=R.IDWDocument" & vbCrLf & _
            "           where D.RefType=N'WDocument' and D.DocName=N'WDAccount'" & vbCrLf & _
            "               and (D.DocDate between " & SQLDate(CDate(beginDate), False, True) & " and " & SQLDate(CDate(endDate), False, True) & ")" & vbCrLf & _
            "           group by R.IDWRPerson"
        End If


        ' Opens WPPayrollTaxRow with a filter that matches nothing, giving an empty recordset used
        ' to append the new rows.
        recSet1 = mSAFConnect.Parent.InitObject("WPPayrollTaxRow", , "0=1", , SAFRecordSetType.saStandard)

        ' One row per person and holdback of type O. M is the holdback minimum in force at the
        ' period start (the latest WRPayHoldbackMin on or before it). R is the person's totals for
        ' this holdback in the period, and R1 the person's totals over all holdbacks passing the
        ' filter. Persons need CountSocialSPayment set, a holdback link valid on the payout date
        ' and employment overlapping the period, with the zero-date sentinel meaning open-ended.
        ' Ordering by person keeps each person's rows together for the loop.
        strSQL = "select P.ID as IDWRPerson, P.Code, H.ID as IDWRPayHoldback, P.WorkBeginDate, P.WorkEndDate, H.MinValue, M.Amount as WAmount" & vbCrLf & _
        "   , R.AccountAmount, R.Amount, H.TaxPercent,  R1.TaxAmount, R1.TaxFreeAmount, R1.IDWRIncome, R4.Amount as MissedPAAmount, R3.DayCount as MAmount" & vbCrLf & _
        "   , P.IDExpenseAccount, P.IDGRCompany, P.IDGRProject, P.IDGRDepartment, P.IDDRStore, P.IDWorker" & vbCrLf & _
        "   , P.IDGARegister1, P.IDGARegister2, P.IDGARegister3, P.IDGARegister4, P.IDGARegister5, P.IDGBRegister1, P.IDGBRegister2, P.IDGBRegister3, P.IDGBRegister4, P.IDGBRegister5" & vbCrLf & _
        "from WRPerson P with (nolock) inner join WRPersonHoldback PH with (nolock) on P.ID=PH.IDWRPerson" & vbCrLf & _
        "   inner join WRPayHoldback H with (nolock) on H.ID=PH.IDWRPayHoldback" & vbCrLf & _
        "   inner join (select IDWRPayHoldback, max(BeginDate) as BeginDate from WRPayHoldbackMin with (nolock)" & vbCrLf & _
        "           where BeginDate<=" & SQLDate(CDate(beginDate), False, True) & " group by IDWRPayHoldback) M1 on H.ID=M1.IDWRPayHoldback" & vbCrLf & _
        "   inner join WRPayHoldbackMin M with (nolock) on M.IDWRPayHoldback=M1.IDWRPayHoldback and M.BeginDate=M1.BeginDate" & vbCrLf & _
        "   left join (select R2.IDWRPerson, R2.IDWRPayHoldback, sum(R2.AccountAmountBase) as AccountAmount, sum(R2.AmountBase) as Amount" & vbCrLf & _
        "           from WDocumentRow R2 with (nolock) inner join WDHoldback D on D.ID=R2.IDWDocument" & vbCrLf & _
        "           where (D.DocDate between " & SQLDate(CDate(beginDate), False, True) & " and " & SQLDate(CDate(endDate), False, True) & ")" & vbCrLf & _
        "           group by R2.IDWRPerson, R2.IDWRPayHoldback) R on PH.IDWRPerson=R.IDWRPerson and PH.IDWRPayHoldback=R.IDWRPayHoldback" & vbCrLf & _
        "   left join (select X.IDWRPerson, sum(X.AmountBase) as TaxAmount, sum(X.TaxFreeAmountBase) as TaxFreeAmount, max(X.IDWRIncome) as IDWRIncome" & vbCrLf & _
        "           from WDocumentRow X with (nolock) inner join WDHoldback Y on Y.ID=X.IDWDocument" & vbCrLf & _
        "           where (Y.DocDate between " & SQLDate(CDate(beginDate), False, True) & " and " & SQLDate(CDate(endDate), False, True) & ")" & strExpense & vbCrLf & _
        "           group by X.IDWRPerson) R1 on P.ID=R1.IDWRPerson" & vbCrLf & _
        "   left join (" & DocRowCountByMonthSQL & ") R3 on PH.IDWRPerson=R3.IDWRPerson" & vbCrLf & _
        "   left join (" & DocRowAmountByMonthSQL & ") R4 on PH.IDWRPerson=R4.IDWRPerson" & vbCrLf & _
        "where P.CountSocialSPayment<>0 and H.Type=N'O'" & exp & pAccFilter & vbCrLf & _
        "   and (PH.BeginDate=cast('1899-12-30T00:00:00' as datetime) or PH.BeginDate<=" & SQLDate(CDate(mPayOutDate), False, True) & ") and (PH.EndDate=cast('1899-12-30T00:00:00' as datetime) or PH.EndDate>=" & SQLDate(CDate(mPayOutDate), False, True) & ")" & vbCrLf & _
        "   and (P.WorkBeginDate=cast('1899-12-30T00:00:00' as datetime) or P.WorkBeginDate<=" & SQLDate(CDate(endDate), False, True) & ")" & vbCrLf & _
        "   and (P.WorkEndDate=cast('1899-12-30T00:00:00' as datetime) or P.WorkEndDate>=" & SQLDate(CDate(beginDate), False, True) & ")" & vbCrLf & _
        "order by P.ID, M.Amount desc"

        recSet = mSAFConnect.Parent.InitObject(strSQL)

        If Not pCallBack Is Nothing Then
            If pCallBack.Notify(1001, enuSAFNotifies.saNotifyPercentLow, "", Nothing) = False Then GoTo Handler7
        End If

        ' The first row of each person computes that person's tax; every row of the person then
        ' takes its holdback's share of it.
        Do While Not recSet.EOF
            ' On a change of person, the previous person's rounding difference is settled before
            ' the running values are reset; curWPID starts at 0, so the first row enters here
            ' unless its person ID is 0.
            If CInt(recSet.Field("IDWRPerson")) <> curWPID Then
                ' Adds the gap between the person's rounded tax and the total of their written
                ' rows to the last of those rows: a tax of 36.50 against rows totalling 36.00 adds
                ' 0.50. Skipped when no row was written for the person.
                If currAmount <> curWPAmount And curMId <> 0 Then
                    mSAFConnect.ExecuteSQL("UPDATE WPPayrollTaxRow" & vbCrLf & _
                        "SET Amount=Amount+" & SQLDouble(curWPAmount - currAmount) & vbCrLf & _
                        vbTab & ", AmountBase=AmountBase+" & SQLDouble(curWPAmount - currAmount) & vbCrLf & _
                        "WHERE ID=" & curMId, SQLExecuteEnum.saExecute)
                End If

                curMId = 0
                currAmount = 0
                curWPID = recSet.Field("IDWRPerson")
                AAmount = recSet.Field("WAmount")
                tmpAmount = 0
                TAXFREEAmount1 = 0

                ' Scales the monthly minimum by days/30, less missed days, when employment starts
                ' or ends inside the period or days were missed. Example: WAmount 600, start on
                ' the 11th of a 30-day month, still employed, MAmount 0: DateDiff gives 19, so
                ' AAmount is 600 * 19 / 30 = 380.
                If CDate(recSet.Field("WorkBeginDate")) > beginDate And CDate(recSet.Field("WorkEndDate")) > #1/1/1900# And CDate(recSet.Field("WorkEndDate")) < endDate Then
                    AAmount = AAmount * (DateDiff(DateInterval.Day, CDate(recSet.Field("WorkBeginDate")), CDate(recSet.Field("WorkEndDate"))) - CDec(recSet.Field("MAmount"))) / 30
                ElseIf CDate(recSet.Field("WorkEndDate")) > #1/1/1900# And CDate(recSet.Field("WorkEndDate")) < endDate Then
                    AAmount = AAmount * (DateDiff(DateInterval.Day, beginDate, CDate(recSet.Field("WorkEndDate"))) - CDec(recSet.Field("MAmount"))) / 30
                ElseIf CDate(recSet.Field("WorkBeginDate")) > beginDate Then
                    AAmount = AAmount * (DateDiff(DateInterval.Day, CDate(recSet.Field("WorkBeginDate")), endDate) - CDec(recSet.Field("MAmount"))) / 30
                ElseIf CDec(recSet.Field("MAmount")) > 0 Then
                    AAmount = AAmount * (DateDiff(DateInterval.Day, beginDate, endDate) + 1 - CDec(recSet.Field("MAmount"))) / 30
                End If

                ' TaxAmount * 100 / TaxPercent is the base already covered by this period's
                ' holdback rows. Less MissedPAAmount, it is compared with AAmount, and only the
                ' shortfall is taxed: AAmount 480, TaxAmount 60, TaxPercent 20, nothing missed
                ' gives covered 300 and camount 180. A positive AAmount not above the covered
                ' figure gives 0 when some base is covered; otherwise camount is AAmount.
                If AAmount > ((CDec(recSet.Field("TaxAmount")) / CDec(recSet.Field("TaxPercent"))) * 100 - CDec(recSet.Field("MissedPAAmount"))) Then
                    camount = AAmount - ((CDec(recSet.Field("TaxAmount")) / CDec(recSet.Field("TaxPercent"))) * 100 - CDec(recSet.Field("MissedPAAmount")))
                ElseIf AAmount > 0 And (CDec(recSet.Field("TaxAmount")) / CDec(recSet.Field("TaxPercent"))) * 100 > 0 Then
                    camount = 0
                Else
                    camount = AAmount
                End If

                'Taxa katram darbiniekam
                GROSSAmount = (camount * CDec(recSet.Field("TaxPercent"))) / 100

                ' GROSSAmount is camount times TaxPercent percent, so 180 at 20 gives 36;
                ' TAXFREEAmount and curWPAmount are only set when it is positive.
                If GROSSAmount > 0 Then
                    ' TAXFREEAmount is the part of camount above the person's existing
                    ' TaxFreeAmount, floored at 0; it is the tax-free value written when a row is
                    ' not split by cost dimension.
                    If camount > CDec(recSet.Field("TaxFreeAmount")) Then
                        TAXFREEAmount = camount - CDec(recSet.Field("TaxFreeAmount"))
                    Else
                        TAXFREEAmount = 0
                    End If

                    TAXAmount = TAXFREEAmount

                    curWPAmount = GROSSAmount

                    ' Rounds half up to a multiple of MinValue, working in hundredths: 36.27 with
                    ' MinValue 0.50 gives 3627 Mod 50 = 27, not below 25, so 0.23 is added to
                    ' reach 36.50. A MinValue of 0 leaves the amount as it is.
                    If curWPAmount > 0 And CDec(recSet.Field("MinValue")) <> 0 Then
                        If (curWPAmount * 100) Mod (CDec(recSet.Field("MinValue")) * 100) < ((CDec(recSet.Field("MinValue")) * 100) / 2) Then
                            curWPAmount = curWPAmount - (((curWPAmount * 100) Mod (CDec(recSet.Field("MinValue")) * 100)) / 100)
                        Else
                            curWPAmount = curWPAmount + (((CDec(recSet.Field("MinValue")) * 100) - ((curWPAmount * 100) Mod (CDec(recSet.Field("MinValue")) * 100))) / 100)
                        End If
                    End If
                End If
            End If

            ' When the person has neither tax rows nor rows for this holdback, this row takes the
            ' whole tax and GROSSAmount is zeroed, so the person's later rows get 0. Otherwise the
            ' tax is shared in proportion to this holdback's Amount against the person's
            ' TaxAmount: tax 36, Amount 40, TaxAmount 60 gives 24.
            If GROSSAmount <= 0 Then
                WPAmount = 0
            ElseIf CDec(recSet.Field("TaxAmount")) = 0 And CDec(recSet.Field("Amount")) = 0 Then
                WPAmount = GROSSAmount
                GROSSAmount = 0
            Else
                WPAmount = (GROSSAmount * CDec(recSet.Field("Amount"))) / CDec(recSet.Field("TaxAmount"))
            End If

            ' Same MinValue rounding as for curWPAmount, applied to this holdback's share.
            If WPAmount > 0 And CDec(recSet.Field("MinValue")) <> 0 Then
                If (WPAmount * 100) Mod (CDec(recSet.Field("MinValue")) * 100) < ((CDec(recSet.Field("MinValue")) * 100) / 2) Then
                    WPAmount = WPAmount - (((WPAmount * 100) Mod (CDec(recSet.Field("MinValue")) * 100)) / 100)
                Else
                    WPAmount = WPAmount + (((CDec(recSet.Field("MinValue")) * 100) - ((WPAmount * 100) Mod (CDec(recSet.Field("MinValue")) * 100))) / 100)
                End If
            End If

            ' A zero share writes no row and leaves curMId unchanged.
            If WPAmount <> 0 Then
                ' Groups this person's holdback rows for the period by account, company, project,
                ' department, store, worker, income and register values, largest sum first, so the
                ' tax can follow the same cost split.
                recSet2 = mSAFConnect.Parent.InitObject("select sum(R.AmountBase) as Amount" & vbCrLf & _
                "   , R.IDExpenseAccount, R.IDGRCompany, R.IDGRProject, R.IDGRDepartment, R.IDDRStore, R.IDWorker, R.IDWRIncome" & vbCrLf & _
                "   , R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf & _
                "from WDocumentRow R with (nolock) inner join WDHoldback D on D.ID=R.IDWDocument" & vbCrLf & _
                "where (D.DocDate between " & SQLDate(CDate(beginDate), False, True) & " and " & SQLDate(CDate(endDate), False, True) & ")" & vbCrLf & _
                "   and R.IDWRPerson=" & CStr(recSet.Field("IDWRPerson")) & " and R.IDWRPayHoldback=" & CStr(recSet.Field("IDWRPayHoldback")) & vbCrLf & _
                "group by R.IDExpenseAccount, R.IDGRCompany, R.IDGRProject, R.IDGRDepartment, R.IDDRStore, R.IDWorker, R.IDWRIncome" & vbCrLf & _
                "   , R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf & _
                "order by sum(R.AmountBase) desc")

                ' Splits across the groups when there are groups and the person has tax rows;
                ' otherwise one row carries the whole share with the person's own dimensions.
                If Not recSet2.EOF And CDec(recSet.Field("TaxAmount")) <> 0 Then
                    Do While Not recSet2.EOF
                        ' Splits the holdback's levy over its cost-dimension groups, largest
                        ' first, in proportion to each group's AmountBase against the holdback's
                        ' Amount. The result is rounded to cents, then to the MinValue step.
                        ' Example: WPAmount 6, group 50, Amount 100 gives 3.00.
                        crowCount = Round((WPAmount * CDec(recSet2.Field("Amount"))) / CDec(recSet.Field("Amount")), 2)

                        If crowCount > 0 And CDec(recSet.Field("MinValue")) <> 0 Then
                            If (crowCount * 100) Mod (CDec(recSet.Field("MinValue")) * 100) < ((CDec(recSet.Field("MinValue")) * 100) / 2) Then
                                crowCount = crowCount - (((crowCount * 100) Mod (CDec(recSet.Field("MinValue")) * 100)) / 100)
                            Else
                                crowCount = crowCount + (((CDec(recSet.Field("MinValue")) * 100) - ((crowCount * 100) Mod (CDec(recSet.Field("MinValue")) * 100))) / 100)
                            End If
                        End If

                        ' Running total of written amounts, checked against curWPAmount when the
                        ' person changes or the loop ends.
                        currAmount = currAmount + crowCount

                        recSet1.AddNew()
                        recSet1.Field("IDWPPayrollTax") = cntID

                        recSet1.Field("IDWRPerson") = recSet.Field("IDWRPerson")
                        recSet1.Field("IDWRPayHoldback") = recSet.Field("IDWRPayHoldback")
                        recSet1.Field("Amount") = crowCount
                        recSet1.Field("AmountBase") = crowCount
                        recSet1.Field("BeginDate") = beginDate
                        recSet1.Field("EndDate") = endDate

                        ' The tax-free value is the base that yields this row's tax: 3.00 at
                        ' TaxPercent 20 gives 15.00.
                        tmpAmount = Round((crowCount * 100) / CDec(recSet.Field("TaxPercent")), 2)
                        TAXFREEAmount1 = TAXFREEAmount1 + tmpAmount
                        recSet1.Field("TaxFreeAmount") = tmpAmount
                        recSet1.Field("TaxFreeAmountBase") = tmpAmount

                        recSet1.Field("IDBRAccount") = recSet2.Field("IDExpenseAccount")
                        recSet1.Field("IDGRCompany") = recSet2.Field("IDGRCompany")
                        recSet1.Field("IDGRProject") = recSet2.Field("IDGRProject")
                        recSet1.Field("IDGRDepartment") = recSet2.Field("IDGRDepartment")
                        recSet1.Field("IDDRStore") = recSet2.Field("IDDRStore")
                        recSet1.Field("IDWorker") = recSet2.Field("IDWorker")
                        recSet1.Field("IDWRIncome") = recSet2.Field("IDWRIncome")

                        ' Register columns 1 to 5 of both register sets are copied by name from
                        ' the group.
                        For col = 1 To 5
                            recSet1.let_Field("IDGARegister" & col, recSet2.Field("IDGARegister" & col))
                            recSet1.let_Field("IDGBRegister" & col, recSet2.Field("IDGBRegister" & col))
                        Next

                        recSet1.Update()

                        recSet2.NextRec()
                    Loop
                Else
                    ' Unsplit case: the whole share goes into one row, with TAXFREEAmount from the
                    ' person's first row and dimensions from the WRPerson columns.
                    currAmount = currAmount + WPAmount

                    recSet1.AddNew()
                    recSet1.Field("IDWPPayrollTax") = cntID

                    recSet1.Field("IDWRPerson") = recSet.Field("IDWRPerson")
                    recSet1.Field("IDWRPayHoldback") = recSet.Field("IDWRPayHoldback")
                    recSet1.Field("Amount") = WPAmount
                    recSet1.Field("AmountBase") = WPAmount
                    recSet1.Field("BeginDate") = beginDate
                    recSet1.Field("EndDate") = endDate

                    TAXFREEAmount1 = TAXFREEAmount1 + TAXFREEAmount
                    recSet1.Field("TaxFreeAmount") = TAXFREEAmount
                    recSet1.Field("TaxFreeAmountBase") = TAXFREEAmount

                    recSet1.Field("IDBRAccount") = recSet.Field("IDExpenseAccount")
                    recSet1.Field("IDGRCompany") = recSet.Field("IDGRCompany")
                    recSet1.Field("IDGRProject") = recSet.Field("IDGRProject")
                    recSet1.Field("IDGRDepartment") = recSet.Field("IDGRDepartment")
                    recSet1.Field("IDDRStore") = recSet.Field("IDDRStore")
                    recSet1.Field("IDWorker") = recSet.Field("IDWorker")
                    recSet1.Field("IDWRIncome") = recSet.Field("IDWRIncome")

                    ' Register columns come from the person record here, unlike the split case.
                    For col = 1 To 5
                        recSet1.let_Field("IDGARegister" & col, recSet.Field("IDGARegister" & col))
                        recSet1.let_Field("IDGBRegister" & col, recSet.Field("IDGBRegister" & col))
                    Next

                    recSet1.Update()
                End If

                ' ID of the row just written, read after Update; the person's rounding difference
                ' is later added to this row.
                curMId = recSet1.Field("ID")
            End If

            recSet.NextRec()
        Loop

        ' Settles the last person's rounding difference, which the change-of-person check inside
        ' the loop does not reach.
        If currAmount <> curWPAmount And curMId <> 0 Then
            mSAFConnect.ExecuteSQL("UPDATE WPPayrollTaxRow" & vbCrLf & _
                "SET Amount=Amount+" & SQLDouble(curWPAmount - currAmount) & vbCrLf & _
                vbTab & ", AmountBase=AmountBase+" & SQLDouble(curWPAmount - currAmount) & vbCrLf & _
                "WHERE ID=" & curMId, SQLExecuteEnum.saExecute)
        End If

        recSet1 = Nothing
        recSet = Nothing

        If Not pCallBack Is Nothing Then
            If pCallBack.Notify(1001, enuSAFNotifies.saNotifyPercentLow, "", Nothing) = False Then GoTo Handler7
            If pCallBack.Notify(1001, enuSAFNotifies.saNotifyPercentLow, "", Nothing) = False Then GoTo Handler7
        End If

        ' Removes rows whose amount came out as 0, such as split rows that rounded away.
        mSAFConnect.ExecuteSQL("DELETE FROM WPPayrollTaxRow WHERE IDWPPayrollTax=" & CStr(cntID) & " AND Amount=0", SQLExecuteEnum.saExecute)

        If Not pCallBack Is Nothing Then
            If pCallBack.Notify(1001, enuSAFNotifies.saNotifyPercentLow, "", Nothing) = False Then GoTo Handler7
        End If

        ' Hands the header ID back to the caller as ReturnID.
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")
        result = True
        MakeReport = True
' Reached on success, on handled failures and on runtime errors alike: it clears the error, shows
' strError through the callback unless NoUI is set, and sends the closing progress notifications.
Handler:
        Err.Clear()
        On Error Resume Next

        ' A failure without its own text gets the translated generic report error; success and the
        ' person-limit exit leave strError empty.
        If result = False And strError = "" Then strError = mSAFConnect.Parent.Translate("Mes_ReportError")
        If Not pCallBack Is Nothing Then
            pCallBack.Notify(1001, enuSAFNotifies.saNotifyPercentLow, "", Nothing)
            If strError <> "" And Not CBool(ParamsValue(pParams, "NoUI")) Then
                pCallBack.MsgBox(1001, strError, SAFMsgBoxStyle.Exclamation)
            End If
            pCallBack.Notify(1001, enuSAFNotifies.saNotifySkip, "", Nothing)
        End If
        ' Keeps the shared success and error path out of the cancellation block below.
        Exit Function
' Reached only through a False Notify return: it marks the params as cancelled and returns False
' without Handler's closing notifications.
Handler7:
        ParamsValue(pParams, "Cancelled") = True
    End Function

    '----------------------------------------------------------------------------------------------------------------------
    ' IDList - comma separated list of numeric IDs
    '----------------------------------------------------------------------------------------------------------------------
    Private Function IDList(ByVal value As Object) As String
        ' Rebuilds the comma-separated list from parsed numbers, so only signed integers and
        ' commas reach the SQL text. Blank entries are skipped, so " 3, 07,,12 " gives "3,7,12",
        ' and an empty value gives an empty string.
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim id As Long
        For Each item As String In Split(Trim(CStr(value)), ",")
            If Trim(item) = "" Then Continue For
            ' Any entry that is not a whole number, such as "1.5" or a name, raises error 5, which
            ' MakeReport's On Error treats as a failed run.
            If Not Long.TryParse(Trim(item), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, id) Then
                Err.Raise(5)
            End If
            parts.Add(id.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts)
    End Function

    '----------------------------------------------------------------------------------------------------------------------
    ' After Update procedure
    '----------------------------------------------------------------------------------------------------------------------
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
    End Function

    '----------------------------------------------------------------------------------------------------------------------
    ' Local Execute Method
    '----------------------------------------------------------------------------------------------------------------------
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Callers without params get a fresh set, and a nonzero pID is stored as its ID so that
        ' MakeReport can find the header.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this name match ignore case; names not handled here go to
        ' mData.
        Select Case name
            Case "AfterUpdate"
                Execute = AfterUpdate(params)
            Case "MakeReport"
                Execute = MakeReport(params)
            Case Else
                Execute = mData.Execute(name, params)
        End Select
    End Function
    '----------------------------------------------------------------------------------------------------------------------
    ' InitFields - Fields definitions
    '----------------------------------------------------------------------------------------------------------------------
    Private Sub InitFields()
        Dim fld As ISAFField
        ' Replaces mData's field list with the header columns, hidden owner keys and three member
        ' links; it runs from the SAFConnect setter once mData exists.
        With mData.Fields
            'Local fields

            .Clear()
            ' ID is the unique, read-only key that the WPPAYROLLTAXROW link and the
            ' saDependMembers entry in Attributes both join on.
            fld = .newField()
            With fld
                .Name = "ID"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.saNoEditable) = True
                .IndexType = IndexTypeEnum.saIndUnique
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saLong
                .Attributes(ISAFFieldAttributeEnum.saNoEditable) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "BEGINDATE"
                .FType = SAFDataType.saDate
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "ENDDATE"
                .FType = SAFDataType.saDate
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                ' The ID-list columns are long strings of comma-separated IDs, which MakeReport
                ' passes through IDList to build its SQL filters.
                .Name = "EREMPLOYEECATIDS"
                .FType = SAFDataType.saLongString
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "MISSEDPACCOUNTCATIDS"
                .FType = SAFDataType.saLongString
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "MISSEDPACCOUNTIDS"
                .FType = SAFDataType.saLongString
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                ' PAYOUTDATE selects the month that MakeReport calculates.
                .Name = "PAYOUTDATE"
                .FType = SAFDataType.saDate
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "WRPAYHOLDBACKCATIDS"
                .FType = SAFDataType.saLongString
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "WRPAYHOLDBACKIDS"
                .FType = SAFDataType.saLongString
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "WRPERSONIDS"
                .FType = SAFDataType.saLongString
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                ' Hidden owner key, resolved through the SAFUSER member link defined below;
                ' IDWRPAYHOLDBACK is resolved the same way through WRPAYHOLDBACK.
                .Name = "IDSAFUSER"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saNoEditable) = True
                .Attributes(ISAFFieldAttributeEnum.saNoView) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDWRPAYHOLDBACK"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saNoEditable) = True
                .Attributes(ISAFFieldAttributeEnum.saNoView) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saNoEditable) = True
                .Attributes(ISAFFieldAttributeEnum.saNoView) = True
                .IndexType = IndexTypeEnum.saIndFill
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDSAFForms"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saNoEditable) = True
                .Attributes(ISAFFieldAttributeEnum.saNoView) = True
                .IndexType = IndexTypeEnum.saIndFill
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "CurrencyMode"
                .FType = SAFDataType.saCharFixed
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            End With
            .Add(fld)

            'Fields from member object linking

            'WPPAYROLLTAXROW - Table
            fld = .newField()
            With fld
                ' Child rows written by MakeReport, linked by IDWPPAYROLLTAX equal to this
                ' header's ID; saDepend ties them to the header, matching the saDependMembers
                ' entry in Attributes.
                .Name = "WPPAYROLLTAXROW"
                .FType = SAFDataType.saMember
                .LinkObject = "WPPAYROLLTAXROW"
                .LinkAttributes = LinkAttributeEnum.saAssigned + LinkAttributeEnum.saMultiMember + LinkAttributeEnum.saDepend
                .LinkQuery = "IDWPPAYROLLTAX=<?>"
                With .LinkProperty
                    .Name = "IDWPPAYROLLTAX"
                    .Value = "ID"
                End With
            End With
            .Add(fld)

            'SAFUSER - Owner
            fld = .newField()
            With fld
                ' Owner links find their record by matching its ID to the key column named in
                ' LinkProperty.
                .Name = "SAFUSER"
                .FType = SAFDataType.saMember
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.saAssigned + LinkAttributeEnum.saOwner
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(fld)

            'WRPAYHOLDBACK - Owner
            fld = .newField()
            With fld
                .Name = "WRPAYHOLDBACK"
                .FType = SAFDataType.saMember
                .LinkObject = "WRPAYHOLDBACK"
                .LinkAttributes = LinkAttributeEnum.saAssigned + LinkAttributeEnum.saOwner
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYHOLDBACK"
                End With
            End With
            .Add(fld)
            ' Loads every header column; the fields above describe them to mData.
            mData.Query = "SELECT * FROM WPPAYROLLTAX"
        End With
    End Sub

    '======================================================================================================================
    ' ISAFObject implementation
    '======================================================================================================================
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Type name under which the framework knows this object.
            SAFType = "WPPayrollTax"
        End Get
    End Property
    ''' <summary>
    ''' The ISAFObject members from here on pass straight to mData unless noted, so they need the
    ''' SAFConnect setter to have run.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields runs before every save made through this wrapper.
        CheckIDFields(mData)
        Update = mData.Update
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Routes through the Field setter so the same dotted-name and reference handling applies.
        Me.Field(pIndex) = pValue
    End Sub
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings are assigned by reference. A dotted name such as
            ' "SAFUSER.X" sets saObjectIndex on mData and writes X on the member object named
            ' before the dot; other values go through let_Field.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.saObjectIndex, True)
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim pObj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                pObj.Field(Mid(pIndex, pos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' An invalid record copies mData's error text into mErrorDescription for Attributes to
            ' report; in every branch the result equals mData.IsValid.
            IsValid = mData.IsValid
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saObjectErrorDescription)
                Exit Property
            Else
                If mData.EOF Then
                    IsValid = True
                    Exit Property
                Else
                    Exit Property
                End If
            End If
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Some attributes are answered here rather than by mData: filter params naming ID as
            ' the clustered and primary key, the dependent child table, the cached error text, and
            ' False for scrolling and filters.
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saFiltersParams
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    Return params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saDependMembers
                    ' One row: child object WPPayrollTaxRow, its key column IDWPPAYROLLTAX, and
                    ' False as the third value.
                    Dim result1(0 To 0, 0 To 2) As Object
                    result1(0, 0) = "WPPayrollTaxRow"
                    result1(0, 1) = "IDWPPAYROLLTAX"
                    result1(0, 2) = False
                    Return result1
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saObjectErrorDescription
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saScrollable
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saFiltersAllowed
                    Return False
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: object references are assigned directly, other
            ' values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' mData is created and given its fields only on the first assignment; later
            ' assignments replace mSAFConnect but leave mData with the connection it was first
            ' given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
