' Builds and serves a report record stored in table WPINF14 through the SAF object framework. The
' class wraps a framework-supplied ISAFObject (mData) and passes most interface members straight
' to it, adding its own field layout, some fixed attribute answers and two commands. Setting
' SAFConnect creates mData and runs InitFields, so that setter has to run before any member that
' touches mData. Execute sends "MakeReport" and "SwitchBaseRefFields" to local methods and any
' other command to mData. MakeReport loads one WPINF14 row by ID, clears its three child tables,
' and refills them with INSERT…SELECT statements built from that row's dates and ID lists,
' reporting progress and cancellation through an optional callback.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM sees no generated class interface here, so clients reach the object only through ISAFObject,
''' which is its default interface under this ProgId.
''' </summary>
<ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> <ProgId("WPINF14_NET.WPINF14")> <ComDefaultInterface(GetType(ISAFObject))> Public Class WPINF14
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect property; MakeReport uses it to run SQL, read
    ''' options and load rows, and it is the source of mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner framework object that holds the fields, query, cursor and records; it is created once,
    ''' in the SAFConnect setter, and most members here forward to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Held only for the Parent property; the inner object's parent is this wrapper, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner object reports itself invalid, and returned by
    ''' Attributes(SAFObjAttrib_ErrorDescription); it stays empty until that happens.
    ''' </summary>
    Private mErrorDescription As String = ""
    
    ''' <summary>
    ''' Returns True only when control reaches the end of the ID branch. A runtime error, a missing
    ''' ID, a missing row or an out-of-range date all lead to CleanUp with False and an error
    ''' message. A cancel leads to CancelButton, which also returns False.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams)
        Dim lTempTable As String
        Dim lSQLstr As String
        Dim lAutoFilter, lAutoSQL As String
        Dim lDthTable, lDthPeriod, lDth14Period, lDtmpPeriod As String
        Dim lPayBaseFilter, lPayRefFilter As String
        Dim lPayBaseAmt, lPayRefAmt, lPayBaseRefAmt, lPayRefRefAmt As Decimal
        Dim CBCallBack As ISAFCallback = Nothing
        Dim lResult = False
        ' Static recordset holding the single WPINF14 row that the report is built for; all .Field
        ' reads below come from it.
        Dim lWPINF14 As ISAFObject
        
        'initializing
        MakeReport = False
        ' From here on, any runtime error, such as a failed SQL statement or a bad CDate or CLng,
        ' jumps to CleanUp while lResult is still False.
        On Error GoTo CleanUp
        ' The callback is optional, so every notification below is guarded by a Nothing check and
        ' the report also runs without one.
        If pParams.Exists("CallBack") Then
            CBCallBack = ParamsValue(pParams, "CallBack")
        End If
        If CBCallBack IsNot Nothing Then
            CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgBodyChanged, String.Empty, 8)
        End If
        
        'must be ID field in params
        Select Case ParamsCount(pParams, "ID")
            ' Only runs when the params hold at least one ID value; with none, control falls
            ' through to CleanUp and the caller gets False plus the error message.
            Case Is >= 1
                ' CLng forces the first ID value to a number before it goes into the SQL text; a
                ' non-numeric value raises an error and ends in CleanUp.
                lWPINF14 = mSAFConnect.Parent.InitObject("SELECT * FROM WPINF14 WHERE ID=" & CLng(ParamsValue(pParams, "ID", "1")), "", "", "", SAFRecordSetType.SAFRecordSetStatic)
                lDtmpPeriod = ""
                With lWPINF14
                    ' No WPINF14 row with that ID means there is nothing to build, so the method
                    ' returns False.
                    If .EOF Then GoTo CleanUp
                    
                    'delete old records
                    If CBCallBack IsNot Nothing Then
                        ' Checked before anything is deleted, so a cancel at this point leaves the
                        ' previous report data untouched.
                        If Not CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing) Then GoTo CancelButton
                    End If
                    ' The three child tables are emptied for this report so that a rerun replaces
                    ' earlier output instead of adding to it. Only one branch below refills them:
                    ' the full-year branch fills rows and education, the other branch fills loans,
                    ' so the tables the chosen branch does not fill stay empty.
                    mSAFConnect.ExecuteSQL("DELETE FROM WPINF14Row WHERE IDWPINF14=" & .Field("ID"), SQLExecuteEnum.SQLExecuteNoRecords)
                    mSAFConnect.ExecuteSQL("DELETE FROM WPINF14Education WHERE IDWPINF14=" & .Field("ID"), SQLExecuteEnum.SQLExecuteNoRecords)
                    mSAFConnect.ExecuteSQL("DELETE FROM WPINF14Loan WHERE IDWPINF14=" & .Field("ID"), SQLExecuteEnum.SQLExecuteNoRecords)
                    ' Header totals are zeroed here as well; only the full-year branch
                    ' recalculates them, so in any other period they stay 0.
                    mSAFConnect.ExecuteSQL("update I set c22200_kulud_kokku=0, c22210_tootajate_arv=0 from WPINF14 I where I.ID=" & .Field("ID"), SQLExecuteEnum.SQLExecuteNoRecords)
                    
                    If CBCallBack IsNot Nothing Then
                        If Not CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing) Then GoTo CancelButton
                    End If
                    
                    'change the filters
                    If Trim(.Field("WRPayHoldbackAIDs")) = "" Then
                        ' "1=0" matches nothing, so with no holdback IDs the base half of the row
                        ' query yields no rows.
                        lPayBaseFilter = "1=0"
                    Else
                        ' Holdback IDs are matched against WDPayout documents, the default source
                        ' table set just below.
                        lPayBaseFilter = "R.IDWRPayHoldback IN (" & SafeIDList(Trim(.Field("WRPayHoldbackAIDs"))) & ")"
                    End If
                    
                    ' Defaults: the reference half matches nothing and documents come from
                    ' WDPayout, until account lists below change either one.
                    lPayRefFilter = "1=0"
                    lTempTable = "WDPayout"
                    If Trim(.Field("WRPayAccountAIDs")) <> "" Then
                        ' A non-empty debit account list replaces the holdback filter entirely and
                        ' switches the source to WDAccount, so when both lists are set only the
                        ' accounts are used.
                        lPayBaseFilter = "R.IDWRPayAccount IN (" & SafeIDList(Trim(.Field("WRPayAccountAIDs"))) & ")"
                        lTempTable = "WDAccount"
                    End If
                    
                    If Trim(.Field("WRPayAccountNIDs")) <> "" Then
                        ' The credit account list is the only input to the reference (N) half, and
                        ' either account list switches the source table to WDAccount.
                        lPayRefFilter = "R.IDWRPayAccount IN (" & SafeIDList(Trim(.Field("WRPayAccountNIDs"))) & ")"
                        lTempTable = "WDAccount"
                    End If
                    
                    ' A begin or end date before 1900 counts as unset; the method then stops with
                    ' False, after the child tables were already cleared.
                    If CDate(.Field("BeginDate")) < #1/1/1900# OrElse CDate(.Field("EndDate")) < #1/1/1900# Then
                        GoTo CleanUp
                    Else
                        ' For WDAccount documents the period date is PayoutDate when it is later
                        ' than the 1899-12-30 empty date, otherwise DocDate. lDtmpPeriod is that
                        ' choice as a grouping expression and lDthPeriod is the matching WHERE
                        ' clause, so grouping and filtering use the same date.
                        If lTempTable = "WDAccount" Then
                            lDtmpPeriod = "case when D.PayoutDate>cast('1899-12-30T00:00:00' as datetime) then D.PayoutDate else D.DocDate end"
                            lDthPeriod = " AND ((D.PayoutDate>cast('1899-12-30T00:00:00' as datetime) and D.PayoutDate BETWEEN " & SQLDate(.Field("BeginDate"), False, False) & " AND " & SQLDate(.Field("EndDate"), False, False) & ")" & vbNewLine & _
                                "       or (D.PayoutDate=cast('1899-12-30T00:00:00' as datetime) and D.DocDate BETWEEN " & SQLDate(.Field("BeginDate"), False, False) & " AND " & SQLDate(.Field("EndDate"), False, False) & "))"
                        Else
                            ' Payout documents use DocDate only, for both grouping and filtering.
                            lDtmpPeriod = "D.DocDate"
                            lDthPeriod = " AND D.DocDate BETWEEN " & SQLDate(.Field("BeginDate"), False, False) & " AND " & SQLDate(.Field("EndDate"), False, False)
                        End If
                        
                        ' Period filter for the education and loan source tables, which are
                        ' queried under alias E and filtered by their own PayoutDate.
                        lDth14Period = "E.PayoutDate BETWEEN " & SQLDate(.Field("BeginDate"), False, False) & " AND " & SQLDate(.Field("EndDate"), False, False)
                        lDthTable = "SAFDate BETWEEN " & SQLDate(.Field("BeginDate"), False, False) & " AND " & SQLDate(.Field("EndDate"), False, False)
                        ' Selects WRPersonAuto records that overlap the period: started on or
                        ' before the begin date and either open-ended (EndDate whose integer cast
                        ' is below 2) or ending on or after it, or started inside the period.
                        ' Example for 2023-01-01..2023-12-31: begin 2022-05-01 with no end is
                        ' included; begin 2024-02-01 fails BeginDate<=EndDate.
                        lAutoFilter = "(BeginDate<=" & SQLDate(.Field("BeginDate"), False, False) & " AND (cast(EndDate as int)<2 OR EndDate>=" & SQLDate(.Field("BeginDate"), False, False) & ") OR BeginDate>=" & SQLDate(.Field("BeginDate"), False, False) & ") AND BeginDate<=" & SQLDate(.Field("EndDate"), False, False)
                    End If
                    
                    'якщо період  рік
                    If Month(.Field("BeginDate")) = 1 And Month(.Field("EndDate")) = 12 Then
                        ' Runs only when the begin month is January and the end month is December;
                        ' the years are not compared. The subquery clips each auto record to the
                        ' period and joins SAFDay, giving one row per record and calendar month
                        ' covered. Example: a record from 2023-03-15 with no end, in period 2023,
                        ' gives BeginD 2023-03-15 and EndD 2023-12-31, so months 3 through 12 are
                        ' ten rows.
                        lAutoSQL = "SELECT DISTINCT A.ID, A.IDWRPerson, YEAR(D.SAFDate) AS YearNum, MONTH(D.SAFDate) AS MonthNum" & vbNewLine & _
                            "FROM (SELECT ID, IDWRPerson" & vbNewLine & _
                            "			, case when cast(BeginDate as int)<2 OR BeginDate<" & SQLDate(.Field("BeginDate"), False, False) & " then " & SQLDate(.Field("BeginDate"), False, False) & " else BeginDate end AS BeginD" & vbNewLine & _
                            "			, case when cast(EndDate as int)<2 OR EndDate>" & SQLDate(.Field("EndDate"), False, False) & " then " & SQLDate(.Field("EndDate"), False, False) & " else EndDate end AS EndD" & vbNewLine & _
                            "		FROM WRPersonAuto" & vbNewLine & _
                            "		WHERE " & lAutoFilter & ") A" & vbNewLine & _
                            "	INNER JOIN SAFDay D ON D.SAFDate>=A.BeginD AND D.SAFDate<=A.EndD"
                        
                        'налаштування валюти СЗВ
                        If CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0 Then
                            ' A nonzero CurrencyChanged option swaps which thresholds apply to
                            ' AmountBase and which to AmountRef; the base half uses lPayBaseAmt
                            ' and lPayBaseRefAmt, the reference half uses lPayRefAmt and
                            ' lPayRefRefAmt. All four are whole numbers, so concatenating them
                            ' into the SQL adds no decimal separator.
                            lPayBaseAmt = 64
                            lPayRefAmt = 256
                            lPayBaseRefAmt = 1000
                            lPayRefRefAmt = 4000
                        Else
                            lPayBaseAmt = 1000
                            lPayRefAmt = 4000
                            lPayBaseRefAmt = 64
                            lPayRefRefAmt = 256
                        End If
                        
                        'insert basis data
                        lSQLstr = "INSERT INTO WPINF14Row (IDWPINF14, IDWRPerson, IDWRPersonAuto" & vbNewLine & _
                            "	, MonthCountA, MonthCountN" & vbNewLine & _
                            "	, AmountA, AmountARef, AmountN, AmountNRef" & vbNewLine & _
                            "	, ExceededAmountA, ExceededAmountARef, ExceededAmountN, ExceededAmountNRef" & vbNewLine & _
                            "	, SortNo)" & vbNewLine & _
                            "SELECT " & .Field("ID") & ", A.IDWRPerson, A.ID" & vbNewLine & _
                            "	, sum(case when isnull(R.MonthA,0)=0 then 0 else 1 end), sum(case when isnull(R.MonthN,0)=0 then 0 else 1 end)" & vbNewLine & _
                            "	, isnull(SUM(R.AmountA),0), isnull(SUM(R.AmountARef),0), isnull(SUM(R.AmountN),0), isnull(SUM(R.AmountNRef),0)" & vbNewLine & _
                            "	, isnull(SUM(R.EAmountA),0), isnull(SUM(R.EAmountARef),0), isnull(SUM(R.EAmountN),0), isnull(SUM(R.EAmountNRef),0)" & vbNewLine & _
                            "   , floor((row_number() over (order by A.IDWRPerson, A.ID)-1)/5)+1" & vbNewLine & _
                            "FROM (" & lAutoSQL & ") A" & vbNewLine & _
                            "	LEFT JOIN (" & vbNewLine & _
                            "		SELECT R.IDWRPerson, YEAR(" & lDtmpPeriod & ") AS YearA, MONTH(" & lDtmpPeriod & ") AS MonthA, 0 AS YearN, 0 AS MonthN" & vbNewLine & _
                            "			, SUM(R.AmountBase) AS AmountA, SUM(R.AmountRef) AS AmountARef" & vbNewLine & _
                            "			, case when SUM(R.AmountBase)>" & lPayBaseAmt & " then SUM(R.AmountBase)-" & lPayBaseAmt & " else 0 end AS EAmountA" & vbNewLine & _
                            "			, case when SUM(R.AmountRef)>" & lPayBaseRefAmt & " then SUM(R.AmountRef)-" & lPayBaseRefAmt & " else 0 end AS EAmountARef" & vbNewLine & _
                            "			, 0 AS AmountN, 0 AS AmountNRef, 0 AS EAmountN, 0 AS EAmountNRef" & vbNewLine & _
                            "		FROM " & lTempTable & " D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument" & vbNewLine & _
                            "		WHERE " & lPayBaseFilter & lDthPeriod & vbNewLine & _
                            "		GROUP BY R.IDWRPerson, YEAR(" & lDtmpPeriod & "), MONTH(" & lDtmpPeriod & ")" & vbNewLine & _
                            "		UNION ALL SELECT R.IDWRPerson, 0 AS YearA, 0 AS MonthA, YEAR(" & lDtmpPeriod & ") AS YearN, MONTH(" & lDtmpPeriod & ") AS MonthN" & vbNewLine & _
                            "			, 0 AS AmountA, 0 AS AmountARef, 0 AS EAmountA, 0 AS EAmountARef" & vbNewLine & _
                            "			, SUM(R.AmountBase) AS AmountN, SUM(R.AmountRef) AS AmountNRef" & vbNewLine & _
                            "			, case when SUM(R.AmountBase)>" & lPayRefAmt & " then SUM(R.AmountBase)-" & lPayRefAmt & " else 0 end AS EAmountN" & vbNewLine & _
                            "			, case when SUM(R.AmountRef)>" & lPayRefRefAmt & " then SUM(R.AmountRef)-" & lPayRefRefAmt & " else 0 end AS EAmountNRef" & vbNewLine & _
                            "		FROM " & lTempTable & " D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument" & vbNewLine & _
                            "		WHERE " & lPayRefFilter & lDthPeriod & vbNewLine & _
                            "		GROUP BY R.IDWRPerson, YEAR(" & lDtmpPeriod & "), MONTH(" & lDtmpPeriod & ")" & vbNewLine & _
                            "			) R ON A.IDWRPerson=R.IDWRPerson AND ((A.YearNum=R.YearA AND A.MonthNum=R.MonthA) OR (A.YearNum=R.YearN AND A.MonthNum=R.MonthN))" & vbNewLine & _
                            "GROUP BY A.IDWRPerson, A.ID" & vbNewLine & _
                            "HAVING NOT (isnull(SUM(R.AmountA),0)=0 AND isnull(SUM(R.AmountN),0)=0)"
                        ' The inner UNION ALL sums, per person and month, base-list amounts into
                        ' the A columns and reference-list amounts into the N columns, each with
                        ' its excess over the threshold. These join to the month grid and are
                        ' summed per auto record. The excess is taken per month: months of 1500
                        ' and 800 against 1000 give AmountA 2300 but ExceededAmountA 500. HAVING
                        ' drops records whose A and N base sums are both zero. SortNo groups rows
                        ' in fives: row numbers 1–5 get 1 and 6–10 get 2.
                        mSAFConnect.ExecuteSQL(lSQLstr, SQLExecuteEnum.SQLExecuteNoRecords)
                        
                        'move row params to current
                        If CBCallBack IsNot Nothing Then
                            ' Rows are already written at this point, so a cancel here keeps them
                            ' for this report.
                            If Not CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing) Then GoTo CancelButton
                        End If
                        ' A failure here ends with False, but the inserted rows stay. The
                        ' education insert that follows does not depend on WPINF14Row: it takes
                        ' every person with WRPersonINFEducation entries paid in the period, sums
                        ' Amount per person, company and description, and numbers the result in
                        ' groups of five.
                        If Not SwitchCurFields(mSAFConnect, "WPINF14Row", pParams, "IDWPINF14=" & .Field("ID")) Then
                            GoTo CleanUp
                        End If
                        
                        'вставляем данные в обучение
                        mSAFConnect.ExecuteSQL("insert into WPINF14Education (IDWPINF14, IDWRPerson, IDGRCompany, Description" & vbNewLine & _
                            "   , Amount, SortNo)" & vbNewLine & _
                            "select " & .Field("ID") & ", P.ID, E.IDGRCompany, E.Description" & vbNewLine & _
                            "   , sum(E.Amount), floor((row_number() over (order by P.ID, E.IDGRCompany, E.Description)-1)/5)+1" & vbNewLine & _
                            "from WRPerson P" & vbNewLine & _
                            "   inner join WRPersonINFEducation E on P.ID=E.IDWRPerson" & vbNewLine & _
                            "where " & lDth14Period & vbNewLine & _
                            "group by P.ID, E.IDGRCompany, E.Description", SQLExecuteEnum.SQLExecuteNoRecords)
                        
                        'заполняем шапку
                        If CBCallBack IsNot Nothing Then
                            ' Last cancel point before the header totals are written.
                            If Not CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing) Then GoTo CancelButton
                        End If
                        ' Sums WRTSD_15 for the begin year across the begin to end months; in this
                        ' branch that is always months 1–12. isnull turns a year without data into
                        ' 0, and only the expense total is rounded to whole units.
                        mSAFConnect.ExecuteSQL("update I" & vbNewLine & _
                            "set c22200_kulud_kokku=round(isnull((select sum(X.c22200_kulud_kokku) from WRTSD_15 X where X.YearNum=" & Year(.Field("BeginDate")) & " and X.MonthNum>=" & Month(.Field("BeginDate")) & " and X.MonthNum<=" & Month(.Field("EndDate")) & "),0),0)" & vbNewLine & _
                            "   , c22210_tootajate_arv=isnull((select sum(X.c22210_tootajate_arv) from WRTSD_15 X where X.YearNum=" & Year(.Field("BeginDate")) & " and X.MonthNum>=" & Month(.Field("BeginDate")) & " and X.MonthNum<=" & Month(.Field("EndDate")) & "),0)" & vbNewLine & _
                            "from WPINF14 I" & vbNewLine & _
                            "where I.ID=" & .Field("ID"), SQLExecuteEnum.SQLExecuteNoRecords)
                    
                    Else
                        ' Any period that does not run from January to December takes this path
                        ' and fills only the loan table. It sums WRINF14Loan amounts with
                        ' PayoutDate in the period per recipient code, name, loan type and
                        ' interest, and numbers the groups in fives, like the other tables.
                        If CBCallBack IsNot Nothing Then
                            If Not CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing) Then GoTo CancelButton
                            If Not CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing) Then GoTo CancelButton
                        End If
                        
                        'заполняем 8 лок
                        mSAFConnect.ExecuteSQL("insert into WPINF14Loan (IDWPINF14, SortNo" & vbNewLine & _
                            "   , c22300_laenu_saaja_regKood, c22310_laenu_saaja_nimi, c22320_laenu_liik, c22330_laenu_summa, c22340_tagastatud_summa, c22350_intress)" & vbNewLine & _
                            "select " & .Field("ID") & ", floor((row_number() over (order by E.c22300_laenu_saaja_regKood, E.c22310_laenu_saaja_nimi, E.c22320_laenu_liik, E.c22350_intress)-1)/5)+1" & vbNewLine & _
                            "   , E.c22300_laenu_saaja_regKood, E.c22310_laenu_saaja_nimi, E.c22320_laenu_liik, sum(E.c22330_laenu_summa), sum(E.c22340_tagastatud_summa), E.c22350_intress" & vbNewLine & _
                            "from WRINF14Loan E" & vbNewLine & _
                            "where " & lDth14Period & vbNewLine & _
                            "group by E.c22300_laenu_saaja_regKood, E.c22310_laenu_saaja_nimi, E.c22320_laenu_liik, E.c22350_intress", SQLExecuteEnum.SQLExecuteNoRecords)
                    End If
                    
                    'возвращаем результат
                    If CBCallBack IsNot Nothing Then
                        ' Final cancel point, after all writes and before the ID is reported back.
                        If Not CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing) Then GoTo CancelButton
                    End If
                    ' The caller gets the report's ID back in the same params object under
                    ' "ReturnID".
                    ParamsValue(pParams, "ReturnID") = .Field("ID")
                End With
                
                ' The changed-object attribute and the True result are set only when every step
                ' above has completed without error or cancel.
                mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttrib_ChangedObject) = "WPINF14Row"
                lResult = True
        End Select
        
