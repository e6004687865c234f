' Wraps a generic record object for schedule documents and adds a command that builds a wage
' accrual document from a schedule's recorded working time. Assigning SAFConnect first creates the
' inner object from the connection and defines its fields. Every other interface member forwards
' to that inner object, and a few attributes are answered locally. Execute sends "CreateWDAccount"
' to the custom method and all other command names to the inner object. CreateWDAccount reads
' pay-account options, optionally removes earlier generated rows, inserts one WDAccount header,
' writes provisional rows per person and pay kind, then replaces them with grouped sums. Option
' Compare Text makes string comparisons here case-insensitive, including the command name in
' Execute and the tariff type check.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None the class exposes no automatic class interface, so COM clients see
''' it only through ISAFObject. CreateWDAccount is public for .NET callers, but COM callers reach it
''' through Execute("CreateWDAccount").
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("WRScheduleDoc_NET.WRScheduleDoc")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class WRScheduleDoc
    Implements ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property. It supplies user options, SQL execution,
    ''' translation and the factory for recordsets, so nothing works until it is assigned.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds fields, query and cursor. It is created once, on the first
    ''' SAFConnect assignment, and almost every forwarded member targets it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is independent of mData.Parent, which
    ''' the SAFConnect setter points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation error, copied from the inner object when IsValid fails and returned through
    ''' Attributes(enuSAFAttributeLastError). A later successful check does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    'Custom methods 
    Public Function CreateWDAccount(ByRef pParams As ISAFParams) As Object
' Reads the schedule document ID from pParams "ID", an optional "WRSchedulePersonID" list that
' limits which schedule persons are processed, and an optional "CallBack" for progress and
' dialogs. Results go back through pParams: "TargetID" receives the new WDAccount ID and
' "ReturnID" the schedule document ID. sInfo collects the single message shown at the end; it
' stays empty on a clean run where every person produced pay rows.
Dim sInfo As String = "", sLog As String, lErr As Integer
' rs first holds the count of already generated documents. It is then reused as an empty
' WDocumentRow dynaset, opened with "0 = 1" and used only for AddNew. pp is the loop variable over
' the person-ID list and is reused later as the parameter set passed to AfterUpdate.
Dim rs As ISAFObject, pp As ISAFParams
' NewDocOK becomes True on success and also when the user declines to regenerate. While it is
' False, the cleanup at ReturnPoint deletes the header in lNewID and reports an error. PayValue is
' the amount of the current provisional row, and lApp is the current user ID used for every option
' lookup.
Dim NewDocOK As Boolean, PayValue As Decimal, lApp As Integer
' When no callback is passed, the existing-document check is skipped entirely: nothing is deleted
' and no confirmation is asked. With a callback and a positive count, answering Yes deletes the
' WDocumentRow rows of the selected persons from their earlier documents. Those GDocument headers
' are then deleted only when no rows of any person remain in them.
Dim oCB As ISAFCallback = Nothing
' iZero is the rounding step (MinValue) of the pay account for the current kind; zero means plain
' two-decimal rounding. wRS holds, for one schedule person, the summed schedule time per shift pay
' account, person-account period and dimension combination.
Dim iZero As Decimal, wRS As ISAFObject
' lEmpl first receives each requested schedule-person ID while the filter is built, with zeros
' skipped. Later it holds the WRPerson ID of the current rsData row.
Dim lEmpl As Integer
' rsData has one row per schedule person, with the monthly norm (workhours, workdays, resthours)
' and the document-level dimension IDs. lNewID is the ID of the inserted WDAccount; a nonzero
' value means a header exists and must be deleted if the run fails. Every processed schedule
' person is updated to point at it, even when no rows were produced for that person.
Dim rsData As ISAFObject, sFields2 As String, lNewID As Integer
' rWDA is the header dynaset, opened empty with "0=1" and kept until the end so AfterUpdate can be
' executed on it with "ID" and "IsCreated"=True. The header's DocDate, DealDate and EndDate are
' DocDate plus one month minus one day, which is the month's last day when DocDate is the first;
' BeginDate is DocDate. A loops over the five registers and later over the five pay kinds, and B
' copies the register columns.
Dim lGRDocType As Integer, lGRDocSeries As Integer, rWDA As ISAFObject, A As Integer, B As Integer, sFieldsCheck As String
' DInWork is the hours paid for the current kind. Kind 1 uses ActualTime, 2 ActualTimeE, 3
' ActualTimeN and 4 HolidayTime, each divided by 60, while kind 5 uses DHours. All are rounded to
' two decimals, and a row is written only when the value is positive and the kind's account is
' nonzero. Ratio is the kind's ScheduleRatio, with zero treated as 1. lPayAcc, the base account,
' is required: zero ends the run with a missing-account message.
Dim DInWork As Decimal, Ratio As Decimal, lPayAcc As Integer
' Accounts for kinds 2 to 5 in that order (E, N, H, O). A zero account suppresses that kind; their
' ratios and minimum values come from left joins in the base account query.
Dim lPayAccE As Integer, lPayAccN As Integer, lPayAccH As Integer, lPayAccO As Integer
' Days are reported only on the kind-1 row (ActualWorkDays). Other kinds get 0 so that days are
' not counted once per kind when rows are summed.
Dim DayCount As Decimal
' DWork is the monthly norm used to prorate non-hourly tariffs: workhours × workdays − resthours +
' SR_UnusedRestHours + SR_PlannedShiftDiff, for example 8 × 20 − 0 + 0 + 0 = 160. DHours is
' overtime. It is set when scheduled minutes (SR_WorkHours − SR_RestHours + SR_UnusedRestHours) ×
' 60 + SR_PlannedShiftDiff are positive and ActualTime exceeds (SR_WorkHours + SR_UnusedRestHours)
' × 60 + SR_PlannedShiftDiff. It is then the excess over the scheduled minutes in hours: 160
' scheduled hours and 10200 actual minutes give (10200 − 9600) / 60 = 10.
Dim DWork As Decimal, DHours As Decimal
' MinValue is the rounding step of the base account. lWRPayAccount is the account written on the
' current row: the shift's own pay account for kind 1 and the configured E, N, H or O account for
' kinds 2 to 5. For kind 5 it is 0 when no scheduled time exists, which skips the row.
Dim MinValue As Decimal, lWRPayAccount As Integer
' Ratios of the E, N, H and O accounts, used for kinds 2 to 5 in that order.
Dim Ratio2 As Decimal, Ratio3 As Decimal
Dim Ratio4 As Decimal, Ratio5 As Decimal
' Rounding steps of the E, N, H and O accounts, applied the same way as MinValue.
Dim MinValue2 As Decimal, MinValue3 As Decimal, MinValue4 As Decimal, MinValue5 As Decimal
' Decimal places for HourCount when the provisional rows are summed: 0 unless the
' HoursWithDecimals user option is set, then 2. DayCount is always summed to whole days, and
' Amount is summed without further rounding. Two provisional rows with identical keys and 3.25 and
' 4.5 hours become one row of 8 hours, or 7.75 with the option set.
Dim infReturns As Short
' lWRIDNew is the schedule document ID from pParams "ID", concatenated into every query. rsa holds
' the base account's settings joined with the four extra accounts; if the base account row is
' missing, the run ends with the generic creation error. rsWRPerson fetches the codes of persons
' without pay rows for the final message.
Dim lWRIDNew As Integer, rsa As ISAFObject, rsWRPerson As ISAFObject
' sCreated is the SQL suffix appended to each WHERE on schedule persons. For IDs 12 and 15 the
' list ", 12, 15" becomes " AND SP.ID IN(12, 15)", and " AND P.RECORD_STATE<>'A'" is always added,
' so persons in state A are never processed. sWRPersonID gathers, with a leading comma, the
' persons whose wRS is empty. ROld is the base ratio. bHours (CountExtraHours) subtracts DHours
' from the base hours so that overtime is paid only on the O account.
Dim sCreated As String = "", sWRPersonID As String = "", ROld As Decimal, bHours As Boolean

