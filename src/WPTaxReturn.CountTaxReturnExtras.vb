' Computes the derived figures of one tax return and stores them as a single row in
' WPTaxReturnExtras2. CountTaxReturnExtras reads the return header and turns its person and
' category settings into an extra SQL filter, with ParseIdList checking the id lists. It then
' walks month by month from the start of the period to the return's month, carrying running totals
' and last-month values from one pass to the next. After the loop it works out the remaining lines
' from the last month's data and aggregate queries. Finally it deletes and re-inserts the result
' row. With Option Compare Text, string comparisons such as the "REF" check ignore case.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WPTaxReturn
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Takes the return id from the "ID" parameter, with a default of "1". Any runtime error,
    ''' including a FormatException from ParseIdList, jumps to ErrHandl. That handler also runs
    ''' after a successful finish, and DoneOK tells the two cases apart. The function always returns
    ''' Nothing, so its results exist only in the inserted WPTaxReturnExtras2 row.
    ''' </summary>
    Public Function CountTaxReturnExtras(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)
        On Error GoTo ErrHandl
        Dim mCallBack As Mellaria.SAF.SAFTypeLibNET.ISAFCallback = Nothing
        Dim m1 As Mellaria.SAF.SAFTypeLibNET.ISAFObject = Nothing
        Dim m2 As Mellaria.SAF.SAFTypeLibNET.ISAFObject = Nothing

        Dim X As Decimal
        Dim DateX As Date
        Dim XDateFrom As Date
        Dim XDateTill As Date
        Dim XDateX As Date
        Dim L4R6 As Decimal
        Dim L4R7 As Decimal
        Dim L4R8 As Decimal
        Dim L4R17 As Decimal
        Dim L4R18 As Decimal
        Dim L4R19 As Decimal
        Dim L4R20 As Decimal
        Dim L5R2 As Decimal
        Dim L5R3 As Decimal
        Dim L5R4 As Decimal
        Dim L5R5 As Decimal
        Dim L5R7 As Decimal
        Dim L5R8 As Decimal
        Dim L5R9 As Decimal
        Dim L5R10 As Decimal
        Dim L5R11 As Decimal
        Dim L5R12 As Decimal
        Dim L5R13 As Decimal
        Dim L5R14 As Decimal
        Dim L5R15 As Decimal
        Dim L5R16 As Decimal
        Dim L5R17 As Decimal
        Dim L5R18 As Decimal
        Dim L5R19 As Decimal
        Dim L5R20 As Decimal
        Dim L5R21 As Decimal
        Dim L5R22 As Decimal
        Dim L5R24 As Decimal
        Dim L6T4V6 As Decimal
        Dim L6T5V10 As Decimal
        Dim L6T6V9 As Decimal
        Dim L6T6_1V9 As Decimal
        Dim L6T6_2V11 As Decimal
        Dim L6T7V1 As Decimal
        Dim L6T7V2 As Decimal
        Dim L6T7V3 As Decimal
        Dim L6T7V4 As Decimal
        Dim L6T7V5 As Decimal
        Dim L6R1 As Decimal
        Dim L6R1_4 As Decimal
        Dim L6R1_5 As Decimal
        Dim L6R1_7 As Decimal
        Dim L6R1_7_1 As Decimal
        Dim L6R1_7_2 As Decimal
        Dim L6R1_8 As Decimal
        Dim L6R2 As Decimal
        Dim L6R2_3 As Decimal
        Dim L6R2_4 As Decimal
        Dim L6R2_6 As Decimal
        Dim L6R2_6_1 As Decimal
        Dim L6R2_6_2 As Decimal
        Dim L6R2_7 As Decimal
        Dim L6R3 As Decimal
        Dim L6R3_3 As Decimal
        Dim L6R3_4 As Decimal
        Dim L6R3_6 As Decimal
        Dim L6R3_6_1 As Decimal
        Dim L6R3_6_2 As Decimal
        Dim L6R3_7 As Decimal
        Dim L6R4 As Decimal
        Dim L6R5 As Decimal
        Dim L6R5_1 As Decimal
        Dim L6R5_2 As Decimal
        Dim L6R5_3 As Decimal
        Dim L6R5_4 As Decimal
        Dim L6R7 As Decimal
        Dim L6R8 As Decimal
        Dim L6R9 As Decimal
        Dim L6R10 As Decimal
        Dim L6R10_3 As Decimal
        Dim L6R10_6 As Decimal
        Dim L6R10_7 As Decimal
        Dim L6R19 As Decimal
        Dim L6R19_3 As Decimal
        Dim L6R19_4 As Decimal
        Dim L6R19_5 As Decimal
        Dim L6R19_7 As Decimal
        Dim L6R19_8 As Decimal
        Dim L6R26 As Decimal
        Dim L6R27 As Decimal
        Dim L6R28 As Decimal
        Dim L7R2 As Decimal
        Dim L7R3 As Decimal
        Dim L7R5 As Decimal
        Dim L7R6 As Decimal
        Dim L7R8 As Decimal
        Dim L7R9 As Decimal
        Dim L7R10 As Decimal
        Dim L7R10_1 As Decimal
        Dim L7R11 As Decimal
        Dim L7R11_1 As Decimal
        Dim L7R14 As Decimal
        Dim L7R15 As Decimal
        Dim L8R1 As Decimal
        Dim L8R3 As Decimal
        Dim L8R4 As Decimal

        Dim L7T1T As Decimal
        Dim L7T1K1 As Decimal
        Dim L7T1F1 As Decimal
        Dim L7T1D1 As Decimal
        Dim L7T2V9 As Decimal
        Dim L7T2AV11 As Decimal
        Dim L7T3V9 As Decimal
        Dim L7T4V6 As Decimal

        Dim L8T1V11 As Decimal
        Dim XVASMAKS As Decimal
        Dim XVSMAKS As Decimal
        Dim XVAFMAKS As Decimal
        Dim XVKMAKS As Decimal
        Dim XVTMAKS As Decimal
        Dim XVPMAKS As Decimal
        Dim INF1V5 As Decimal
        Dim INF1V5_1 As Decimal
        Dim IDWPTaxReturn As Integer
        Dim IDWPTaxReturnExtras As Integer
        Dim WhereKom As String
        Dim XDate As Date
        Dim CurDone As Boolean
        Dim RepCurMode As String
        Dim Ref As Boolean
        Dim NumDigits As Boolean
        Dim DoneOK As Boolean

        ' The callback is optional, and every Notify and MsgBox call below is guarded against it
        ' being Nothing.
        If pParams.Exists("CallBack") Then
            mCallBack = SAFServFunctions.ParamsValue(pParams, "CallBack")
        End If

        IDWPTaxReturn = SAFServFunctions.ParamsValue(pParams, "ID", "1")
        WhereKom = ""


        ' The LEFT JOIN matches the extras row by the month and year of the return's DocDate, so
        ' the header row is returned even when no extras row exists for that month.
        m1 = mSAFConnect.Parent.InitObject("SELECT P.DocDate, E.ID, P.WRPersonIDS, P.EREmployeeCatIDs, P.EREmployeeCtgr" & vbCrLf & _
            "FROM WPTaxReturn P LEFT JOIN WPTaxReturnExtras E ON MONTH(P.DocDate)=E.MonthNum AND YEAR(P.DocDate)=E.YearNum" & vbCrLf & _
            "WHERE P.ID=" & IDWPTaxReturn, "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
        ' If the return id matches no row, the code jumps straight to the handler with DoneOK
        ' still False, so the caller sees the report-error message box.
        If m1.EOF Then
            GoTo ErrHandl
        Else
            ' The period runs from the first to the last day of the DocDate month. For example,
            ' DocDate 15 April gives 1 April to 30 April.
            XDateFrom = DateSerial(Year(m1.Field("DocDate")), Month(m1.Field("DocDate")), 1)
            XDateTill = XDateFrom.AddMonths(1).AddDays(-1)
            IDWPTaxReturnExtras = m1.Field("ID")
            ' Each non-empty setting adds one more AND clause to WhereKom. WhereKom is later
            ' appended to the per-person payout query inside the loop, where the alias R refers to
            ' WDocumentRow.
            If Trim(m1.Field("WRPERSONIDS")) <> "" Then
                ' ParseIdList either returns a comma-joined list of integers or throws. So only
                ' parsed numbers reach this IN list, never the raw text.
                WhereKom = " AND R.IDWRPerson IN (" & ParseIdList(Trim(m1.Field("WRPERSONIDS"))) & ")"
            End If
            If Trim(m1.Field("EREmployeeCatIDs")) <> "" Then
                WhereKom = WhereKom & " AND EXISTS (SELECT * FROM WRPerson X INNER JOIN EREmployeeCatRel Y ON X.IDEREmployee=Y.IDEREmployee WHERE X.ID=R.IDWRPerson AND Y.IDEREmployeeCat IN (" & ParseIdList(Trim(m1.Field("EREmployeeCatIDs"))) & "))"
            End If
            If Trim(m1.Field("EREmployeeCtgr")) <> "" Then
                ' Single quotes in the category text are doubled before it is placed inside the
                ' N'...' literal, so the literal cannot be closed early.
                WhereKom = WhereKom & " AND EXISTS (SELECT * FROM (WRPerson X INNER JOIN EREmployeeCatRel Y ON X.IDEREmployee=Y.IDEREmployee) INNER JOIN EREmployeeCat Z ON Z.ID=Y.IDEREmployeeCat WHERE X.ID=R.IDWRPerson AND Z.Category=N'" & Replace(Trim(m1.Field("EREmployeeCtgr")), "'", "''") & "')"
            End If
        End If
        m1 = Nothing

        ' This picks the first month of the loop. Normally that is 1 January of the return's year.
        ' For a January return it is 1 December of the previous year, so the loop still has a
        ' month before the return month. Example: 31 January 2023 starts at 1 December 2022.
        If Month(XDateTill) = 1 Then
            XDate = DateSerial(Year(XDateTill) - 1, 12, 1)
        Else
            XDate = DateSerial(Year(XDateTill), 1, 1)
        End If


        If Not (mCallBack Is Nothing) Then mCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStop, "", Nothing)

        ' Removes any earlier result for this return before the insert at the end, so running the
        ' method again replaces the row instead of adding a second one.
        mSAFConnect.ExecuteSQL("DELETE FROM WPTaxReturnExtras2 WHERE IDWPTaxReturn=" & IDWPTaxReturn, SQLExecuteEnum.SQLExecuteNoLog)

        RepCurMode = ""
        ' "REF" makes every amount column read below use its "Ref"-suffixed variant. Otherwise the
        ' suffix is empty, except in the payout query, which falls back to AccountAmountBase.
        If CStr(SAFServFunctions.ParamsValue(pParams, "RptCurMode")) = "REF" Then
            Ref = True
            RepCurMode = "Ref"
        End If

        NumDigits = CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0
        ' CurDone is True when exactly one of the two flags is set: the currency option is on
        ' without REF, or REF is used without the option. It is passed to every TSDRound call, and
        ' it also sets the number of decimals in the SQL round() calls.
        If (NumDigits And Not Ref) Or (Not NumDigits And Ref) Then
            CurDone = True
        End If
        ' This string goes straight into SQL round() calls as the digit count: "2" when CurDone is
        ' True, "0" otherwise.
        Dim IsDigits As String = If(CurDone, "2", "0")

        XDateX = XDate
        ' The loop runs once per month, from XDate through the return's month, because the first
        ' day of that month is still earlier than XDateTill. Example: for an April return it runs
        ' for January to April, four passes. For a January return it runs for December and then
        ' January.
        Do While XDateX < XDateTill

            ' Releases the previous month's record before the next one is opened. After the loop,
            ' m2 still holds the last month's row, and every post-loop m2.Field read uses that
            ' row.
            If Not (m2 Is Nothing) Then
                m2 = Nothing
            End If

            ' DateX remembers the month being processed and is passed to GetTax. After the loop it
            ' still holds the return's month, so all later GetTax calls use that month's rate.
            DateX = XDateX

            ' The month's extras row is joined to a single row, so a month without one reads as zeros.
            m2 = mSAFConnect.Parent.InitObject("SELECT W.L4R6_1" & RepCurMode & " AS L4R6_1, W.L4R6_2" & RepCurMode & " AS L4R6_2, W.L4R7_1" & RepCurMode & " AS L4R7_1, W.L4R7_2" & RepCurMode & " AS L4R7_2, W.L4R8_1" & RepCurMode & " AS L4R8_1, W.L4R8_2" & RepCurMode & " AS L4R8_2, W.L4R1" & RepCurMode & " AS L4R1, W.L4R2" & RepCurMode & " AS L4R2, W.L4R3" & RepCurMode & " AS L4R3, W.L4R4" & RepCurMode & " AS L4R4, W.L4R5" & RepCurMode & " AS L4R5, W.L4R9" & RepCurMode & " AS L4R9, W.L4R10" & RepCurMode & " AS L4R10, W.L4R11" & RepCurMode & " AS L4R11, W.L4R12" & RepCurMode & " AS L4R12, W.L4R13" & RepCurMode & " AS L4R13, W.L4R14" & RepCurMode & " AS L4R14, W.L4R15" & RepCurMode & " AS L4R15, W.L4R16" & RepCurMode & " AS L4R16" & vbCrLf & _
            vbTab & ", W.L5R1" & RepCurMode & " AS L5R1, W.L5R3" & RepCurMode & " AS L5R3, W.L5R6" & RepCurMode & " AS L5R6, W.L5R13" & RepCurMode & " AS L5R13, W.L5R23" & RepCurMode & " AS L5R23" & vbCrLf & _
            vbTab & ", W.L6R1_1" & RepCurMode & " AS L6R1_1, W.L6R1_2" & RepCurMode & " AS L6R1_2, W.L6R1_3" & RepCurMode & " AS L6R1_3, W.L6R1_6" & RepCurMode & " AS L6R1_6, W.L6R2_1" & RepCurMode & " AS L6R2_1, W.L6R2_2" & RepCurMode & " AS L6R2_2, W.L6R2_5" & RepCurMode & " AS L6R2_5, W.L6R3_1" & RepCurMode & " AS L6R3_1, W.L6R3_2" & RepCurMode & " AS L6R3_2, W.L6R3_5" & RepCurMode & " AS L6R3_5, W.L6R6" & RepCurMode & " AS L6R6, W.L6R10_1" & RepCurMode & " AS L6R10_1, W.L6R10_2" & RepCurMode & " AS L6R10_2, W.L6R10_4" & RepCurMode & " AS L6R10_4, W.L6R10_5" & RepCurMode & " AS L6R10_5, W.L6R11" & RepCurMode & " AS L6R11, W.L6R12" & RepCurMode & " AS L6R12, W.L6R13" & RepCurMode & " AS L6R13, W.L6R14" & RepCurMode & " AS L6R14, W.L6R15" & RepCurMode & " AS L6R15, W.L6R16" & RepCurMode & " AS L6R16, W.L6R17" & RepCurMode & " AS L6R17, W.L6R18" & RepCurMode & " AS L6R18, W.L6R19_1" & RepCurMode & " AS L6R19_1, W.L6R19_2" & RepCurMode & " AS L6R19_2, W.L6R19_6" & RepCurMode & " AS L6R19_6, W.L6R20" & RepCurMode & " AS L6R20, W.L6R21" & RepCurMode & " AS L6R21, W.L6R22" & RepCurMode & " AS L6R22, W.L6R23" & RepCurMode & " AS L6R23, W.L6R24" & RepCurMode & " AS L6R24, W.L6R25" & RepCurMode & " AS L6R25" & vbCrLf & _
            vbTab & ", W.L7R1" & RepCurMode & " AS L7R1, W.L7R4" & RepCurMode & " AS L7R4, W.L7R7" & RepCurMode & " AS L7R7, W.L7R12" & RepCurMode & " AS L7R12, W.L7R13" & RepCurMode & " AS L7R13" & vbCrLf & _
            vbTab & ", W.L8R2" & RepCurMode & " AS L8R2" & vbCrLf & _
            "FROM (SELECT 1 AS One) O LEFT JOIN WPTaxReturnExtras W" & vbCrLf & _
            "ON W.YearNum=" & Year(XDateX) & " AND W.MonthNum=" & Month(XDateX), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
            ' When this zeroing runs, L4R6 to L4R8 and L4R17 to L4R19 are reassigned from m2
            ' further down anyway. L4R20 is not part of this list.
            If m2.EOF Then
                L4R6 = 0 : L4R7 = 0 : L4R8 = 0 : L4R17 = 0 : L4R18 = 0 : L4R19 = 0
            End If

            ' XVASMAKS for the month is built in two steps. First it sums, per person, the row
            ' amounts of payouts dated in this month whose holdback type is 'O', and rounds each
            ' person's total to IsDigits decimals. Then it adds up those rounded totals. WhereKom
            ' narrows the persons to the return's filters.
            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(round(X.XVASMAKS," & IsDigits & ")) AS XVASMAKS" & vbCrLf & _
                "FROM (SELECT R.IDWRPerson, SUM(R.AccountAmount" & If(RepCurMode = "", "Base", RepCurMode) & ") AS XVASMAKS" & vbCrLf & _
                vbTab & vbTab & "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbCrLf & _
                vbTab & vbTab & vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf & _
                vbTab & vbTab & "WHERE PH.Type=N'O' AND Year(A.DocDate)=" & Year(XDateX) & " AND month(A.DocDate)=" & Month(XDateX) & WhereKom & vbCrLf & _
                vbTab & vbTab & "GROUP BY R.IDWRPerson) X", "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
            If Not m1.EOF Then
                XVASMAKS = SAFServFunctions.TSDRound(CurDone, m1.Field("XVASMAKS"), 0)
            End If
            m1 = Nothing

            ' Each of these three lines takes the difference of the paired columns and clamps it
            ' at zero. L4R8 subtracts in the opposite order (_2 minus _1), so a surplus on the
            ' other side counts there.
            L4R6 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L4R6_1")) - CDec(m2.Field("L4R6_2")), 0)), 0)
            L4R7 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L4R7_1")) - CDec(m2.Field("L4R7_2")), 0)), 0)
            L4R8 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L4R8_2")) - CDec(m2.Field("L4R8_1")), 0)), 0)
            ' L4R17 sums the stored L4R1 to L4R5 and L4R9 to L4R16 columns together with the three
            ' clamped differences just computed.
            L4R17 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L4R1")) + CDec(m2.Field("L4R2")) + CDec(m2.Field("L4R3")) + CDec(m2.Field("L4R4")) + CDec(m2.Field("L4R5")) + L4R6 + L4R7 + L4R8 + CDec(m2.Field("L4R9")) + CDec(m2.Field("L4R10")) + CDec(m2.Field("L4R11")) + CDec(m2.Field("L4R12")) + CDec(m2.Field("L4R13")) + CDec(m2.Field("L4R14")) + CDec(m2.Field("L4R15")) + CDec(m2.Field("L4R16")), 0)

            ' Grosses up by tax/(100 − tax) using the month's rate from GetTax. For example, if
            ' GetTax returned 20, then 1000 × 20/80 gives 250, and L4R19 below becomes 1250.
            L4R18 = SAFServFunctions.TSDRound(CurDone, CDbl(L4R17) * GetTax(DateX) / (100 - GetTax(DateX)), 0)
            L4R19 = SAFServFunctions.TSDRound(CurDone, L4R17 + L4R18, 0)
            ' This holds for every month of the return's year. It fails only for the December pass
            ' of a January return (12 is not ≤ 1), so the previous year's December adds nothing to
            ' the running totals.
            If Month(XDateX) <= Month(XDateTill) Then
                ' L5R3, L5R4, L5R13 and L5R14 are running totals across the passes. The lines
                ' derived from them are recomputed from the totals each month.
                L5R3 = L5R3 + CDec(SAFServFunctions.TSDRound(CurDone, m2.Field("L5R3"), 0))
                L5R4 = L5R4 + CDec(SAFServFunctions.TSDRound(CurDone, XVASMAKS, 0))
                ' Example: L5R4 = 20000 gives L5R5 = 600. When the month's L5R6 is 0, L5R8 =
                ' max(L5R3 − 600, 0). When L5R6 is non-zero, L5R8 uses 10% of L5R6 (L5R7) instead.
                L5R5 = If(L5R4 <> 0, CDec(SAFServFunctions.TSDRound(CurDone, L5R4 * 3 / 100, 0)), 0)
                L5R7 = SAFServFunctions.TSDRound(CurDone, CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R6")), 0)) * 10 / 100, 0)
                L5R8 = If(CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R6")), 0)) <> 0, CDec(SAFServFunctions.Max(L5R3 - L5R7, 0)), CDec(SAFServFunctions.Max(L5R3 - L5R5, 0)))
                L5R9 = SAFServFunctions.TSDRound(CurDone, CDbl(L5R8) * GetTax(DateX) / (100 - GetTax(DateX)), 0)
                L5R13 = L5R13 + CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R13")), 0))
                L5R14 = L5R14 + CDec(SAFServFunctions.TSDRound(CurDone, XVASMAKS, 0))
                L5R15 = If(L5R14 <> 0, CDec(SAFServFunctions.TSDRound(CurDone, L5R14 * 2 / 100, 0)), 0)
                ' The allowance grows by 500 for each month number plus 2% of the running L5R14.
                ' Example: in April with L5R14 = 10000, L5R16 = 4 × 500 + 200 = 2200.
                L5R16 = SAFServFunctions.TSDRound(CurDone, Month(XDateX) * 500 + L5R15, 0)
                L5R17 = SAFServFunctions.Max(L5R13 - L5R16, 0)
                L5R18 = SAFServFunctions.TSDRound(CurDone, CDbl(L5R17) * GetTax(DateX) / (100 - GetTax(DateX)), 0)
            End If

            ' The gross-up factor is computed in VB and embedded as a numeric literal through
            ' SQLDouble. Each row's product is rounded to IsDigits decimals before summing. Only
            ' rows whose V4 date falls in the month being processed are included.
            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(round((V5" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & ")," & IsDigits & ")) AS L6T4V6" & vbCrLf & _
            "FROM WPTaxReturnL6T4" & vbCrLf & _
            "WHERE YEAR(V4)=" & Year(XDateX) & " AND MONTH(V4)=" & Month(XDateX), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
            If Not m1.EOF Then
                L6T4V6 = m1.Field("L6T4V6")
            End If

            m1 = Nothing

            ' For each row, the smaller of the grossed-up V6 and the cap V7+V9 is taken and
            ' rounded, and the rows are then summed. So the cap applies row by row, not to the
            ' monthly total.
            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(case when (V6" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & ")<(V7" & RepCurMode & "+V9" & RepCurMode & ") then round(V6" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & "," & IsDigits & ") else round(V7" & RepCurMode & "+V9" & RepCurMode & "," & IsDigits & ") end) AS L6T5V10" & vbCrLf & _
            "FROM WPTaxReturnL6T5" & vbCrLf & _
            "WHERE YEAR(V5)=" & Year(XDateX) & " AND MONTH(V5)=" & Month(XDateX), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
            If Not m1.EOF Then
                L6T5V10 = m1.Field("L6T5V10")
            End If
            m1 = Nothing


            ' Uses V6 as the base, or V7 when V6 is 0. The grossed-up base is capped per row by
            ' V8.
            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(case when (case when V6" & RepCurMode & "=0 then V7" & RepCurMode & " else V6" & RepCurMode & " end*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & ")<V8" & RepCurMode & " then round((case when V6" & RepCurMode & "=0 then V7" & RepCurMode & " else V6" & RepCurMode & " end*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & "), " & IsDigits & ") else round(V8" & RepCurMode & "," & IsDigits & ") end) AS L6T6V9" & vbCrLf & _
            "FROM WPTaxReturnL6T6" & vbCrLf & _
            "WHERE YEAR(V5)=" & Year(XDateX) & " AND MONTH(V5)=" & Month(XDateX), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
            If Not m1.EOF Then
                L6T6V9 = m1.Field("L6T6V9")
            End If
            m1 = Nothing

            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(case when (V7" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & ")<V8" & RepCurMode & " then round((V7" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & ")," & IsDigits & ") else round(V8" & RepCurMode & "," & IsDigits & ") end) AS L6T6_1V9" & vbCrLf & _
            "FROM WPTaxReturnL6T6_1" & vbCrLf & _
            "WHERE YEAR(V6)=" & Year(XDateX) & " AND MONTH(V6)=" & Month(XDateX), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
            If Not m1.EOF Then
                L6T6_1V9 = m1.Field("L6T6_1V9")
            End If
            m1 = Nothing


            ' Unlike the other monthly tables, this one applies tax/100 rather than tax/(100 −
            ' tax). Each row is capped by V10.
            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(case when (V8" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / 100) & ")<V10" & RepCurMode & " then round((V8" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / 100) & ")," & IsDigits & ") else round(V10" & RepCurMode & "," & IsDigits & ") end) AS L6T6_2V11" & vbCrLf & _
            "FROM WPTaxReturnL6T6_2" & vbCrLf & _
            "WHERE YEAR(V7)=" & Year(XDateX) & " AND MONTH(V7)=" & Month(XDateX), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
            If Not m1.EOF Then
                L6T6_2V11 = m1.Field("L6T6_2V11")
            End If
            m1 = Nothing

            L6T4V6 = SAFServFunctions.TSDRound(CurDone, L6T4V6, 0)
            L6R1_4 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R1_2")) - CDec(m2.Field("L6R1_3")) - CDec(m2.Field("L6R1_1")), 0)
            If L6R1_4 > 0 Then
                L6R1 = L6R1_4
            Else
                ' L6R1_5, L6R1_7, L6R1_7_1, L6R1_7_2 and L6R1_8 are assigned only in this branch.
                ' A later month with a positive L6R1_4 leaves them as an earlier month set them,
                ' and those values are what gets inserted.
                L6R1_5 = L6R1_4
                L6R1_7_1 = If(CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R1_6")), 0)) <= -L6R1_5, -CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R1_6")), 0)), 0)
                L6R1_7_2 = If(CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R1_6")), 0)) > -L6R1_5, L6R1_5, 0)
                L6R1_7 = SAFServFunctions.Min(L6R1_7_1, L6R1_7_2)
                L6R1 = -L6R1_7
                L6R1_8 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R1_6")), 0)) + L6R1, 0)
            End If
            L6R2_3 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R2_1")) - CDec(m2.Field("L6R2_2")), 0)
            If L6R2_3 > 0 Then
                L6R2 = L6R2_3
            Else
                L6R2_4 = L6R2_3
                L6R2_6_1 = If(CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R2_5")), 0)) <= -L6R2_4, -CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R2_5")), 0)), 0)
                L6R2_6_2 = If(CDbl(SAFServFunctions.TSDRound(CurDone, m2.Field("L6R2_5"), 0)) > -L6R2_4, L6R2_4, 0)
                L6R2_6 = SAFServFunctions.Min(L6R2_6_1, L6R2_6_2)
                L6R2 = -L6R2_6
                L6R2_7 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, m2.Field("L6R2_5"), 0)) + L6R2, 0)
            End If
            L6R3_3 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R3_1")) - CDec(m2.Field("L6R3_2")), 0)
            If L6R3_3 > 0 Then
                L6R3 = L6R3_3
            Else
                L6R3_4 = L6R3_3
                L6R3_6_1 = If(CDbl(SAFServFunctions.TSDRound(CurDone, m2.Field("L6R3_5"), 0)) <= -L6R3_4, -CDec(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R3_5")), 0)), 0)
                L6R3_6_2 = If(CDbl(SAFServFunctions.TSDRound(CurDone, m2.Field("L6R3_5"), 0)) > -L6R3_4, L6R3_4, 0)
                L6R3_6 = SAFServFunctions.Min(L6R3_6_1, L6R3_6_2)
                L6R3 = -L6R3_6
                L6R3_7 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, m2.Field("L6R3_5"), 0)) + L6R3, 0)
            End If
            ' The three lines are summed, grossed up, and clamped at zero. L6T7V3 below takes the
            ' negative part of the same grossed-up sum.
            L6R4 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDbl(L6R1 + L6R2 + L6R3) * GetTax(DateX) / (100 - GetTax(DateX)), 0)), 0)
            L6R5 = L6T4V6
            L6R5_1 = L6T5V10
            L6R5_2 = L6T6V9
            L6R5_3 = L6T6_1V9
            L6R5_4 = L6T6_2V11
            ' L6R7 and L6R8 split one rounded balance into its negative and positive parts, so at
            ' most one of them is non-zero. Example: a balance of −150 gives L6R7 = 150 and L6R8 =
            ' 0.
            L6R7 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(CurDone, L6R4 - L6R5 - L6R5_1 - L6R5_2 - L6R5_3 - L6R5_4 - CDec(m2.Field("L6R6")), 0)), 0))
            ' This runs before L6R8 is recomputed, so L6T7V2 receives the previous month's L6R8 (0
            ' on the first pass). Likewise, L6T7V1 receives the previous month's L6T7V5.
            L6T7V2 = L6R8
            L6R8 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L6R4 - L6R5 - L6R5_1 - L6R5_2 - L6R5_3 - L6R5_4 - CDec(m2.Field("L6R6")), 0)), 0)
            L6T7V1 = L6T7V5
            L6T7V3 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(CurDone, CDbl(L6R1 + L6R2 + L6R3) * GetTax(DateX) / (100 - GetTax(DateX)), 0)), 0))
            ' Example: V1 = 0, V2 = 100, V3 = 40 give V4 = 40 and V5 = 60, which moves into the
            ' next month's V1. With V3 = 150, V4 = 100 differs from V3, so V5 becomes 0.
            L6T7V4 = SAFServFunctions.Min(L6T7V1 + L6T7V2, L6T7V3)
            L6T7V5 = If(L6T7V4 = L6T7V3, L6T7V1 + L6T7V2 - L6T7V3, 0)
            XDateX = DateAdd(DateInterval.Month, 1, XDateX)
            ' The date is advanced first, so this test is true on the pass before the return's
            ' month. The three values saved here come from that second-to-last pass. They are
            ' later compared against the final pass (L5R10, L5R19) or halved (L6R19_3).
            If Month(XDateX) = Month(XDateTill) And Year(XDateX) = Year(XDateTill) Then
                L5R10 = L5R9
                L5R19 = L5R18
                L6R19_3 = CDec(SAFServFunctions.TSDRound(CurDone, XVASMAKS, 0)) + L4R19
            End If

        Loop

        ' From here on, the lines are computed once, using the last month's row in m2 and the
        ' return's month XDateTill.
        If Not (mCallBack Is Nothing) Then mCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStop, "", Nothing)
        ' Takes 33% of the last month's L4R19. For example, 1000 gives 330.
        L4R20 = SAFServFunctions.TSDRound(CurDone, L4R19 * 33 / 100, 0)
        If Not m2.EOF Then
            L5R2 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R1")) * GetTax(DateX) / (100 - GetTax(DateX)), 0)
        End If

        ' L5R11 and L5R12 split the change in L5R9 from the previous pass to the last pass into
        ' positive and negative parts. They are computed only when the running L5R3 is non-zero
        ' and stay 0 otherwise.
        If L5R3 <> 0 Then
            L5R11 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L5R9 - L5R10, 0)), 0)
            L5R12 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L5R10 - L5R9, 0)), 0)
        End If

        L5R20 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L5R18 - L5R19, 0)), 0)
        If L5R13 <> 0 Then
            L5R21 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L5R19 - L5R18, 0)), 0)
        End If
        ' The net result adds the last month's grossed-up L5R1 and the positive changes, then
        ' subtracts the negative changes.
        L5R22 = SAFServFunctions.TSDRound(CurDone, L5R2 + L5R11 + L5R20 - L5R12 - L5R21, 0)
        If Not m2.EOF Then
            L5R24 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R23")) * GetTax(DateX) / (100 - GetTax(DateX)), 0)
            ' When the net result and the last month's L5R1, L5R3 and L5R13 are all zero, every L5
            ' line except L5R2 and L5R24 is cleared.
            If L5R22 = 0 And CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R1")), 0)) = 0 And CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R3")), 0)) = 0 And CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R13")), 0)) = 0 Then
                L5R3 = 0
                L5R4 = 0
                L5R5 = 0
                L5R7 = 0
                L5R8 = 0
                L5R9 = 0
                L5R10 = 0
                L5R11 = 0
                L5R12 = 0
                L5R13 = 0
                L5R14 = 0
                L5R15 = 0
                L5R16 = 0
                L5R17 = 0
                L5R18 = 0
                L5R19 = 0
                L5R20 = 0
                L5R21 = 0
                L5R22 = 0
            Else
                ' Otherwise the two groups are cleared separately: L5R3–L5R10 when they produced
                ' no change and the month's L5R3 is zero, and L5R13–L5R19 under the matching test
                ' further down.
                If L5R11 = 0 And L5R12 = 0 And CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R3")), 0)) = 0 Then
                    L5R3 = 0
                    L5R4 = 0
                    L5R5 = 0
                    L5R7 = 0
                    L5R8 = 0
                    L5R9 = 0
                    L5R10 = 0
                Else
                    ' Only one of the two deduction paths is kept. L5R4 and L5R5 are kept when the
                    ' month's L5R6 is zero, and L5R7 is kept when L5R6 is non-zero, matching the
                    ' branch chosen for L5R8 in the loop.
                    L5R4 = If(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R6")), 0)) = 0, L5R4, 0)
                    L5R5 = If(L5R4 <> 0, L5R5, 0)
                    L5R7 = If(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R6")), 0)) <> 0, L5R7, 0)


                End If

                If L5R20 = 0 And L5R21 = 0 And CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L5R13")), 0)) = 0 Then
                    L5R13 = 0
                    L5R14 = 0
                    L5R15 = 0
                    L5R16 = 0
                    L5R17 = 0
                    L5R18 = 0
                    L5R19 = 0

                End If

            End If
        Else
            L5R3 = 0
            L5R4 = 0
            L5R5 = 0
            L5R7 = 0
            L5R8 = 0
            L5R9 = 0
            L5R10 = 0
            L5R11 = 0
            L5R12 = 0
            L5R13 = 0
            L5R14 = 0
            L5R15 = 0
            L5R16 = 0
            L5R17 = 0
            L5R18 = 0
            L5R19 = 0
            L5R20 = 0
            L5R21 = 0
            L5R22 = 0
        End If
        ' L6R9 takes the last month's L6T7V4, the amount offset in the final pass.
        L6R9 = L6T7V4
        If Not m2.EOF Then
            L6R10_3 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R10_2")) - CDec(m2.Field("L6R10_1")), 0)), 0)
            L6R10_6 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R10_4")) - CDec(m2.Field("L6R10_5")), 0)), 0)
            L6R10_7 = SAFServFunctions.TSDRound(CurDone, L6R10_3 + L6R10_6, 0)
            L6R10 = L6R10_7
            ' A positive net L6R19 is reduced by half of the value saved on the second-to-last
            ' pass. Otherwise that saved value is cleared to 0 before insertion. Example: a net of
            ' 1000 and L6R19_3 = 800 give L6R19_4 = 400 and L6R19 = 600.
            If CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R19_1")) - CDec(m2.Field("L6R19_2")), 0)) > 0 Then
                L6R19_4 = SAFServFunctions.TSDRound(CurDone, L6R19_3 * 50 / 100, 0)
                L6R19_5 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R19_1")) - CDec(m2.Field("L6R19_2")) - L6R19_4, 0)), 0)
                L6R19 = L6R19_5
            Else
                L6R19_3 = 0
            End If
            ' A negative net is absorbed by L6R19_6 up to its size. Example: a net of −300 and
            ' L6R19_6 = 500 give L6R19_7 = −300 and L6R19_8 = 200. When the net is exactly zero,
            ' L6R19 keeps its initial 0.
            If CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R19_1")) - CDec(m2.Field("L6R19_2")), 0)) < 0 Then

                If CDbl(SAFServFunctions.TSDRound(CurDone, m2.Field("L6R19_6"), 0)) >= CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R19_2")) - CDec(m2.Field("L6R19_1")), 0)) Then
                    L6R19_7 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R19_1")) - CDec(m2.Field("L6R19_2")), 0)
                Else
                    L6R19_7 = CDec(-CDbl(SAFServFunctions.TSDRound(CurDone, m2.Field("L6R19_6"), 0)))
                End If
                L6R19 = L6R19_7
                L6R19_8 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L6R19_6")) + L6R19, 0)), 0)
            End If
            L6R26 = SAFServFunctions.TSDRound(CurDone, L6R10 + CDec(m2.Field("L6R11")) + CDec(m2.Field("L6R12")) + CDec(m2.Field("L6R13")) + CDec(m2.Field("L6R14")) + CDec(m2.Field("L6R15")) + CDec(m2.Field("L6R16")) + CDec(m2.Field("L6R17")) + CDec(m2.Field("L6R18")) + L6R19 + CDec(m2.Field("L6R20")) + CDec(m2.Field("L6R21")) + CDec(m2.Field("L6R22")) + CDec(m2.Field("L6R23")) + CDec(m2.Field("L6R24")) - CDec(m2.Field("L6R25")), 0)

        Else
            L6R19_3 = 0
        End If

        ' L6R27 and L6R28 are the positive and negative parts of the same balance: the grossed-up
        ' L6R26, plus L6R8, minus L6R9.
        L6R27 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, CDbl(L6R26) * GetTax(DateX) / (100 - GetTax(DateX)) + L6R8 - L6R9, 0)), 0)
        L6R28 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(CurDone, CDbl(L6R26) * GetTax(DateX) / (100 - GetTax(DateX)) + L6R8 - L6R9, 0)), 0))

        ' This query has no WHERE clause, so it sums the whole WPTaxReturnL7T1 table.
        m1 = mSAFConnect.Parent.InitObject("SELECT SUM(IncomeTax" & RepCurMode & ") AS L7T1T, SUM(NetProfit" & RepCurMode & ") AS L7T1K1, SUM(FundEmission" & RepCurMode & ") AS L7T1F1, SUM(Dividend" & RepCurMode & ") AS L7T1D1" & vbCrLf & _
                "FROM WPTaxReturnL7T1", "", "", "", SAFRecordSetType.SAFStaticRecordSet)
        If Not m1.EOF Then
            L7T1T = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T1T"), 0)
            L7T1K1 = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T1K1"), 0)
            L7T1F1 = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T1F1"), 0)
            L7T1D1 = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T1D1"), 0)
        End If
        m1 = Nothing
        ' The ratio is computed only when profit and profit minus fund emission are positive and
        ' the tax is non-zero, which keeps the divisor above zero. It is rounded to 3 decimals.
        ' Example: T = 150, K1 = 1000, F1 = 250 give 150 / 750 = 0.2. X is stored in the L7K
        ' column.
        If L7T1K1 <= 0 Or L7T1K1 - L7T1F1 <= 0 Or L7T1T = 0 Then
            X = 0
        Else
            X = SAFServFunctions.TSDRound(CurDone, L7T1T / (L7T1K1 - L7T1F1), 3)
        End If
        ' Here the cap is applied to the monthly totals. The sum of the rounded gross-ups is
        ' compared with the sum of the rounded V8 values, and the smaller total wins, unlike the
        ' per-row caps used in the loop.
        m1 = mSAFConnect.Parent.InitObject("SELECT case when SUM(round(V7" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & "," & IsDigits & "))<SUM(round(V8" & RepCurMode & "," & IsDigits & ")) then SUM(round(V7" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & "," & IsDigits & ")) else SUM(round(V8" & RepCurMode & ", " & IsDigits & ")) end AS L7T2V9" & vbCrLf & _
            "FROM WPTaxReturnL7T2" & vbCrLf & _
            "WHERE YEAR(V6)=" & Year(XDateTill) & " AND MONTH(V6)=" & Month(XDateTill), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
        If Not m1.EOF Then
            L7T2V9 = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T2V9"), 0)
        End If
        m1 = Nothing


        m1 = mSAFConnect.Parent.InitObject("SELECT case when SUM(round(V7" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & "," & IsDigits & "))<SUM(round(V8" & RepCurMode & "+V10" & RepCurMode & "," & IsDigits & ")) then SUM(round(V7" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & "," & IsDigits & ")) else SUM(round(V8" & RepCurMode & "+V10" & RepCurMode & "," & IsDigits & ")) end AS L7T2AV11" & vbCrLf & _
        "FROM WPTaxReturnL7T2A" & vbCrLf & _
        "WHERE YEAR(V6)=" & Year(XDateTill) & " AND MONTH(V6)=" & Month(XDateTill), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
        If Not m1.EOF Then
            L7T2AV11 = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T2AV11"), 0)
        End If
        m1 = Nothing

        ' L7T2AV11 was already rounded when it was read, and it is rounded again here the same
        ' way.
        L7T2AV11 = SAFServFunctions.TSDRound(CurDone, L7T2AV11, 0)

        m1 = mSAFConnect.Parent.InitObject("SELECT SUM(round(V5" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & "," & IsDigits & ")) AS L7T4V6" & vbCrLf & _
                "FROM WPTaxReturnL7T4" & vbCrLf & _
                "WHERE YEAR(V4)=" & Year(XDateTill) & " AND MONTH(V4)=" & Month(XDateTill), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
        If Not m1.EOF Then
            L7T4V6 = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T4V6"), 0)
        End If
        m1 = Nothing

        m1 = mSAFConnect.Parent.InitObject("SELECT SUM(case when ((V6" & RepCurMode & "+V7" & RepCurMode & ")*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & ")<V8" & RepCurMode & " then round(((V6" & RepCurMode & "+V7" & RepCurMode & ")*" & SAFServFunctions.SQLDouble(GetTax(DateX) / (100 - GetTax(DateX))) & ")," & IsDigits & ") else round(V8" & RepCurMode & "," & IsDigits & ") end) AS L7T3V9" & vbCrLf & _
        "FROM WPTaxReturnL7T3" & vbCrLf & _
        "WHERE YEAR(V5)=" & Year(XDateTill) & " AND MONTH(V5)=" & Month(XDateTill), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
        If Not m1.EOF Then
            L7T3V9 = SAFServFunctions.TSDRound(CurDone, m1.Field("L7T3V9"), 0)
        End If
        m1 = Nothing


        If Not m2.EOF Then
            L7R2 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L7R1")) * GetTax(DateX) / (100 - GetTax(DateX)), 0)
            ' The credit is limited both by the ratio X applied to L7R1 and by the grossed-up
            ' L7R2. Example: L7R1 = 1000, X = 0.2 and a rate of 20 give L7R2 = 250 and L7R3 = 200.
            L7R3 = SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(CurDone, X * CDec(m2.Field("L7R1")), 0)), L7R2)
            L7R5 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(CurDone, L7R2 - L7R3 - CDec(m2.Field("L7R4")), 0)), 0))
            L7R6 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L7R2 - L7R3 - CDec(m2.Field("L7R4")), 0)), 0)
            L7R8 = SAFServFunctions.TSDRound(CurDone, CDec(m2.Field("L7R7")) * GetTax(DateX) / (100 - GetTax(DateX)), 0)
        End If

        L7R9 = L7R6 + L7R8
        L7R10 = L7T2V9
        L7R10_1 = L7T2AV11
        L7R11 = L7T4V6
        L7R11_1 = L7T3V9

        If Not m2.EOF Then
            L7R14 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(CurDone, L7R9 - L7R10 - L7R10_1 - L7R11 - L7R11_1 - CDec(m2.Field("L7R12")) - CDec(m2.Field("L7R13")), 0)), 0))
            L7R15 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L7R9 - L7R10 - L7R10_1 - L7R11 - L7R11_1 - CDec(m2.Field("L7R12")) - CDec(m2.Field("L7R13")), 0)), 0)
        End If
        ' The rate is used as tax/100 here, not as a gross-up, and each row is capped by V10.
        m1 = mSAFConnect.Parent.InitObject("SELECT SUM(case when (V8" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX)) & "/100)<V10" & RepCurMode & " then round(V8" & RepCurMode & "*" & SAFServFunctions.SQLDouble(GetTax(DateX)) & "/100," & IsDigits & ") else round(V10" & RepCurMode & "," & IsDigits & ") end) AS L8T1V11" & vbCrLf & _
            "FROM WPTaxReturnL8T1" & vbCrLf & _
            "WHERE YEAR(V7)=" & Year(XDateTill) & " AND MONTH(V7)=" & Month(XDateTill), "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
        If Not m1.EOF Then
            L8T1V11 = m1.Field("L8T1V11")
        End If
        m1 = Nothing
        L8T1V11 = SAFServFunctions.TSDRound(CurDone, L8T1V11, 0)
        L8R1 = L8T1V11

        If Not m2.EOF Then
            L8R3 = SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(CurDone, L8R1 + CDec(m2.Field("L8R2")), 0)), L7R15)
            L8R4 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(CurDone, L8R1 + CDec(m2.Field("L8R2")) - L8R3, 0)), 0)
        End If

        ' isnull turns empty sums into 0, so a return with no rows yields zeros. XVTMAKS also adds
        ' V8 from WPTaxReturnL3 for the return's month and year.
        m1 = mSAFConnect.Parent.InitObject("SELECT round(isnull(SUM(L1V4+L2V7),0)," & IsDigits & ") AS XVSMAKS" & vbCrLf & _
        vbTab & ", round(isnull(SUM(L1V9+L2V14),0)," & IsDigits & ") AS XVAFMAKS" & vbCrLf & _
        vbTab & ", round(isnull(SUM(L1V8+L2V13),0)," & IsDigits & ") AS XVKMAKS" & vbCrLf & _
        vbTab & ", round(isnull(SUM(L1V6+L2V10),0)+" & vbCrLf & _
        vbTab & vbTab & "isnull((SELECT SUM(V8" & RepCurMode & ") FROM WPTaxReturnL3 WHERE YearNum=" & Year(XDateTill) & " AND MonthNum=" & Month(XDateTill) & "),0)," & IsDigits & ") AS XVTMAKS" & vbCrLf & _
        vbTab & ", round(isnull(SUM(L1V10),0)," & IsDigits & ") AS XVPMAKS" & vbCrLf & _
        "FROM WPTaxReturnRow" & vbCrLf & _
        "WHERE IDWPTaxReturn=" & IDWPTaxReturn, "", "", "", SAFRecordSetType.SAFFastForwardRecordSet)
        If Not m1.EOF Then
            XVSMAKS = SAFServFunctions.TSDRound(CurDone, m1.Field("XVSMAKS"), 0)
            XVAFMAKS = SAFServFunctions.TSDRound(CurDone, m1.Field("XVAFMAKS"), 0)
            XVKMAKS = SAFServFunctions.TSDRound(CurDone, m1.Field("XVKMAKS"), 0)
            XVTMAKS = SAFServFunctions.TSDRound(CurDone, m1.Field("XVTMAKS"), 0)
            XVPMAKS = SAFServFunctions.TSDRound(CurDone, m1.Field("XVPMAKS"), 0)
        End If
        m1 = Nothing
        ' INF1 totals are read from the whole table, using the Ref columns when REF was requested.
        If Ref Then
            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(V5Ref) AS INF1V5, SUM(V5_1Ref) AS INF1V5_1 FROM WPTaxReturnINF1", "", "", "", SAFRecordSetType.SAFStaticRecordSet)
        Else
            m1 = mSAFConnect.Parent.InitObject("SELECT SUM(V5) AS INF1V5, SUM(V5_1) AS INF1V5_1 FROM WPTaxReturnINF1", "", "", "", SAFRecordSetType.SAFStaticRecordSet)
        End If

        If Not m1.EOF Then
            INF1V5 = SAFServFunctions.TSDRound(CurDone, m1.Field("INF1V5"), 0)
            INF1V5_1 = SAFServFunctions.TSDRound(CurDone, m1.Field("INF1V5_1"), 0)
        End If
        m1 = Nothing
        If Not (mCallBack Is Nothing) Then mCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStop, "", Nothing)

        ' The column list and the VALUES list are matched by position. Any added or removed line
        ' must be changed at the same place in both. X is written to the L7K column.
        mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnExtras2(IDWPTaxReturn, IDWPTaxReturnExtras" & vbCrLf & _
        vbTab & ", L4R6, L4R7, L4R8, L4R17, L4R18, L4R19, L4R20" & vbCrLf & _
        vbTab & ", L5R2, L5R3, L5R4, L5R5, L5R7, L5R8, L5R9, L5R10, L5R11, L5R12, L5R13, L5R14, L5R15, L5R16, L5R17, L5R18, L5R19, L5R20, L5R21, L5R22, L5R24" & vbCrLf & _
        vbTab & ", L6T4V6, L6T5V10, L6T6V9, L6T6_1V9, L6T6_2V11, L6T7V1, L6T7V2, L6T7V3, L6T7V4, L6T7V5, L6R1, L6R1_4, L6R1_5, L6R1_7, L6R1_7_1, L6R1_7_2, L6R1_8, L6R2, L6R2_3, L6R2_4, L6R2_6, L6R2_6_1, L6R2_6_2, L6R2_7, L6R3, L6R3_3, L6R3_4, L6R3_6, L6R3_6_1, L6R3_6_2, L6R3_7, L6R4, L6R5, L6R5_1, L6R5_2, L6R5_3, L6R5_4, L6R7, L6R8, L6R9, L6R10, L6R10_3, L6R10_6, L6R10_7, L6R19, L6R19_3, L6R19_4, L6R19_5, L6R19_7, L6R19_8, L6R26, L6R27, L6R28" & vbCrLf & _
        vbTab & ", L7T1T, L7T1K1, L7T1F1, L7T1D1, L7K, L7T2V9, L7T2AV11, L7T3V9, L7T4V6, L7R2, L7R3, L7R5, L7R6, L7R8, L7R9, L7R10, L7R10_1, L7R11, L7R11_1, L7R14, L7R15" & vbCrLf & _
        vbTab & ", L8T1V11, L8R1, L8R3, L8R4" & vbCrLf & _
        vbTab & ", XVASMAKS, XVSMAKS, XVAFMAKS, XVKMAKS, XVTMAKS, XVPMAKS" & vbCrLf & _
        vbTab & ", INF1V5, INF1V5_1)" & vbCrLf & _
        "VALUES(" & IDWPTaxReturn & ", " & IDWPTaxReturnExtras & vbCrLf & _
        vbTab & ", " & SAFServFunctions.SQLDouble(L4R6) & ", " & SAFServFunctions.SQLDouble(L4R7) & ", " & SAFServFunctions.SQLDouble(L4R8) & ", " & SAFServFunctions.SQLDouble(L4R17) & ", " & SAFServFunctions.SQLDouble(L4R18) & ", " & SAFServFunctions.SQLDouble(L4R19) & ", " & SAFServFunctions.SQLDouble(L4R20) & vbCrLf & _
        vbTab & ", " & SAFServFunctions.SQLDouble(L5R2) & ", " & SAFServFunctions.SQLDouble(L5R3) & ", " & SAFServFunctions.SQLDouble(L5R4) & ", " & SAFServFunctions.SQLDouble(L5R5) & ", " & SAFServFunctions.SQLDouble(L5R7) & ", " & SAFServFunctions.SQLDouble(L5R8) & ", " & SAFServFunctions.SQLDouble(L5R9) & ", " & SAFServFunctions.SQLDouble(L5R10) & ", " & SAFServFunctions.SQLDouble(L5R11) & ", " & SAFServFunctions.SQLDouble(L5R12) & ", " & SAFServFunctions.SQLDouble(L5R13) & ", " & SAFServFunctions.SQLDouble(L5R14) & ", " & SAFServFunctions.SQLDouble(L5R15) & ", " & SAFServFunctions.SQLDouble(L5R16) & ", " & SAFServFunctions.SQLDouble(L5R17) & ", " & SAFServFunctions.SQLDouble(L5R18) & ", " & SAFServFunctions.SQLDouble(L5R19) & ", " & SAFServFunctions.SQLDouble(L5R20) & ", " & SAFServFunctions.SQLDouble(L5R21) & ", " & SAFServFunctions.SQLDouble(L5R22) & ", " & SAFServFunctions.SQLDouble(L5R24) & vbCrLf & _
        vbTab & ", " & SAFServFunctions.SQLDouble(L6T4V6) & ", " & SAFServFunctions.SQLDouble(L6T5V10) & ", " & SAFServFunctions.SQLDouble(L6T6V9) & ", " & SAFServFunctions.SQLDouble(L6T6_1V9) & ", " & SAFServFunctions.SQLDouble(L6T6_2V11) & ", " & SAFServFunctions.SQLDouble(L6T7V1) & ", " & SAFServFunctions.SQLDouble(L6T7V2) & ", " & SAFServFunctions.SQLDouble(L6T7V3) & ", " & SAFServFunctions.SQLDouble(L6T7V4) & ", " & SAFServFunctions.SQLDouble(L6T7V5) & ", " & SAFServFunctions.SQLDouble(L6R1) & ", " & SAFServFunctions.SQLDouble(L6R1_4) & ", " & SAFServFunctions.SQLDouble(L6R1_5) & ", " & SAFServFunctions.SQLDouble(L6R1_7) & ", " & SAFServFunctions.SQLDouble(L6R1_7_1) & ", " & SAFServFunctions.SQLDouble(L6R1_7_2) & ", " & SAFServFunctions.SQLDouble(L6R1_8) & ", " & SAFServFunctions.SQLDouble(L6R2) & ", " & SAFServFunctions.SQLDouble(L6R2_3) & ", " & SAFServFunctions.SQLDouble(L6R2_4) & ", " & SAFServFunctions.SQLDouble(L6R2_6) & ", " & SAFServFunctions.SQLDouble(L6R2_6_1) & ", " & SAFServFunctions.SQLDouble(L6R2_6_2) & ", " & SAFServFunctions.SQLDouble(L6R2_7) & ", " & SAFServFunctions.SQLDouble(L6R3) & ", " & SAFServFunctions.SQLDouble(L6R3_3) & ", " & SAFServFunctions.SQLDouble(L6R3_4) & ", " & SAFServFunctions.SQLDouble(L6R3_6) & ", " & SAFServFunctions.SQLDouble(L6R3_6_1) & ", " & SAFServFunctions.SQLDouble(L6R3_6_2) & ", " & SAFServFunctions.SQLDouble(L6R3_7) & ", " & SAFServFunctions.SQLDouble(L6R4) & ", " & SAFServFunctions.SQLDouble(L6R5) & ", " & SAFServFunctions.SQLDouble(L6R5_1) & ", " & SAFServFunctions.SQLDouble(L6R5_2) & ", " & SAFServFunctions.SQLDouble(L6R5_3) & ", " & SAFServFunctions.SQLDouble(L6R5_4) & ", " & SAFServFunctions.SQLDouble(L6R7) & ", " & SAFServFunctions.SQLDouble(L6R8) & ", " & SAFServFunctions.SQLDouble(L6R9) & ", " & SAFServFunctions.SQLDouble(L6R10) & ", " & SAFServFunctions.SQLDouble(L6R10_3) & ", " & SAFServFunctions.SQLDouble(L6R10_6) & ", " & SAFServFunctions.SQLDouble(L6R10_7) & ", " & SAFServFunctions.SQLDouble(L6R19) & ", " & SAFServFunctions.SQLDouble(L6R19_3) & ", " & SAFServFunctions.SQLDouble(L6R19_4) & ", " & SAFServFunctions.SQLDouble(L6R19_5) & ", " & SAFServFunctions.SQLDouble(L6R19_7) & ", " & SAFServFunctions.SQLDouble(L6R19_8) & ", " & SAFServFunctions.SQLDouble(L6R26) & ", " & SAFServFunctions.SQLDouble(L6R27) & ", " & SAFServFunctions.SQLDouble(L6R28) & vbCrLf & _
        vbTab & ", " & SAFServFunctions.SQLDouble(L7T1T) & ", " & SAFServFunctions.SQLDouble(L7T1K1) & ", " & SAFServFunctions.SQLDouble(L7T1F1) & ", " & SAFServFunctions.SQLDouble(L7T1D1) & ", " & SAFServFunctions.SQLDouble(X) & ", " & SAFServFunctions.SQLDouble(L7T2V9) & ", " & SAFServFunctions.SQLDouble(L7T2AV11) & ", " & SAFServFunctions.SQLDouble(L7T3V9) & ", " & SAFServFunctions.SQLDouble(L7T4V6) & ", " & SAFServFunctions.SQLDouble(L7R2) & ", " & SAFServFunctions.SQLDouble(L7R3) & ", " & SAFServFunctions.SQLDouble(L7R5) & ", " & SAFServFunctions.SQLDouble(L7R6) & ", " & SAFServFunctions.SQLDouble(L7R8) & ", " & SAFServFunctions.SQLDouble(L7R9) & ", " & SAFServFunctions.SQLDouble(L7R10) & ", " & SAFServFunctions.SQLDouble(L7R10_1) & ", " & SAFServFunctions.SQLDouble(L7R11) & ", " & SAFServFunctions.SQLDouble(L7R11_1) & ", " & SAFServFunctions.SQLDouble(L7R14) & ", " & SAFServFunctions.SQLDouble(L7R15) & vbCrLf & _
        vbTab & ", " & SAFServFunctions.SQLDouble(L8T1V11) & ", " & SAFServFunctions.SQLDouble(L8R1) & ", " & SAFServFunctions.SQLDouble(L8R3) & ", " & SAFServFunctions.SQLDouble(L8R4) & vbCrLf & _
        vbTab & ", " & SAFServFunctions.SQLDouble(XVASMAKS) & ", " & SAFServFunctions.SQLDouble(XVSMAKS) & ", " & SAFServFunctions.SQLDouble(XVAFMAKS) & ", " & SAFServFunctions.SQLDouble(XVKMAKS) & ", " & SAFServFunctions.SQLDouble(XVTMAKS) & ", " & SAFServFunctions.SQLDouble(XVPMAKS) & vbCrLf & _
        vbTab & ", " & SAFServFunctions.SQLDouble(INF1V5) & ", " & SAFServFunctions.SQLDouble(INF1V5_1) & ")", SQLExecuteEnum.SQLExecuteNormal)

        If Not (mCallBack Is Nothing) Then mCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStop, "", Nothing)
        DoneOK = True
' Both a finished run and a jump from an error land here. Resume Next keeps the cleanup from
' raising again.
ErrHandl:
        On Error Resume Next
        m1 = Nothing
        If Not (mCallBack Is Nothing) Then
            mCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStop, "", Nothing)
            ' The translated error message is shown only when the run did not reach DoneOK = True,
            ' such as a missing return or a failed query.
            If Not DoneOK Then mCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault), SAFMsgBoxStyle.SAFMsgBoxOKOnly Or SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits on commas, trims each part, and parses it as an invariant-culture integer, then
    ''' rejoins the parts without spaces. Example: " 12, 7" gives "12,7". An empty or non-numeric
    ''' part, such as a trailing comma, throws FormatException, which the caller's On Error sends to
    ''' its handler.
    ''' </summary>
    Private Shared Function ParseIdList(ByVal pText As String) As String
        Dim Parts() As String = Split(pText, ",")
        For i As Integer = 0 To UBound(Parts)
            Dim Id As Long
            If Not Long.TryParse(Trim(Parts(i)), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, Id) Then
                Throw New FormatException()
            End If
            Parts(i) = Id.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return Join(Parts, ",")
    End Function
End Class