' Reached on success and on every failure. Resume Next makes errors while reporting to the
' callback get skipped instead of jumping back into CleanUp.
CleanUp:
        On Error Resume Next
        lWPINF14 = Nothing
        ' Overwrites the False set at the start; it is True only if line-by-line execution reached
        ' the success assignment.
        MakeReport = lResult
        
        If CBCallBack IsNot Nothing Then
            CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgCheckCancel, String.Empty, Nothing)
            If Not lResult Then
                ' Every False result shows the same translated error message, whether the cause
                ' was a missing ID, a missing row, bad dates or a runtime error.
                CBCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageRussian, SAFLanguageEnum.SAFLanguageSystem), SAFMsgBoxStyle.SAFMsgExclamation, String.Empty, String.Empty, 0)
            End If
            CBCallBack.Notify(1001, enuSAFNotifies.SAFMsgClose, String.Empty, Nothing)
        End If
        ' Keeps the normal and error paths from running into the cancel code below.
        Exit Function
        
CancelButton:
        ' Cancel path: the function keeps the False set at the start and ends here without passing
        ' CleanUp, so no error message and no close notification are sent from this method.
        ParamsValue(pParams, "Cancelled") = True
    End Function
    
    ''' <summary>
    ''' Keeps only digits, commas and minus signs so that the list can go straight into an SQL IN
    ''' clause; for example " 12, 15;x" becomes "12,15".
    ''' </summary>
    Private Function SafeIDList(ByVal pIDs As String) As String
        Dim lList As New System.Text.StringBuilder()
        For Each lChar As Char In pIDs
            If "0123456789,-".IndexOf(lChar) >= 0 Then lList.Append(lChar)
        Next
        Return lList.ToString()
    End Function
    
    ''' <summary>
    ''' Reapplies SwitchCurFields to the existing rows of one report without rebuilding them. Errors
    ''' are skipped, and the function's own value is never assigned, so Execute receives Nothing.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
        On Error Resume Next
        
        Dim wID As Integer
        
        ' If the ID is not numeric the assignment fails under Resume Next, wID stays 0, and the
        ' filter becomes IDWPINF14=0.
        wID = ParamsValue(pParams, "ID", "1")
        SwitchCurFields(mSAFConnect, "WPINF14Row", pParams, "IDWPINF14=" & wID)
    End Function
    
    ''' <summary>
    ''' When no params are passed, a new set is created and pID is stored as its ID if nonzero.
    ''' Params that are passed in are used as they are, and pID is then ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        
        ' Option Compare Text makes this match case-insensitive, so "makereport" also reaches
        ' MakeReport.
        Select Case name
            Case "SwitchBaseRefFields"
                ISAFObject_Execute = SwitchBaseRefFields(params)
            Case "MakeReport"
                ISAFObject_Execute = MakeReport(params)
                Exit Function
            Case Else
                ' Any other command goes to the inner object with pID 0, since an ID given through
                ' pID is already in params by this point.
                ISAFObject_Execute = mData.Execute(name, params, 0)
            Exit Function
                
        End Select

    End Function

    ''' <summary>
    ''' Defines the record layout on the inner object; it is called only from the SAFConnect setter,
    ''' right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        
        With mData.Fields
            ' Clearing first means repeated calls rebuild the same list instead of appending
            ' duplicate fields.
            .Clear()
            ' ID
            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataTypeInteger
                ' Auto-increment unique key; MakeReport reads it, and the child tables reference
                ' it through their IDWPINF14 column.
                .Attributes(SAFFieldAttrib_AutoIncrement) = True
                .Attributes(SAFFieldAttrib_Unsigned) = True
                .IndexType = IndexTypeUnique
            End With
            .Add(fld)
            
            ' SYS_FLAGS
            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataTypeBoolean
                .Attributes(SAFFieldAttrib_Unsigned) = True
            End With
            .Add(fld)
            
            'вспомогательные поля
            fld = .newField
            With fld
                ' The agent and contact string fields below all share size 127 and the VisualDirty
                ' and StoreDirtyValue attributes.
                .Name = "AGENT"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Person's Document
            fld = .newField
            With fld
                .Name = "AGENTDOCUMENT"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Person's E-mail
            fld = .newField
            With fld
                .Name = "AGENTE_MAIL"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Person's Identify Code
            fld = .newField
            With fld
                .Name = "AGENTID"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Person's Telephone
            fld = .newField
            With fld
                .Name = "AGENTPHONE"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                ' MakeReport needs this date and ENDDATE to be on or after 1900, and their months
                ' choose between the full-year and loan branches.
                .Name = "BEGINDATE"
                .FType = SAFDataTypeDate
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
 
            fld = .newField
            With fld
                ' Header totals that MakeReport zeroes on every run and refills only for full-year
                ' periods.
                .Name = "C22200_KULUD_KOKKU"
                .FType = SAFDataTypeNumeric
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "C22210_TOOTAJATE_ARV"
                .FType = SAFDataTypeInteger
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
 
            'Person or Company Chief
            fld = .newField
            With fld
                .Name = "CHIEF"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Person or Company  E-mail
            fld = .newField
            With fld
                .Name = "E_MAIL"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "ENDDATE"
                .FType = SAFDataTypeDate
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)

            'Person or Company  Telephone
            fld = .newField
            With fld
                .Name = "PHONE"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)

            'Person or Company CEO
            fld = .newField
            With fld
                .Name = "WORKER"
                .FType = SAFDataTypeString
                .Size = 127
                .Attributes(SAFFieldAttrib_VisualDirty) = True
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Pay Account IDs on debet
            fld = .newField
            With fld
                ' Comma-separated ID lists stored as long text; MakeReport filters them through
                ' SafeIDList before placing them in SQL.
                .Name = "WRPAYACCOUNTAIDS"
                .FType = SAFDataTypeLongText
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Pay Account IDs on credit
            fld = .newField
            With fld
                .Name = "WRPAYACCOUNTNIDS"
                .FType = SAFDataTypeLongText
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Pay Holdback IDs
            fld = .newField
            With fld
                .Name = "WRPAYHOLDBACKAIDS"
                .FType = SAFDataTypeLongText
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Pay Holdback IDs against
            fld = .newField
            With fld
                .Name = "WRPAYHOLDBACKNIDS"
                .FType = SAFDataTypeLongText
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            'Utilisator ID
            fld = .newField
            With fld
                ' Read by the SAFUSER link field below as the key of the user record.
                .Name = "IDSAFUSER"
                .FType = SAFDataTypeInteger
                .Attributes(SAFFieldAttrib_Unsigned) = True
                .Attributes(SAFFieldAttrib_SearchField) = True
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "IDSAFShortCut"
                .FType = SAFDataTypeInteger
                .Attributes(SAFFieldAttrib_Unsigned) = True
                .Attributes(SAFFieldAttrib_SearchField) = True
                .IndexType = IndexTypeDefault
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDSAFForms"
                .FType = SAFDataTypeInteger
                .Attributes(SAFFieldAttrib_Unsigned) = True
                .Attributes(SAFFieldAttrib_SearchField) = True
                .IndexType = IndexTypeDefault
            End With
            .Add(fld)

            ' CurrencyMode
            fld = .newField
            With fld
                .Name = "CurrencyMode"
                .FType = SAFDataTypeString
                .Size = 10
                .Attributes(SAFFieldAttrib_StoreDirtyValue) = True
            End With
            .Add(fld)
            
            ' WPINF14ROW
            fld = .newField
            With fld
                ' Child rows link by IDWPINF14 matching this record's ID, and are read
                ' automatically and included in searches; the same pattern is used for education
                ' and loans.
                .Name = "WPINF14ROW"
                .FType = SAFDataTypeLinkObject
                .LinkObject = "WPINF14ROW"
                .LinkAttributes = SearchInclude + ReadAutomatically
                .LinkQuery = "IDWPINF14=<?>"
                With .LinkProperty
                    .Name = "IDWPINF14"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            
            ' SAFUSER
            fld = .newField
            With fld
                ' Unlike the child tables, the user record is read only on demand, matched on its
                ' ID against IDSAFUSER.
                .Name = "SAFUSER"
                .FType = SAFDataTypeLinkObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = ReadOnDemand
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(fld)
            
            ' WPINF14EDUCATION
            fld = .newField
            With fld
                .Name = "WPINF14EDUCATION"
                .FType = SAFDataTypeLinkObject
                .LinkObject = "WPINF14EDUCATION"
                .LinkAttributes = SearchInclude + ReadAutomatically
                .LinkQuery = "IDWPINF14=<?>"
                With .LinkProperty
                    .Name = "IDWPINF14"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            
            ' WPINF14LOAN
            fld = .newField
            With fld
                .Name = "WPINF14LOAN"
                .FType = SAFDataTypeLinkObject
                .LinkObject = "WPINF14LOAN"
                .LinkAttributes = SearchInclude + ReadAutomatically
                .LinkQuery = "IDWPINF14=<?>"
                With .LinkProperty
                    .Name = "IDWPINF14"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            
        End With
        ' Base query over the whole table; filtering and ordering are applied later through the
        ' Filter and Order properties on mData.
        mData.Query = "SELECT * FROM WPINF14"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WPINF14"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim result As Boolean
        result = mData.AddNew()
        ISAFObject_AddNew = result
    End Function

    ''' <summary>
    ''' CheckIDFields runs on the inner object before each save, and the save result is whatever
    ''' mData.Update returns.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim result As Boolean
        CheckIDFields(mData)
        result = mData.Update()
        ISAFObject_Update = result
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' This and the other cursor members keep no position of their own; they pass straight to
    ''' mData.
    ''' </summary>
    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    ' working with fields
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter so that both ways of assigning a field share the same
    ''' branching.
    ''' </summary>
    Private Sub ISAFObject_let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(value As Object)
            Dim X As Integer
            Dim pObject As ISAFObject
            ' Object values other than strings are assigned by reference to the inner object, even
            ' when the name contains a dot.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then '  access to registers: PBentryDebit.IDPBAccount
                mData.let_Attributes(SAFObjAttrib_IgnoreFieldCheck, True)
                X = InStr(1, pIndex, ".", CompareMethod.Binary)
                pObject = CType(mData.Field(Left(pIndex, X - 1)), ISAFObject)
                pObject.Field(Mid(pIndex, X + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property
    ' working with filters
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(value As String)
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

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                ' Keeps the inner object's error text so that
                ' Attributes(SAFObjAttrib_ErrorDescription) can return it later.
                mErrorDescription = mData.Attributes(SAFObjAttrib_ErrorDescription)
                Exit Property
            End If
            If mData.EOF Then ISAFObject_IsValid = True
        End Get
    End Property
    ' working with current record
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property
    
    Private Sub ISAFObject_let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    
    ''' <summary>
    ''' Answers several attributes itself and forwards the rest to mData. The setter uses the same
    ''' object-versus-scalar split as Field.
    ''' </summary>
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case SAFObjAttrib_ClusterIndex
                    Dim retInd As ISAFParams
                    ' A fresh params object naming ID as both clustered and primary index is built
                    ' on each read.
                    retInd = mSAFConnect.Parent.newISAFParams
                    ParamsValue(retInd, "Clustered") = "ID"
                    ParamsValue(retInd, "Primary") = "ID"
                    Return retInd
                Case SAFObjAttrib_ServiceLinks
                    Dim serviceLinks(,) As Object
                    ' ReDim (2, 2) gives upper bounds of 2, so three rows of table, key column and
                    ' flag, one row for each child table that MakeReport clears.
                    ReDim serviceLinks(2, 2)
                    serviceLinks(0, 0) = "WPINF14Row"
                    serviceLinks(0, 1) = "IDWPINF14"
                    serviceLinks(0, 2) = False
                    serviceLinks(1, 0) = "WPINF14Education"
                    serviceLinks(1, 1) = "IDWPINF14"
                    serviceLinks(1, 2) = False
                    serviceLinks(2, 0) = "WPINF14Loan"
                    serviceLinks(2, 1) = "IDWPINF14"
                    serviceLinks(2, 2) = False
                    Return serviceLinks
                ' Returns the text last stored by IsValid, which is empty until IsValid has
                ' reported a failure.
                Case SAFObjAttrib_ErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                    Exit Property
                Case SAFObjAttrib_Updatable
                    ' Updatable and OLAP are reported as False here no matter what the inner
                    ' object would answer.
                    Return False
                Case SAFObjAttrib_OLAP
                    Return False
                Case SAFObjAttrib_ParentLink
                    Return 3123
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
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
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' The inner object is created only on the first set. Later sets replace mSAFConnect,
            ' which MakeReport uses, but mData keeps the connection it was given when it was
            ' created.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's parent is this wrapper, so it refers back to this class
                ' rather than to mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                
                ' InitFields depends on mData, so it runs here, once, right after the inner object
                ' exists.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only; nothing else in this class reads mParent.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