' Every runtime error jumps to ReturnPoint, and the numeric labels on the statements let Erl()
' report the step that failed; that number appears in the error message. Early exits use GoTo
' ReturnPoint with NewDocOK still False. Without an error, they report the creation error with
' step 0 and an empty description, unless sInfo was already set.
On Error GoTo ReturnPoint
1:  lApp = mSAFConnect.UserID
2:  If pParams.Exists("CallBack") Then
3:      oCB = ParamsValue(pParams, "CallBack")
4:  End If
5:  If Not oCB Is Nothing Then
6:      oCB.Notify(1001, enuSAFNotifyStart, "", 8)
7:      oCB.Notify(1001, enuSAFNotifyStep, "", Nothing)
8:  End If
9:  lWRIDNew = ParamsValue(pParams, "ID", "1")
10: For Each pp In ParamsObject(pParams, "WRSchedulePersonID")
11:     lEmpl = ParamsValue(pp, "")
12:     If lEmpl <> 0 Then
13:         sCreated &= ", " & lEmpl
14:     End If
15: Next
16: If sCreated <> "" Then
17:     sCreated = " AND SP.ID IN(" & Mid(sCreated, 3) & ")"
18: End If
19: sCreated &= " AND P.RECORD_STATE<>'A'"

20: lPayAcc = mSAFConnect.GetUserOption(lApp, "Wages", "SchedulePayAccount", 0, False)
21: lPayAccE = mSAFConnect.GetUserOption(lApp, "Wages", "SchedulePayAccountE", 0, False)
22: lPayAccN = mSAFConnect.GetUserOption(lApp, "Wages", "SchedulePayAccountN", 0, False)
23: lPayAccH = mSAFConnect.GetUserOption(lApp, "Wages", "SchedulePayAccountH", 0, False)
24: lPayAccO = mSAFConnect.GetUserOption(lApp, "Wages", "SchedulePayAccountO", 0, False)

25: If lPayAcc = 0 Then
26:     sInfo = mSAFConnect.Parent.Translate("SAFOption", enuSAFLanguage2, enuSAFLanguage1) & " - " & mSAFConnect.Parent.Translate("Err_MissingPayAccount", enuSAFLanguage2, enuSAFLanguage1)
27:     GoTo ReturnPoint
28: Else
29:     rsa = mSAFConnect.Parent.InitObject("select A1.CountExtraHours" & vbCrLf & _
        "   , A1.ScheduleRatio, A2.ScheduleRatio AS Ratio2, A3.ScheduleRatio AS Ratio3, A4.ScheduleRatio AS Ratio4, A5.ScheduleRatio AS Ratio5" & vbCrLf & _
        "   , A1.MinValue, A2.MinValue AS MinValue2, A3.MinValue AS MinValue3, A4.MinValue AS MinValue4, A5.MinValue AS MinValue5" & vbCrLf & _
        "from WRPayAccount A1 WITH (NOLOCK)" & vbCrLf & _
        "   left join WRPayAccount A2 WITH (NOLOCK) on A2.ID=" & lPayAccE & vbCrLf & _
        "   left join WRPayAccount A3 WITH (NOLOCK) on A3.ID=" & lPayAccN & vbCrLf & _
        "   left join WRPayAccount A4 WITH (NOLOCK) on A4.ID=" & lPayAccH & vbCrLf & _
        "   left join WRPayAccount A5 WITH (NOLOCK) on A5.ID=" & lPayAccO & vbCrLf & _
        "where A1.ID=" & lPayAcc, , , , enuSAFRecordSetForwardOnly)
30:     With rsa
31:         If .EOF Then
32:             GoTo ReturnPoint
33:         Else
34:             bHours = .Field("CountExtraHours")
35:             ROld = .Field("ScheduleRatio")
36:             Ratio2 = .Field("Ratio2")
37:             Ratio3 = .Field("Ratio3")
38:             Ratio4 = .Field("Ratio4")
39:             Ratio5 = .Field("Ratio5")
40:             MinValue = .Field("MinValue")
41:             MinValue2 = .Field("MinValue2")
42:             MinValue3 = .Field("MinValue3")
43:             MinValue4 = .Field("MinValue4")
44:             MinValue5 = .Field("MinValue5")
45:         End If
46:     End With
47:     rsa = Nothing
48: End If

49: rs = mSAFConnect.Parent.InitObject("select count(*) as C" & vbCrLf & _
    "from WRSchedulePerson SP with (nolock)" & vbCrLf & _
    "   inner join WRPerson P with (nolock) on P.ID=SP.IDWRPerson" & vbCrLf & _
    "   inner join WDocument D with (nolock) on D.ID=SP.IDWDocument" & vbCrLf & _
    "where SP.IDWRScheduleDoc=" & lWRIDNew & sCreated, , , , enuSAFRecordSetForwardOnly)
