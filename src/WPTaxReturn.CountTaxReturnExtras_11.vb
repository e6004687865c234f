' Computes a set of derived tax-return figures for one WPTaxReturn record and stores them as a
' single row in WPTaxRetExtras2_09, replacing any earlier row for that record. The record's
' document date fixes the period month. A loop then walks month by month from January of that
' year, or from the previous December when the period month is January, through the period month.
' For each month it reads that month's WPTaxRetExtras_09 row, sums payouts and carries running
' totals. After the loop, the figures left from the period month are combined with sums from
' several other tables and written in one INSERT, using the column suffix from RptCurMode and the
' rounding mode from the GRCurrency option throughout.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class WPTaxReturn
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Reads the return ID from pParams and, when present, a callback used for progress notices and
    ''' the error message. No return value is assigned, so callers receive Nothing; all results go
    ''' to the database.
    ''' </summary>
    Public Function CountTaxReturnExtras_11(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)
        Dim mCallBack As ISAFCallback = Nothing
        Dim mChildObj As ISAFObject = Nothing

        ' Any runtime error jumps to ErrHand, which releases the recordset, notifies the
        ' callback, shows the error message and ends the call without raising the error.
        On Error GoTo ErrHand
        Dim i1 As Decimal
        Dim i2 As Decimal
        Dim i3 As Decimal
        Dim i4 As Decimal
        Dim i5 As Decimal
        Dim i6 As Decimal
        Dim i7VasMakse As Decimal
        Dim i8 As Decimal
        Dim i9 As Decimal
        Dim i10 As Decimal
        Dim i11 As Decimal
        Dim i12 As Decimal
        Dim i13 As Decimal
        Dim i13VasMakse As Decimal
        Dim i14 As Decimal
        Dim i15 As Decimal
        Dim i16 As Decimal
        Dim i17 As Decimal
        Dim i18 As Decimal
        Dim i19 As Decimal
        Dim i20 As Decimal
        Dim i21 As Decimal
        Dim i22 As Decimal
        Dim i23 As Decimal
        Dim i24 As Decimal
        Dim i25 As Decimal
        Dim i26 As Decimal
        Dim i27 As Decimal
        Dim i28 As Decimal
        Dim i29 As Decimal
        Dim i31 As Decimal
        Dim i32 As Decimal
        Dim i33 As Decimal
        Dim i34 As Decimal
        Dim i35 As Decimal
        Dim i47 As Decimal
        Dim i48 As Decimal
        Dim i49 As Decimal
        Dim i51 As Decimal
        Dim i52 As Decimal
        Dim i53 As Decimal
        Dim i54 As Decimal
        Dim i60 As Decimal
        Dim i61 As Decimal
        Dim i62 As Decimal
        Dim i63 As Decimal
        Dim i69 As Decimal
        Dim iInf11T2V3 As Decimal

        Dim i3Sum As Decimal
        Dim iIDMax As Integer
        Dim iPer1 As Date
        Dim iKond As Boolean
        Dim iCurrVal As Boolean
        Dim iIDRec As Integer
        Dim iDate As Date
        Dim iLastDay As Date
        Dim iDone As Boolean
        Dim iVol As Decimal
        Dim iPist As Decimal
        Dim iDiv As Decimal
        Dim iAktsiaKap As Decimal
        Dim iStavka As Decimal
        Dim iAvansMakse As Decimal
        Dim iPensMakse As Decimal
        Dim iJoob As Decimal
        Dim iTklmSdOsMak As Decimal
        Dim iT1v10 As Decimal
        Dim iT2v7 As Decimal
        Dim iT2v7VasMakse As Decimal
        Dim iT2v7VasMakseSumm As Decimal
        Dim iT2v10 As Decimal
        Dim iT2v11 As Decimal
        Dim iT2v12 As Decimal
        Dim iT1v6 As Decimal
        Dim iT1v8 As Decimal
        Dim iT1v9 As Decimal
        Dim iX10 As Decimal
        Dim iX11 As Decimal
        Dim iPerBeg As Date
        Dim iPerEnd As Date
        Dim iSum2Base As String
        Dim iCommandS As String
        Dim iHasCur As Boolean
        Dim iCurrChange As Boolean
        Dim iSQLDecimals As String


        If (pParams.Exists("CallBack")) Then
            mCallBack = Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "CallBack") 'ISAFCallback
        End If
        iIDRec = ParamsValue(pParams, "ID", "1")
        iSum2Base = ""
        ' Under Option Compare Text this test ignores case. In reference mode every amount column
        ' gets the suffix "Ref" (for example L4R1Ref); otherwise the plain columns are read, and
        ' the payout query uses its Base column.
        If Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "RptCurMode") = "REF" Then
            iCurrVal = True
            iSum2Base = "Ref"
        End If
        ' iCurrChange is an exclusive or: true when the currency-changed option is set without
        ' reference mode, or reference mode is requested without that option. It selects 2 rather
        ' than 0 SQL rounding decimals and is passed to every TSDRound call.
        iHasCur = CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged")) <> 0
        If (iHasCur And Not iCurrVal) Or (Not iHasCur And iCurrVal) Then
            iCurrChange = True
        End If

        iSQLDecimals = If(iCurrChange, "2", "0")
        iCommandS = ""

        ' Reads the return's date and filter lists and, through the join on month and year, the ID
        ' of the matching WPTaxRetExtras_09 row, which goes into the output row's
        ' IDWPTaxRetExtras_09.
        Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("SELECT P.DocDate, E.ID, P.WRPersonIDS, P.EREmployeeCatIDs, P.EREmployeeCtgr" + vbCrLf + _
                                                            "FROM WPTaxReturn P LEFT JOIN WPTaxRetExtras_09 E ON MONTH(P.DocDate)=E.MonthNum AND YEAR(P.DocDate)=E.YearNum" + vbCrLf + _
                                                            "WHERE P.ID=" + CStr(iIDRec))
        ' An unknown return ID jumps straight to ErrHand with iDone still False, so the error
        ' message is shown and nothing is deleted or written.
        If rs.EOF Then GoTo ErrHand
        ' Last day of the document's month: a date of 15 Feb 2024 goes to 1 Feb, then 1 Mar, then
        ' back one day to 29 Feb 2024.
        iPerEnd = DateSerial(Year(rs("DocDate")), Month(rs("DocDate")), 1).AddMonths(1).AddDays(-1)
        iIDMax = rs("ID")
        ' Builds a filter on the alias R that is appended only to the monthly payout query; each
        ' non-empty list narrows the persons by ID, by employee category ID or by category name,
        ' whose single quotes are doubled.
        If Trim(rs("WRPERSONIDS")) <> "" Then iCommandS = " AND R.IDWRPerson IN (" & Trim(rs("WRPERSONIDS")) & ")"
        If Trim(rs("EREmployeeCatIDs")) <> "" Then iCommandS = iCommandS & " AND EXISTS (SELECT * FROM WRPerson X INNER JOIN EREmployeeCatRel Y ON X.IDEREmployee=Y.IDEREmployee WHERE X.ID=R.IDWRPerson AND Y.IDEREmployeeCat IN (" & Trim(rs("EREmployeeCatIDs")) & "))"
        If Trim(rs("EREmployeeCtgr")) <> "" Then iCommandS = iCommandS & " AND EXISTS (SELECT * FROM (WRPerson X INNER JOIN EREmployeeCatRel Y ON X.IDEREmployee=Y.IDEREmployee) INNER JOIN EREmployeeCat Z ON Z.ID=Y.IDEREmployeeCat WHERE X.ID=R.IDWRPerson AND Z.Category=N'" & Replace(Trim(rs("EREmployeeCtgr")), "'", "''") & "')"

        rs = Nothing

        ' For a March return the loop covers Jan, Feb and Mar of that year; for a January return
        ' it starts at the previous December, which the running totals below skip because its
        ' month number exceeds 1.
        If Month(iPerEnd) = 1 Then
            iPerBeg = DateSerial(Year(iPerEnd) - 1, 12, 1)
        Else
            iPerBeg = DateSerial(Year(iPerEnd), 1, 1)
        End If
        If Month(iPerEnd) = 12 Then iKond = True

        ' Progress notices to the callback are sent between the main stages and once more at exit.
        If Not mCallBack Is Nothing Then mCallBack.Notify(1001, enuSAFNotifies.SAFActivate, "")

        ' Removes the earlier result first so a rerun leaves one row per return; if a later step
        ' raises an error, ErrHand is reached after this delete and no new row is inserted.
        mSAFConnect.ExecuteSQL("DELETE FROM WPTaxRetExtras2_09 WHERE IDWPTaxReturn=" + CStr(iIDRec))

        iDate = iPerBeg
        ' iDate always sits on the first of a month and iPerEnd on the last day, so the period
        ' month itself is the final pass. Values set in the loop that are not running totals end
        ' up holding the period month's figures.
        Do While iDate < iPerEnd
            If Not mChildObj Is Nothing Then mChildObj = Nothing
            ' iLastDay holds the first day of the month being processed; the rate for every
            ' gross-up below comes from GetTax for this date, and after the loop it still points
            ' at the period month.
            iLastDay = iDate

            ' The month's extras row is joined to a single row, so a month without one reads as zeros.
            mChildObj = mSAFConnect.Parent.InitObject("SELECT W.L4R6_1" + iSum2Base + " AS L4R6_1, W.L4R6_2" + iSum2Base + " AS L4R6_2, W.L4R7_1" + iSum2Base + " AS L4R7_1, W.L4R7_2" + iSum2Base + " AS L4R7_2, W.L4R8_1" + iSum2Base + " AS L4R8_1, W.L4R8_2" + iSum2Base + " AS L4R8_2, W.L4R1" + iSum2Base + " AS L4R1, W.L4R2" + iSum2Base + " AS L4R2, W.L4R3" + iSum2Base + " AS L4R3, W.L4R4" + iSum2Base + " AS L4R4, W.L4R5" + iSum2Base + " AS L4R5, W.L4R9" + iSum2Base + " AS L4R9, W.L4R10" + iSum2Base + " AS L4R10, W.L4R11" + iSum2Base + " AS L4R11, W.L4R12" + iSum2Base + " AS L4R12, W.L4R13" + iSum2Base + " AS L4R13, W.L4R14" + iSum2Base + " AS L4R14, W.L4R16" + iSum2Base + " AS L4R16, W.L4R17" + iSum2Base + " AS L4R17, W.L4R21" + iSum2Base + " AS L4R21, W.L4R22_1" + iSum2Base + " AS L4R22_1, W.L4R22_2" + iSum2Base + " AS L4R22_2" + vbCrLf + _
                                                                                vbTab + ", W.L5R1" + iSum2Base + " AS L5R1, W.L5R3" + iSum2Base + " AS L5R3, W.L5R6" + iSum2Base + " AS L5R6, W.L5R13" + iSum2Base + " AS L5R13, W.L5R23" + iSum2Base + " AS L5R23" + vbCrLf + _
                                                                                vbTab + ", W.L6R1" + iSum2Base + " AS L6R1, W.L6R6" + iSum2Base + " AS L6R6, W.L6R10" + iSum2Base + " AS L6R10, W.L6R11" + iSum2Base + " AS L6R11, W.L6R12" + iSum2Base + " AS L6R12, W.L6R13" + iSum2Base + " AS L6R13, W.L6R14" + iSum2Base + " AS L6R14, W.L6R15" + iSum2Base + " AS L6R15, W.L6R16" + iSum2Base + " AS L6R16, W.L6R17" + iSum2Base + " AS L6R17, W.L6R18" + iSum2Base + " AS L6R18, W.L6R20" + iSum2Base + " AS L6R20, W.L6R21" + iSum2Base + " AS L6R21, W.L6R22" + iSum2Base + " AS L6R22, W.L6R23" + iSum2Base + " AS L6R23, W.L6R24" + iSum2Base + " AS L6R24, W.L6R25" + iSum2Base + " AS L6R25" + vbCrLf + _
                                                                                vbTab + ", W.L7R1" + iSum2Base + " AS L7R1, W.L7R4" + iSum2Base + " AS L7R4, W.L7R7" + iSum2Base + " AS L7R7, W.L7R13" + iSum2Base + " AS L7R13, W.L7T1R1" + iSum2Base + " AS L7T1R1, W.L7T1R2" + iSum2Base + " AS L7T1R2, W.L7T1R3" + iSum2Base + " AS L7T1R3, W.L7T1R4" + iSum2Base + " AS L7T1R4, W.L7T1R5" + iSum2Base + " AS L7T1R5, W.L7T1R6" + iSum2Base + " AS L7T1R6, W.L7T1R7" + iSum2Base + " AS L7T1R7" + vbCrLf + _
                                                                                "FROM (SELECT 1 AS One) O LEFT JOIN WPTaxRetExtras_09 W" + vbCrLf + _
                                                                                "ON W.YearNum=" + CStr(Year(iDate)) + " AND W.MonthNum=" + CStr(Month(iDate)))
            ' Clears the month's first-block figures when no row comes back; they are all
            ' recomputed just below.
            If mChildObj.EOF Then
                i4 = 0 : i5 = 0 : i6 = 0 : i1 = 0 : i2 = 0 : i3 = 0
            End If
            ' Per person, sums the month's payout rows whose holdback type is O, rounds each
            ' person's total to iSQLDecimals and then adds the rounded totals, so rounding happens
            ' before summation.
            rs = mSAFConnect.Parent.InitObject("SELECT SUM(round(X.XVASMAKS," + iSQLDecimals + ")) AS XVASMAKS" + vbCrLf + _
                                               "FROM (SELECT R.IDWRPerson, SUM(R.AccountAmount" + If(iSum2Base = "", "Base", iSum2Base) + ") AS XVASMAKS" + vbCrLf + _
                                               vbTab + vbTab + "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" + vbCrLf + _
                                               vbTab + vbTab + vbTab + "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" + vbCrLf + _
                                               vbTab + vbTab + "WHERE PH.Type=N'O' AND Year(A.DocDate)=" + CStr(Year(iDate)) + " AND month(A.DocDate)=" + CStr(Month(iDate)) + iCommandS + vbCrLf + _
                                               vbTab + vbTab + "GROUP BY R.IDWRPerson) X")
            If Not rs.EOF Then i3Sum = TSDRound(iCurrChange, rs("XVASMAKS"))
            rs = Nothing
            ' Each of these keeps only a positive difference: L4R6_1 = 500 and L4R6_2 = 700 give
            ' -200, which becomes 0.
            i4 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (CDec(mChildObj("L4R6_1")) - CDec(mChildObj("L4R6_2"))))), 0)
            i5 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (CDec(mChildObj("L4R7_1")) - CDec(mChildObj("L4R7_2"))))), 0)
            i6 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (CDec(mChildObj("L4R8_1")) - CDec(mChildObj("L4R8_2"))))), 0)
            i1 = TSDRound(iCurrChange, CDec(mChildObj("L4R1")) + CDec(mChildObj("L4R2")) + CDec(mChildObj("L4R3")) + CDec(mChildObj("L4R4")) + CDec(mChildObj("L4R5")) + i4 + i5 + i6 + CDec(mChildObj("L4R9")) + CDec(mChildObj("L4R10")) + CDec(mChildObj("L4R11")) + CDec(mChildObj("L4R12")) + CDec(mChildObj("L4R13")) + CDec(mChildObj("L4R14")))
            ' Gross-up with t = GetTax(iLastDay): the factor t/(100-t) is 0.25 for t = 20, so i1 =
            ' 1000 and L4R16 = 200 give 800 × 0.25 = 200.
            i2 = TSDRound(iCurrChange, (i1 - CDec(mChildObj("L4R16"))) * GetTax(iLastDay) / (100 - GetTax(iLastDay)))
            ' i3 adds the grossed-up part to the net amount and subtracts the gross-up of L4R17
            ' itself, with each term rounded separately before the subtraction.
            i3 = CDec(TSDRound(iCurrChange, i1 - CDec(mChildObj("L4R17")) + i2)) - CDec(TSDRound(iCurrChange, CDec(mChildObj("L4R17")) * GetTax(iLastDay) / (100 - GetTax(iLastDay))))
            ' Running totals across months; the condition shuts out the previous December of a
            ' January return. i13 is 3% of the summed payouts, i14 is 10% of this month's L5R6,
            ' and i15 subtracts i14 when L5R6 is non-zero, otherwise i13, never going below zero.
            If Month(iDate) <= Month(iPerEnd) Then
                i11 = i11 + CDbl(TSDRound(iCurrChange, mChildObj("L5R3")))
                i12 = i12 + CDbl(TSDRound(iCurrChange, i3Sum))
                i13 = If(i12 <> 0, CDbl(TSDRound(iCurrChange, (i12 * 3) / 100)), 0)
                i14 = TSDRound(iCurrChange, CDbl(TSDRound(iCurrChange, mChildObj("L5R6"))) * 10 / 100)
                i15 = If(CDbl(TSDRound(iCurrChange, mChildObj("L5R6"))) <> 0, SAFServFunctions.Max(i11 - i14, 0), SAFServFunctions.Max(i11 - i13, 0))
                i16 = TSDRound(iCurrChange, i15 * GetTax(iLastDay) / (100 - GetTax(iLastDay)))
                i8 = i8 + CDbl(TSDRound(iCurrChange, mChildObj("L5R13")))
                i9 = i9 + CDbl(TSDRound(iCurrChange, i3Sum))
                i10 = If(i9 <> 0, CDbl(TSDRound(iCurrChange, (i9 * 2) / 100)), 0)
                ' The allowance grows with the month number: in March with i9 = 1000, i10 = 20 and
                ' i17 = 3 × 32 + 20 = 116, so i8 = 300 leaves i18 = 184.
                i17 = TSDRound(iCurrChange, Month(iDate) * 32 + i10)
                i18 = SAFServFunctions.Max(i8 - i17, 0)
                i19 = TSDRound(iCurrChange, i18 * GetTax(iLastDay) / (100 - GetTax(iLastDay)))
            End If
            ' Only months before the period month in the same year update iT1v10. i20 is still
            ' zero here, since it is first assigned after the loop, so a month whose L5R1, L5R3
            ' and L5R13 all round to zero keeps the earlier iT1v10; a missing row does the same.
            If Month(iDate) < Month(iPerEnd) And Year(iDate) = Year(iPerEnd) Then
                If mChildObj.EOF Then
                ElseIf i20 = 0 And CDbl(TSDRound(iCurrChange, mChildObj("L5R1"))) = 0 And CDbl(TSDRound(iCurrChange, mChildObj("L5R3"))) = 0 And CDbl(TSDRound(iCurrChange, mChildObj("L5R13"))) = 0 Then
                Else
                    iT1v10 = i19
                End If
            End If
            ' For each WPTaxReturnL6T1 row dated in the month, takes the smaller of V8 × t/100 and
            ' V9, each rounded: V8 = 1000, t = 20 and V9 = 150 contribute 150. These rows are not
            ' filtered by return or person.
            rs = mSAFConnect.Parent.InitObject("SELECT SUM(case when (V8" + iSum2Base + " * " + SQLDouble(GetTax(iLastDay) / 100) + ")<V9" + iSum2Base + " then round(V8" + iSum2Base + "*" + SQLDouble(GetTax(iLastDay) / 100) + "," + iSQLDecimals + ") else round(V9" + iSum2Base + "," + iSQLDecimals + ") end) AS L6T1V10" + vbCrLf + _
                                  "FROM WPTaxReturnL6T1" + vbCrLf + _
                                  "WHERE YEAR(V7)=" + CStr(Year(iDate)) + " AND MONTH(V7)=" + CStr(Month(iDate)))
            If Not rs.EOF Then iT2v7VasMakse = rs("L6T1V10")
            rs = Nothing
            iT1v6 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (CDec(mChildObj("L6R1")) * GetTax(iLastDay) / (100 - GetTax(iLastDay))))), 0)
            iT1v8 = iT2v7VasMakse
            ' iT1v9 and iT2v7 split one signed difference into its shortfall and its positive
            ' part, so at most one is non-zero: 100 - 80 - 50 = -30 gives iT1v9 = 30 and iT2v7 =
            ' 0.
            iT1v9 = -CDec(SAFServFunctions.Min(CDbl(TSDRound(iCurrChange, (iT1v6 - iT1v8 - CDec(mChildObj("L6R6"))))), 0))
            iT2v7 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (iT1v6 - iT1v8 - CDec(mChildObj("L6R6"))))), 0)
            ' Advance first, then test: the copy below fires right after the month before the
            ' period month, so iT2v11 and iT2v12 hold the totals up to that month. For a January
            ' return they come from the skipped December and stay zero.
            iDate = DateAdd(DateInterval.Month, 1, iDate)
            If Month(iDate) = Month(iPerEnd) And Year(iDate) = Year(iPerEnd) Then
                iT2v11 = i16
                iT2v12 = iT1v10
            End If
        Loop
        If Not mCallBack Is Nothing Then mCallBack.Notify(1001, enuSAFNotifies.SAFActivate, "")

        ' From here on mChildObj is the period month's row and i1 to i6, iT1v6 to iT2v7 hold that
        ' month's values; i51 is 33% of that month's i3.
        i51 = TSDRound(iCurrChange, (i3 * 33) / 100)
        If Not mChildObj.EOF Then
            i52 = TSDRound(iCurrChange, (CDec(mChildObj("L4R21")) * GetTax(iLastDay) / (100 - GetTax(iLastDay))))
            ' i53 is 33% of L4R21 plus its gross-up; i54 and i69 keep only what exceeds L4R22_1
            ' and L4R22_2 respectively.
            i53 = TSDRound(iCurrChange, ((CDec(mChildObj("L4R21")) + i52) * 33) / 100)
            i54 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (i52 - CDec(mChildObj("L4R22_1"))))), 0)
            i69 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (i53 - CDec(mChildObj("L4R22_2"))))), 0)
            iT2v10 = TSDRound(iCurrChange, CDec(mChildObj("L5R1")) * GetTax(iLastDay) / (100 - GetTax(iLastDay)))
        End If
        ' i61 and i62 split the change in i16 from the previous month to the period month into an
        ' increase and a decrease: i16 = 500 against iT2v11 = 350 gives i61 = 150, i62 = 0. When
        ' i11 is zero both stay zero.
        If i11 <> 0 Then
            i61 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, i16 - iT2v11)), 0)
            i62 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, iT2v11 - i16)), 0)
        End If
        If Not mChildObj.EOF Then
            iJoob = TSDRound(iCurrChange, CDec(mChildObj("L5R23")) * GetTax(iLastDay) / (100 - GetTax(iLastDay)))
            ' Zeroing rules for the fifth block: if the period month's L5R1, L5R3 and L5R13 all
            ' round to zero, every value of the block goes to zero; otherwise the first group is
            ' cleared when it shows no change and no L5R3, and only the i12/i13 pair or i14 is
            ' kept, following whether L5R6 is non-zero.
            If i20 = 0 And CDbl(TSDRound(iCurrChange, mChildObj("L5R1"))) = 0 And CDbl(TSDRound(iCurrChange, mChildObj("L5R3"))) = 0 And CDbl(TSDRound(iCurrChange, mChildObj("L5R13"))) = 0 Then
                i11 = 0 : i12 = 0 : i13 = 0 : i14 = 0 : i15 = 0 : i16 = 0 : iT2v11 = 0 : i61 = 0 : i62 = 0 : i8 = 0 : i9 = 0 : i10 = 0 : i17 = 0 : i18 = 0 : i19 = 0 : iT2v12 = 0 : i60 = 0 : i63 = 0 : i20 = 0
            Else
                If i61 = 0 And i62 = 0 And CDbl(TSDRound(iCurrChange, mChildObj("L5R3"))) = 0 Then
                    i11 = 0 : i12 = 0 : i13 = 0 : i14 = 0 : i15 = 0 : i16 = 0 : iT2v11 = 0
                Else
                    i12 = If(CDbl(TSDRound(iCurrChange, mChildObj("L5R6"))) = 0, i12, 0)
                    i13 = If(i12 <> 0, i13, 0)
                    i14 = If(CDbl(TSDRound(iCurrChange, mChildObj("L5R6"))) <> 0, i14, 0)
                End If
                ' The second group, built from L5R13, is cleared on its own when the period month
                ' has no L5R13.
                If CDbl(TSDRound(iCurrChange, mChildObj("L5R13"))) = 0 Then
                    i8 = 0 : i9 = 0 : i10 = 0 : i17 = 0 : i18 = 0 : i19 = 0 : iT2v12 = 0
                End If
            End If
        Else
            i11 = 0 : i12 = 0 : i13 = 0 : i14 = 0 : i15 = 0 : i16 = 0 : iT2v11 = 0 : i61 = 0 : i62 = 0 : i8 = 0 : i9 = 0 : i10 = 0 : i17 = 0 : i18 = 0 : i19 = 0 : iT2v12 = 0 : i60 = 0 : i63 = 0 : i20 = 0
        End If
        ' Computed after the zeroing, so cleared totals give i60 = 0; i63 is the decrease part and
        ' is set only when i8 is non-zero.
        i60 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, i19 - iT2v12)), 0)
        If i8 <> 0 Then i63 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (iT2v12 - i19))), 0)

        ' iT2v10 is not touched by the zeroing rules, so it still reaches i20 when the rest of the
        ' block was cleared.
        i20 = TSDRound(iCurrChange, iT2v10 + i61 + i60 - i62 - i63)
        If Not mChildObj.EOF Then
            ' Sum of L6R10 through L6R24 less L6R25; the literal 0 adds nothing and L6R19 is not
            ' read by the month query.
            i47 = TSDRound(iCurrChange, CDec(mChildObj("L6R10")) + CDec(mChildObj("L6R11")) + CDec(mChildObj("L6R12")) + CDec(mChildObj("L6R13")) + CDec(mChildObj("L6R14")) + CDec(mChildObj("L6R15")) + CDec(mChildObj("L6R16")) + CDec(mChildObj("L6R17")) + CDec(mChildObj("L6R18")) + 0 + CDec(mChildObj("L6R20")) + CDec(mChildObj("L6R21")) + CDec(mChildObj("L6R22")) + CDec(mChildObj("L6R23")) + CDec(mChildObj("L6R24")) - CDec(mChildObj("L6R25")))
        End If
        ' i48 and i49 are the positive part and the shortfall of the same grossed-up amount plus
        ' the period month's iT2v7.
        i48 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (i47 * GetTax(iLastDay) / (100 - GetTax(iLastDay))) + iT2v7)), 0)
        i49 = -CDec(SAFServFunctions.Min(CDbl(TSDRound(iCurrChange, (i47 * GetTax(iLastDay) / (100 - GetTax(iLastDay))) + iT2v7)), 0))
        ' These sums take every row of WPTaxReturnL7T1, with no period or return condition.
        rs = mSAFConnect.Parent.InitObject("SELECT SUM(IncomeTax" + iSum2Base + ") AS L7KT, SUM(NetProfit" + iSum2Base + ") AS L7KK1, SUM(FundEmission" + iSum2Base + ") AS L7KF1, SUM(Dividend" + iSum2Base + ") AS L7KD1 FROM WPTaxReturnL7T1")
        If Not rs.EOF Then
            iVol = TSDRound(iCurrChange, rs("L7KT"))
            iPist = TSDRound(iCurrChange, rs("L7KK1"))
            iAktsiaKap = TSDRound(iCurrChange, rs("L7KF1"))
            iDiv = TSDRound(iCurrChange, rs("L7KD1"))
        End If
        rs = Nothing
        ' iStavka is zero unless iPist and iPist - iAktsiaKap are positive and iVol is non-zero,
        ' so the divisor is always positive: iVol = 200, iPist = 1200, iAktsiaKap = 200 give 200 /
        ' 1000 = 0.2, with 3 passed to TSDRound.
        If iPist <= 0 Or (iPist - iAktsiaKap) <= 0 Or iVol = 0 Then
            iStavka = 0
        Else
            iStavka = TSDRound(iCurrChange, (iVol / (iPist - iAktsiaKap)), 3)
        End If

        ' Same smaller-of rule as the monthly WPTaxReturnL6T1 query, over WPTaxRetL7T2_09 rows of
        ' the period month, but with the rate for iPerEnd instead of iLastDay.
        rs = mSAFConnect.Parent.InitObject("SELECT SUM(case when (V8" + iSum2Base + "*" + SQLDouble(GetTax(iPerEnd) / 100) + ")<V9" + iSum2Base + " then round(V8" + iSum2Base + "*" + SQLDouble(GetTax(iPerEnd) / 100) + "," + iSQLDecimals + ") else round(V9" + iSum2Base + "," + iSQLDecimals + ") end) AS L7T2V10" + vbCrLf + _
                          "FROM WPTaxRetL7T2_09" + vbCrLf + _
                          "WHERE YEAR(V7)=" + CStr(Year(iPerEnd)) + " AND MONTH(V7)=" + CStr(Month(iPerEnd)))
        If Not rs.EOF Then iT2v7VasMakseSumm = TSDRound(iCurrChange, rs("L7T2V10"))
        rs = Nothing
        If Not mChildObj.EOF Then
            i21 = TSDRound(iCurrChange, CDec(mChildObj("L7R1")) * GetTax(iLastDay) / (100 - GetTax(iLastDay)))
            ' i22 is capped at i21: with iStavka = 0.2, L7R1 = 1000 and t = 20, i21 = 250 and i22
            ' = min(200, 250) = 200.
            i22 = SAFServFunctions.Min(CDbl(TSDRound(iCurrChange, (iStavka * CDec(mChildObj("L7R1"))))), i21)
            i23 = -CDec(SAFServFunctions.Min(CDbl(TSDRound(iCurrChange, (i21 - i22 - CDec(mChildObj("L7R4"))))), 0))
            i24 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, (i21 - i22 - CDec(mChildObj("L7R4"))))), 0)
            ' Keeps only the shortfall of the L7T1 balance, so a positive balance gives i26 = 0.
            i26 = -CDec(SAFServFunctions.Min(CDbl(TSDRound(iCurrChange, (CDec(mChildObj("L7T1R1")) + CDec(mChildObj("L7T1R2")) - CDec(mChildObj("L7T1R3")) - CDec(mChildObj("L7T1R4")) - CDec(mChildObj("L7T1R5")) - CDec(mChildObj("L7T1R6")) - CDec(mChildObj("L7T1R7"))))), 0))
            i27 = i26
            i28 = TSDRound(iCurrChange, (CDec(mChildObj("L7R7")) + i27) * GetTax(iLastDay) / (100 - GetTax(iLastDay)))
        End If
        i29 = i24 + i28
        i31 = iT2v7VasMakseSumm
        If Not mChildObj.EOF Then
            i32 = -CDec(SAFServFunctions.Min(CDbl(TSDRound(iCurrChange, (i29 - i31 - CDec(mChildObj("L7R13"))))), 0))
            i33 = SAFServFunctions.Max(CDbl(TSDRound(iCurrChange, i29 - i31 - CDec(mChildObj("L7R13")))), 0)
        End If
        ' Sums over this return's rows, each pair of columns added and rounded; XVTMAKS also adds
        ' the period month's WPTaxReturnL3 V8 total, and isnull turns an empty set into 0.
        rs = mSAFConnect.Parent.InitObject("SELECT round(isnull(SUM(L1V4+L2V7),0)," + iSQLDecimals + ") AS XVSMAKS" + vbCrLf + _
                                           vbTab + ", round(isnull(SUM(L1V9+L2V14),0)," + iSQLDecimals + ") AS XVAFMAKS" + vbCrLf + _
                                           vbTab + ", round(isnull(SUM(L1V8+L2V13),0)," + iSQLDecimals + ") AS XVKMAKS" + vbCrLf + _
                                           vbTab + ", round(isnull(SUM(L1V6+L2V10),0)+" + vbCrLf + _
                                           vbTab + vbTab + "isnull((SELECT SUM(V8" + iSum2Base + ") FROM WPTaxReturnL3 WHERE YearNum=" + CStr(Year(iPerEnd)) + " AND MonthNum=" + CStr(Month(iPerEnd)) + "),0)," + iSQLDecimals + ") AS XVTMAKS" + vbCrLf + _
                                           vbTab + ", round(isnull(SUM(L1V10),0)," + iSQLDecimals + ") AS XVPMAKS" + vbCrLf + _
                                           "FROM WPTaxReturnRow" + vbCrLf + _
                                           "WHERE IDWPTaxReturn=" + CStr(iIDRec))
        If Not rs.EOF Then
            iX11 = TSDRound(iCurrChange, rs("XVSMAKS"))
            iX10 = TSDRound(iCurrChange, rs("XVAFMAKS"))
            iPensMakse = TSDRound(iCurrChange, rs("XVKMAKS"))
            iAvansMakse = TSDRound(iCurrChange, rs("XVTMAKS"))
            iTklmSdOsMak = TSDRound(iCurrChange, rs("XVPMAKS"))
        End If
        rs = Nothing
        rs = mSAFConnect.Parent.InitObject("SELECT SUM(B.V8" + iSum2Base + ") AS INF1V8, SUM(B.V9" + iSum2Base + ") AS INF1V9" + vbCrLf + _
                                           "FROM WPTaxRetINF1_09 A INNER JOIN WPTaxRetINF1Row_09 B ON A.ID=B.IDWPTaxRetINF1_09" + vbCrLf + _
                                           "WHERE A.YearNum=" + CStr(Year(iPerEnd)) + " AND A.MonthNum=" + CStr(Month(iPerEnd)), , , , SAFRecordSetType.SAFStatic)
        If Not rs.EOF Then
            i7VasMakse = TSDRound(iCurrChange, rs("INF1V8"))
            i13VasMakse = TSDRound(iCurrChange, rs("INF1V9"))
        End If
        rs = Nothing
        ' Grouping by T2V2 and T2V3 can give several rows; only the first is read.
        rs = mSAFConnect.Parent.InitObject("SELECT A.T2V2, A.T2V3, SUM(B.V9" + iSum2Base + ") AS INF11V9, SUM(B.V10" + iSum2Base + ") AS INF11V10" + vbCrLf + _
                                           "FROM WPTaxRetINF11 A INNER JOIN WPTaxRetINF11Row B ON A.ID=B.IDWPTaxRetINF11" + vbCrLf + _
                                           "WHERE A.YearNum=" + CStr(Year(iPerEnd)) + " AND A.MonthNum=" + CStr(Month(iPerEnd)) + vbCrLf + _
                                           "GROUP BY A.T2V2, A.T2V3", , , , SAFRecordSetType.SAFStatic)
        If Not rs.EOF Then
            i35 = TSDRound(iCurrChange, rs("INF11V9"))
            i34 = TSDRound(iCurrChange, rs("INF11V10"))
            ' i25 is i35 - i34 - T2V3 and iInf11T2V3 subtracts T2V2 further: 900 - 300 - 100 =
            ' 500, then 500 - 50 = 450.
            i25 = i35 - i34 - CDec(TSDRound(iCurrChange, CDec(rs("T2V3"))))
            iInf11T2V3 = i25 - CDec(TSDRound(iCurrChange, CDec(rs("T2V2"))))
        End If
        rs = Nothing
        If Not mCallBack Is Nothing Then mCallBack.Notify(1001, enuSAFNotifies.SAFActivate, "")

        ' Columns and values pair by position: i1 goes to L4R15, i3 to L4R19, iT2v10 to L5R2,
        ' iStavka to L7K, i3Sum to XVASMAKS and i25 to INF11T2V1. A new column needs its value at
        ' the same place in the list; each number passes through SQLDouble.
        mSAFConnect.ExecuteSQL("INSERT INTO WPTaxRetExtras2_09(IDWPTaxReturn, IDWPTaxRetExtras_09" + vbCrLf + _
                                vbTab + ", L4R6, L4R7, L4R8, L4R15, L4R18, L4R19, L4R20, L4R21_1, L4R21_2, L4R23, L4R24" + vbCrLf + _
                                vbTab + ", L5R2, L5R3, L5R4, L5R5, L5R7, L5R8, L5R9, L5R10, L5R11, L5R12, L5R13, L5R14, L5R15, L5R16, L5R17, L5R18, L5R19, L5R20, L5R21, L5R22, L5R24" + vbCrLf + _
                                vbTab + ", L6T1V10, L6R4, L6R5_3, L6R7, L6R8, L6R26, L6R27, L6R28" + vbCrLf + _
                                vbTab + ", L7KT, L7KK1, L7KF1, L7KD1, L7K, L7T1R8, L7T2V10, L7R2, L7R3, L7R5, L7R6, L7R7_1, L7R8, L7R9, L7R10, L7R14, L7R15" + vbCrLf + _
                                vbTab + ", XVASMAKS, XVSMAKS, XVAFMAKS, XVKMAKS, XVTMAKS, XVPMAKS" + vbCrLf + _
                                vbTab + ", INF1V8, INF1V9, INF11V9, INF11V10, INF11T2V1, INF11T2V3)" + vbCrLf + _
                                "VALUES(" + CStr(iIDRec) + ", " + CStr(iIDMax) + vbCrLf + _
                                vbTab + ", " + SQLDouble(i4) + ", " + SQLDouble(i5) + ", " + SQLDouble(i6) + ", " + SQLDouble(i1) + ", " + SQLDouble(i2) + ", " + SQLDouble(i3) + ", " + SQLDouble(i51) + ", " + SQLDouble(i52) + ", " + SQLDouble(i53) + ", " + SQLDouble(i54) + ", " + SQLDouble(i69) + vbCrLf + _
                                vbTab + ", " + SQLDouble(iT2v10) + ", " + SQLDouble(i11) + ", " + SQLDouble(i12) + ", " + SQLDouble(i13) + ", " + SQLDouble(i14) + ", " + SQLDouble(i15) + ", " + SQLDouble(i16) + ", " + SQLDouble(iT2v11) + ", " + SQLDouble(i61) + ", " + SQLDouble(i62) + ", " + SQLDouble(i8) + ", " + SQLDouble(i9) + ", " + SQLDouble(i10) + ", " + SQLDouble(i17) + ", " + SQLDouble(i18) + ", " + SQLDouble(i19) + ", " + SQLDouble(iT2v12) + ", " + SQLDouble(i60) + ", " + SQLDouble(i63) + ", " + SQLDouble(i20) + ", " + SQLDouble(iJoob) + vbCrLf + _
                                vbTab + ", " + SQLDouble(iT2v7VasMakse) + ", " + SQLDouble(iT1v6) + ", " + SQLDouble(iT1v8) + ", " + SQLDouble(iT1v9) + ", " + SQLDouble(iT2v7) + ", " + SQLDouble(i47) + ", " + SQLDouble(i48) + ", " + SQLDouble(i49) + vbCrLf + _
                                vbTab + ", " + SQLDouble(iVol) + ", " + SQLDouble(iPist) + ", " + SQLDouble(iAktsiaKap) + ", " + SQLDouble(iDiv) + ", " + SQLDouble(iStavka) + ", " + SQLDouble(i26) + ", " + SQLDouble(iT2v7VasMakseSumm) + ", " + SQLDouble(i21) + ", " + SQLDouble(i22) + ", " + SQLDouble(i23) + ", " + SQLDouble(i24) + ", " + SQLDouble(i27) + ", " + SQLDouble(i28) + ", " + SQLDouble(i29) + ", " + SQLDouble(i31) + ", " + SQLDouble(i32) + ", " + SQLDouble(i33) + vbCrLf + _
                                vbTab + ", " + SQLDouble(i3Sum) + ", " + SQLDouble(iX11) + ", " + SQLDouble(iX10) + ", " + SQLDouble(iPensMakse) + ", " + SQLDouble(iAvansMakse) + ", " + SQLDouble(iTklmSdOsMak) + vbCrLf + _
                                vbTab + ", " + SQLDouble(i7VasMakse) + ", " + SQLDouble(i13VasMakse) + ", " + SQLDouble(i35) + ", " + SQLDouble(i34) + ", " + SQLDouble(i25) + ", " + SQLDouble(iInf11T2V3) + ")")
        If Not mCallBack Is Nothing Then mCallBack.Notify(1001, enuSAFNotifies.SAFActivate, "")
        ' Marks success so the shared exit below skips the error message.
        iDone = True
' This is reached on success and after an error alike; the message is shown only when iDone is
' not set.
ErrHand:
        ' Errors during cleanup are ignored so the callback still gets its final notice.
        On Error Resume Next
        rs = Nothing
        If Not mCallBack Is Nothing Then mCallBack.Notify(1001, enuSAFNotifies.SAFActivate, "")
        If Not iDone AndAlso Not mCallBack Is Nothing Then mCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault), SAFMsgBoxStyle.SAFMsgBoxOKOnly Or SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
    End Function
End Class
