Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM-visible data object for the WPTSD_15 return. Nearly every ISAFObject member is passed
''' straight to mData. This class adds the field layout, the child-table list, a few fixed
''' attributes and the MakeReport computation.
''' </summary>
<Global.System.Runtime.InteropServices.ComVisible(True)>
<Global.System.Runtime.InteropServices.ClassInterface(Global.System.Runtime.InteropServices.ClassInterfaceType.None)>
<Global.System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<Global.System.Runtime.InteropServices.ProgId("WPTSD_15_NET.WPTSD_15")>
Public Class WPTSD_15
    Implements ISAFObject
    ''' <summary>
    ''' Assigned through the SAFConnect property. Almost every other member dereferences it or
    ''' mData, so that property must be set before anything else is called.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created on the first SAFConnect assignment and Nothing until then.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Error list copied from mData by the last failed IsValid check, and what the ErrorList
    ''' attribute returns. A later successful check does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""
    
'------------------------instance methods------------------------

    Private Function AfterUpdate(ByRef params As ISAFParams)
        
    End Function

    Private Function SwitchBaseRefFields(ByRef params As ISAFParams)
        
    End Function

    ''' <summary>
    ''' Turns a comma-separated ID list into a normalized list of integers for an SQL IN clause; "
    ''' 12, 7 ,+3" gives "12,7,3". Each part is trimmed and parsed with the invariant culture,
    ''' allowing an optional sign and digits only. An empty part, as in "1,,2", or a value outside
    ''' the Long range throws, and inside MakeReport that ends in the error branch.
    ''' </summary>
    Private Function IDListSQL(ByVal list As String) As String
        Dim result As String = ""
        ' A list without commas comes back from Split as one part, so a single ID needs no
        ' separator.
        For Each part As String In Split(list, ",")
            ' NumberStyles.Integer accepts white space around the digits and one leading sign, but
            ' no thousands separator or decimal point. So "1 000" and "2.0" throw FormatException,
            ' and a value beyond the Long range throws OverflowException. Trim removes spaces
            ' only, while the style also tolerates tabs and line breaks around a number.
            Dim n As Long = Long.Parse(Trim(part), Global.System.Globalization.NumberStyles.Integer, Global.System.Globalization.CultureInfo.InvariantCulture)
            ' The separator goes in before every value except the first, so the result never
            ' starts or ends with a comma. Parts 12, 7 and 3 build "12", then "12,7", then
            ' "12,7,3".
            If result <> "" Then result = result & ","
            ' Each value is written back with the invariant culture. The text therefore holds only
            ' digits, an optional leading minus and commas, whatever spacing or plus signs the
            ' input had: "+3" comes back as "3" and "-5" as "-5".
            result = result & n.ToString(Global.System.Globalization.CultureInfo.InvariantCulture)
        Next
        ' MakeReport calls this only with text that is non-empty after Trim. An empty string would
        ' still come back from Split as one empty part and fail in Long.Parse.
        Return result
    End Function

''' <summary>
''' Rebuilds the whole return for the header named by the first ID parameter. It reads the header
''' snapshot, builds the shared person filter and deletes the rows of all nine child tables for that
''' ID. It then refills them in order: annexes 1 and 1B from the month's payouts, 2 and 2B for
''' non-residents, annexes 3 to 7 from the report month's WRTSD_15 row, then the INF1 rows, and last
''' the header totals and data flags. Every statement goes through mSAFConnect.ExecuteSQL, and later
''' steps read rows that earlier ones wrote.
''' </summary>
Private Function MakeReport(ByRef params As ISAFParams)
    ' Set only after every step has run. labError is reached on success too and uses this flag to
    ' decide whether to show the error box.
    Dim ReportOK As Boolean
    ' Erl() gives the numeric label of the statement that failed, so the number shown to the user
    ' names the step; relabelling changes these numbers. On a GoTo labError with no error, as for
    ' a missing ID or record, it is 0 and the description is empty.
    Dim errNum As Integer
    ' Copied at labError before On Error Resume Next runs, because any On Error statement clears
    ' the Err object. It is shown in the error box under the translated heading, after the step
    ' number.
    Dim errDesc As String = ""
    ' Column-name suffix: "AmountRef" when RptCurMode is REF, otherwise "AmountBase". It is pasted
    ' after R.Account, R.TaxFree and R., giving names such as R.AccountAmountBase, so WDocumentRow
    ' needs each column under both suffixes.
    Dim RocCurMode As String = ""
    ' Header snapshot. It is still read at the LxData step, which writes INF1Data only when
    ' w.Fields has that field, so it must not be released before then.
    Dim w As ISAFObject
    Dim RW As ISAFObject
    ' Read from params first, then replaced by the record's own ID. It is pasted into every
    ' statement as a bare integer.
    Dim ID As Integer
    ' Optional; every notify is guarded by a Nothing test. The full path sends 14 SetMsg
    ' notifications, counting the one at labError, which matches the maximum of 14 set at the
    ' start. The TSM path sends 6.
    Dim callback As ISAFCallback = Nothing
    ' Period start from the header; only the TSM person selection reads it.
    Dim BeginDate As Date
    ' Reused for two framework filters, on WRPerson and then on EREmployeeCat; their text is put
    ' into IN(...) unchanged. When the category filter returns inValueNotUsed as True, persons
    ' with no category row also pass.
    Dim WRPersonList As String = ""
    Dim ReportSubType As String = ""
    ' Report date. The month queries use only its year and month, so 17 Mar 2015 selects payouts
    ' dated anywhere in March 2015. A date before 1900 is replaced with today.
    Dim docDate2 As Date
    ' Last day of the month before docDate2, because subtracting the day number steps back past
    ' the first: 17 Mar 2015 minus 17 days gives 28 Feb 2015. Annexes 3 and 7 read the previous
    ' month's WRTSD_15 row through it. Annex 5 uses it for a temporary SYS_FLAGS -1 row. For a
    ' January report it falls in the previous December. The temporary row's where clause then asks
    ' for two different years and inserts nothing, so c5080 and c5140 equal c5070 and c5130 in
    ' full.
    Dim VacLimDate As Date
    ' Per person, the vacation counted for the report month. It is the latest AddToWorkingYear
    ' vacation that starts on or before the first of the month and still runs on that day. EndDate
    ' is the end of its chain of back-to-back vacations, a chain being where the next one begins
    ' the day after the previous ends. Example for March: 20 Feb to 10 Mar followed by 11 Mar to 5
    ' Apr gives EndDate 5 Apr. That date is on or after 31 Mar, so the workload columns of annexes
    ' 1 and 2 become 0.
    Dim filter_ As String
    ' Used in annex 3 (c3820 and c3280) and annex 7 (c7217). In annex 3, c3270 =
    ' max(c3000-c3010-c3260,0), and c3940 = round(c3930*14/100,2), so 1000.00 gives 140.00. Each
    ' child row gets c3150 = round(c3120*0.25,2), c3160 = the smaller of c3130 and c3150, and
    ' c3170 = c3120-c3160: 1000 with 100 gives 250, 100 and 900. Child SortNo is
    ' floor((row_number()+3)/5)+1: row 1 alone on 1, rows 2-6 on 2, rows 7-11 on 3. The
    ' c3230/c3310 update reads c3200 and c3405, so it must follow the update that sets them. Annex
    ' 7 is a chain of five statements, each reading what the previous one wrote. c7040 takes the
    ' previous month's c7070 when c7020 is 0. c7290 leaves out 200-rows with OECD code 7231. With
    ' c7010 1000, c7060 500, c7050 300 and c7009 0: c7080 = 200 and c7217 = round(1200*0.25,2) =
    ' 300.00.
    Dim KIR_KindlustusPct As Double
    ' A percentage rather than a factor: the WRTSDL2_2 amounts are multiplied by 20/100 and
    ' rounded to whole units.
    Dim KIR_LisSummPct As Double
    ' Used by annexes 3 to 7. Annex 4 first stores c4140 as the sum of its fourteen parts; a
    ' separate update then derives c4170, c4180 and c4181 from it. With c4140 1000, c4150 0 and
    ' c4160 0: c4170 = 250, c4181 = 1250 and c4180 = round(1250*0.33,2) = 412.50. Annex 6 pays
    ' round(sum*0.25,2) on a positive c6150 and returns the same on a negative one, so -400 gives
    ' c6170 100.00.
    Dim KIR_OmakapPct As Double
    ' Shared person filter, built as a chain of " and ..." conditions. It is appended to the where
    ' clause of the annex 1 and 2 queries and of the annex 5 payout sums. It refers to
    ' R.IDWRPerson and P.IDEREmployee, so every query it is appended to must expose a row alias R
    ' carrying IDWRPerson and a WRPerson alias P. The category name is quoted by doubling single
    ' quotes inside an N'' literal.
    Dim tmpWRPersonList As String = ""
    Dim OrderBySQL As String = ""
    ' Reused for several statements in turn: the annex 1 inner query, rewritten in place for 1B;
    ' then the annex 2 query, rewritten for 2B; then update statements. The rewrites search for
    ' the exact texts "select R.IDWRPerson", " and R.TSDReasoning=N''" and "group by
    ' R.IDWRPerson". Replace changes every occurrence, so these texts must appear exactly once,
    ' where the rewrite is meant to act. The B queries then keep only rows with a non-empty
    ' TSDReasoning, grouped by year, month and reason.
    Dim stmt As String
    ' Annex 1 insert, used once. A missing income falls back to the WRIncome with code 10, and K3
    ' holdbacks take their income from the holdback. Outside TSM, a zero c1030 is replaced by
    ' c1060 for the listed income codes. c1040 is 0 in four cases. The first is when the vacation
    ' chain runs to the month's last day; DateAdd("d",-1,DateAdd("m",1,first of month)) gives 29
    ' Feb for February 2016. The second is when the income code is not 10-13. The third is when
    ' work ended before the month began. The cast test there passes over dates at the very start
    ' of the datetime range, such as 1899-12-30, which converts to -2. The fourth is when work
    ' began after the month. Otherwise c1040 is the workload, with 0 read as 1. Rows where c1030,
    ' c1060 and c1090 are all zero are dropped.
    Dim sql As String
    Dim EmpOrderSql2 As String = ""
1:  MakeReport = False
    ' Every runtime failure goes to labError, including a malformed ID list in IDListSQL and a
    ' failing SQL statement. Rows already deleted or written by earlier statements are not
    ' restored here.
    On Error GoTo labError
2:  If params.Exists("CallBack") Then
3:      callback = SAFServFunctions.ParamsValue(params, "CallBack")
4:  End If
5:  If Not callback Is Nothing Then
6:      callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMaxProgress, "", 14)
7:  End If
8:  If SAFServFunctions.ParamsCount(params, "ID") < 1 Then
9:      GoTo labError
10: Else
11:     ID = SAFServFunctions.ParamsValue(params, "ID", 1)
12: End If
13: ReportSubType = SAFServFunctions.ParamsValue(params, "ReportSubType")
14: If CStr(SAFServFunctions.ParamsValue(params, "RptCurMode")) = "REF" Then
15:     RocCurMode = "AmountRef"
16: Else
17:     RocCurMode = "AmountBase"
18: End If
19: KIR_LisSummPct = 20
20: KIR_OmakapPct = 0.25
21: KIR_KindlustusPct = 0.16279069767441862
22: w = mSAFConnect.Parent.InitObject("select * from WPTSD_15 where ID=" & ID, "", "", "", SAFRecordSetType.SAFRecordSetType_Snapshot)
23: With w
24:     If .EOF Then
25:         GoTo labError
26:     End If
27:     ID = .Field("ID")
28:     BeginDate = .Field("BeginDate")
29:     docDate2 = .Field("DocDate")

        '---
30:     If Trim(.Field("EmpOrder")) = "N" Then
31:         EmpOrderSql2 = ", E.SurName"
32:         OrderBySQL = "E.SurName"
33:     ElseIf Trim(.Field("EmpOrder")) = "T" Then
34:         EmpOrderSql2 = ", P.Code"
35:         OrderBySQL = "P.Code"
36:     ElseIf Trim(.Field("EmpOrder")) = "I" Then
37:         EmpOrderSql2 = ", E.IdentityCode"
38:         OrderBySQL = "E.IdentityCode"
39:     Else
40:         OrderBySQL = "P.ID"
41:     End If
42:     If Trim(.Field("WRPersonIDs")) <> "" Then
43:         tmpWRPersonList = " and R.IDWRPerson in(" & IDListSQL(Trim(.Field("WRPersonIDs"))) & ")"
44:     End If
45:     If Trim(.Field("EREmployeeCatIDs")) <> "" Then
46:         tmpWRPersonList = tmpWRPersonList & vbCrLf & "   and exists(select * from EREmployeeCatRel REL with (nolock) where P.IDEREmployee=REL.IDEREmployee and REL.IDEREmployeeCat IN(" & IDListSQL(Trim(.Field("EREmployeeCatIDs"))) & "))"
47:     End If
48:     If Trim(.Field("EREmployeeCtgr")) <> "" Then
49:         tmpWRPersonList = tmpWRPersonList & vbCrLf & "   and exists(select *" & vbCrLf & "           from EREmployeeCatRel REL with (nolock) inner join EREmployeeCat CAT with (nolock) on CAT.ID=REL.IDEREmployeeCat" & vbCrLf & "           where P.IDEREmployee=REL.IDEREmployee and CAT.Category=N'" & Replace(Trim(.Field("EREmployeeCtgr")), "'", "''") & "')"
50:     End If

51:     WRPersonList = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "WRPerson", True, "", False, False))
52:     If WRPersonList <> "" Then
53:         tmpWRPersonList = tmpWRPersonList & " and R.IDWRPerson in(" & WRPersonList & ")"
54:     End If
55:     Dim inValueNotUsed As Boolean = False
56:     WRPersonList = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, inValueNotUsed))
57:     If WRPersonList <> "" Then
58:         tmpWRPersonList = tmpWRPersonList & vbCrLf & "   and (exists(select *" & vbCrLf & "           from EREmployeeCatRel X with (nolock) inner join WRPerson Y with (nolock) on Y.IDEREmployee=X.IDEREmployee" & vbCrLf & "           where R.IDWRPerson=Y.ID and X.IDEREmployeeCat in(" & WRPersonList & "))" & If(inValueNotUsed, " or not exists(select *" & vbCrLf & "           from EREmployeeCatRel X with (nolock) inner join WRPerson Y with (nolock) on Y.IDEREmployee=X.IDEREmployee" & vbCrLf & "           where R.IDWRPerson=Y.ID))", ")")
59:     End If
        '---

60: End With
61: If docDate2 < #1/1/1900# Then
62:     docDate2 = Date.Today
63: End If
64: VacLimDate = DateAdd("d", -Day(docDate2), docDate2)

65: filter_ = "       select V.IDWRPerson" & vbCrLf & "           , (select min(X.EndDate)" & vbCrLf & "               from WRPersonVacation X with (nolock)" & vbCrLf & "               where V.IDWRPerson=X.IDWRPerson and X.AddToWorkingYear=1 and X.EndDate>=V.BeginDate" & vbCrLf & "                   and not exists (select * from WRPersonVacation X2 with (nolock) where X.IDWRPerson=X2.IDWRPerson and X2.AddToWorkingYear=1 and X2.BeginDate=X.EndDate+1)" & vbCrLf & "               ) as EndDate" & vbCrLf & "       from WRPersonVacation V with (nolock) inner join WRPerson P with (nolock) on P.ID=V.IDWRPerson" & vbCrLf & "       where V.AddToWorkingYear=1 and V.EndDate>=" & SAFServFunctions.SQLDate(DateSerial(Year(docDate2), Month(docDate2), 1), False, True) & vbCrLf & "           and V.BeginDate=(select max(X.BeginDate) from WRPersonVacation X with (nolock) where V.IDWRPerson=X.IDWRPerson and X.BeginDate<=" & SAFServFunctions.SQLDate(DateSerial(Year(docDate2), Month(docDate2), 1), False, True) & " and X.AddToWorkingYear=1)" & vbCrLf & "       group by V.IDWRPerson, V.BeginDate"

66: mSAFConnect.ExecuteSQL("delete FROM WPTSDL1_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
67: mSAFConnect.ExecuteSQL("delete FROM WPTSDL1B_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
68: mSAFConnect.ExecuteSQL("delete FROM WPTSDL2_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
69: mSAFConnect.ExecuteSQL("delete FROM WPTSDL2B_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
70: mSAFConnect.ExecuteSQL("delete FROM WPTSDL3_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
71: mSAFConnect.ExecuteSQL("delete FROM WPTSDL4_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
72: mSAFConnect.ExecuteSQL("delete FROM WPTSDL5_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
73: mSAFConnect.ExecuteSQL("delete FROM WPTSDL6_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
74: mSAFConnect.ExecuteSQL("delete FROM WPTSDL7_15 where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Cascade)

75: If Not callback Is Nothing Then
76:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
77: End If
78: stmt = "select R.IDWRPerson" & vbCrLf & "           , isnull(case when PH.Type=N'K3' then PH.IDWRIncome else R.IDWRIncome end,I10.ID) as IDWRIncome" & vbCrLf & "           , isnull(TS.IsTaxFreeIncome,P.IsTaxFreeIncome) as IsTaxFreeIncome" & vbCrLf & "           , sum(case when PH.Type=N'T' or PH.Type=N'T3' then R.Account" & RocCurMode & " else 0 end) as c1030_Summa" & vbCrLf & "           , sum(case when PH.Type=N'O' then R.Account" & RocCurMode & " else 0 end) as c1060_SmVm" & vbCrLf & "           , sum(case when PH.TSDType=N'1070' or PH.TSDType=N'2080' then R.TaxFree" & RocCurMode & " else 0 end) as c1070_TvpVah" & vbCrLf & "           , sum(case when PH.TSDType=N'1080' or PH.TSDType=N'2090' then R.TaxFree" & RocCurMode & " else 0 end) as c1080_KuumVah" & vbCrLf & "           , sum(case when PH.TSDType=N'1090' or PH.TSDType=N'2100' then R.TaxFree" & RocCurMode & " else 0 end) as c1090_KuumSuur" & vbCrLf & "           , sum(case when PH.Type=N'O' then R." & RocCurMode & " else 0 end) as c1100_Sm" & vbCrLf & "           , sum(case when PH.Type=N'K' then R." & RocCurMode & " else 0 end) as c1110_Kp" & vbCrLf & If(ReportSubType = "TSM", "           , sum(case when PH.Type=N'I' then R.Account" & RocCurMode & " else 0 end) as c1120_Tkvm" & vbCrLf, "           , sum(case when PH.Type=N'F' then R.Account" & RocCurMode & " else 0 end) as c1120_Tkvm" & vbCrLf) & "           , sum(case when PH.Type=N'I' then R." & RocCurMode & " else 0 end) as c1130_Tk" & vbCrLf & "           , sum(case when PH.Type=N'F' then R." & RocCurMode & " else 0 end) as c1140_Ttk" & vbCrLf & "           , sum(case when PH.TSDType=N'610' and (PH.Type=N'T' or PH.Type=N'K3' or PH.Type=N'T3') then R.TaxFree" & RocCurMode & " else 0 end) as c1160_610" & vbCrLf & "           , sum(case when PH.TSDType=N'620' and (PH.Type=N'T' or PH.Type=N'K3' or PH.Type=N'T3') then R.TaxFree" & RocCurMode & " else 0 end) as c1160_620" & vbCrLf & "           , sum(case when PH.TSDType=N'630' and (PH.Type=N'T' or PH.Type=N'K3' or PH.Type=N'T3') then R.TaxFree" & RocCurMode & " else 0 end) as c1160_630" & vbCrLf & "           , sum(case when PH.TSDType=N'640' and (PH.Type=N'T' or PH.Type=N'K3' or PH.Type=N'T3') then R.TaxFree" & RocCurMode & " else 0 end) as c1160_640" & vbCrLf & "           , sum(case when PH.Type=N'T' or PH.Type=N'T3' then R." & RocCurMode & " else 0 end) as c1170_Tm"

79: If ReportSubType = "TSM" Then
80:     stmt = stmt & vbCrLf & "       from WDPayout D inner join WDocumentRow R with (nolock) on D.ID=R.IDWDocument" & vbCrLf & "           inner join (select P.ID, P.IDEREmployee, P.IsTaxFreeIncome, P.IsResident" & vbCrLf & "                       , case when exists(select * from WRPersonWork X with (nolock) where P.ID=X.IDWRPerson and X.BeginDate<=" & SAFServFunctions.SQLDate(BeginDate, False, True) & " and (X.EndDate>=" & SAFServFunctions.SQLDate(BeginDate, False, True) & " or X.EndDate='1899-12-30T00:00:00'))" & vbCrLf & "                           then " & SAFServFunctions.SQLDate(BeginDate, False, True) & vbCrLf & "                           else isnull((select min(X.BeginDate) from WRPersonWork X with (nolock) where P.ID=X.IDWRPerson and X.BeginDate>" & SAFServFunctions.SQLDate(BeginDate, False, True) & " and X.BeginDate<=" & SAFServFunctions.SQLDate(docDate2, False, True) & "),"
        ' Second half of the TSM person subquery; it continues the isnull(...) left open on the
        ' line above. A resident's period starts at BeginDate when a WRPersonWork record covers
        ' it; an end date of 1899-12-30 counts as open. Otherwise the period starts at the first
        ' work start after BeginDate and up to docDate2, and failing that at BeginDate. It always
        ' ends at docDate2. Example: BeginDate 1 Jan, work from 10 Feb and docDate2 31 Mar give 10
        ' Feb to 31 Mar. Payouts count when their DocDate falls in that period, with no
        ' TSDReasoning filter. The TS join compares P.ID with a null IDWRPerson, which never
        ' matches, so IsTaxFreeIncome always comes from WRPerson here.
        stmt = stmt & SAFServFunctions.SQLDate(BeginDate, False, True) & ")" & vbCrLf & "                           end as BeginDate" & vbCrLf & "                       , " & SAFServFunctions.SQLDate(docDate2, False, True) & " as EndDate" & vbCrLf & "                       from WRPerson P with (nolock)" & vbCrLf & "                       where P.IsResident=1) P on P.ID=R.IDWRPerson" & vbCrLf & "           inner join WRPayHoldback PH with (nolock) on PH.ID=R.IDWRPayHoldback" & vbCrLf & "           left join WRIncome I10 with (nolock) on I10.Code=N'10'" & vbCrLf & "           left join (select null as IDWRPerson, 0 as IsTaxFreeIncome) TS on P.ID=TS.IDWRPerson" & vbCrLf & "       where D.DocDate between P.BeginDate and P.EndDate" & tmpWRPersonList & vbCrLf & "       group by R.IDWRPerson, isnull(case when PH.Type=N'K3' then PH.IDWRIncome else R.IDWRIncome end,I10.ID), isnull(TS.IsTaxFreeIncome,P.IsTaxFreeIncome)"
81: Else
82:     stmt = stmt & vbCrLf & "       from WDPayout D inner join WDocumentRow R with (nolock) on D.ID=R.IDWDocument" & vbCrLf & "           inner join WRPerson P with (nolock) on P.ID=R.IDWRPerson" & vbCrLf & "           inner join WRPayHoldback PH with (nolock) on PH.ID=R.IDWRPayHoldback" & vbCrLf & "           left join WRIncome I10 with (nolock) on I10.Code=N'10'" & vbCrLf & "           left join (select IDWRPerson, IsTaxFreeIncome from WRPersonTimeSheet with (nolock) where YearNum=" & Year(docDate2) & " and MonthNum=" & Month(docDate2) & ") TS on P.ID=TS.IDWRPerson" & vbCrLf & "       where year(D.DocDate)=" & Year(docDate2) & " and month(D.DocDate)=" & Month(docDate2) & " and R.TSDReasoning=N'' and P.IsResident=1" & tmpWRPersonList & vbCrLf & "       group by R.IDWRPerson, isnull(case when PH.Type=N'K3' then PH.IDWRIncome else R.IDWRIncome end,I10.ID), isnull(TS.IsTaxFreeIncome,P.IsTaxFreeIncome)"
83: End If

84: sql = "insert into WPTSDL1_15 (IDWPTSD_15, SortNo, IDWRPerson, IDWRIncome" & vbCrLf & "   , c1030_Summa" & vbCrLf & "   , c1040" & vbCrLf & "   , c1060_SmVm, c1070_TvpVah, c1080_KuumVah, c1090_KuumSuur, c1100_Sm, c1110_Kp, c1120_Tkvm, c1130_Tk, c1140_Ttk, c1160_610, c1160_620, c1160_630, c1160_640, c1170_Tm)" & vbCrLf & "select " & ID & ", floor((row_number() over (order by " & OrderBySQL & ")-1)/5)+1, T.IDWRPerson, T.IDWRIncome" & vbCrLf & If(ReportSubType = "TSM", "   , T.c1030_Summa" & vbCrLf, "   , case when T.c1030_Summa=0 and I.Code in(N'11',N'14',N'18',N'19',N'22',N'26',N'30',N'34') then T.c1060_SmVm else T.c1030_Summa end" & vbCrLf) & "   , case when isnull(V.EndDate,cast('1899-12-30T00:00:00' as datetime))>=" & SAFServFunctions.SQLDate(DateAdd("d", -1, DateAdd("m", 1, DateSerial(Year(docDate2), Month(docDate2), 1))), False, True) & vbCrLf & "           or isnull(I.Code,N'10') not in(N'10',N'11',N'12',N'13')" & vbCrLf & "           or (P.WorkEndDate<" & SAFServFunctions.SQLDate(DateSerial(Year(docDate2), Month(docDate2), 1), False, True) & " and cast(P.WorkEndDate as bigint)>2)" & vbCrLf & "           or P.WorkBeginDate>" & SAFServFunctions.SQLDate(DateAdd("d", -1, DateAdd("m", 1, DateSerial(Year(docDate2), Month(docDate2), 1))), False, True) & " then 0" & vbCrLf & "       else case when P.Workload=0 then 1 else P.Workload end end" & vbCrLf & "   , T.c1060_SmVm, T.c1070_TvpVah, T.c1080_KuumVah, T.c1090_KuumSuur, T.c1100_Sm, T.c1110_Kp, T.c1120_Tkvm, T.c1130_Tk, T.c1140_Ttk, T.c1160_610, T.c1160_620, T.c1160_630, T.c1160_640, T.c1170_Tm" & vbCrLf & "from (" & stmt & ") T" & vbCrLf & "   inner join WRPerson P with (nolock) on P.ID=T.IDWRPerson" & vbCrLf & "   inner join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf & "   left join WRIncome I with (nolock) on I.ID=T.IDWRIncome" & vbCrLf & "   left join (" & vbCrLf & filter_ & ") V on P.ID=V.IDWRPerson" & vbCrLf & "where not (T.c1030_Summa=0 and T.c1060_SmVm=0 and T.c1090_KuumSuur=0)" & vbCrLf & "order by " & OrderBySQL & ", I.Code"
85: mSAFConnect.ExecuteSQL(sql, SQLExecuteEnum.SQLExecute_Run)

86: If Not callback Is Nothing Then
87:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
88: End If
89: If ReportSubType <> "TSM" Then
90:     stmt = Replace(stmt, "select R.IDWRPerson", "select R.IDWRPerson, R.YearNum, R.MonthNum, R.TSDReasoning, R.TSDReasoningText")
91:     stmt = Replace(stmt, " and R.TSDReasoning=N''", " and R.TSDReasoning<>N''")
92:     stmt = Replace(stmt, "group by R.IDWRPerson", "group by R.IDWRPerson, R.YearNum, R.MonthNum, R.TSDReasoning, R.TSDReasoningText")
93:     mSAFConnect.ExecuteSQL("insert into WPTSDL1B_15 (IDWPTSD_15, SortNo, IDWRPerson, IDWRIncome" & vbCrLf & "   , C1330_Summa" & vbCrLf & "   , C1340_Aasta, C1350_Kuu, C1360_Pohjus, pohjusSelgitus" & vbCrLf & "   , C1370_Smvm, C1380_SmvmVah, C1390_SmvmSuur, C1400_SmvmSk, C1410_Sm, C1420_Kp, C1430_Tkvm, C1440_Tk, C1450_Ttk, C1470_610, C1470_620, C1470_630, C1470_640, C1480_Tm)" & vbCrLf & "select " & ID & ", floor((row_number() over (order by " & OrderBySQL & ")-1)/5)+1, T.IDWRPerson, T.IDWRIncome" & vbCrLf & "   , -case when T.c1030_Summa=0 and I.Code in(N'11',N'14',N'18',N'19',N'22',N'26',N'30',N'34') then T.c1060_SmVm else T.c1030_Summa end" & vbCrLf & "   , T.YearNum, T.MonthNum, T.TSDReasoning, T.TSDReasoningText" & vbCrLf & "   , -T.c1060_SmVm, 0, 0, 0, -T.c1100_Sm, -T.c1110_Kp, -T.c1120_Tkvm, -T.c1130_Tk, -T.c1140_Ttk, -T.c1160_610, -T.c1160_620, -T.c1160_630, -T.c1160_640, -T.c1170_Tm+T.c1160_640" & vbCrLf & "from (" & stmt & ") T" & vbCrLf & "   inner join WRPerson P with (nolock) on P.ID=T.IDWRPerson" & vbCrLf & "   inner join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf & "   left join WRIncome I with (nolock) on I.ID=T.IDWRIncome" & vbCrLf & "where not (T.c1030_Summa=0 and T.c1060_SmVm=0 and T.c1090_KuumSuur=0)" & vbCrLf & "order by " & OrderBySQL & ", I.Code", SQLExecuteEnum.SQLExecute_Run)
94: End If

95: If Not callback Is Nothing Then
96:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
97: End If
98: If ReportSubType = "TSM" Then
99:     GoTo L_TSM
100: End If

101: stmt = "select R.IDWRPerson" & vbCrLf & "           , isnull(R.IDWROECD,O120.ID) as IDWROECD" & vbCrLf & "           , sum(case when PH.Type=N'T' or PH.Type=N'T3' then R.Account" & RocCurMode & " else 0 end) as c2040_Summa" & vbCrLf & "           , sum(case when PH.Type=N'O' then R.Account" & RocCurMode & " else 0 end) as c2070_SmVm" & vbCrLf & "           , sum(case when PH.TSDType=N'1070' or PH.TSDType=N'2080' then R.TaxFree" & RocCurMode & " else 0 end) as c2080_TvpVah" & vbCrLf & "           , sum(case when PH.TSDType=N'1080' or PH.TSDType=N'2090' then R.TaxFree" & RocCurMode & " else 0 end) as c2090_KuumVah" & vbCrLf & "           , sum(case when PH.TSDType=N'1090' or PH.TSDType=N'2100' then R.TaxFree" & RocCurMode & " else 0 end) as c2100_KuumSuur" & vbCrLf & "           , sum(case when PH.Type=N'O' then R." & RocCurMode & " else 0 end) as c2110_Sm" & vbCrLf & "           , sum(case when PH.Type=N'I' then R.Account" & RocCurMode & " else 0 end) as c2120_Tkvm" & vbCrLf & "           , sum(case when PH.Type=N'I' then R." & RocCurMode & " else 0 end) as c2130_Tk" & vbCrLf & "           , sum(case when PH.Type=N'F' then R." & RocCurMode & " else 0 end) as c2140_Ttk" & vbCrLf & "           , sum(case when PH.Type=N'T' or PH.Type=N'T3' then R.Account" & RocCurMode & " else 0 end) as c2150_Tmvm" & vbCrLf & "           , max(case when PH.Type=N'T' or PH.Type=N'T3' then PH.TaxPercent else 0 end) as c2160_TmMaar" & vbCrLf & "           , sum(case when PH.Type=N'T' or PH.Type=N'T3' then R." & RocCurMode & " else 0 end) as c2170_Tm" & vbCrLf & "       from WDPayout D inner join WDocumentRow R with (nolock) on D.ID=R.IDWDocument" & vbCrLf & "           inner join WRPerson P with (nolock) on P.ID=R.IDWRPerson" & vbCrLf & "           inner join WRPayHoldback PH with (nolock) on PH.ID=R.IDWRPayHoldback" & vbCrLf & "           left join WROECD O120 with (nolock) on O120.Code=N'120'" & vbCrLf & "       where year(D.DocDate)=" & Year(docDate2) & " and month(D.DocDate)=" & Month(docDate2) & " and R.TSDReasoning=N'' and P.IsResident=0" & tmpWRPersonList & vbCrLf & "       group by R.IDWRPerson, isnull(R.IDWROECD,O120.ID)"

102: mSAFConnect.ExecuteSQL("insert into WPTSDL2_15 (IDWPTSD_15, SortNo, IDWRPerson, IDWROECD" & vbCrLf & "   , c2040_Summa" & vbCrLf & "   , c2050" & vbCrLf & "   , c2070_SmVm, c2080_TvpVah, c2090_KuumVah, c2100_KuumSuur, c2110_Sm, c2120_Tkvm, c2130_Tk, c2140_Ttk, c2150_Tmvm, c2160_TmMaar, c2170_Tm)" & vbCrLf & "select " & ID & ", floor((row_number() over (order by " & OrderBySQL & ")-1)/5)+1, T.IDWRPerson, T.IDWROECD" & vbCrLf & "   , case when T.c2040_Summa=0 and O.Code in(N'122',N'125',N'128',N'134',N'137',N'140',N'143',N'146',N'149',N'154') then T.c2070_SmVm else T.c2040_Summa end" & vbCrLf & "   , case when isnull(O.Code,N'120') in(N'120',N'121',N'122',N'126',N'127',N'128',N'144',N'145',N'146',N'147',N'148',N'149')" & vbCrLf & "       then case when isnull(V.EndDate,cast('1899-12-30T00:00:00' as datetime))>=" & SAFServFunctions.SQLDate(DateAdd("d", -1, DateAdd("m", 1, DateSerial(Year(docDate2), Month(docDate2), 1))), False, True) & " then 0 else case when P.Workload=0 then 1 else P.Workload end end" & vbCrLf & "       else 0 end" & vbCrLf & "   , T.c2070_SmVm, T.c2080_TvpVah, T.c2090_KuumVah, T.c2100_KuumSuur, T.c2110_Sm, T.c2120_Tkvm, T.c2130_Tk, T.c2140_Ttk, T.c2150_Tmvm, T.c2160_TmMaar, T.c2170_Tm" & vbCrLf & "from (" & stmt & ") T" & vbCrLf & "   inner join WRPerson P with (nolock) on P.ID=T.IDWRPerson" & vbCrLf & "   inner join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf & "   left join WROECD O with (nolock) on O.ID=T.IDWROECD" & vbCrLf & "   left join (" & vbCrLf & filter_ & ") V on P.ID=V.IDWRPerson" & vbCrLf & "where not (T.c2040_Summa=0 and T.c2070_SmVm=0)" & vbCrLf & "order by " & OrderBySQL & ", O.Code", SQLExecuteEnum.SQLExecute_Run)

103: If ReportSubType <> "TSM" Then
104:     stmt = Replace(stmt, "select R.IDWRPerson", "select R.IDWRPerson, R.YearNum, R.MonthNum, R.TSDReasoning, TSDReasoningText")
105:     stmt = Replace(stmt, " and R.TSDReasoning=N''", " and R.TSDReasoning<>N''")
106:     stmt = Replace(stmt, "group by R.IDWRPerson", "group by R.IDWRPerson, R.YearNum, R.MonthNum, R.TSDReasoning, R.TSDReasoningText")
107:     mSAFConnect.ExecuteSQL("insert into WPTSDL2B_15 (IDWPTSD_15, SortNo, IDWRPerson, IDWROECD" & vbCrLf & "   , C2330_Summa" & vbCrLf & "   , C2340_Aasta, C2350_Kuu, C2360_Pohjus, pohjusSelgitus" & vbCrLf & "   , C2370_Smvm, C2380_SmvmVah, C2390_SmvmSuur, C2400_SmvmSk, C2410_Sm, C2420_Tkvm, C2430_Tk, C2440_Ttk, C2450_Tmvm, C2460_TmMaar, C2470_Tm)" & vbCrLf & "select " & ID & ", floor((row_number() over (order by " & OrderBySQL & ")-1)/5)+1, T.IDWRPerson, T.IDWROECD" & vbCrLf & "   , -T.c2040_Summa" & vbCrLf & "   , T.YearNum, T.MonthNum, T.TSDReasoning, T.TSDReasoningText" & vbCrLf & "   , -T.c2070_SmVm, 0, 0, 0, -T.c2110_Sm, -T.c2120_Tkvm, -T.c2130_Tk, -T.c2140_Ttk, -T.c2150_Tmvm, T.c2160_TmMaar, -T.c2170_Tm" & vbCrLf & "from (" & stmt & ") T" & vbCrLf & "   inner join WRPerson P with (nolock) on P.ID=T.IDWRPerson" & vbCrLf & "   inner join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf & "   left join WROECD O with (nolock) on O.ID=T.IDWROECD" & vbCrLf & "where T.c2040_Summa<>0" & vbCrLf & "order by " & OrderBySQL & ", O.Code", SQLExecuteEnum.SQLExecute_Run)
108: End If

109: If Not callback Is Nothing Then
110:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
111: End If

112: If Not callback Is Nothing Then
113:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
114: End If
115: OrderBySQL = "   , c3000_VKasum, c3010_Mv, c3020_RiikKood" & vbCrLf & "   , c3200_VKokku, c3210_MKokku" & vbCrLf & "   , c3220_VAlgjaak, c3230_VabaV" & vbCrLf & "   , c3240_MAlgjaak, c3250_VabaM" & vbCrLf & "   , c3260_MvKasumV, c3270_MKasum, c3272_KasumMadal, c3273_KasumTava" & vbCrLf & "   , c3280_Tm, c3290_MaTmM" & vbCrLf & "   , c3300_TmEj, c3310_VJaak, c3320_MJaak, c3405_YVKokku, c3505_YMKokku, c3605_YVmKokku" & vbCrLf & "   , c3350_Tm, c3810_AntudLaen, c3820_TmKe, c3900_Kasum, c3910_MvKasum, c3920_Kahjum, c3930_AvansTmKasum, c3940_AvansTm" & vbCrLf & "   , c3333_ToodudVara, c3815_AyTulu, c3965_EelmAastaTmVahendus"

116: mSAFConnect.ExecuteSQL("insert into WPTSDL3_15 (IDWPTSD_15" & vbCrLf & OrderBySQL & ")" & vbCrLf & "select " & ID & vbCrLf & "   , R.c3000_VKasum, R.c3010_Mv, R.c3020_RiikKood" & vbCrLf & "   , 0, 0" & vbCrLf & "   , isnull(R1.c3310_VJaak,0), 0" & vbCrLf & "   , isnull(R1.c3320_MJaak,0), 0" & vbCrLf & "   , R.c3260_MvKasumV, dbo.maxoftwo(R.c3000_VKasum-R.c3010_Mv-R.c3260_MvKasumV,0), R.c3272_KasumMadal, R.c3273_KasumTava" & vbCrLf & "   , 0, R.c3290_MaTmM" & vbCrLf & "   , 0, 0, 0, 0, 0, 0" & vbCrLf & "   , 0, R.c3810_AntudLaen, round((R.c3810_AntudLaen+R.c3815_AyTulu)*" & SAFServFunctions.SQLDouble(KIR_KindlustusPct) & ",2), R.c3900_Kasum, R.c3910_MvKasum, R.c3920_Kahjum, R.c3900_Kasum-R.c3910_MvKasum-R.c3920_Kahjum, round((R.c3900_Kasum-R.c3910_MvKasum-R.c3920_Kahjum)*14/100,2)" & vbCrLf & "   , R.c3333_ToodudVara, R.c3815_AyTulu, R.c3965_EelmAastaTmVahendus" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   left join WRTSD_15 R1 on R1.YearNum=" & Year(VacLimDate) & " and R1.MonthNum=" & Month(VacLimDate) & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Run)
117: mSAFConnect.ExecuteSQL("insert into WPTSDL3_2_15 (IDWPTSDL3_15, SortNo, IDGRCompany, IDWRIncome" & vbCrLf & "   , c3040_KoodR, c3070_Kpv, c3090_Dso, c3100_OvSo, c3110_VM, c3120_Tulu, c3130_KpTm, c3140_KinnitusTun" & vbCrLf & "   , c3150_TmMm" & vbCrLf & "   , c3160_Vs" & vbCrLf & "   , c3170_Nt)" & vbCrLf & "select T.ID, floor((row_number() over (order by R2.ID)+3)/5)+1, R2.IDGRCompany, R2.IDWRIncome" & vbCrLf & "   , R2.c3040_KoodR, R2.c3070_Kpv, R2.c3090_Dso, R2.c3100_OvSo, R2.c3110_VM, R2.c3120_Tulu, R2.c3130_KpTm, R2.c3140_KinnitusTun" & vbCrLf & "   , round(R2.c3120_Tulu*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "   , case when R2.c3130_KpTm<round(R2.c3120_Tulu*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2) then R2.c3130_KpTm else round(R2.c3120_Tulu*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2) end" & vbCrLf & "   , R2.c3120_Tulu-case when R2.c3130_KpTm<round(R2.c3120_Tulu*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2) then R2.c3130_KpTm else round(R2.c3120_Tulu*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2) end" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   inner join WRTSDL3_2_15 R2 with (nolock) on R.ID=R2.IDWRTSD_15" & vbCrLf & "   inner join WPTSDL3_15 T on T.IDWPTSD_15=" & ID & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Run)
118: stmt = "update T" & vbCrLf & "set c3200_VKokku=isnull(T2.c3170V,0)" & vbCrLf & "   , c3210_MKokku=isnull(T2.c3160M,0)" & vbCrLf & "   , c3280_Tm=round(T.c3272_KasumMadal*" & SAFServFunctions.SQLDouble(KIR_KindlustusPct) & ",2)+round(T.c3273_KasumTava*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "   , c3350_Tm=c3820_TmKe+c3940_AvansTm" & vbCrLf & "   , c3405_YVKokku=case when isnull(T3.c3x04A,0)<isnull(T2.c3170V,0)+T.c3220_VAlgjaak then isnull(T3.c3x04A,0) else isnull(T2.c3170V,0)+T.c3220_VAlgjaak end" & vbCrLf & "   , c3505_YMKokku=case when isnull(T3.c3x04B,0)<isnull(T2.c3160M,0)+T.c3240_MAlgjaak then isnull(T3.c3x04B,0) else isnull(T2.c3160M,0)+T.c3240_MAlgjaak end" & vbCrLf & "from WPTSDL3_15 T" & vbCrLf & "   inner join WRTSD_15 R with (nolock) on R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2) & vbCrLf & "   left join (select IDWPTSDL3_15, sum(case when c3110_VM=N'M' then c3160_Vs else 0 end) as c3160M, sum(case when c3110_VM=N'V' then c3170_Nt else 0 end) as c3170V from WPTSDL3_2_15 with (nolock) group by IDWPTSDL3_15) T2 on T.ID=T2.IDWPTSDL3_15" & vbCrLf & "   left join (select IDWPTSDL3_15, sum(case when Type=N'A' then c3x04 else 0 end) as c3x04A, sum(case when Type=N'B' then c3x04 else 0 end) as c3x04B, sum(case when Type=N'C' then c3x04 else 0 end) as c3x04C from WPTSDL3_3_15 with (nolock) group by IDWPTSDL3_15) T3 on T.ID=T3.IDWPTSDL3_15" & vbCrLf & "   left join (select IDWRTSD_15, sum(case when Type=N'Saamine' then c3x30_TmM else 0 end) as c3530_TmM, sum(case when Type=N'Saamine' then c3x50_MvTuluV else 0 end) as c3550_MvTuluV from WRTSDL3_4 with (nolock) group by IDWRTSD_15) T4 on R.ID=T4.IDWRTSD_15" & vbCrLf & "where T.IDWPTSD_15=" & ID
119: mSAFConnect.ExecuteSQL(stmt, SQLExecuteEnum.SQLExecute_Run)
120: mSAFConnect.ExecuteSQL("update T" & vbCrLf & "set c3230_VabaV=dbo.maxoftwo(T.c3200_VKokku+T.c3220_VAlgjaak-T.c3405_YVKokku,0)" & vbCrLf & "   , c3250_VabaM=dbo.maxoftwo(T.c3210_MKokku+T.c3240_MAlgjaak-T.c3505_YMKokku,0)" & vbCrLf & vbTab & ", c3300_TmEj=T.c3280_Tm-T.c3290_MaTmM" & vbCrLf & vbTab & ", c3310_VJaak=dbo.maxoftwo(T.c3200_VKokku+T.c3220_VAlgjaak-T.c3405_YVKokku,0)-T.c3260_MvKasumV" & vbCrLf & "   , c3320_MJaak=dbo.maxoftwo(T.c3210_MKokku+T.c3240_MAlgjaak-T.c3505_YMKokku,0)-T.c3290_MaTmM" & vbCrLf & "from WPTSDL3_15 T" & vbCrLf & "   inner join WRTSD_15 R with (nolock) on R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2) & vbCrLf & "   left join (select IDWRTSD_15, sum(case when Type=N'Andmine' then c3x30_TmM else 0 end) as c3430_TmM, sum(case when Type=N'Andmine' then c3x50_MvTuluV else 0 end) as c3450_MvTuluV from WRTSDL3_4 with (nolock) group by IDWRTSD_15) T4 on R.ID=T4.IDWRTSD_15" & vbCrLf & "where T.IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Run)

121: If Not callback Is Nothing Then
122:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
123: End If
124: OrderBySQL = "   , c4000_ElKulu, c4010_KiKulu, c4020_LaKulu, c4030_Is, c4040_Ts, c4050_Mv" & vbCrLf & "   , c4060_SoLaen" & vbCrLf & "   , c4061_TuruIntr, c4062_LaenIntr" & vbCrLf & "   , c4070_AllaTh" & vbCrLf & "   , c4071_Th, c4072_Rh" & vbCrLf & "   , c4080_OoTulu" & vbCrLf & "   , c4081_OoTh, c4082_ORh, c4083_Op" & vbCrLf & "   , c4090_YleTh" & vbCrLf & "   , c4091_Rh, c4092_Th, c4100_LoobuRn, c4110_KoKulu, c4120_TeKulu, c4130_MEs" & vbCrLf & "   , c4140_EsSumma" & vbCrLf & "   , c4150_EiTm, c4160_EiSm" & vbCrLf & "   , c4170_TmEj" & vbCrLf & "   , c4180_Sm" & vbCrLf & "   , c4181_SmEs"

125: mSAFConnect.ExecuteSQL("insert into WPTSDL4_15 (IDWPTSD_15" & vbCrLf & OrderBySQL & ")" & vbCrLf & "select " & ID & vbCrLf & "   , R.c4000_ElKulu, R.c4010_KiKulu, R.c4020_LaKulu, R.c4030_Is, R.c4040_Ts, R.c4050_Mv" & vbCrLf & "   , dbo.maxoftwo(R.c4061_TuruIntr-R.c4062_LaenIntr,0)" & vbCrLf & "   , R.c4061_TuruIntr, R.c4062_LaenIntr" & vbCrLf & "   , dbo.maxoftwo(R.c4071_Th-R.c4072_Rh,0)" & vbCrLf & "   , R.c4071_Th, R.c4072_Rh" & vbCrLf & "   , dbo.maxoftwo(case when R.c4082_ORh<>0 then R.c4081_OoTh-R.c4082_ORh-R.c4083_Op else R.c4081_OoTh-R.c4083_Op end,0)" & vbCrLf & "   , R.c4081_OoTh, R.c4082_ORh, R.c4083_Op" & vbCrLf & "   , dbo.maxoftwo(R.c4091_Rh-R.c4092_Th,0)" & vbCrLf & "   , R.c4091_Rh, R.c4092_Th, R.c4100_LoobuRn, R.c4110_KoKulu, R.c4120_TeKulu, R.c4130_MEs" & vbCrLf & "   , 0" & vbCrLf & "   , R.c4150_EiTm, R.c4160_EiSm" & vbCrLf & "   , 0" & vbCrLf & "   , 0" & vbCrLf & "   , 0" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Norecalc)
126: mSAFConnect.ExecuteSQL("update WPTSDL4_15" & vbCrLf & "set c4140_EsSumma=c4000_ElKulu+c4010_KiKulu+c4020_LaKulu+c4030_Is+c4040_Ts+c4050_Mv+c4060_SoLaen+c4070_AllaTh+c4080_OoTulu+c4090_YleTh+c4100_LoobuRn+c4110_KoKulu+c4120_TeKulu+c4130_MEs" & vbCrLf & "where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Norecalc)
127: mSAFConnect.ExecuteSQL("update WPTSDL4_15" & vbCrLf & "set c4170_TmEj=dbo.maxoftwo(round((c4140_EsSumma-c4150_EiTm)*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2),0)" & vbCrLf & "   , c4180_Sm=dbo.maxoftwo(round((c4140_EsSumma-c4160_EiSm+dbo.maxoftwo(round((c4140_EsSumma-c4150_EiTm)*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2),0)-round(c4160_EiSm*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2))*0.33,2),0)" & vbCrLf & "   , c4181_SmEs=c4140_EsSumma-c4160_EiSm+dbo.maxoftwo(round((c4140_EsSumma-c4150_EiTm)*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2),0)-round(c4160_EiSm*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Cascade)

128: If Not callback Is Nothing Then
129:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
130: End If
131: OrderBySQL = "   , c5000_Ki, c5010_IKiKuu, c5020_IKiAasta" & vbCrLf & "   , c5030_IIsmv" & vbCrLf & "   , c5040_IKasSumma, c5050_10Prots" & vbCrLf & "   , c5060_IMs" & vbCrLf & "   , c5070_ITm" & vbCrLf & "   , c5080_ITasTm, c5090_ITagTm" & vbCrLf & "   , c5100_KyKuluKuu, c5110_KyKuluAasta" & vbCrLf & "   , c5120_KyIsmv" & vbCrLf & "   , c5130_KyTm" & vbCrLf & "   , c5140_KyTasTm, c5150_KyTagTm, c5160_TasTmEj, c5170_TagTmEj" & vbCrLf & "   , c5180_MaKi" & vbCrLf & "   , c5190_TmEj"

132: mSAFConnect.ExecuteSQL("insert into WPTSDL5_15 (SYS_FLAGS, IDWPTSD_15" & vbCrLf & OrderBySQL & ")" & vbCrLf & "select -1, " & ID & vbCrLf & "   , R.c5000_Ki, R.c5010_IKiKuu, RY.c5010" & vbCrLf & "   , case when isnull(R2.c5040_IKasSumma,0)<>0 then 0 else round(isnull(AY.A,0)*0.03,2) end" & vbCrLf & "   , isnull(R2.c5040_IKasSumma,0), round(isnull(R2.c5040_IKasSumma,0)*0.1,2)" & vbCrLf & "   , case when isnull(R2.c5040_IKasSumma,0)=0 then dbo.maxoftwo(RY.c5010-round(isnull(AY.A,0)*0.03,2),0) else dbo.maxoftwo(RY.c5010-isnull(R2.c5040_IKasSumma,0),0) end" & vbCrLf & "   , round(case when isnull(R2.c5040_IKasSumma,0)=0 then dbo.maxoftwo(RY.c5010-round(isnull(AY.A,0)*0.03,2),0) else dbo.maxoftwo(RY.c5010-isnull(R2.c5040_IKasSumma,0),0) end*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "   , 0, 0" & vbCrLf & "   , R.c5100_KyKuluKuu, RY.c5100" & vbCrLf & "   , round(isnull(AY.A,0)*0.02,2)+32*" & Month(VacLimDate) & vbCrLf & "   , round(dbo.maxoftwo(RY.c5100-(round(isnull(AY.A,0)*0.02,2)+32*" & Month(VacLimDate) & "),0)*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "   , 0, 0, 0, 0" & vbCrLf & "   , R.c5180_MaKi" & vbCrLf & "   , 0" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   inner join (select YearNum, sum(c5010_IKiKuu) as c5010, sum(c5100_KyKuluKuu) as c5100 from WRTSD_15 with (nolock) where MonthNum<=" & Month(VacLimDate) & " group by YearNum) RY on R.YearNum=RY.YearNum" & vbCrLf & "   left join (select sum(R.Account" & RocCurMode & ") as A" & vbCrLf & "           from WDocumentRow R with (nolock) inner join WDPayout A on R.IDWDocument=A.ID" & vbCrLf & "               inner join WRPerson P with (nolock) on P.ID=R.IDWRPerson" & vbCrLf & "               inner join WRPayHoldback H with (nolock) on H.ID=R.IDWRPayHoldback" & vbCrLf & "           where H.Type=N'O' and year(A.DocDate)=" & Year(VacLimDate) & " and month(A.DocDate)" & If(Year(VacLimDate) = Year(docDate2), "<=", "=") & Month(VacLimDate) & tmpWRPersonList & ") AY on 1=1" & vbCrLf & "   left join (select YearNum, max(ID) as ID from WRTSD_15 with (nolock) where MonthNum<=" & Month(VacLimDate) & " and c5040_IKasSumma>0 group by YearNum) R21 on R.YearNum=R21.YearNum" & vbCrLf & "   left join WRTSD_15 R2 on R2.ID=R21.ID" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.YearNum=" & Year(VacLimDate) & " and R.MonthNum=" & Month(VacLimDate), SQLExecuteEnum.SQLExecute_Norecalc)

133: mSAFConnect.ExecuteSQL("insert into WPTSDL5_15 (IDWPTSD_15" & vbCrLf & OrderBySQL & ")" & vbCrLf & "select " & ID & vbCrLf & "   , R.c5000_Ki, R.c5010_IKiKuu, RY.c5010" & vbCrLf & "   , case when isnull(R2.c5040_IKasSumma,0)<>0 then 0 else round(isnull(AY.A,0)*0.03,2) end" & vbCrLf & "   , isnull(R2.c5040_IKasSumma,0), round(isnull(R2.c5040_IKasSumma,0)*0.1,2)" & vbCrLf & "   , case when isnull(R2.c5040_IKasSumma,0)=0 then dbo.maxoftwo(RY.c5010-round(isnull(AY.A,0)*0.03,2),0) else dbo.maxoftwo(RY.c5010-isnull(R2.c5040_IKasSumma,0),0) end" & vbCrLf & "   , round(case when isnull(R2.c5040_IKasSumma,0)=0 then dbo.maxoftwo(RY.c5010-round(isnull(AY.A,0)*0.03,2),0) else dbo.maxoftwo(RY.c5010-isnull(R2.c5040_IKasSumma,0),0) end*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "   , 0, 0" & vbCrLf & "   , R.c5100_KyKuluKuu, RY.c5100" & vbCrLf & "   , round(isnull(AY.A,0)*0.02,2)+32*" & Month(docDate2) & vbCrLf & "   , round(dbo.maxoftwo(RY.c5100-(round(isnull(AY.A,0)*0.02,2)+32*" & Month(docDate2) & "),0)*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "   , 0, 0, 0, 0" & vbCrLf & "   , R.c5180_MaKi" & vbCrLf & "   , round(R.c5180_MaKi*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   inner join (select YearNum, sum(c5010_IKiKuu) as c5010, sum(c5100_KyKuluKuu) as c5100 from WRTSD_15 with (nolock) where MonthNum<=" & Month(docDate2) & " group by YearNum) RY on R.YearNum=RY.YearNum" & vbCrLf & "   left join (select sum(R.Account" & RocCurMode & ") as A" & vbCrLf & "           from WDocumentRow R with (nolock) inner join WDPayout A on R.IDWDocument=A.ID" & vbCrLf & "               inner join WRPerson P with (nolock) on P.ID=R.IDWRPerson" & vbCrLf & "               inner join WRPayHoldback H with (nolock) on H.ID=R.IDWRPayHoldback" & vbCrLf & "           where H.Type=N'O' and year(A.DocDate)=" & Year(docDate2) & " and month(A.DocDate)<=" & Month(docDate2) & tmpWRPersonList & ") AY on 1=1" & vbCrLf & "   left join (select YearNum, max(ID) as ID from WRTSD_15 with (nolock) where MonthNum<=" & Month(docDate2) & " and c5040_IKasSumma>0 group by YearNum) R21 on R.YearNum=R21.YearNum" & vbCrLf & "   left join WRTSD_15 R2 on R2.ID=R21.ID" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Norecalc)

134: mSAFConnect.ExecuteSQL("update T" & vbCrLf & "set c5080_ITasTm=dbo.maxoftwo(T.c5070_ITm-isnull(T1.c5070_ITm,0),0)" & vbCrLf & "   , c5090_ITagTm=dbo.maxoftwo(isnull(T1.c5070_ITm,0)-T.c5070_ITm,0)" & vbCrLf & "   , c5140_KyTasTm=dbo.maxoftwo(T.c5130_KyTm-isnull(T1.c5130_KyTm,0),0)" & vbCrLf & "   , c5150_KyTagTm=dbo.maxoftwo(isnull(T1.c5130_KyTm,0)-T.c5130_KyTm,0)" & vbCrLf & "from WPTSDL5_15 T left join WPTSDL5_15 T1 on T.IDWPTSD_15=T1.IDWPTSD_15 and T1.SYS_FLAGS=-1" & vbCrLf & "where T.IDWPTSD_15=" & ID & " and T.SYS_FLAGS=0", SQLExecuteEnum.SQLExecute_Norecalc)
135: mSAFConnect.ExecuteSQL("delete from WPTSDL5_15 where IDWPTSD_15=" & ID & " and SYS_FLAGS=-1", SQLExecuteEnum.SQLExecute_Norecalc)
136: mSAFConnect.ExecuteSQL("update WPTSDL5_15" & vbCrLf & "set c5160_TasTmEj=dbo.maxoftwo(round(c5000_Ki*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)+c5080_ITasTm+c5140_KyTasTm-c5090_ITagTm-c5150_KyTagTm,0)" & vbCrLf & "   , c5170_TagTmEj=dbo.maxoftwo(c5090_ITagTm+c5150_KyTagTm-c5080_ITasTm-c5140_KyTasTm-round(c5000_Ki*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2),0)" & vbCrLf & "   , c5020_IKiAasta=case when c5010_IKiKuu=0 and c5030_IIsmv=0 then 0 else c5020_IKiAasta end" & vbCrLf & "where IDWPTSD_15=" & ID & " and SYS_FLAGS=0", SQLExecuteEnum.SQLExecute_Norecalc)
137: mSAFConnect.ExecuteSQL("update WPTSDL5_15" & vbCrLf & "set c5030_IIsmv=case when c5020_IKiAasta=0 and c5040_IKasSumma=0 and c5050_10Prots=0 and c5060_IMs=0 and c5070_ITm=0 and c5080_ITasTm=0 and c5090_ITagTm=0 then 0 else c5030_IIsmv end" & vbCrLf & "where IDWPTSD_15=" & ID & " and SYS_FLAGS=0", SQLExecuteEnum.SQLExecute_Cascade)

138: If Not callback Is Nothing Then
139:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
140: End If
141: OrderBySQL = "   , c6000_TVahe, c6010_Trsr, c6011_ETrsr, c6020_Intr, c6021_EIntr, c6030_Kvara, c6040_Kkt, c6041_EKkt" & vbCrLf & "   , c6050_Pistis, c6060_Lm, c6070_PdokVm, c6080_KvmMuu, c6090_Vpk, c6100_Osk, c6110_Kahj, c6120_Laen, c6130_KrKah" & vbCrLf & "   , c6140_MsVhnd" & vbCrLf & "   , c6150_SumKokku" & vbCrLf & "   , c6160_Tasutav, c6170_Tagast"

142: mSAFConnect.ExecuteSQL("insert into WPTSDL6_15 (IDWPTSD_15" & vbCrLf & OrderBySQL & ")" & vbCrLf & "select " & ID & vbCrLf & "   , isnull(R2.c6230_MSumma,0), R.c6010_Trsr, 0, R.c6020_Intr, 0, R.c6030_Kvara, R.c6040_Kkt, 0" & vbCrLf & "   , R.c6050_Pistis, R.c6060_Lm, R.c6070_PdokVm, R.c6080_KvmMuu, R.c6090_Vpk, R.c6100_Osk, R.c6110_Kahj, R.c6120_Laen, R.c6130_KrKah" & vbCrLf & "   , isnull(R3.c6143_Summa,0)" & vbCrLf & "   , isnull(R2.c6230_MSumma,0)+R.c6010_Trsr+R.c6020_Intr+R.c6030_Kvara+R.c6040_Kkt+R.c6050_Pistis+R.c6060_Lm+R.c6070_PdokVm+R.c6080_KvmMuu+R.c6090_Vpk+R.c6100_Osk+R.c6110_Kahj+R.c6120_Laen+R.c6130_KrKah-isnull(R3.c6143_Summa,0)" & vbCrLf & "   , 0, 0" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   left join (select IDWRTSD_15, sum(c6230_MSumma) as c6230_MSumma from WRTSDL6_200_15 with (nolock) group by IDWRTSD_15) R2 on R.ID=R2.IDWRTSD_15" & vbCrLf & "   left join (select IDWRTSD_15, sum(c6143_Summa) as c6143_Summa from WRTSDL6_140_15 with (nolock) group by IDWRTSD_15) R3 on R.ID=R3.IDWRTSD_15" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Norecalc)

143: mSAFConnect.ExecuteSQL("insert into WPTSDL6_140_15 (IDWPTSDL6_15, c6141_Kuu, c6142_Aasta, c6143_Summa)" & vbCrLf & "select T.ID, R2.c6141_Kuu, R2.c6142_Aasta, R2.c6143_Summa" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   inner join WPTSDL6_15 T on T.IDWPTSD_15=" & ID & vbCrLf & "   inner join WRTSDL6_140_15 R2 with (nolock) on R.ID=R2.IDWRTSD_15" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Norecalc)
144: mSAFConnect.ExecuteSQL("insert into WPTSDL6_200_15 (IDWPTSDL6_15, SortNo, IDGRCompany, c6230_MSumma, c6240_ValiKood)" & vbCrLf & "select T.ID, floor((row_number() over (order by R2.ID)-1)/5)+1, R2.IDGRCompany, R2.c6230_MSumma, R2.c6240_ValiKood" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   inner join WPTSDL6_15 T on T.IDWPTSD_15=" & ID & vbCrLf & "   inner join WRTSDL6_200_15 R2 with (nolock) on R.ID=R2.IDWRTSD_15" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Norecalc)
145: mSAFConnect.ExecuteSQL("update WPTSDL6_15" & vbCrLf & "set c6160_Tasutav=case when c6150_SumKokku>0 then round(c6150_SumKokku*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2) else 0 end" & vbCrLf & "   , c6170_Tagast=case when c6150_SumKokku<0 then round(abs(c6150_SumKokku)*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2) else 0 end" & vbCrLf & "where IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Cascade)

146: If Not callback Is Nothing Then
147:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
148: End If
149: OrderBySQL = "   , c7008_DivKokku, c7009_DivMadal, c7010_VmMaksust, c7016_Cfc, c7020_OmakapSmEnne2015, c7030_OmakapSm" & vbCrLf & "   , c7040_OmakapSmKokku" & vbCrLf & "   , c7050_OmakapSmKorrig" & vbCrLf & "   , c7060_OmakapVm" & vbCrLf & "   , c7070_OmakapValjamaksmata, c7080_VmYleSmMaksust, c7160_VrTasutudTm, c7170_VrTasutudTmKorrig, c7180_VrVahendus, c7190_VrVmTmKasutamata, c7200_TasutavTm, c7290_MvVm, c7300_MvVmKorrig" & vbCrLf & "   , c7217_DivOmakapTm, c7218_TmVrVahendus, c7219_TmKredasVahendus, c7301_MvMmDivAlgus, c7302_MvMmDivYa" & vbCrLf & "   , c7310_MvVmDiv, c7311_MvVmMmDiv, c7320_MvVmOmakap" & vbCrLf & "   , c7330_MvVmKasutamata, c7331_MvMmDivKasutamata" & vbCrLf & vbTab & ", c7012_VmKeSumma, c7014_Lahkumismaks, c7600_Kasum, c7610_Tulu, c7620_Kahjum, c7630_AvansTmKasum" & vbCrLf & vbTab & ", c7640_AvansTm, c7660_EelmAastaTmVahendus"

150: mSAFConnect.ExecuteSQL("insert into WPTSDL7_15 (IDWPTSD_15" & vbCrLf & OrderBySQL & ")" & vbCrLf & "select " & ID & vbCrLf & "   , R.c7009_DivMadal+R.c7010_VmMaksust, R.c7009_DivMadal, R.c7010_VmMaksust, R.c7016_Cfc, R.c7020_OmakapSmEnne2015, R.c7030_OmakapSm" & vbCrLf & "   , dbo.maxoftwo(case when R.c7020_OmakapSmEnne2015=0 then isnull(R1.c7070_OmakapValjamaksmata,0) else R.c7020_OmakapSmEnne2015 end+R.c7030_OmakapSm+isnull(R500.c7510,0)+isnull(R500.c7520,0),0)" & vbCrLf & "   , 0" & vbCrLf & "   , R.c7060_OmakapVm" & vbCrLf & "   , 0, 0, 0, 0, R.c7180_VrVahendus, 0, 0, 0, 0" & vbCrLf & "   , 0, 0, 0, 0, 0" & vbCrLf & "   , R.c7310_MvVmDiv, R.c7311_MvVmMmDiv, R.c7320_MvVmOmakap" & vbCrLf & "   , 0, 0" & vbCrLf & "   , R.c7012_VmKeSumma, R.c7014_Lahkumismaks, R.c7600_Kasum, R.c7610_Tulu, R.c7620_Kahjum, dbo.maxoftwo(R.c7600_Kasum-R.c7610_Tulu-R.c7620_Kahjum,0)" & vbCrLf & vbTab & ", round(dbo.maxoftwo(R.c7600_Kasum-R.c7610_Tulu-R.c7620_Kahjum,0)*14/100,2), R.c7660_EelmAastaTmVahendus" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   left join WRTSD_15 R1 on R1.YearNum=" & Year(VacLimDate) & " and R1.MonthNum=" & Month(VacLimDate) & vbCrLf & "   left join (select IDWRTSD_15, sum(c7510_AyhSm) as c7510, sum(c7520_PtkSm) as c7520 from WRTSDL7_500_15 with (nolock) group by IDWRTSD_15) R500 on R.ID=R500.IDWRTSD_15" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Run)

151: mSAFConnect.ExecuteSQL("insert into WPTSDL7_100_15 (IDWPTSDL7_15, IDGRCompany, IDWROECD, c7120_Kpv, c7130_VrSumma, c7140_VrTasutudTm" & vbCrLf & "   , c7150_KohustVahendSumma)" & vbCrLf & "select T.ID, R2.IDGRCompany, R2.IDWROECD, R2.c7120_Kpv, R2.c7130_VrSumma, R2.c7140_VrTasutudTm" & vbCrLf & "   , case when round(R2.c7130_VrSumma*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2)<=R2.c7140_VrTasutudTm then round(R2.c7130_VrSumma*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ",2) else R2.c7140_VrTasutudTm end" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   inner join WPTSDL7_15 T on T.IDWPTSD_15=" & ID & vbCrLf & "   inner join WRTSDL7_100_15 R2 with (nolock) on R.ID=R2.IDWRTSD_15" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Run)

152: mSAFConnect.ExecuteSQL("insert into WPTSDL7_200_15 (IDWPTSDL7_15, IDGRCompany, IDWROECD, c7220_Kpv, c7230_OsalusDiv, c7240_OsalusOmakap, c7250_Summa, c7260_VrTasutudTm, c7270_VrMaksustKasum" & vbCrLf & "   , c7280_Mvt" & vbCrLf & vbTab & ", c7211_TagastatudLaen, c7212_LaenuSumma, c7213_LaenuKuu, c7214_LaenuAasta, c7215_TagCfc, c7216_TagLahkumismaks)" & vbCrLf & "select T.ID, R2.IDGRCompany, R2.IDWROECD, R2.c7220_Kpv, R2.c7230_OsalusDiv, R2.c7240_OsalusOmakap, R2.c7250_Summa, R2.c7260_VrTasutudTm, R2.c7270_VrMaksustKasum" & vbCrLf & "   , dbo.maxoftwo(R2.c7250_Summa-R2.c7260_VrTasutudTm,0)" & vbCrLf & vbTab & ", R2.c7211_TagastatudLaen, R2.c7212_LaenuSumma, R2.c7213_LaenuKuu, R2.c7214_LaenuAasta, R2.c7215_TagCfc, R2.c7216_TagLahkumismaks" & vbCrLf & "from WRTSD_15 R with (nolock)" & vbCrLf & "   inner join WPTSDL7_15 T on T.IDWPTSD_15=" & ID & vbCrLf & "   inner join WRTSDL7_200_15 R2 with (nolock) on R.ID=R2.IDWRTSD_15" & vbCrLf & "where R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2), SQLExecuteEnum.SQLExecute_Run)

153: mSAFConnect.ExecuteSQL("update T" & vbCrLf & "set c7050_OmakapSmKorrig=dbo.maxoftwo(T.c7040_OmakapSmKokku-isnull(R400.c7410,0)-isnull(R400.c7420,0),0)" & vbCrLf & "   , c7160_VrTasutudTm=dbo.maxoftwo(isnull(R1.c7190_VrVmTmKasutamata,0)+isnull(T100.c7150,0)+isnull(R500.c7530,0)+isnull(R500.c7540,0),0)" & vbCrLf & "   , c7170_VrTasutudTmKorrig=dbo.maxoftwo(dbo.maxoftwo(isnull(R1.c7190_VrVmTmKasutamata,0)+isnull(T100.c7150,0)+isnull(R500.c7530,0)+isnull(R500.c7540,0),0)-isnull(R400.c7430,0)-isnull(R400.c7440,0),0)" & vbCrLf & "   , c7290_MvVm=dbo.maxoftwo(isnull(R1.c7330_MvVmKasutamata,0)+isnull(T200.c7280,0)+isnull(R500.c7550,0)+isnull(R500.c7560,0),0)" & vbCrLf & "   , c7300_MvVmKorrig=dbo.maxoftwo(dbo.maxoftwo(isnull(R1.c7330_MvVmKasutamata,0)+isnull(T200.c7280,0)+isnull(R500.c7550,0)+isnull(R500.c7560,0),0)-isnull(R400.c7450,0)-isnull(R400.c7460,0),0)" & vbCrLf & "   , c7301_MvMmDivAlgus=R1.c7331_MvMmDivKasutamata+isnull(T200.c7280,0)+isnull(R500.c7580_MmDiv,0)" & vbCrLf & "   , c7302_MvMmDivYa=R1.c7331_MvMmDivKasutamata+isnull(T200.c7280,0)+isnull(R500.c7580_MmDiv,0)-isnull(R400.c7480_MmDiv,0)" & vbCrLf & "from WPTSDL7_15 T" & vbCrLf & "   inner join WRTSD_15 R with (nolock) on R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2) & vbCrLf & "   left join (select IDWRTSD_15, sum(c7410_AyhSmYleVm) as c7410, sum(c7420_PtkSmYleVm) as c7420, sum(c7430_AyhVrTasutudTm) as c7430, sum(c7440_PtkVrTasutudTm) as c7440, sum(c7450_AyhVmt) as c7450, sum(c7460_PtkVmt) as c7460, sum(c7480_MmDiv) as c7480_MmDiv from WRTSDL7_400_15 with (nolock) group by IDWRTSD_15) R400 on R.ID=R400.IDWRTSD_15" & vbCrLf & "   left join (select IDWRTSD_15, sum(c7530_AyhVrTasutudTm) as c7530, sum(c7540_PtkVrTasutudTm) as c7540, sum(c7550_AyhVmt) as c7550, sum(c7560_PtkVmt) as c7560, sum(c7580_MmDiv) as c7580_MmDiv from WRTSDL7_500_15 with (nolock) group by IDWRTSD_15) R500 on R.ID=R500.IDWRTSD_15" & vbCrLf & "   left join WRTSD_15 R1 on R1.YearNum=" & Year(VacLimDate) & " and R1.MonthNum=" & Month(VacLimDate) & vbCrLf & "   left join (select IDWPTSDL7_15, sum(c7150_KohustVahendSumma) as c7150 from WPTSDL7_100_15 with (nolock) group by IDWPTSDL7_15) T100 on T.ID=T100.IDWPTSDL7_15" & vbCrLf & "   left join (select P.IDWPTSDL7_15, sum(P.c7280_Mvt) as c7280 from WPTSDL7_200_15 P with (nolock) inner join WROECD O with (nolock) on O.ID=P.IDWROECD where O.Code<>N'7231' group by P.IDWPTSDL7_15) T200 on T.ID=T200.IDWPTSDL7_15" & vbCrLf & "where T.IDWPTSD_15=" & ID, SQLExecuteEnum.SQLExecute_Run)
154: stmt = "update T" & vbCrLf & "set c7070_OmakapValjamaksmata=dbo.maxoftwo(T.c7050_OmakapSmKorrig-T.c7160_VrTasutudTm,0)" & vbCrLf & "   , c7080_VmYleSmMaksust=dbo.maxoftwo(T.c7060_OmakapVm-T.c7050_OmakapSmKorrig,0)" & vbCrLf & "   , c7190_VrVmTmKasutamata=dbo.maxoftwo(T.c7170_VrTasutudTmKorrig-T.c7180_VrVahendus,0)" & vbCrLf & "   , c7217_DivOmakapTm=round(((T.c7010_VmMaksust+dbo.maxoftwo(T.c7060_OmakapVm-T.c7050_OmakapSmKorrig,0))*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ")+(T.c7009_DivMadal*" & SAFServFunctions.SQLDouble(KIR_KindlustusPct) & "),2)" & vbCrLf & "   , c7330_MvVmKasutamata=dbo.maxoftwo(T.c7300_MvVmKorrig-T.c7310_MvVmDiv-T.c7320_MvVmOmakap,0)" & vbCrLf & "   , c7331_MvMmDivKasutamata=T.c7302_MvMmDivYa-T.c7311_MvVmMmDiv" & vbCrLf & "from WPTSDL7_15 T" & vbCrLf & "where T.IDWPTSD_15=" & ID
155: mSAFConnect.ExecuteSQL(stmt, SQLExecuteEnum.SQLExecute_Run)
156: stmt = "update T" & vbCrLf & "set c7218_TmVrVahendus=dbo.maxoftwo(T.c7217_DivOmakapTm-T.c7180_VrVahendus,0)" & vbCrLf & "   , c7219_TmKredasVahendus=dbo.maxoftwo(T.c7217_DivOmakapTm-T.c7180_VrVahendus-T.c7660_EelmAastaTmVahendus,0)" & vbCrLf & "from WPTSDL7_15 T" & vbCrLf & "where T.IDWPTSD_15=" & ID
157: mSAFConnect.ExecuteSQL(stmt, SQLExecuteEnum.SQLExecute_Run)
158: stmt = "update T" & vbCrLf & "set c7200_TasutavTm=T.c7219_TmKredasVahendus+T.c7640_AvansTm+((T.c7012_VmKeSumma+T.c7016_Cfc)*" & SAFServFunctions.SQLDouble(KIR_OmakapPct) & ")" & vbCrLf & "from WPTSDL7_15 T" & vbCrLf & "where T.IDWPTSD_15=" & ID
159: mSAFConnect.ExecuteSQL(stmt, SQLExecuteEnum.SQLExecute_Run)

160: If Not callback Is Nothing Then
161:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
162: End If
163: mSAFConnect.ExecuteSQL("update R" & vbCrLf & "set V9=case when R.V7=N'DK' then 0 else round(R.V8*dbo.maxoftwo(L7.A,0),2) end" & vbCrLf & "   , V10=dbo.maxoftwo(L7.A,0)" & vbCrLf & vbTab & ", c13073_TmMaar=case when R.V7=N'MDK' and R.IDWRPerson is not null then 7 else 0 end" & vbCrLf & "   , c13074_KpTmSumma=round((R.V8-R.c13072_MvtSumma)*case when R.V7=N'MDK' and R.IDWRPerson is not null then 7.00 else 0 end/100,2)" & vbCrLf & "from WPTSD_15 T with (nolock)" & vbCrLf & "   inner join WPTaxRetINF1_09 I with (nolock) on I.YearNum=year(T.DocDate) and I.MonthNum=month(T.DocDate)" & vbCrLf & "   inner join WPTaxRetINF1Row_09 R on I.ID=R.IDWPTaxRetINF1_09" & vbCrLf & "   left join(select IDWPTSD_15, sum(round((c7080_VmYleSmMaksust+c7320_MvVmOmakap)/(c7060_OmakapVm+c7320_MvVmOmakap),7)) as A" & vbCrLf & "           from WPTSDL7_15" & vbCrLf & "           where c7060_OmakapVm+c7320_MvVmOmakap<>0" & vbCrLf & "           group by IDWPTSD_15) L7 on T.ID=L7.IDWPTSD_15" & vbCrLf & "where T.ID=" & ID, SQLExecuteEnum.SQLExecute_Run)
164: mSAFConnect.ExecuteSQL("update I" & vbCrLf & "set c13075_KpTmKokku=isnull(R.c13074_KpTmSumma,0)" & vbCrLf & "from WPTSD_15 T with (nolock)" & vbCrLf & "   inner join WPTaxRetINF1_09 I with (nolock) on I.YearNum=year(T.DocDate) and I.MonthNum=month(T.DocDate)" & vbCrLf & "   inner join (select IDWPTaxRetINF1_09, sum(c13074_KpTmSumma) as c13074_KpTmSumma from WPTaxRetINF1Row_09 with (nolock) group by IDWPTaxRetINF1_09) R on I.ID=R.IDWPTaxRetINF1_09" & vbCrLf & "where T.ID=" & ID, SQLExecuteEnum.SQLExecute_Run)

165: If Not callback Is Nothing Then
166:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
167: End If

' The header totals are computed from the child rows just written. c110_Tm is annex 1 tax minus
' 1B, plus annex 2 minus 2B, plus the WRTSDL2_2 amounts at round(x*20/100,0), plus the month's
' INF1 c13075 total; a c2770 of 1234 adds 247. The L1, L1B, L2 and L2B subqueries have no group by
' and join on 1=1, so each yields one row even without child rows, and isnull turns their null
' sums into 0. This update must precede the c118 update, which adds the stored c110 to c117.
L_TSM:
168: stmt = "update T" & vbCrLf & "set c110_Tm=isnull(L1.c1250,0)-isnull(L1B.c1550,0)+isnull(L2.c2250,0)-isnull(L2B.c2550,0)+isnull(L22.c2770_Summa,0)+isnull(INF1.c13075_KpTmKokku,0)" & vbCrLf & "   , c114_TmEj=isnull(L3.c3300,0)+isnull(L3.c3350,0)+isnull(L4.c4170,0)+isnull(L5.c5160,0)-isnull(L5.c5170,0)+isnull(L5.c5190,0)+isnull(L6.c6160,0)-isnull(L6.c6170,0)+isnull(L7.c7200,0)" & vbCrLf & "   , c115_Sm=isnull(L1.c1210,0)-isnull(L1B.c1510,0)+isnull(L2.c2210,0)-isnull(L2B.c2510,0)+isnull(L4.c4180,0)" & vbCrLf & "   , c116_Tk=isnull(L1.c1230,0)+isnull(L1.c1240,0)-isnull(L1B.c1530,0)-isnull(L1B.c1540,0)+isnull(L2.c2220,0)+isnull(L2.c2230,0)-isnull(L2B.c2520,0)-isnull(L2B.c2530,0)" & vbCrLf & "   , c117_Kp=isnull(L1.c1220,0)-isnull(L1B.c1520,0)" & vbCrLf & "from WPTSD_15 T with (nolock)" & vbCrLf & "   left join WRTSD_15 R with (nolock) on R.YearNum=" & Year(docDate2) & " and R.MonthNum=" & Month(docDate2) & vbCrLf & "   left join (select sum(c1100_Sm) as c1210, sum(c1110_Kp) as c1220, sum(c1130_Tk) as c1230, sum(c1140_Ttk) as c1240, sum(c1170_Tm) as c1250" & vbCrLf & "           from WPTSDL1_15 with (nolock)" & vbCrLf & "           where IDWPTSD_15=" & ID & ") L1 on 1=1" & vbCrLf & "   left join (select sum(c1410_Sm) as c1510, sum(c1420_Kp) as c1520, sum(c1440_Tk) as c1530, sum(c1450_Ttk) as c1540, sum(c1480_Tm) as c1550" & vbCrLf & "           from WPTSDL1B_15 with (nolock)" & vbCrLf & "           where IDWPTSD_15=" & ID & ") L1B on 1=1" & vbCrLf & "   left join (select sum(c2110_Sm) as c2210, sum(c2130_Tk) as c2220, sum(c2140_Ttk) as c2230, sum(c2170_Tm) as c2250" & vbCrLf & "           from WPTSDL2_15 with (nolock)" & vbCrLf & "           where IDWPTSD_15=" & ID & ") L2 on 1=1" & vbCrLf & "   left join (select sum(c2410_Sm) as c2510, sum(c2430_Tk) as c2520, sum(c2440_Ttk) as c2530, sum(c2470_Tm) as c2550" & vbCrLf & "           from WPTSDL2B_15 with (nolock)" & vbCrLf & "           where IDWPTSD_15=" & ID & ") L2B on 1=1" & vbCrLf & "   left join (select IDWPTSD_15, sum(c3300_TmEj) as c3300, sum(c3350_Tm) as c3350 from WPTSDL3_15 with (nolock) group by IDWPTSD_15) L3 on T.ID=L3.IDWPTSD_15" & vbCrLf & "   left join (select IDWPTSD_15, sum(c4170_TmEj) as c4170, sum(c4180_Sm) as c4180 from WPTSDL4_15 with (nolock) group by IDWPTSD_15) L4 on T.ID=L4.IDWPTSD_15" & vbCrLf & "   left join (select IDWPTSD_15, sum(c5160_TasTmEj) as c5160, sum(c5170_TagTmEj) as c5170, sum(c5190_TmEj) as c5190 from WPTSDL5_15 with (nolock) group by IDWPTSD_15) L5 on T.ID=L5.IDWPTSD_15" & vbCrLf & "   left join (select IDWPTSD_15, sum(c6160_Tasutav) as c6160, sum(c6170_Tagast) as c6170 from WPTSDL6_15 with (nolock) group by IDWPTSD_15) L6 on T.ID=L6.IDWPTSD_15" & vbCrLf & "   left join (select IDWPTSD_15, sum(c7200_TasutavTm) as c7200 from WPTSDL7_15 with (nolock) group by IDWPTSD_15) L7 on T.ID=L7.IDWPTSD_15" & vbCrLf & "   left join (select IDWRTSD_15, sum(round(c2770_Summa*" & SAFServFunctions.SQLDouble(KIR_LisSummPct) & "/100,0)) as c2770_Summa from WRTSDL2_2 with (nolock) group by IDWRTSD_15) L22 on R.ID=L22.IDWRTSD_15" & vbCrLf & "   left join (select sum(c13075_KpTmKokku) as c13075_KpTmKokku from WPTaxRetINF1_09 with (nolock) where YearNum=" & Year(docDate2) & " and MonthNum=" & Month(docDate2) & ") INF1 on 1=1" & vbCrLf & "where T.ID=" & ID
169: mSAFConnect.ExecuteSQL(stmt, SQLExecuteEnum.SQLExecute_Run)
170: mSAFConnect.ExecuteSQL("update WPTSD_15" & vbCrLf & "set c118_KohustKokku=c110_Tm+c114_TmEj+c115_Sm+c116_Tk+c117_Kp" & vbCrLf & "where ID=" & ID, SQLExecuteEnum.SQLExecute_Cascade)

171: If Not callback Is Nothing Then
172:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
173: End If
174: mSAFConnect.ExecuteSQL("update T" & vbCrLf & "set L1Data=case when isnull((select count(*) from WPTSDL1_15 X where T.ID=X.IDWPTSD_15),0)>0 then 1 else 0 end" & vbCrLf & "   , L2Data=case when isnull((select count(*) from WPTSDL2_15 X where T.ID=X.IDWPTSD_15),0)>0 then 1 else 0 end" & vbCrLf & "   , L3Data=case when isnull((select count(*) from WPTSDL3_15 X where T.ID=X.IDWPTSD_15 and not(X.c3000_VKasum=0 and X.c3010_Mv=0 and X.c3200_VKokku=0 and X.c3210_MKokku=0 and X.c3220_VAlgjaak=0 and X.c3230_VabaV=0 and X.c3240_MAlgjaak=0 and X.c3250_VabaM=0 and X.c3260_MvKasumV=0 and X.c3270_MKasum=0 and X.c3280_Tm=0 and X.c3290_MaTmM=0 and X.c3300_TmEj=0 and X.c3310_VJaak=0 and X.c3320_MJaak=0 and X.c3405_YVKokku=0 and X.c3505_YMKokku=0 and X.c3605_YVmKokku=0)),0)>0 then 1 else 0 end" & vbCrLf & "   , L4Data=case when isnull((select count(*) from WPTSDL4_15 X where T.ID=X.IDWPTSD_15 and not(X.c4000_ElKulu=0 and X.c4010_KiKulu=0 and X.c4020_LaKulu=0 and X.c4030_Is=0 and X.c4040_Ts=0 and X.c4050_Mv=0 and X.c4060_SoLaen=0 and X.c4061_TuruIntr=0 and X.c4062_LaenIntr=0 and X.c4070_AllaTh=0 and X.c4071_Th=0 and X.c4072_Rh=0 and X.c4080_OoTulu=0 and X.c4081_OoTh=0 and X.c4082_ORh=0 and X.c4083_Op=0 and X.c4090_YleTh=0" & vbCrLf & "                               and X.c4091_Rh=0 and X.c4092_Th=0 and X.c4100_LoobuRn=0 and X.c4110_KoKulu=0 and X.c4120_TeKulu=0 and X.c4130_MEs=0 and X.c4140_EsSumma=0 and X.c4150_EiTm=0 and X.c4160_EiSm=0 and X.c4170_TmEj=0 and X.c4180_Sm=0 and X.c4181_SmEs=0)),0)>0 then 1 else 0 end" & vbCrLf & "   , L5Data=case when isnull((select count(*) from WPTSDL5_15 X where T.ID=X.IDWPTSD_15 and not(X.c5000_Ki=0 and X.c5010_IKiKuu=0 and X.c5020_IKiAasta=0 and X.c5030_IIsmv=0 and X.c5040_IKasSumma=0 and X.c5050_10Prots=0 and X.c5060_IMs=0 and X.c5070_ITm=0 and X.c5080_ITasTm=0 and X.c5090_ITagTm=0 and X.c5100_KyKuluKuu=0 and X.c5110_KyKuluAasta=0 and X.c5120_KyIsmv=0 and X.c5130_KyTm=0 and X.c5140_KyTasTm=0 and X.c5150_KyTagTm=0 and X.c5160_TasTmEj=0 and X.c5170_TagTmEj=0 and X.c5180_MaKi=0 and X.c5190_TmEj=0)),0)>0 then 1 else 0 end" & vbCrLf & "   , L6Data=case when isnull((select count(*) from WPTSDL6_15 X where T.ID=X.IDWPTSD_15 and not(X.c6000_TVahe=0 and X.c6010_Trsr=0 and X.c6011_ETrsr=0 and X.c6020_Intr=0 and X.c6021_EIntr=0 and X.c6030_Kvara=0 and X.c6040_Kkt=0 and X.c6041_EKkt=0 and X.c6050_Pistis=0 and X.c6060_Lm=0 and X.c6070_PdokVm=0 and X.c6080_KvmMuu=0 and X.c6090_Vpk=0 and X.c6100_Osk=0 and X.c6110_Kahj=0 and X.c6120_Laen=0 and X.c6130_KrKah=0 and X.c6140_MsVhnd=0 and X.c6150_SumKokku=0 and X.c6160_Tasutav=0 and X.c6170_Tagast=0)),0)>0 then 1 else 0 end" & vbCrLf & "   , L7Data=case when isnull((select count(*) from WPTSDL7_15 X where T.ID=X.IDWPTSD_15 and not(X.c7010_VmMaksust=0 and X.c7020_OmakapSmEnne2015=0 and X.c7030_OmakapSm=0 and X.c7040_OmakapSmKokku=0 and X.c7050_OmakapSmKorrig=0 and X.c7060_OmakapVm=0 and X.c7070_OmakapValjamaksmata=0 and X.c7080_VmYleSmMaksust=0 and X.c7160_VrTasutudTm=0 and X.c7170_VrTasutudTmKorrig=0 and X.c7180_VrVahendus=0 and X.c7190_VrVmTmKasutamata=0 and X.c7200_TasutavTm=0 and X.c7290_MvVm=0 and X.c7300_MvVmKorrig=0 and X.c7310_MvVmDiv=0 and X.c7320_MvVmOmakap=0 and X.c7330_MvVmKasutamata=0)),0)>0 then 1 else 0 end" & vbCrLf & If(w.Fields.Exists("INF1Data"), "   , INF1Data=case when isnull((select count(*) from WPTaxRetINF1Row_09 X inner join WPTaxRetINF1_09 Y on Y.ID=X.IDWPTaxRetINF1_09 where Y.YearNum=year(T.DocDate) and Y.MonthNum=month(T.DocDate) and not(X.V8=0 and X.V9=0 and X.V10=0)),0)>0 then 1 else 0 end" & vbCrLf, "") & "from WPTSD_15 T" & vbCrLf & "where T.ID=" & ID, SQLExecuteEnum.SQLExecute_Cascade)

175: If Not callback Is Nothing Then
176:     If Not callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing) Then GoTo labExit
177: End If

178: SAFServFunctions.ParamsValue(params, "ReturnID") = ID
179: mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttr_RSrestricFieldsReportPart) = "WPTaxReturnRow"
180: ReportOK = True
    ' Only this assignment returns True; the cancel and error paths keep the False set at the
    ' start. ReturnID was written into params just before. A cancelled run can leave the annexes
    ' built before the cancel filled and the later ones empty, since all nine tables were cleared
    ' first.
    MakeReport = True

' Reached three ways: fall-through after success with ReportOK True, GoTo on a missing ID or
' record, and a runtime error. Only the last two show the error box, with the step number and
' message. Done is sent to the callback in all three.
labError:
181: errNum = Erl()
182: errDesc = Err.Description
    ' From here on errors are ignored, so a failing callback or translation cannot stop the rest
    ' of the cleanup.
    On Error Resume Next
183: RW = Nothing
184: w = Nothing

185: If Not callback Is Nothing Then
186:     callback.Notify(1001, enuSAFNotifies.SAFNotify_SetMsg, "", Nothing)
187:     If Not ReportOK Then
188:         callback.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguage_EE, SAFLanguageEnum.SAFLanguage_EN) & " (" & errNum & ")" & vbCrLf & errDesc, SAFMsgBoxStyle.SAFMsgBoxStyle_OK Or SAFMsgBoxStyle.SAFMsgBoxStyle_Error, "", "", 0)
189:     End If
190:     callback.Notify(1001, enuSAFNotifies.SAFNotify_Done, "", Nothing)
191: End If
192: Exit Function

' Cancel path, reached when a SetMsg notify returns False. It only sets params("Cancelled"): it
' sends no Done notification, shows no message, and undoes nothing already written.
labExit:
193: SAFServFunctions.ParamsValue(params, "Cancelled") = True

End Function

'------------------------instance methods------------------------


'------------------------instance methods------------------------

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A call without params gets a fresh parameter set. A non-zero pID becomes ID index 1,
        ' which is where MakeReport reads it.
        If params Is Nothing Then
            ' A set created here goes back to the caller through the ByRef params, so the caller
            ' can read ReturnID or Cancelled from it after MakeReport.
            params = mSAFConnect.Parent.newISAFParams()
            ' The Integer is tested as a Boolean, so any non-zero pID, negative ones included, is
            ' stored. When the caller supplies its own params, pID is ignored for every name.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", 1) = pID
        End If
        
        ' Option Compare Text makes these Case matches case-insensitive, so "makereport" also
        ' reaches MakeReport.
        Select Case name
            Case "AfterUpdate"
                ISAFObject_Execute = AfterUpdate(params)
            Case "SwitchBaseRefFields"
                ISAFObject_Execute = SwitchBaseRefFields(params)
            Case "MakeReport"
                ' MakeReport's Boolean result comes back as Object. Its other outputs, ReturnID or
                ' Cancelled, travel in params.
                ISAFObject_Execute = MakeReport(params)
            
            ' Any other name is handed to mData, with pID dropped.
            Case Else
                ' Whatever mData.Execute returns is passed back unchanged.
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Defines the header fields and one link field per child table, each tying the child's
    ''' IDWPTSD_15 to this record's ID. The nine child tables named here must stay in step with the
    ''' ChildObjects list and with the nine deletes at the start of MakeReport.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField, fields As ISAFFields
        ' fields is mData's own collection, so the definitions added here make up mData's layout.
        fields = mData.Fields
        With fields
            ' Clear empties the list so it holds only the definitions below. The SAFConnect setter
            ' calls this method once, right after mData is created.
            .Clear()

            ' Every block follows one pattern: newField makes a definition, the With block sets
            ' it, and Add stores it in the list.
            field = .newField()
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFDefInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Protected) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
                ' ID is protected, read-only and uniquely indexed. MakeReport reads it back from
                ' the header snapshot and pastes it into every statement, and each child link
                ' below keys on it.
                .IndexType = IndexTypeEnum.SAFIndexUnique
            End With
            .Add(field)

            field = .newField()
            With field
                ' This header field is only declared here. The SYS_FLAGS value -1 that MakeReport
                ' uses belongs to WPTSDL5_15 rows, not to this field.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFDefLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' MakeReport reads this date only on the TSM path, as the start of each resident's
                ' period.
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDefDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' C110 to C118 are written by MakeReport in its last steps; how C110 is derived is
                ' described at the L_TSM step.
                .Name = "C110_TM"
                .FType = SAFDataType.SAFDefAmount
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' MakeReport sets this to annex 3 c3300+c3350, plus annex 4 c4170, plus annex 5
                ' c5160-c5170+c5190, plus annex 6 c6160-c6170, plus annex 7 c7200. Each annex is
                ' summed over this header's rows, and a missing annex counts as 0.
                .Name = "C114_TMEJ"
                .FType = SAFDataType.SAFDefAmount
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to annex 1 c1100 minus 1B c1410, plus annex 2 c2110 minus 2B c2410, plus
                ' annex 4 c4180. Because 1B and 2B hold negated amounts, subtracting their sums
                ' raises this total.
                .Name = "C115_SM"
                .FType = SAFDataType.SAFDefAmount
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to annex 1 c1130+c1140 minus 1B c1440+c1450, plus annex 2 c2130+c2140 minus
                ' 2B c2430+c2440.
                .Name = "C116_TK"
                .FType = SAFDataType.SAFDefAmount
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to annex 1 c1110 minus 1B c1420; annex 2 has no matching column.
                .Name = "C117_KP"
                .FType = SAFDataType.SAFDefAmount
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Written by a second update as C110+C114+C115+C116+C117, so it reads the values
                ' the first update stored. For example 100, 20, 30, 5 and 1 give 156.
                .Name = "C118_KOHUSTKOKKU"
                .FType = SAFDataType.SAFDefAmount
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' MakeReport does not write this total.
                .Name = "C119_TAGASTKOKKU"
                .FType = SAFDataType.SAFDefAmount
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "CHIEF"
                .FType = SAFDataType.SAFDefString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Most queries use only its year and month. MakeReport also derives the previous
                ' month's last day from it, and on the TSM path it ends each person's period.
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFDefDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "E_MAIL"
                .FType = SAFDataType.SAFDefString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "EMPORDER"
                .FType = SAFDataType.SAFDefString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "EREMPLOYEECATIDS"
                ' Read as comma-separated text and normalized by IDListSQL. A person passes when
                ' the employee has a category relation with any of these IDs. A part that is not
                ' an integer makes MakeReport fail before any child row is deleted, because the
                ' filter is built first.
                .FType = SAFDataType.SAFDefList
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' A person passes when the employee has a category whose Category equals this
                ' trimmed text. The test is appended to the ID-list filter, so both must hold when
                ' both fields are filled.
                .Name = "EREMPLOYEECTGR"
                .FType = SAFDataType.SAFDefString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to 1 when a WPTaxRetINF1Row_09 row of the DocDate month has a non-zero V8,
                ' V9 or V10. Outside TSM, V10 is first set from
                ' round((c7080+c7320)/(c7060+c7320),7), summed over annex 7 rows with a non-zero
                ' divisor. V9 becomes round(V8*V10,2) except for V7 DK. With c7080 200, c7320 0
                ' and c7060 500, V10 is 0.4, so V8 1000 gives V9 400.00. MDK rows with a person
                ' get c13074 = round((V8-c13072)*7/100,2): 1000 and 200 give 56.00.
                .Name = "INF1DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' MakeReport sets this to 1 when annex 1 has any row for this ID, without testing
                ' amounts. Rows whose c1030, c1060 and c1090 are all zero are never inserted.
                .Name = "L1DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to 1 when annex 2 has any row for this ID. Rows whose c2040 and c2070 are
                ' both zero are never inserted.
                .Name = "L2DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to 1 only when an annex 3 row has a non-zero value in at least one of the
                ' eighteen checked columns. c3350 and the c38xx and c39xx columns are not among
                ' them, so those amounts alone leave it 0.
                .Name = "L3DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to 1 when an annex 4 row has any of its twenty-nine columns non-zero,
                ' derived totals included.
                .Name = "L4DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to 1 when an annex 5 row has any of its twenty columns non-zero. The
                ' temporary SYS_FLAGS -1 row has already been deleted by then.
                .Name = "L5DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to 1 when an annex 6 row has any of its twenty-one columns non-zero.
                .Name = "L6DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Set to 1 when an annex 7 row has any of the eighteen checked columns non-zero.
                ' c7009, c7217 and the c76xx columns are not checked.
                .Name = "L7DATA"
                .FType = SAFDataType.SAFDefBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "PHONE"
                .FType = SAFDataType.SAFDefString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                ' Handled like EREMPLOYEECATIDS but matched against R.IDWRPerson. The resulting
                ' condition also goes into annex 5's payout sums, so it narrows those totals as
                ' well.
                .Name = "WRPERSONIDS"
                .FType = SAFDataType.SAFDefList
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFDefInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Hidden) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFDefInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Hidden) = True
                .IndexType = IndexTypeEnum.SAFIndexSimple
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFDefInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Hidden) = True
                .IndexType = IndexTypeEnum.SAFIndexSimple
            End With
            .Add(field)

            field = .newField()
            With field
                ' MakeReport chooses between the AmountBase and AmountRef columns from the
                ' RptCurMode parameter, not from this field.
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFDefString
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_NotEmpty) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFLink_ReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    ' Links read-only to the SAFUSER object whose ID equals this record's
                    ' IDSAFUSER. The child links below follow the same pattern with IDWPTSD_15 and
                    ' ID, and also carry the Delete attribute.
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' Holds the resident rows MakeReport inserts: one per person, income and tax-free
                ' flag, with amounts summed by holdback type and TSDType. Outside TSM only payout
                ' rows of the report month with an empty TSDReasoning count. There the tax-free
                ' flag comes from the month's WRPersonTimeSheet row when one exists, otherwise
                ' from WRPerson.
                .Name = "WPTSDL1_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL1_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' Filled only outside TSM, for non-residents, grouped by person and OECD code;
                ' code 120 is used when the row has none. c2160 is the highest TaxPercent among T
                ' and T3 rows, not a sum. A zero c2040 is replaced by c2070 for the ten codes
                ' listed there. c2050 carries the workload, with 0 read as 1, only for the twelve
                ' listed codes and only when the vacation chain ends before the month's last day;
                ' otherwise it is 0.
                .Name = "WPTSDL2_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL2_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' One row per WRTSD_15 row of the report month. Opening balances c3220 and c3240
                ' come from the previous month's c3310 and c3320, or 0 when that month has none.
                ' Child WPTSDL3_2_15 rows are copied and attached to the new annex 3 row. c3405 is
                ' the smaller of the type A total in WPTSDL3_3_15 and c3200+c3220. Type A 300
                ' against 200+50 gives 250, and then c3230 = max(200+50-250,0) = 0.
                .Name = "WPTSDL3_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL3_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' c4060, c4070 and c4090 are differences floored at 0, and c4080 =
                ' max(c4081-c4082-c4083,0), leaving c4082 out when it is 0. For example c4071 1000
                ' and c4072 400 give c4070 600, while c4061 500 and c4062 700 give c4060 0. The
                ' three totals start at 0 and are filled by later updates.
                .Name = "WPTSDL4_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL4_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' A SYS_FLAGS -1 row for the previous month is inserted next to the report month's
                ' row. c5080 and c5150 take the rise or fall of c5070 and c5130 against it, and
                ' then it is deleted. Take 10000 of the year's O payouts, a year total c5010 of
                ' 500 and no c5040 in any month. Then c5030 = 300, c5060 = 200 and c5070 = 50.00,
                ' and in March c5120 = 200+32*3 = 296.
                .Name = "WPTSDL5_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL5_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' c6000 takes the WRTSDL6_200_15 total and c6140 the WRTSDL6_140_15 total. c6150
                ' adds c6000 and thirteen copied amounts, then subtracts c6140. Both child tables
                ' are then copied under the new annex 6 row, with the 200-rows paged by five
                ' through floor((row_number-1)/5)+1.
                .Name = "WPTSDL6_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL6_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' c7040 is floored at 0 and includes the WRTSDL7_500_15 totals c7510 and c7520.
                ' c7630 = max(c7600-c7610-c7620,0) and c7640 = round(c7630*14/100,2), so 1000
                ' gives 140.00. Each copied 100-row gets c7150 = the smaller of
                ' round(c7130*0.25,2) and c7140: 1000 with 300 gives 250. Each 200-row gets c7280
                ' = max(c7250-c7260,0).
                .Name = "WPTSDL7_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL7_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' Built from the annex 1 query rewritten to keep only payout rows with a
                ' TSDReasoning, grouped also by year, month and reason. Amounts are stored
                ' negated, c1380 to c1400 are 0, and c1480 = -c1170+c1160_640. So c1170 500 with
                ' c1160_640 20 gives -480, and the header's subtraction then adds 480 to C110.
                .Name = "WPTSDL1B_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL1B_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                ' Built from the annex 2 query rewritten the same way, and only groups with a
                ' non-zero c2040 are written. Every amount is negated except c2460, which keeps
                ' the tax rate as found; c2380 to c2400 are 0.
                .Name = "WPTSDL2B_15"
                .FType = SAFDataType.SAFDefObject
                .LinkObject = "WPTSDL2B_15"
                .LinkAttributes = LinkAttributeEnum.SAFLink_Read + LinkAttributeEnum.SAFLink_Delete
                .LinkQuery = "IDWPTSD_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(field)

        End With
        ' The query has no where clause, so the object covers every WPTSD_15 row; Filter and Order
        ' are forwarded to mData separately.
        mData.Query = "SELECT * FROM WPTSD_15"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The same text names the header table that InitFields and MakeReport query.
            ISAFObject_SAFType = "WPTSD_15"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim result As Boolean
        ' mData.AddNew's result is returned as it is, and no field defaults are set here.
        result = mData.AddNew()
        
        
        ISAFObject_AddNew = result
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim result As Boolean
        ' ID fields are checked before mData writes the record.
        SAFServFunctions.CheckIDFields(mData)
        
        
        ' CheckIDFields runs with no error handler here. If it raises an error, mData.Update is
        ' never reached and the error goes to the caller.
        result = mData.Update()
        
        
        ISAFObject_Update = result
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirection_DEF) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' The extra parentheses make the argument an expression, so even a ByRef parameter in
        ' mData cannot replace the caller's reference.
        ISAFObject_ChangeStructure = mData.ChangeStructure((newFields))
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Routes through the Field setter, so let_Field follows the same object, dotted-name and
        ' plain-value rules.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references go through Field assignment. Strings are excluded here because
            ' IsReference is also True for them.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The flag is set on mData before the name is split and stays set afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttr_AmbiguosNames, True)
                Dim p As Integer, w0 As ISAFObject
                p = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' Only the first dot splits the name. For "WPTSDL1_15.c1030_Summa", the part
                ' before it names a field of mData that must hold an object, and the rest is
                ' assigned on that object. A name like "A.B.C" passes "B.C" on to A's object.
                w0 = mData.Field(Left(pIndex, p - 1))
                w0.Field(Mid(pIndex, p + 1)) = value
            Else
                ' Plain names with non-object values, strings included, go through let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' On failure mData's error list is copied so the ErrorList attribute can return it.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim result As Boolean
            result = mData.IsValid
            If Not result Then
                ' The list is stored as text, and the ErrorList attribute returns this copy rather
                ' than asking mData again.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttr_ErrorList)
            Else
                If mData.EOF Then
                Else
                End If
            End If
            ISAFObject_IsValid = result
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttr_DefaultInstance
                    ' A new parameter set is built on each read, naming ID as both the clustered
                    ' and the primary key.
                    Dim w As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(w, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(w, "Primary") = "ID"
                    ' A new object is built on each read, so changes a caller makes to it do not
                    ' reach later reads.
                    Return w
                Case ISAFObjectAttributeEnum.SAFObjectAttr_ChildObjects
                    ' Upper bounds are inclusive, so a(8,2) holds nine rows of three values. The
                    ' values are the child object type, its column pointing at this record's ID,
                    ' and a flag that is False for every row.
                    Dim a(8, 2) As Object
                    a(0, 0) = "WPTSDL1_15"
                    a(0, 1) = "IDWPTSD_15"
                    a(0, 2) = False
                    a(1, 0) = "WPTSDL2_15"
                    a(1, 1) = "IDWPTSD_15"
                    a(1, 2) = False
                    a(2, 0) = "WPTSDL3_15"
                    a(2, 1) = "IDWPTSD_15"
                    a(2, 2) = False
                    a(3, 0) = "WPTSDL4_15"
                    a(3, 1) = "IDWPTSD_15"
                    a(3, 2) = False
                    a(4, 0) = "WPTSDL5_15"
                    a(4, 1) = "IDWPTSD_15"
                    a(4, 2) = False
                    a(5, 0) = "WPTSDL6_15"
                    a(5, 1) = "IDWPTSD_15"
                    a(5, 2) = False
                    a(6, 0) = "WPTSDL7_15"
                    a(6, 1) = "IDWPTSD_15"
                    a(6, 2) = False
                    a(7, 0) = "WPTSDL1B_15"
                    a(7, 1) = "IDWPTSD_15"
                    a(7, 2) = False
                    a(8, 0) = "WPTSDL2B_15"
                    a(8, 1) = "IDWPTSD_15"
                    a(8, 2) = False
                    Return a
                Case ISAFObjectAttributeEnum.SAFObjectAttr_ErrorList
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjectAttr_Selection
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttr_IsLogging
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttr_LogObjectID
                    ' A fixed value, the same for every instance; mData is not consulted.
                    Return 3132
                
                Case Else
                    ' The six attributes handled above are answered here, so setting one of them
                    ' on mData does not change what this getter returns. All others are read from
                    ' mData.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same rule as the Field setter: object references are assigned, everything else,
            ' strings included, goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal AConnect As ISAFConnect)
            ' Only the first assignment creates mData and builds the field list. Later assignments
            ' replace mSAFConnect alone, so mData keeps the connection it was given first.
            mSAFConnect = AConnect

            If mData Is Nothing Then
                ' The connection supplies the generic object that every forwarding member of this
                ' wrapper relies on.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The wrapper becomes mData's parent before InitFields runs.
                mData.Parent = Me
                ' mData gets the connection that was just stored; later connection changes reach
                ' only mSAFConnect.
                mData.SAFConnect = mSAFConnect
                ' InitFields reads mData.Fields, so it can run only after mData exists. Because of
                ' the Nothing test it runs once per wrapper.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Kept only in this wrapper; mData's own Parent stays pointed at the wrapper.
            mParent = value
        End Set
    End Property

'------------------------instance methods------------------------

End Class