50: If CInt(rs.Field("c")) > 0 And Not oCB Is Nothing Then
51:     If oCB.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_WagesCreateDocConfirm", enuSAFLanguage2, enuSAFLanguage1), _
            enuSAFMsgBoxYesNo + enuSAFMsgBoxQuestion, "", "", 0) = enuSAFMsgBoxResultNo Then
52:         NewDocOK = True
53:         GoTo ReturnPoint
54:     Else
55:         mSAFConnect.ExecuteSQL("delete R" & vbCrLf & _
            "from WRSchedulePerson SP with (nolock)" & vbCrLf & _
            "   inner join WRPerson P with (nolock) on P.ID=SP.IDWRPerson" & vbCrLf & _
            "   inner join WDocumentRow R on R.IDWDocument=SP.IDWDocument and SP.IDWRPerson=R.IDWRPerson" & vbCrLf & _
            "where SP.IDWRScheduleDoc=" & lWRIDNew & sCreated)
56:         mSAFConnect.ExecuteSQL("delete D" & vbCrLf & _
            "from WRSchedulePerson SP with (nolock)" & vbCrLf & _
            "   inner join WRPerson P with (nolock) on P.ID=SP.IDWRPerson" & vbCrLf & _
            "   inner join GDocument D on D.ID=SP.IDWDocument" & vbCrLf & _
            "where SP.IDWRScheduleDoc=" & lWRIDNew & sCreated & vbCrLf & _
            "   and not exists (select * from WDocumentRow X with (nolock) where D.ID=X.IDWDocument)", SQLDeleteRecord)
57:     End If
58: End If
59: rs = Nothing

60: rsData = mSAFConnect.Parent.InitObject("select SD.ID, SD.SourceDocNo, SD.DocDate, SP.IDWRPerson, SP.ID as IDWRSchedulePerson, Q.workhours, Q.workdays, Q.resthours, SP.SR_unusedresthours, SP.SR_workhours, SP.SR_resthours, SP.SR_PlannedShiftDiff" & vbCrLf & _
    "   , SD.IDBRAccount, SD.IDGRCompany, SD.IDGRProject, SD.IDExpenseDepartment, SD.IDDRStore, SD.IDGRArticle, SD.IDWorker" & vbCrLf & _
    "   , SD.IDGARegister1, SD.IDGARegister2, SD.IDGARegister3, SD.IDGARegister4, SD.IDGARegister5, SD.IDGBRegister1, SD.IDGBRegister2, SD.IDGBRegister3, SD.IDGBRegister4, SD.IDGBRegister5" & vbCrLf & _
    "from WRScheduleDoc SD" & vbCrLf & _
    "   inner join Q_WRSchedulePerson SP on SD.ID=SP.IDWRScheduleDoc" & vbCrLf & _
    "   inner join WRPerson P with (nolock) on P.ID=SP.IDWRPerson" & vbCrLf & _
    "   inner join Q_PersonWorkdays_YM Q on Q.IDWRPerson=P.ID and Q.YearNum=year(SD.DocDate) and Q.MonthNum=month(SD.DocDate)" & vbCrLf & _
    "where SP.IDWRScheduleDoc=" & lWRIDNew & sCreated & vbCrLf & _
    "group by SD.ID, SD.SourceDocNo, SD.DocDate, SP.IDWRPerson, SP.ID, Q.workhours, Q.workdays, Q.resthours, SP.SR_unusedresthours, SP.SR_workhours, SP.SR_resthours, SP.SR_PlannedShiftDiff" & vbCrLf & _
    "   , SD.IDBRAccount, SD.IDGRCompany, SD.IDGRProject, SD.IDExpenseDepartment, SD.IDDRStore, SD.IDGRArticle, SD.IDWorker" & vbCrLf & _
    "   , SD.IDGARegister1, SD.IDGARegister2, SD.IDGARegister3, SD.IDGARegister4, SD.IDGARegister5, SD.IDGBRegister1, SD.IDGBRegister2, SD.IDGBRegister3, SD.IDGBRegister4, SD.IDGBRegister5" & vbCrLf & _
    "order by SP.ID", , , , enuSAFRecordSetForwardOnly)

61: lGRDocType = mSAFConnect.GetUserOption(lApp, "WDAccount", "GRDocType", 0, False)
62: lGRDocSeries = mSAFConnect.GetUserOption(lApp, "WDAccount", "GRDocSeries", 0, False)

63: If rsData.EOF Then
64:     GoTo ReturnPoint
65: Else
66:     rWDA = mSAFConnect.Parent.InitObject("WDAccount", , "0=1", , enuSAFRecordSetDynaset)
67:     rWDA.AddNew()
68:     With rWDA
69:         .Field("IDGRDocType") = lGRDocType
70:         .Field("IDGRDocSeries") = lGRDocSeries
71:         .Field("SourceDocNo") = rsData.Field("SourceDocNo")
72:         .Field("DocDate") = Date.FromOADate(DateAdd(DateInterval.Month, 1, CDate(rsData.Field("DocDate"))).ToOADate - 1)
73:         .Field("DealDate") = Date.FromOADate(DateAdd(DateInterval.Month, 1, CDate(rsData.Field("DocDate"))).ToOADate - 1)
74:         .Field("BeginDate") = rsData.Field("DocDate")
75:         .Field("EndDate") = Date.FromOADate(DateAdd(DateInterval.Month, 1, CDate(rsData.Field("DocDate"))).ToOADate - 1)
76:         .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
77:         .Update()
78:         lNewID = .Field("ID")
79:     End With
80: End If

' The dimension columns are decided once, from the first rsData row; all rows come from the same
' schedule document, so its values apply to every person. A zero document value selects the
' schedule row value with the person account as fallback, isnull(R.x, PA.x). A nonzero value is
' written as a literal, so IDGRProject 7 yields ", 7 as IDGRProject". The department comes from
' the document's IDExpenseDepartment but is output as IDGRDepartment, and PA.IDWROECD and
' PA.IDWRIncome are always added.
sFields2 = ""
' Holds only the non-literal expressions and is appended to wRS's GROUP BY. Each distinct
' combination of schedule-row and person-account dimensions thus becomes its own wRS row and its
' own provisional rows; literal columns need no grouping. Both strings must stay in step, because
' an expression that is selected but not grouped makes the query invalid.
sFieldsCheck = ""
81: With rsData
82:     If CInt(.Field("IDBRAccount")) = 0 Then
83:         sFields2 &= ", isnull(R.IDBRAccount,PA.IDExpenseAccount) as IDBRAccount"
84:         sFieldsCheck &= ", isnull(R.IDBRAccount,PA.IDExpenseAccount)"
85:     Else
86:         sFields2 &= ", " & CStr(.Field("IDBRAccount")) & " as IDBRAccount"
87:     End If
88:     If CInt(.Field("IDGRCompany")) = 0 Then
89:         sFields2 &= ", isnull(R.IDGRCompany,PA.IDGRCompany) as IDGRCompany"
90:         sFieldsCheck &= ", isnull(R.IDGRCompany,PA.IDGRCompany)"
91:     Else
92:         sFields2 &= ", " & CStr(.Field("IDGRCompany")) & " as IDGRCompany"
93:     End If
94:     If CInt(.Field("IDGRArticle")) = 0 Then
95:         sFields2 &= ", isnull(R.IDGRArticle,PA.IDGRArticle) as IDGRArticle"
96:         sFieldsCheck &= ", isnull(R.IDGRArticle,PA.IDGRArticle)"
97:     Else
98:         sFields2 &= ", " & CStr(.Field("IDGRArticle")) & " as IDGRArticle"
99:     End If
100:    If CInt(.Field("IDGRProject")) = 0 Then
101:        sFields2 &= ", isnull(R.IDGRProject,PA.IDGRProject) as IDGRProject"
102:        sFieldsCheck &= ", isnull(R.IDGRProject,PA.IDGRProject)"
103:    Else
104:        sFields2 &= ", " & CStr(.Field("IDGRProject")) & " as IDGRProject"
105:    End If
106:    If CInt(.Field("IDExpenseDepartment")) = 0 Then
107:        sFields2 &= ", isnull(R.IDGRDepartment,PA.IDGRDepartment) as IDGRDepartment"
108:        sFieldsCheck &= ", isnull(R.IDGRDepartment,PA.IDGRDepartment)"
109:    Else
110:        sFields2 &= ", " & CStr(.Field("IDExpenseDepartment")) & " as IDGRDepartment"
111:    End If
112:    If CInt(.Field("IDDRStore")) = 0 Then
113:        sFields2 &= ", isnull(R.IDDRStore,PA.IDDRStore) as IDDRStore"
114:        sFieldsCheck &= ", isnull(R.IDDRStore,PA.IDDRStore)"
115:    Else
116:        sFields2 &= ", " & CStr(.Field("IDDRStore")) & " as IDDRStore"
117:    End If
118:    If CInt(.Field("IDWorker")) = 0 Then
119:        sFields2 &= ", isnull(R.IDWorker,PA.IDWorker) as IDWorker"
120:        sFieldsCheck &= ", isnull(R.IDWorker,PA.IDWorker)"
121:    Else
122:        sFields2 &= ", " & CStr(.Field("IDWorker")) & " as IDWorker"
123:    End If
124:    For A = 1 To 5
125:        If CInt(.Field("IDGARegister" & A)) = 0 Then
126:            sFields2 &= ", isnull(R.IDGARegister" & A & ",PA.IDGARegister" & A & ") as IDGARegister" & A
127:            sFieldsCheck &= ", isnull(R.IDGARegister" & A & ",PA.IDGARegister" & A & ")"
128:        Else
129:            sFields2 &= ", " & CStr(.Field("IDGARegister" & A)) & " as IDGARegister" & A
130:        End If
131:        If CInt(.Field("IDGBRegister" & A)) = 0 Then
132:            sFields2 &= ", isnull(R.IDGBRegister" & A & ",PA.IDGBRegister" & A & ") as IDGBRegister" & A
133:            sFieldsCheck &= ", isnull(R.IDGBRegister" & A & ",PA.IDGBRegister" & A & ")"
134:        Else
135:            sFields2 &= ", " & CStr(.Field("IDGBRegister" & A)) & " as IDGBRegister" & A
136:        End If
137:    Next
138: End With
139: sFields2 &= ", PA.IDWROECD, PA.IDWRIncome"
140: sFieldsCheck &= ", PA.IDWROECD, PA.IDWRIncome"

141: rs = mSAFConnect.Parent.InitObject("WDocumentRow", , "0 = 1", , enuSAFRecordSetDynaset)
'Main recordset loop - for each worker.
142: While Not rsData.EOF
143:    lEmpl = rsData.Field("IDWRPerson")
144:    DWork = CDec(rsData.Field("workhours")) * CDec(rsData.Field("WorkDays")) - CDec(rsData.Field("resthours")) + CDec(rsData.Field("SR_UnusedRestHours")) + CDec(rsData.Field("SR_PlannedShiftDiff"))
145:    DHours = 0
146:    wRS = mSAFConnect.Parent.InitObject("select PA.BeginDate, case when isnull(PA.EndDate,'1899-12-30')<" & _
        SQLDate(Date.FromOADate(DateAdd(DateInterval.Month, 1, CDate(rsData.Field("DocDate"))).ToOADate - 1), False, True) & " then " & _
        SQLDate(Date.FromOADate(DateAdd(DateInterval.Month, 1, CDate(rsData.Field("DocDate"))).ToOADate - 1), False, True) & " else PA.EndDate end as EndDate" & vbCrLf & _
        "   , S.IDWRPayAccount, A.ScheduleRatio, PA.Amount, PA.TariffType, F.Formula" & vbCrLf & _
        "   , sum(isnull(RQ.HolidayTime,Q.HolidayTime-Q.LunchBreakTime)) as HolidayTime" & vbCrLf & _
        "   , sum(case when Q.CountAsHoliday=0 then isnull(RQ.ActualTime,Q.ActualTime) else 0 end) as ActualTime" & vbCrLf & _
        "   , sum(case when Q.CountAsHoliday=0 then isnull(RQ.ActualTimeE,Q.ActualTimeE) else 0 end) as ActualTimeE" & vbCrLf & _
        "   , sum(case when Q.CountAsHoliday=0 then isnull(RQ.ActualTimeN,Q.ActualTimeN) else 0 end) as ActualTimeN" & vbCrLf & _
        "   , sum(case when Q.CountAsHoliday=0 and isnull(RQ.ActualTime,Q.ActualTime)>0 then 1 else 0 end) as ActualWorkDays" & vbCrLf & _
        "   , sum(Q.WorkHours) as WorkHours, sum(Q.CalendarWorkHours) as CalendarWorkHours, sum(Q.UnusedRestHours) as UnusedRestHours, sum(Q.PlannedShiftDiff) as PlannedShiftDiff" & vbCrLf & _
        "   , sum(case when Q.CountAsHoliday=0 and Q.RestHours>0 then 1 else 0 end) as RestHoursUsed, sum(case when Q.CountAsHoliday=0 and Q.RestHours>0 then isnull(RQ.ActualTime,Q.ActualTime) else 0 end) as ActualTimeBH" & vbCrLf & _
        "   " & sFields2 & vbCrLf & _
        "from WRPerson P with (nolock)" & vbCrLf & _
        "   inner join WRPersonAccount PA with (nolock) on P.ID=PA.IDWRPerson" & vbCrLf & _
        "   inner join Q_WRScheduleRec Q on P.ID=Q.IDWRPerson and Q.BeginDate>=PA.BeginDate and (Q.BeginDate<=PA.EndDate or PA.EndDate='1899-12-30')" & vbCrLf & _
        "   inner join WRShift S with (nolock) on S.ID=Q.IDWRShift" & vbCrLf & _
        "   left join WRPayAccount A with (nolock) on A.ID=S.IDWRPayAccount" & vbCrLf & _
        "   left join WRScheduleRecRow R with (nolock) on Q.ID=R.IDWRScheduleRec" & vbCrLf & _
        "   left join Q_WRScheduleRecRowTime RQ on R.ID=RQ.ID" & vbCrLf & _
        "   left join WRFormula F with (nolock) on F.ID=PA.IDWRFormula" & vbCrLf & _
        "where PA.IDWRPayAccount=" & lPayAcc & " and Q.IDWRSchedulePerson=" & CStr(rsData.Field("IDWRSchedulePerson")) & vbCrLf & _
        "group by Q.IDWRPerson, PA.BeginDate, PA.EndDate, S.IDWRPayAccount, A.ScheduleRatio, PA.Amount, PA.TariffType, F.Formula" & vbCrLf & _
        "   " & sFieldsCheck & vbCrLf & _
        "having sum(case when Q.CountAsHoliday=0 then isnull(RQ.ActualTime,Q.ActualTime) else 0 end)>0" & vbCrLf & _
        "order by S.IDWRPayAccount, PA.BeginDate", , , , enuSAFRecordSetForwardOnly + enuSAFRecordSetReadOnly)
147:    If wRS.EOF Then
148:        sWRPersonID &= "," & lEmpl
149:    End If
150:    With wRS
151:        While Not .EOF
152:            If (CDec(rsData.Field("SR_WorkHours")) + CDec(rsData.Field("SR_UnusedRestHours"))) * 60 + CDec(rsData.Field("SR_PlannedShiftDiff")) > 0 Then
153:                If (CDec(rsData.Field("SR_WorkHours")) - CDec(rsData.Field("SR_RestHours")) + CDec(rsData.Field("SR_UnusedRestHours"))) * 60 + CDec(rsData.Field("SR_PlannedShiftDiff")) > 0 And (CDec(rsData.Field("SR_WorkHours")) + CDec(rsData.Field("SR_UnusedRestHours"))) * 60 + CDec(rsData.Field("SR_PlannedShiftDiff")) < CDec(.Field("ActualTime")) Then
154:                    DHours = Round((CDec(.Field("ActualTime")) - ((CDec(rsData.Field("SR_WorkHours")) - CDec(rsData.Field("SR_RestHours")) + CDec(rsData.Field("SR_UnusedRestHours"))) * 60 + CDec(rsData.Field("SR_PlannedShiftDiff")))) / 60, 2)
155:                Else
156:                    DHours = 0
157:                End If
158:            End If
159:            For A = 1 To 5
160:                If A = 1 Then
161:                    lWRPayAccount = .Field("IDWRPayAccount")
162:                    If bHours Then
163:                        DInWork = CDec(Round(CDec(.Field("ActualTime")) / 60, 2)) - DHours
164:                    Else
165:                        DInWork = Round(CDec(.Field("ActualTime")) / 60, 2)
166:                    End If
167:                    Ratio = If(ROld = 0, 1, ROld)
168:                    iZero = MinValue
169:                ElseIf A = 2 Then
170:                    lWRPayAccount = lPayAccE
171:                    DInWork = CDec(.Field("ActualTimeE")) / 60
172:                    Ratio = If(Ratio2 = 0, 1, Ratio2)
173:                    iZero = MinValue2
174:                ElseIf A = 3 Then
175:                    lWRPayAccount = lPayAccN
176:                    DInWork = CDec(.Field("ActualTimeN")) / 60
177:                    Ratio = If(Ratio3 = 0, 1, Ratio3)
178:                    iZero = MinValue3
179:                ElseIf A = 4 Then
180:                    lWRPayAccount = lPayAccH
181:                    DInWork = CDec(.Field("HolidayTime")) / 60
182:                    Ratio = If(Ratio4 = 0, 1, Ratio4)
183:                    iZero = MinValue4
184:                ElseIf (CDec(rsData.Field("SR_WorkHours")) + CDec(rsData.Field("SR_UnusedRestHours"))) * 60 + CDec(rsData.Field("SR_PlannedShiftDiff")) > 0 Then
185:                    lWRPayAccount = lPayAccO
186:                    DInWork = DHours   'RestOver
187:                    Ratio = If(Ratio5 = 0, 1, Ratio5)
188:                    iZero = MinValue5
189:                Else
190:                    lWRPayAccount = 0
191:                    DInWork = 0
192:                End If
193:                DInWork = Round(DInWork, 2)
194:                If A = 1 Then
195:                    DayCount = .Field("ActualWorkDays")
196:                Else
197:                    DayCount = 0
198:                End If
199:                If DInWork > 0 And lWRPayAccount <> 0 Then
                    ' Reset so that a non-hourly tariff with DWork zero leaves 0 and writes no
                    ' row. Tariff "T" pays hours × Amount × Ratio. Other tariffs prorate Amount
                    ' over DWork, or over DWork + rsData RestHours when that is positive, adding 3
                    ' hours when the period used rest hours; 80 hours of 1600 with ratio 1 and
                    ' DWork 160 give 800. With a nonzero step iZero the amount moves to the
                    ' nearest multiple: step 0.05 turns 12.37 (1237 Mod 5 = 2 < 2.5) into 12.35
                    ' and 12.38 into 12.40. Without a step it is rounded to two decimals.
                    PayValue = 0
200:                    If CStr(.Field("TariffType")) = "T" Then
                        'Hourly tariff
201:                        PayValue = DInWork * CDec(.Field("Amount")) * Ratio
202:                    ElseIf DWork <> 0 Then
                        'If DWork is zero, do not create document row!
203:                        If CDec(rsData.Field("RestHours")) > 0 Then
204:                            If CDec(.Field("RestHoursUsed")) > 0 Then
205:                                PayValue = (DInWork + 3) * CDec(.Field("Amount")) * Ratio / (DWork + CDec(rsData.Field("RestHours")))
206:                            Else
207:                                PayValue = DInWork * CDec(.Field("Amount")) * Ratio / (DWork + CDec(rsData.Field("RestHours")))
208:                            End If
209:                        Else
210:                            PayValue = DInWork * CDec(.Field("Amount")) * Ratio / DWork
211:                        End If
212:                    End If
213:                    If PayValue <> 0 Then
214:                        If iZero <> 0 Then
215:                            If ((PayValue * 100) Mod (iZero * 100)) < ((iZero * 100) / 2) Then
216:                                PayValue = PayValue - (((PayValue * 100) Mod (iZero * 100)) / 100)
217:                            Else
218:                                PayValue = PayValue + (((iZero * 100) - ((PayValue * 100) Mod (iZero * 100))) / 100)
219:                            End If
220:                        Else
221:                            PayValue = Round(PayValue, 2)
222:                        End If
223:                        rs.AddNew()
224:                        rs.Field("SYS_FLAGS") = 1
225:                        rs.Field("DayCount") = DayCount
226:                        rs.Field("HourCount") = DInWork
227:                        rs.Field("Amount") = PayValue
228:                        rs.Field("BeginDate") = If(Month(CDate(.Field("BeginDate"))) <> Month(CDate(rsData.Field("DocDate"))) Or Year(CDate(.Field("BeginDate"))) <> Year(CDate(rsData.Field("DocDate"))), CDate(rsData.Field("DocDate")), CDate(.Field("BeginDate")))
229:                        rs.Field("EndDate") = .Field("EndDate")
230:                        rs.Field("IDWRPerson") = lEmpl
231:                        rs.Field("IDWRPayAccount") = lWRPayAccount
232:                        rs.Field("IDExpenseAccount") = .Field("IDBRAccount")
233:                        rs.Field("IDWRIncome") = .Field("IDWRIncome")
234:                        rs.Field("IDWROECD") = .Field("IDWROECD")
235:                        rs.Field("IDGRArticle") = .Field("IDGRArticle")
236:                        rs.Field("IDGRCompany") = .Field("IDGRCompany")
237:                        rs.Field("IDGRProject") = .Field("IDGRProject")
238:                        rs.Field("IDGRDepartment") = .Field("IDGRDepartment")
239:                        rs.Field("IDDRStore") = .Field("IDDRStore")
240:                        rs.Field("IDWorker") = .Field("IDWorker")
241:                        For B = 1 To 5
242:                            rs.let_Field("IDGARegister" & B, .Field("IDGARegister" & B))
243:                            rs.let_Field("IDGBRegister" & B, .Field("IDGBRegister" & B))
244:                        Next
245:                        rs.Field("IDWDocument") = lNewID
246:                        rs.Update()
247:                    End If
248:                End If
249:            Next
250:            .NextRec()
251:        End While
252:    End With
253:    mSAFConnect.ExecuteSQL("UPDATE WRSchedulePerson SET IDWDocument=" & lNewID & " WHERE ID=" & CStr(rsData.Field("IDWRSchedulePerson")), SQLUpdateRecord)
254:    rsData.NextRec()
255: End While
256: rs = Nothing

'Insert converted Document Rows with ROUND() (summed by all parameters).
257: If Not oCB Is Nothing Then
258:    oCB.Notify(1001, enuSAFNotifyStep, "", Nothing)
259: End If
260: If mSAFConnect.GetUserOption(lApp, "Wages", "HoursWithDecimals", 0, False) Then
261:    infReturns = 2    ' round hours with decimal digits
262: End If
263: mSAFConnect.ExecuteSQL("insert into WDocumentRow (IDWDocument, BeginDate, EndDate, IDWRPerson, IDWRPayAccount" & vbCrLf & _
    "   , DayCount, HourCount, Amount" & vbCrLf & _
    "   , IDExpenseAccount, IDGRArticle, IDGRCompany, IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDWRIncome, IDWROECD" & vbCrLf & _
    "   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbCrLf & _
    "select IDWDocument, BeginDate, EndDate, IDWRPerson, IDWRPayAccount" & vbCrLf & _
    "   , round(sum(DayCount),0), round(sum(HourCount)," & infReturns & "), sum(Amount)" & vbCrLf & _
    "   , IDExpenseAccount, IDGRArticle, IDGRCompany, IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDWRIncome, IDWROECD" & vbCrLf & _
    "   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf & _
    "from WDocumentRow with (nolock)" & vbCrLf & _
    "where IDWDocument=" & lNewID & " and SYS_FLAGS=1" & vbCrLf & _
    "group by IDWDocument, BeginDate, EndDate, IDWRPerson, IDWRPayAccount" & vbCrLf & _
    "   , IDExpenseAccount, IDGRArticle, IDGRCompany, IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDWRIncome, IDWROECD" & vbCrLf & _
    "   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5")
264: mSAFConnect.ExecuteSQL("delete from WDocumentRow where IDWDocument=" & lNewID & " and SYS_FLAGS=1", SQLDeleteRecord)
265: If Not oCB Is Nothing Then
266:    oCB.Notify(1001, enuSAFNotifyStep, "", Nothing)
267: End If

268: pp = mSAFConnect.Parent.newISAFParams()
269: ParamsValue(pp, "ID", "1") = lNewID
270: ParamsValue(pp, "IsCreated") = True
271: rWDA.Execute("AfterUpdate", pp)
272: If mSAFConnect.GetAudit(0, "Document", "WDAccount", 0, 8) = 8 Then
273:    mSAFConnect.WriteLog(enuSAFLogInsert, "WDAccount", lNewID, "WDAccount Created from WRScheduleDoc ID: " & CStr(rsData.Field("ID")), "", CInt(CDate(rsData.Field("DocDate")).ToOADate))
274: End If
275: ParamsValue(pParams, "TargetID", "1") = lNewID
276: rWDA = Nothing

277: If Not oCB Is Nothing Then
278:    oCB.Notify(1001, enuSAFNotifyStep, "", Nothing)
279: End If
280: NewDocOK = True
281: ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")
' All exits arrive here. Erl() and Err.Description are copied first, because the following On
' Error statement clears the Err object.
ReturnPoint:
282: lErr = Erl()
283: sLog = Err.Description
' Cleanup continues past any further error. On failure, a created header is removed from
' GDocument, and the creation error with the failed step and description is shown unless a more
' specific message is set. On success, the codes of persons with no pay rows are listed under the
' missing-account message. The final Notify with code 0 follows any message box.
On Error Resume Next
284: If Not NewDocOK And lNewID <> 0 Then
285:    mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & lNewID, SQLDeleteRowsetObject)
286: End If
287: If Not NewDocOK And sInfo = "" Then
288:    sInfo = mSAFConnect.Parent.Translate("Err_CreateDoc", enuSAFLanguage2, enuSAFLanguage1) & " (" & lErr & ")" & vbCrLf & sLog
289: ElseIf sWRPersonID <> "" Then
290:    rsWRPerson = mSAFConnect.Parent.InitObject("select Code from WRPerson with (nolock) where ID in (" & Mid(sWRPersonID, 2) & ")", , , , enuSAFRecordSetForwardOnly)
291:    While rsWRPerson.EOF = False
292:        sInfo &= ", " & CStr(rsWRPerson.Field("Code"))
293:        rsWRPerson.NextRec()
294:    End While
295:    rsWRPerson = Nothing
296:    sInfo = mSAFConnect.Parent.Translate("Err_WRPersonAccountMissing", enuSAFLanguage2, enuSAFLanguage1) & vbCrLf & Mid(sInfo, 3)
297: End If
298: rsData = Nothing
299: If Not oCB Is Nothing Then
300:    oCB.Notify(1001, enuSAFNotifyStep, "", Nothing)
301:    If sInfo <> "" Then
302:        oCB.MsgBox(1001, sInfo, enuSAFMsgBoxExclamation, "", "", 0)
303:    End If
304:    oCB.Notify(1001, 0, "", Nothing)
305: End If
    End Function

    'Class As IDispatch from object libraries(objects)
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object _
        Implements ISAFObject.Execute
        ' When no parameter set is supplied, a fresh one is made and pID, if nonzero, becomes its
        ' "ID"; a supplied set is used as it is, and pID is ignored. Because params is ByRef, the
        ' caller receives the set with any values the command wrote, such as "TargetID".
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' The name match is case-insensitive under Option Compare Text, so "createwdaccount" also
        ' reaches the custom method.
        Select Case name
            Case "CreateWDAccount"
                Execute = CreateWDAccount(params)
            Case Else
                ' Every other command is handled by the inner object with the same parameter set.
                Execute = mData.Execute(name, params)
        End Select
    End Function

    'Class ISAFObject members

    Private Sub InitFields()
        'Create Fields
        Dim oField As ISAFField
        ' Called only from the SAFConnect setter, right after mData is created. Clear makes the
        ' field definition start empty.
        With mData.Fields
            .Clear()

            ' Primary key with the clustered index, matching "Clustered" and "Primary" in
            ' Attributes(enuSAFAttributeQueryForeignObjects).
            oField = .newField
            With oField
                .Name = "ID"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeAddNewDefValue) = True
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .IndexType = enuSAFClustered
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "SYS_FLAGS"
                .FType = enuSAFDTIntDefValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "DOCDATE"
                .FType = enuSAFDTDateDefValue
                    .Attributes(enuSAFAttributeRowStatus) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "EXPLANATION"
                .FType = enuSAFDTTextValue
                    .Attributes(enuSAFAttributeRowStatus) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "ISCERTIFIED"
                .FType = enuSAFDTBooleanDefValue
                    .Attributes(enuSAFAttributeRowStatus) = True
            End With
            .Add(oField)

            ' Copied into the generated WDAccount's SourceDocNo; limited to 127 characters.
            oField = .newField
            With oField
                .Name = "SOURCEDOCNO"
                .FType = enuSAFDTStringDefValue
                .Size = 127
                    .Attributes(enuSAFAttributeAddNewDefined) = True
                    .Attributes(enuSAFAttributeRowStatus) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "TS"
                .FType = enuSAFDTDateDefValue
                    .Attributes(enuSAFAttributeRowStatus) = True
            End With
            .Add(oField)

            ' The ten register IDs, like the account, company, project, store, article and worker
            ' IDs below, act as document-level overrides in CreateWDAccount. A zero value lets
            ' each row take its value from the schedule row or the person account.
            oField = .newField
            With oField
                .Name = "IDGAREGISTER1"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGAREGISTER2"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGAREGISTER3"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGAREGISTER4"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGAREGISTER5"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGBREGISTER1"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGBREGISTER2"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGBREGISTER3"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGBREGISTER4"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGBREGISTER5"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDBRACCOUNT"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGRCOMPANY"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGRPROJECT"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDDRSTORE"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDGRARTICLE"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDWORKER"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            ' The only field with a non-clustered index, declared as
            ' I_WRScheduleDoc_IDGRDEPARTMENT in Attributes. CreateWDAccount does not read it and
            ' takes the department override from IDEXPENSEDEPARTMENT instead.
            oField = .newField
            With oField
                .Name = "IDGRDEPARTMENT"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
                    .IndexType = enuSAFNonClustered
            End With
            .Add(oField)

            ' Department override read by CreateWDAccount and written to the rows' IDGRDepartment.
            oField = .newField
            With oField
                .Name = "IDEXPENSEDEPARTMENT"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDSAFUSER"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "IDEREMPLOYEECAT"
                .FType = enuSAFDTIntValue
                    .Attributes(enuSAFAttributeFieldInitialize) = True
                    .Attributes(enuSAFAttributeQueryValue) = True
            End With
            .Add(oField)

            ' Child collection of schedule persons, loaded with IDWRSCHEDULEDOC=<?>, where <?>
            ' takes this document's ID. Its link attributes combine member add-with-ID, member
            ' query and member delete. It corresponds to the child entry returned by
            ' Attributes(enuSAFAttributeChildObjects).
            oField = .newField
            With oField
                .Name = "WRSCHEDULEPERSON"
                .FType = enuSAFDTObjectValue
                .LinkObject = "WRSCHEDULEPERSON"
                .LinkAttributes = enuSAFLinkAttributeMemberAddID + enuSAFLinkAttributeMemberQuery + enuSAFLinkAttributeMemberDelete
                .LinkQuery = "IDWRSCHEDULEDOC=<?>"
                With .LinkProperty
                    .Name = "IDWRSCHEDULEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(oField)

            ' Lookup links from here on each load the referenced record whose ID equals the named
            ' ID field of this row. For example, GAREGISTER1 reads the GAREGISTER1 record with ID
            ' = IDGAREGISTER1.
            oField = .newField
            With oField
                .Name = "GAREGISTER1"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GAREGISTER2"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GAREGISTER3"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GAREGISTER4"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GAREGISTER5"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GBREGISTER1"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GBREGISTER2"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GBREGISTER3"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GBREGISTER4"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GBREGISTER5"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "BRACCOUNT"
                .FType = enuSAFDTObjectValue
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GRCOMPANY"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GRPROJECT"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GRPROJECT"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "DRSTORE"
                .FType = enuSAFDTObjectValue
                .LinkObject = "DRSTORE"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GRARTICLE"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GRARTICLE"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(oField)

            ' WORKER links to EREMPLOYEE rather than to an object named after the field.
            oField = .newField
            With oField
                .Name = "WORKER"
                .FType = enuSAFDTObjectValue
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "GRDEPARTMENT"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(oField)

            ' EXPENSEDEPARTMENT and GRDEPARTMENT both link to GRDEPARTMENT, through different ID
            ' fields.
            oField = .newField
            With oField
                .Name = "EXPENSEDEPARTMENT"
                .FType = enuSAFDTObjectValue
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEXPENSEDEPARTMENT"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "SAFUSER"
                .FType = enuSAFDTObjectValue
                .LinkObject = "SAFUSER"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "EREMPLOYEECAT"
                .FType = enuSAFDTObjectValue
                .LinkObject = "EREMPLOYEECAT"
                .LinkAttributes = enuSAFLinkAttributeQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEECAT"
                End With
            End With
            .Add(oField)

        End With
        ' Base query of the inner object; the Query property forwards to the same value and can
        ' replace it.
        mData.Query = "SELECT * FROM WRSCHEDULEDOC"
    End Sub

    ''' <summary>
    ''' Type name reported through the interface; it is fixed and does not come from the inner
    ''' object.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "WRScheduleDoc"
        End Get
    End Property

    ''' <summary>
    ''' Init and the members after it forward directly to mData, so they fail with a null reference
    ''' until SAFConnect has been assigned.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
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

    ''' <summary>
    ''' Goes through the Item setter, so the dotted-path handling applies to both assignment styles.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Item(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter forwards the name unchanged. The setter branches on the kind of value and on
    ''' whether the name is a dotted path into a linked object.
    ''' </summary>
    Private Property Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Item = mData.Field(pIndex)
        End Get
        Set(ByVal pValue As Object)
            ' Strings are references in .NET, so the TypeOf test keeps them on the value path;
            ' other objects are assigned by reference to the inner field.
            If IsReference(pValue) AndAlso TypeOf (pValue) IsNot String Then
                mData.Field(pIndex) = pValue
            Else
                ' A name such as "GRPROJECT.NAME" enables foreign-field handling on the inner
                ' object, then sets NAME on the object held in the GRPROJECT link field. Only the
                ' first dot splits, so "A.B.C" sets "B.C" on A. Names without a dot go straight to
                ' mData.let_Field.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(enuSAFAttributeForeignFields, True)
                    Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    DirectCast(mData.Field(Left(pIndex, dotPos - 1)), ISAFObject).Field(Mid(pIndex, dotPos + 1)) = pValue
                Else
                    mData.let_Field(pIndex, pValue)
                End If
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

    ''' <summary>
    ''' Returns False and stores the inner error text when the inner object's validation fails.
    ''' Otherwise the result is True, both at end of data and on a current record.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim iRet As Boolean
            iRet = mData.IsValid
            If iRet = False Then
                ' Kept for Attributes(enuSAFAttributeLastError), which answers from this field
                ' instead of asking the inner object.
                mErrorDescription = mData.Attributes(enuSAFAttributeLastError)
                IsValid = False
                Exit Property
            End If
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If
            IsValid = iRet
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

    ''' <summary>
    ''' Routed through the Attributes setter, so reference and value assignments are split the same
    ''' way.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' A few attributes are answered locally and all others come from the inner object. The setter
    ''' always writes to the inner object, so the locally answered values cannot be changed through
    ''' it.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim Params As ISAFParams
            Dim rsChild(0, 2) As Object
            Select Case index
                ' Index description: ID is both clustered and primary, and one non-clustered index
                ' named I_WRScheduleDoc_IDGRDEPARTMENT covers IDGRDEPARTMENT, matching the
                ' IndexType values set in InitFields.
                Case enuSAFAttributeQueryForeignObjects
                    Params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(Params, "Clustered") = "ID"
                    ParamsValue(Params, "Primary") = "ID"
                    ParamsValue(Params, "I_WRScheduleDoc_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    Attributes = Params
                ' One child type in a 1×3 array: the child object name, its column holding this
                ' document's ID, and a False flag.
                Case enuSAFAttributeChildObjects
                    rsChild(0, 0) = "WRSchedulePerson"
                    rsChild(0, 1) = "IDWRSCHEDULEDOC"
                    rsChild(0, 2) = False
                    Attributes = rsChild
                ' Returns the text stored by IsValid, not the inner object's own last error.
                Case enuSAFAttributeLastError
                    Attributes = mErrorDescription
                ' ServerDelete and AuditChanges are both reported as False, whatever the inner
                ' object holds.
                Case enuSAFAttributeServerDelete
                    Attributes = False
                Case enuSAFAttributeAuditChanges
                    Attributes = False
                Case enuSAFAttributeHasSAFUserFieldSet
                    Attributes = 1059
                ' All other attributes pass through from the inner object unchanged.
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Item setter: non-string objects use reference assignment, and
            ' other values go through let_Attributes.
            If IsReference(Value) AndAlso TypeOf (Value) IsNot String Then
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

    ''' <summary>
    ''' Must be assigned before any other member. The first assignment creates mData from the
    ''' connection, makes this wrapper its parent, hands it the connection and defines the fields.
    ''' Later assignments replace only mSAFConnect, so mData keeps the first connection.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me 'Set myself as parent
                mData.SAFConnect = mSAFConnect
                ' Runs after mData has its connection, since the field definitions go into
                ' mData.Fields.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain storage; the inner object's parent is set separately in the SAFConnect setter.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
