Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WPVacation
    Implements ISAFObject

#Region " Methods "
	''' <summary>
	''' Builds the disability report for the WPVacation record given by the ID entry of pParams and
	''' returns True only when every step succeeds. It reads the report's filters, deletes earlier
	''' results, and for each matching disability writes one WPVacationAmount row per month of the
	''' six months before DocDate. It then groups those into WPVacationRow, computes rewarded
	''' amounts, splits each row into WPVacationMonth, and calls SwitchCurFields for all four
	''' tables. The optional CallBack entry gets progress and cancel checks. ReturnID or Cancelled
	''' is written back into pParams.
	''' </summary>
	Private Function CalculateDisabilityReport(ByRef pParams As ISAFParams) As Object
		Dim lXMLData As ISAFObject
		Dim lReturn As Boolean
		Dim lReport As ISAFObject
		Dim lDisabilityData As ISAFObject
		' lData holds three recordsets in turn: the month slices of one disability, the
		' WPVacationRow amounts, then the month split records. It is set to Nothing before each is
		' replaced.
		Dim lData As ISAFObject
		Dim lRow As Integer
		' Holds the ID of the WPVacationRow being split into months. A change of ID marks the
		' start of another row's month sequence.
		Dim lCreated As Integer
		Dim lCallBack As ISAFCallback = Nothing
        Dim lDayAmount As Decimal, lDayAmountBase As Decimal, lDayAmountRef As Decimal
		Dim lBeginDate As Date
		Dim lEndDate As Date
		' End date of the month slice emitted last. The next record of the same WPVacationRow is
		' compared with it to find a skipped month.
		Dim lPrevEnd As Date
		Dim lDisFilter As String
		' Holds the MissedCodes entries after the comma split, not disability records.
		Dim lDisabilities() As String
		Dim lPBeginDate As Date
		Dim lPEndDate As Date
		Dim lTariffDays As Double
		Dim lWorkDays As Double
		Dim lPayAccountFilter As String
		Dim lListParser As WQExprParser
		Dim lListParams As ISAFParams
		Dim lID As Integer
		Dim lNothing As Boolean
		Dim lMissedAccountIDs As String
		Dim lMissedCodes As String
        Dim lMissedPASQL As String
		Dim lMissedDays As Double
		Dim lHolidays1 As Double
        Dim lVacationAmount As Decimal, lVacationAmountBase As Decimal, lVacationAmountRef As Decimal
		' Holds the result of one AP() evaluation as an Object, because the parser can return
		' Nothing.
		Dim lExceptionCal As Object
		' The result stays False unless the end of the success path is reached. Every GoTo
		' ErrorPresent and every runtime error leaves it False.
		CalculateDisabilityReport = False
		' Any runtime error, including a failed CDate, CInt or CDec conversion or a failing SQL
		' statement, jumps to ErrorPresent with lReturn still False, so the error message is
		' shown.
		On Error GoTo ErrorPresent
		' The report ID is required. Without it nothing is deleted or calculated.
		If ParamsCount(pParams, "ID") < 1 Then
			GoTo ErrorPresent
		Else
			' A non-numeric ID makes CInt raise, which also lands in ErrorPresent.
			lID = CInt(ParamsValue(pParams, "ID", "1"))
		End If
		If pParams.Exists("CallBack") Then
			' The callback comes from the caller. Every later progress, cancel and message call
			' goes through it and is skipped when it is Nothing.
			lCallBack = ParamsValue(pParams, "CallBack")
		End If
		
		If Not lCallBack Is Nothing Then
			lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyShowProgress, "", 14)
		End If
		' Only one record is read, once, inside the With block that follows, so a forward-only
		' recordset is enough.
		lReport = mSAFConnect.Parent.InitObject("SELECT * FROM WPVacation WHERE ID=" & lID, "", "", "", SAFRecordSetType.SAFRecordSetForward)
		lMissedAccountIDs = ""
        lMissedCodes = ""
		lPayAccountFilter = ""
		lMissedPASQL = ""
		
        With lReport
            ' No WPVacation row with this ID ends the run as an error before anything is deleted.
            If .EOF Then GoTo ErrorPresent
            ' A date before 1900 in either bound counts as unset and ends the run as an error.
            If CDate(.Field("BeginDateFrom")) < #1/1/1900# OrElse CDate(.Field("BeginDateTo")) < #1/1/1900# Then
                GoTo ErrorPresent
            Else
                lPBeginDate = CDate(.Field("BeginDateFrom"))
                lPEndDate = CDate(.Field("BeginDateTo"))
                ' The default disability filter keeps disabilities whose DocDate falls between
                ' BeginDateFrom and BeginDateTo, both ends included. It assumes WRPersonDisability
                ' has the alias V, as in every query that appends it.
                lDisFilter = " AND (V.DocDate" & " BETWEEN " & SQLDate(lPBeginDate, False, True) & " AND " & SQLDate(lPEndDate, False, True) & ")"
            End If

            If Trim(CStr(.Field("WRPERSONIDS"))) <> "" Then
                ' lMissedPASQL collects the person filters on alias P. It is reused by the
                ' disability query and by the insert of rows for persons without a calculated row.
                lMissedPASQL = " AND P.ID IN (" & CleanReportIDList(Trim(CStr(.Field("WRPERSONIDS")))) & ")"
            End If
            If Trim(CStr(.Field("EREmployeeCatIDs"))) <> "" Then
                lMissedPASQL = lMissedPASQL & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL WHERE P.IDEREmployee=REL.IDEREmployee AND REL.IDEREmployeeCat IN (" & CleanReportIDList(Trim(CStr(.Field("EREmployeeCatIDs")))) & "))"
            End If
            If Trim(CStr(.Field("WRPayAccountIDs"))) <> "" Then
                ' lPayAccountFilter applies only to the WDocumentRow amounts summed into
                ' WPVacationAmount. It does not affect which days count as missed.
                lPayAccountFilter = " AND R.IDWRPayAccount IN (" & CleanReportIDList(Trim(CStr(.Field("WRPayAccountIDs")))) & ")"
            End If
            ' A category ID of 0 means no pay account category filter.
            If CInt(.Field("IDWRPayAccountCat")) <> 0 Then
                lPayAccountFilter = lPayAccountFilter & " AND EXISTS (SELECT * FROM WRPayAccountCatRel REL WHERE R.IDWRPayAccount=REL.IDWRPayAccount AND REL.IDWRPayAccountCat=" & CleanReportIDList(Trim(CStr(.Field("IDWRPayAccountCat")))) & ")"
            End If
            ' Only one source of missed days applies. MissedCodes wins over the missed account
            ' list, which wins over the missed account category.
            If Trim(CStr(.Field("MissedCodes"))) <> "" Then
                lMissedCodes = Trim(CStr(.Field("MissedCodes")))
            ElseIf Trim(CStr(.Field("MissedPAccountIDs"))) <> "" Then
                ' lMissedAccountIDs narrows which WDocumentRow rows are counted as missed days in
                ' the month slice query.
                lMissedAccountIDs = " AND R.IDWRPayAccount IN(" & CleanReportIDList(Trim(CStr(.Field("MissedPAccountIDs")))) & ")"
            ElseIf CInt(.Field("IDMissedPAccountCat")) <> 0 Then
                lMissedAccountIDs = " AND EXISTS (SELECT * FROM WRPayAccountCatRel REL WHERE R.IDWRPayAccount=REL.IDWRPayAccount AND REL.IDWRPayAccountCat=" & CleanReportIDList(Trim(CStr(.Field("IDMissedPAccountCat")))) & ")"
            End If
            If Trim(CStr(.Field("PersonDisabilityIDs"))) <> "" Then
                ' A list of disability IDs replaces the DocDate range instead of narrowing it.
                ' HolidaysNotTaken below is still appended.
                lDisFilter = " AND V.ID IN(" & CleanReportIDList(Trim(CStr(.Field("PersonDisabilityIDs")))) & ")"
            End If
            ' Option Compare Text makes this comparison case-insensitive. Any value other than YES
            ' or NO adds no filter.
            If CStr(.Field("PaidLeaveWithWages")) = "YES" Then
                lMissedPASQL = lMissedPASQL & " and P.PaidLeaveWithWages=1"
            ElseIf CStr(.Field("PaidLeaveWithWages")) = "NO" Then
                lMissedPASQL = lMissedPASQL & " and P.PaidLeaveWithWages=0"
            End If

            If CBool(.Field("HolidaysNotTaken")) Then
                lDisFilter = lDisFilter & " and V.HolidaysTaken=0"
            End If
        End With

        ' The user's table filter on persons narrows the same person set used for both inserts
        ' into WPVacationRow.
        Dim lPersonFilter As String = Trim(GetTableFilter(mSAFConnect, "WRPerson", True, "", False, False))
        ' A non-empty result is placed inside IN (...) against P.ID and appended to the person
        ' filter.
        If lPersonFilter <> "" Then
            lMissedPASQL = lMissedPASQL & " AND P.ID IN (" & lPersonFilter & ")"
        End If


        ' When categories are restricted, persons with no category at all stay included only if
        ' the filter reports empty categories as allowed.
        Dim lHasEmptyEREmployeeCats As Boolean = False
        lPersonFilter = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, lHasEmptyEREmployeeCats))
        If lPersonFilter <> "" Then
            lMissedPASQL &= vbCrLf & vbTab &
                "AND (EXISTS(SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN (" & lPersonFilter & "))" & If(lHasEmptyEREmployeeCats, " OR NOT EXISTS (SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee)", "") & ")"
        End If

        ' A rerun replaces earlier results for this report. Rows with no IDWPVacation are also
        ' cleared.
        mSAFConnect.ExecuteSQL("DELETE FROM WPVacationAmount WHERE (IDWPVacation=" & lID & " OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteSimple)
		' WPVacationYear is cleared here and switched at the end, but this method inserts nothing
		' into it.
		mSAFConnect.ExecuteSQL("DELETE FROM WPVacationMonth WHERE (IDWPVacation=" & lID & " OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteSimple)
		mSAFConnect.ExecuteSQL("DELETE FROM WPVacationYear WHERE (IDWPVacation=" & lID & " OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteSimple)
		' Each table is cleared for this report before recomputing, so the inserts below do not
		' add to rows from an earlier run.
		mSAFConnect.ExecuteSQL("DELETE FROM WPVacationRow WHERE (IDWPVacation=" & lID & " OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteForwardOnly)
		
		If Not lCallBack Is Nothing Then
            ' A cancel here leaves the report with no rows at all, because the deletes have
            ' already run.
            If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
		End If
		
		lNothing = CBool(mSAFConnect.GetUserOption(0, "Wages", "CountHolidaysIn", 0, False))
		
		' The parser parameters are created once and reused for every AP() evaluation. Each
		' evaluation overwrites BeginDate, EndDate, AmountField and WRPERSONIDS.
		lListParams = mSAFConnect.Parent.newISAFParams
		ParamsValue(lListParams, "SAFServer") = mSAFConnect.Parent
		ParamsValue(lListParams, "QueryTable") = "WQList"
		lListParser = New WQExprParser
        lListParser.Init(lListParams)
        ' WHERE 1=1 lets every built filter start with AND.
        lDisabilityData = mSAFConnect.Parent.InitObject("SELECT V.ID, V.IDWRPerson, V.BeginDate, V.EndDate, V.DocDate, P.WorkBeginDate AS PWBegin, P.WorkEndDate AS PWEnd" & vbCrLf &
            "FROM WRPersonDisability V INNER JOIN WRPerson P ON P.ID=V.IDWRPerson" & vbCrLf &
            "WHERE 1=1" &
        lMissedPASQL & lDisFilter, "", "", "", SAFRecordSetType.SAFRecordSetForward)
        ' The window bounds are recomputed from each disability's own DocDate. Two disabilities of
        ' one person with DocDates in different months therefore read different windows.
        Dim lPeriodPrevStart As Date
        Dim lPeriodPrevEnd As Date
		' Tells the month loop whether to advance the cursor after an insert. It is False only
		' when a gap month was emitted for the current record.
		Dim lNewPeriod As Boolean
		' Extra columns appended to the month slice query's select list, giving ExceptionCal,
		' ExceptionTar and ExceptionHol per slice.
		Dim lExceptionFilter As String
		' One month slice query runs per disability record. A person with two matching
		' disabilities is processed twice, and each pass writes rows tagged with its own
		' disability ID.
		Do While Not lDisabilityData.EOF
            ' The earnings window is the six whole months before the month of DocDate. A DocDate
            ' on day 17 of month 7 gives the first day of month 1 through the last day of month 6.
            lPeriodPrevStart = DateAdd(DateInterval.Month, -6, DateAdd(DateInterval.Day, 1 - CDate(lDisabilityData.Field("DocDate")).Day, CDate(lDisabilityData.Field("DocDate"))))
            ' The last day of the month before DocDate: the first day of DocDate's month minus one
            ' OLE date day.
            lPeriodPrevEnd = Date.FromOADate(DateAdd(DateInterval.Day, 1 - CDate(lDisabilityData.Field("DocDate")).Day, CDate(lDisabilityData.Field("DocDate"))).ToOADate - 1)


            ' Counts days of AddToWorkingYear vacations that overlap the month slice. The CASE
            ' expressions clip each vacation to A.BeginDate..A.EndDate.
            lExceptionFilter = "   , isnull((select count(Y.ID)" & vbCrLf &
                "             from WRPersonVacation X with (nolock)" & vbCrLf &
                "                 cross join SAFDay Y" & vbCrLf &
                "             where X.IDWRPerson=A.IDWRPerson and X.AddToWorkingYear=1 and Y.SAFDate between (case when X.BeginDate<A.BeginDate then A.BeginDate else X.BeginDate end) and (case when X.EndDate>A.EndDate then A.EndDate else X.EndDate end)),0) as ExceptionCal" & vbCrLf &
                "   , isnull((select sum(Y.TariffDay)" & vbCrLf &
                "             from WRPersonVacation X with (nolock)" & vbCrLf &
                "                 inner join Q_PersonCalendarDays Y on X.IDWRPerson=Y.IDWRPerson" & vbCrLf &
                "             where X.IDWRPerson=A.IDWRPerson and X.AddToWorkingYear=1 and Y.SAFDate between (case when X.BeginDate<A.BeginDate then A.BeginDate else X.BeginDate end) and (case when X.EndDate>A.EndDate then A.EndDate else X.EndDate end)),0) as ExceptionTar" & vbCrLf &
                "   , isnull((select count(Y.ID)" & vbCrLf &
                "             from WRPersonVacation X with (nolock)" & vbCrLf &
                "                 cross join WRHoliday Y" & vbCrLf &
                "             where X.IDWRPerson=A.IDWRPerson and X.AddToWorkingYear=1 and Y.BeginDate between (case when X.BeginDate<A.BeginDate then A.BeginDate else X.BeginDate end) and (case when X.EndDate>A.EndDate then A.EndDate else X.EndDate end)),0) as ExceptionHol"

            ' Subquery D gives one row per calendar month of the window from SAFDay. Subquery A
            ' clips each month to the person's work start and to a work end after 1899-12-30. A
            ' keeps only months ending on or after WorkBeginDate, and only when the person has a
            ' disability under lDisFilter. Subquery R counts missed days from document rows that
            ' begin and end in the same month. For example, a start on day 10 of the first month
            ' gives a slice from day 10 to that month's end. The left join keeps months without
            ' document rows.
            lData = mSAFConnect.Parent.InitObject("select A.IDWRPerson, A.YearNum, A.MonthNum, A.BeginDate, A.EndDate, R.DCount, R.TDCount, R.MDHCount, R.MDHCount2" & vbCrLf &
                "   , isnull((select count(*) from SAFDay X with (nolock) where X.SAFDate between A.BeginDate and A.EndDate),0) as CalendarDays" & vbCrLf &
                "   , isnull((select sum(TariffDay) from Q_PersonCalendarDays X where A.IDWRPerson=X.IDWRPerson and X.SAFDate between A.BeginDate and A.EndDate),0) as TariffDays" & vbCrLf &
                "   , isnull((select count(*) from WRHoliday X with (nolock) where X.BeginDate between A.BeginDate and A.EndDate),0) as Holidays" & vbCrLf &
                    lExceptionFilter & vbCrLf &
                    "from (select P.ID as IDWRPerson, D.yearNum, D.MonthNum, case when P.WorkBeginDate>D.BeginDate then P.WorkBeginDate else D.BeginDate end as BeginDate, case when P.WorkEndDate<D.EndDate and P.WorkEndDate>cast('1899-12-30T00:00:00' as datetime) then P.WorkEndDate else D.EndDate end as EndDate" & vbCrLf &
                "       from (select year(SAFDate) as YearNum, month(SAFDate) as MonthNum, min(SAFDate) as BeginDate, max(SAFDate) as EndDate from SAFDay with (nolock) where SAFDate between " & SQLDate(lPeriodPrevStart, False, True) & " and " & SQLDate(lPeriodPrevEnd, False, True) & " group by year(SAFDate), month(SAFDate)) D" & vbCrLf &
                "           cross join WRPerson P" & vbCrLf &
                "       where P.ID=" & CStr(lDisabilityData.Field("IDWRPerson")) & vbCrLf &
                "           and D.EndDate>=P.WorkBeginDate" & vbCrLf &
                "           and (select count(*) from WRPersonDisability V where P.ID=V.IDWRPerson" & lDisFilter & ")>0) A" & vbCrLf &
                "   left join (select A.IDWRPerson, year(A.BeginDate) AS YearNum, month(A.BeginDate) AS MonthNum" & vbCrLf &
                "             , sum(case when A.DayCount<0 then -1 else 1 end) as DCount, sum(case when A.DayCount<0 then -1 else 1 end*Q.TariffDay) AS TDCount" & vbCrLf &
                "             , sum(Q.Holiday) as MDHCount, sum(case when A.Type=N'A' then 0 else 1 end*Q.Holiday) as MDHCount2" & vbCrLf &
                "         from (select R.IDWRPerson, R.BeginDate, R.EndDate, R.DayCount, PA.Type" & vbCrLf &
                "                 from WDocumentRow R inner join WDAccount D on D.ID=R.IDWDocument" & vbCrLf &
                "                     inner join WRPayAccount PA on PA.ID=R.IDWRPayAccount" & vbCrLf &
                "                 where R.IDWRPerson=" & CStr(lDisabilityData.Field("IDWRPerson")) & " and month(R.BeginDate)=month(R.EndDate)" & lMissedAccountIDs & ") A" & vbCrLf &
                "             inner join Q_PersonCalendarDays Q on A.IDWRPerson=Q.IDWRPerson and Q.SAFDate between A.BeginDate and A.EndDate" & vbCrLf &
                "         group by A.IDWRPerson, year(A.BeginDate), month(A.BeginDate)" & vbCrLf &
                "     ) R on A.IDWRPerson=R.IDWRPerson and A.YearNum=R.YearNum and A.MonthNum=R.MonthNum",
                "", "", "", SAFRecordSetType.SAFRecordSetForward)


			With lData
				' Each record is one month slice of the current disability's person.
				Do While Not .EOF
					' DCount counts each covered calendar day +1, or -1 for rows with negative
					' DayCount. Holidays on rows whose pay account type is not 'A' are then
					' removed.
					lMissedDays = CDec(.Field("DCount")) - CDec(.Field("MDHCount2"))
                    lHolidays1 = CDec(.Field("MDHCount"))
                    lBeginDate = .Field("BeginDate")
					lEndDate = .Field("EndDate")
					' A MissedCodes list replaces the SQL-derived missed days entirely. The
					' holiday count is zeroed, and each code is evaluated with AP() over this
					' person's month slice and summed.
					If lMissedCodes <> "" Then
                        lExceptionCal = 0
						lMissedDays = 0
                        lHolidays1 = 0
                        ' Each comma-separated entry is put, as it stands, between quotes in
                        ' AP('...').
                        lDisabilities = Split(lMissedCodes, ",")
                        For lRow = 0 To UBound(lDisabilities)
                            ParamsValue(lListParams, "BeginDate") = lBeginDate
                            ParamsValue(lListParams, "EndDate") = lEndDate
                            ParamsValue(lListParams, "AmountField") = "DayCount"
                            ParamsValue(lListParams, "WRPERSONIDS") = .Field("IDWRPerson")
                            ' The expression is evaluated once per code over the same month slice
                            ' and person. The results are added together below.
                            lExceptionCal = lListParser.Evaluate("AP('" & lDisabilities(lRow) & "')", False)
                            ' A code that evaluates to Nothing adds 0 rather than failing the
                            ' conversion.
                            If IsNothing(lExceptionCal) Then
                                lExceptionCal = 0
                            End If
                            ' Several codes add up. For example, codes giving 2 and 1.5 make 3.5
                            ' missed days.
                            lMissedDays = lMissedDays + CDec(lExceptionCal)
                        Next
                    End If

					' Worked days equal calendar days minus missed days minus days of vacations
					' that count toward the working year. For example, 30 - 4 - 5 = 21.
					lTariffDays = CDec(.Field("CalendarDays")) - lMissedDays - CDec(.Field("ExceptionCal"))


					' A month slice with no calendar days and no worked days writes no amount row.
					If Not (lTariffDays = 0 And CDec(.Field("CalendarDays")) = 0) Then

						' Writes one WPVacationAmount row for this slice and disability. It sums
						' the amounts of document rows that begin and end in the slice's year and
						' month, filtered by lPayAccountFilter. Day amounts divide those sums by
						' the worked days, so 2100 over 21 worked days gives 100; with 0 worked
						' days they are 0. Missed stores missed days plus ExceptionCal, and
						' HolidayCount is always 0. IDWPVacationRow stays unset until the UPDATE
						' further down.
						mSAFConnect.ExecuteSQL("insert into WPVacationAmount(IDSAFUser, IDWPVacation, IDWRPerson, BeginDate, EndDate, IDWRPersonDisability" & vbCrLf &
							vbTab & ", Amount, AmountBase, AmountRef" & vbCrLf &
                                    vbTab & ", DayCount, HolidayCount, Missed, VacationException, WorkDays" & vbCrLf &
                                    vbTab & ", DayAmount, DayAmountBase, DayAmountRef)" & vbCrLf &
							"select " & mSAFConnect.UserID & ", " & lID & ", P.ID, " &
							SQLDate(lBeginDate, False, True) & ", " & SQLDate(lEndDate, False, True) & ", V.ID" & vbCrLf &
							vbTab & ", isnull(sum(R.Amount),0), isnull(sum(R.AmountBase),0), isnull(sum(R.AmountRef),0)" & vbCrLf &
                            vbTab & ", " & SQLDouble(.Field("CalendarDays")) & ", 0, " & SQLDouble(lMissedDays + CDec(.Field("ExceptionCal"))) & ", " & SQLDouble(.Field("ExceptionCal")) & ", " & SQLDouble(lTariffDays) & vbCrLf &
                                    If(lTariffDays <> 0, ", SUM(R.Amount)/" & SQLDouble(lTariffDays) & ", SUM(R.AmountBase)/" & SQLDouble(lTariffDays) & ", SUM(R.AmountRef)/" & SQLDouble(lTariffDays), ", 0, 0, 0") & vbCrLf &
							"from WRPerson P inner join WRPersonDisability V on P.ID=V.IDWRPerson" & vbCrLf &
							vbTab & "left join (select R.BeginDate, R.EndDate, R.IDWRPerson, R.Amount, R.AmountBase, R.AmountRef" & vbCrLf &
							"         from WDocumentRow R" & vbCrLf &
                                    "         where year(R.BeginDate)=" & CType(.Field("YearNum"), String) & " and month(R.BeginDate)=" & CType(.Field("MonthNum"), String) & vbCrLf &
                                    "             and year(R.EndDate)=" & CType(.Field("YearNum"), String) & " and month(R.EndDate)=" & CType(.Field("MonthNum"), String) & vbCrLf &
                                    "             " & lPayAccountFilter & ") R on P.ID=R.IDWRPerson" & vbCrLf &
                            "where P.WorkBeginDate<=" & SQLDate(lBeginDate, False, True) & " and P.ID=" & CType(.Field("IDWRPerson"), String) & " and V.ID=" & CType(lDisabilityData.Field("ID"), String) & vbCrLf &
                            "group by V.ID, P.ID", SQLExecuteEnum.SQLExecuteForwardOnly)
                    End If
                    ' Moves to the next month slice. Only the outer loop moves to the next
                    ' disability.
                    .NextRec()
				Loop
			End With
			' Releases the month recordset before the next disability builds a new one.
			lData = Nothing
			lDisabilityData.NextRec()
		Loop
		lDisabilityData = Nothing
        ' The parser parameters are no longer needed. The month split pass creates a fresh params
        ' object for each record.
        lListParams = Nothing
        ' Cancel checkpoint after all amount rows are written. Rows already inserted stay when the
        ' user cancels.
        If Not lCallBack Is Nothing Then
            If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
            If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
            If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
        End If

        ' Groups the amount rows into one WPVacationRow per person, pay account and disability.
        ' IDWRPayAccount is not set by the amount insert above. VacationDays counts the absence
        ' inclusively, so day 3 to day 12 gives 10. Day amounts are total amount over total worked
        ' days, for example (2100 + 2000) / (21 + 20) = 100. When worked days total 0, the total
        ' itself is used. SickFundRewDays is VacationDays minus rewarded and unrewarded days: 10 -
        ' 3 - 5 = 2. Vacation amounts start at 0 and are filled in by the next pass.
        mSAFConnect.ExecuteSQL("INSERT INTO WPVacationRow(IDSAFUser, IDWPVacation, IDWRPerson, IDWRPayAccount, IDWRPersonDisability, DisabilityDate, BeginDate, EndDate" &
        vbCrLf & vbTab & ", DayCount, HolidayCount, Missed, WorkDays, VacationDays" &
        vbCrLf & vbTab & ", AccountAmount, AccountAmountBase, AccountAmountRef" &
        vbCrLf & vbTab & ", DayAmount, DayAmountBase, DayAmountRef" &
        vbCrLf & vbTab & ", VacationAmount, VacationAmountBase, VacationAmountRef, RewardedPercent, RewardedDays, UnrewardedDays, SickFundRewDays)" &
        vbCrLf & "SELECT " & mSAFConnect.UserID & ", " & lID & ", W.IDWRPerson, W.IDWRPayAccount, V.ID, V.DocDate, V.BeginDate, V.EndDate" &
        vbCrLf & vbTab & ", SUM(W.DayCount), SUM(W.HolidayCount), SUM(W.Missed), SUM(W.Workdays), datediff(d,V.BeginDate,V.EndDate)+1" &
        vbCrLf & vbTab & ", SUM(W.Amount), SUM(W.AmountBase), SUM(W.AmountRef)" &
        vbCrLf & vbTab & ", case when sum(W.Workdays)=0 then sum(W.Amount) else sum(W.Amount)/sum(W.Workdays) end, case when sum(W.Workdays)=0 then sum(W.AmountBase) else sum(W.AmountBase)/sum(W.Workdays) end, case when sum(W.Workdays)=0 then sum(W.AmountRef) else sum(W.AmountRef)/sum(W.Workdays) end" &
        vbCrLf & vbTab & ", 0, 0, 0, V.RewardedPercent, V.RewardedDays, V.UnrewardedDays, datediff(d,V.BeginDate,V.EndDate)+1-V.RewardedDays-V.UnrewardedDays" &
        vbCrLf & "FROM WRPersonDisability V INNER JOIN WPVacationAmount W ON W.IDWRPerson=V.IDWRPerson" &
        vbCrLf & vbTab & "WHERE W.IDWPVacation=" & lID & " AND W.IDWRPersonDisability=V.ID" & lDisFilter &
        vbCrLf & "GROUP BY W.IDWRPerson, W.IDWRPayAccount, V.ID, V.DocDate, V.BeginDate, V.EndDate, V.RewardedPercent, V.RewardedDays, V.UnrewardedDays",
            SQLExecuteEnum.SQLExecuteForwardOnly)
		
		' Cancel checkpoint before rows are added for persons who got no calculated row.
		If Not lCallBack Is Nothing Then
            If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
        End If

		'insert disability rows of persons that got no calculated row
        mSAFConnect.ExecuteSQL("insert into WPVacationRow(IDSAFUser, IDWPVacation, IDWRPerson, IDWRPayAccount, IDWRPersonDisability, DisabilityDate, BeginDate, EndDate" & vbCrLf &
           "   , DayCount, HolidayCount, Missed, WorkDays, VacationDays" & vbCrLf &
           "   , AccountAmount, AccountAmountBase, AccountAmountRef, DayAmount, DayAmountBase, DayAmountRef, VacationAmount, VacationAmountBase, VacationAmountRef" & vbCrLf &
           "   , RewardedPercent, RewardedDays, UnrewardedDays, SickFundRewDays)" & vbCrLf &
        "select " & mSAFConnect.UserID & ", " & lID & ", P.ID, null, V.ID, V.DocDate, V.BeginDate, V.EndDate" & vbCrLf &
               "   , 0, 0, 0, 0, datediff(d,V.BeginDate,V.EndDate)+1" & vbCrLf &
               "   , 0, 0, 0, 0, 0, 0, 0, 0, 0" & vbCrLf &
               "   , V.RewardedPercent, V.RewardedDays, V.UnrewardedDays, datediff(d,V.BeginDate,V.EndDate)+1-V.RewardedDays-V.UnrewardedDays" & vbCrLf &
        "from WRPersonDisability V INNER JOIN WRPerson P ON P.ID=V.IDWRPerson" & vbCrLf &
        "where 1=1" & lMissedPASQL & lDisFilter & vbCrLf &
           "   and not exists (select * from WPVacationRow X where X.IDWPVacation=" & lID & " and P.ID=X.IDWRPerson)", SQLExecuteEnum.SQLExecuteForwardOnly)

		' Cancel checkpoint before the amount rows are linked to their WPVacationRow.
		If Not lCallBack Is Nothing Then
			If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
		End If


        ' Links each amount row to the WPVacationRow of the same person and disability so the
        ' month pass can join them.
        mSAFConnect.ExecuteSQL("update A" & vbCrLf & _
                                "set IDWPVacationRow=R.ID" & vbCrLf & _
                                "from WPVacationAmount A inner join WPVacationRow R on A.IDWRPerson=R.IDWRPerson" & vbCrLf & _
                                "WHERE A.IDWPVacation=" & lID & " AND R.IDWPVacation=" & lID &
                                " AND R.IDWRPersonDisability=A.IDWRPersonDisability", SQLExecuteEnum.SQLExecuteForwardOnly)

		
		' Cancel checkpoint before the rewarded amounts are computed.
		If Not lCallBack Is Nothing Then
			If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
		End If
		
        ' The left join leaves MinValue empty when the disability type has no rewarded pay
        ' account.
        lData = mSAFConnect.Parent.InitObject("SELECT R.ID, R.DayAmount, R.DayAmountBase, R.DayAmountRef, R.RewardedDays, R.RewardedPercent, A.MinValue" & vbCrLf &
            "FROM WPVacationRow R INNER JOIN WRPersonDisability PD ON PD.ID=R.IDWRPersonDisability" & vbCrLf &
            vbTab & "INNER JOIN WRDisability D ON D.ID=PD.IDWRDisability" & vbCrLf &
            vbTab & "LEFT JOIN WRPayAccount A ON A.ID=D.IDRewardedPayAcc" & vbCrLf &
            "WHERE R.IDWPVacation=" & lID, "", "", "", SAFRecordSetType.SAFRecordSetForward)
		' The row pass computes the rewarded amounts of each WPVacationRow of this report from its
		' unrounded day amounts.
		With lData
            Do While Not .EOF
                ' Amount = day amount × rewarded days × percent / 100. For example, 40 × 10 × 80 /
                ' 100 = 320. The unrounded day amount is used; rounding to 2 places happens only
                ' in the UPDATE below.
                lVacationAmount = CDec(.Field("DayAmount")) * CDec(.Field("RewardedDays")) * CDec(.Field("RewardedPercent")) / 100
                lVacationAmountBase = CDec(.Field("DayAmountBase")) * CDec(.Field("RewardedDays")) * CDec(.Field("RewardedPercent")) / 100
                lVacationAmountRef = CDec(.Field("DayAmountRef")) * CDec(.Field("RewardedDays")) * CDec(.Field("RewardedPercent")) / 100
				' A MinValue of 0 skips the nearest-multiple step and keeps the product as
				' computed.
				If CDec(.Field("MinValue")) <> 0 Then
                    ' Rounds to the nearest multiple of MinValue, working in hundredths. With
                    ' MinValue 0.05, 12.37 gives 1237 Mod 5 = 2 < 2.5, so it becomes 12.35. 12.38
                    ' gives 3, so it becomes 12.40, and an exact half rounds up. A negative amount
                    ' gives a negative remainder and always takes this branch.
                    If (lVacationAmount * 100) Mod (CDec(.Field("MinValue")) * 100) < (CDec(.Field("MinValue")) * 100) / 2 Then
                        lVacationAmount = lVacationAmount - ((lVacationAmount * 100) Mod (CDec(.Field("MinValue")) * 100)) / 100
                    Else
                        lVacationAmount = lVacationAmount + ((CDec(.Field("MinValue")) * 100) - ((lVacationAmount * 100) Mod (CDec(.Field("MinValue")) * 100))) / 100
                    End If
                    If (lVacationAmountBase * 100) Mod (CDec(.Field("MinValue")) * 100) < (CDec(.Field("MinValue")) * 100) / 2 Then
                        lVacationAmountBase = lVacationAmountBase - ((lVacationAmountBase * 100) Mod (CDec(.Field("MinValue")) * 100)) / 100
                    Else
                        lVacationAmountBase = lVacationAmountBase + ((CDec(.Field("MinValue")) * 100) - ((lVacationAmountBase * 100) Mod (CDec(.Field("MinValue")) * 100))) / 100
                    End If
                    If (lVacationAmountRef * 100) Mod (CDec(.Field("MinValue")) * 100) < (CDec(.Field("MinValue")) * 100) / 2 Then
                        lVacationAmountRef = lVacationAmountRef - ((lVacationAmountRef * 100) Mod (CDec(.Field("MinValue")) * 100)) / 100
                    Else
                        lVacationAmountRef = lVacationAmountRef + ((CDec(.Field("MinValue")) * 100) - ((lVacationAmountRef * 100) Mod (CDec(.Field("MinValue")) * 100))) / 100
                    End If
                End If
                ' Writes the day amounts rounded to 2 places, together with the vacation amounts.
                ' The month split pass reads these rounded day amounts, so this update must come
                ' before it.
                mSAFConnect.ExecuteSQL("UPDATE WPVacationRow" & vbCrLf & _
                    "SET DayAmount=" & SQLDouble(Round(.Field("DayAmount"), 2)) & ", DayAmountBase=" & SQLDouble(Round(.Field("DayAmountBase"), 2)) & ", DayAmountRef=" & SQLDouble(Round(.Field("DayAmountRef"), 2)) & vbCrLf & _
                    vbTab & ", VacationAmount=" & SQLDouble(lVacationAmount) & ", VacationAmountBase=" & SQLDouble(lVacationAmountBase) & ", VacationAmountRef=" & SQLDouble(lVacationAmountRef) & vbCrLf & _
                    "WHERE ID=" & CStr(.Field("ID")), SQLExecuteEnum.SQLExecuteSimple)
                ' The update runs against a different statement while this forward-only cursor
                ' keeps its position.
                .NextRec()
            Loop
        End With
        ' Releases the row pass recordset before the month split query reuses lData.
        lData = Nothing

        If Not lCallBack Is Nothing Then
            ' Cancel checkpoint before the month split.
            If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
        End If
        ' Subquery V gives the calendar months of each row's BeginDate and EndDate. For example,
        ' day 20 of month 3 gives the first to the last day of month 3, computed as one month
        ' later minus one day. UNION removes the duplicate when both dates fall in the same month.
        ' Subquery A adds the linked amount slices. Sorting by row ID and month start lets the
        ' loop below spot a new row and a skipped month.
        lData = mSAFConnect.Parent.InitObject("SELECT R.ID, R.IDWRPerson, R.BeginDate, R.EndDate, R.VacationDays" & vbCrLf & _
            vbTab & ", (SELECT MAX(PA.MinValue) FROM WRPersonDisability PD INNER JOIN WRDisability D ON D.ID=PD.IDWRDisability INNER JOIN WRPayAccount PA ON PA.ID=D.IDRewardedPayAcc WHERE PD.ID=R.IDWRPersonDisability) AS MinValue" & vbCrLf & _
            vbTab & ", R.DayAmount, R.DayAmountBase, R.DayAmountRef, R.VacationAmount, R.VacationAmountBase, R.VacationAmountRef" & vbCrLf & _
            vbTab & ",isnull(V.BeginDate,A.BeginDate) as VBegin, isnull(V.EndDate,A.EndDate) as VEnd" & vbCrLf & _
            vbTab & ", A.VacationDays AS AVacationDays, A.DayAmount AS ADayAmount, A.DayAmountBase AS ADayAmountBase, A.DayAmountRef AS ADayAmountRef" & vbCrLf & _
            "FROM WPVacationRow R" & vbCrLf & _
            vbTab & "LEFT JOIN (SELECT V.ID, DATEADD(d,1-DAY(V.BeginDate),V.BeginDate) AS BeginDate, DATEADD(m,1,DATEADD(d,1-DAY(V.BeginDate),V.BeginDate))-1 AS EndDate" & vbCrLf & _
            vbTab & vbTab & vbTab & "FROM WPVacationRow V" & vbCrLf & _
            vbTab & vbTab & vbTab & "WHERE V.IDWPVacation=" & lID & vbCrLf & _
            vbTab & vbTab & vbTab & "UNION SELECT V.ID, DATEADD(d,1-DAY(V.EndDate),V.EndDate) AS BeginDate, DATEADD(m,1,DATEADD(d,1-DAY(V.EndDate),V.EndDate))-1 AS EndDate" & vbCrLf & _
            vbTab & vbTab & vbTab & "FROM WPVacationRow V" & vbCrLf & _
            vbTab & vbTab & vbTab & "WHERE V.IDWPVacation=" & lID & " ) V ON R.ID=V.ID" & vbCrLf & _
            vbTab & "LEFT JOIN (SELECT IDWPVacationRow, BeginDate, EndDate, VacationDays, DayAmount, DayAmountBase, DayAmountRef" & vbCrLf & _
            vbTab & vbTab & vbTab & "FROM WPVacationAmount" & vbCrLf & _
            vbTab & vbTab & vbTab & "WHERE IDWPVacation=" & lID & ") A ON R.ID=A.IDWPVacationRow" & vbCrLf & _
            "WHERE R.IDWPVacation=" & lID & vbCrLf & _
            "ORDER BY R.ID, V.BeginDate, A.BeginDate", "", "", "", SAFRecordSetType.SAFRecordSetForward)

        ' A WRHoliday object is created only to run WorkdayCount for each clipped month.
        lXMLData = mSAFConnect.Parent.NewObject("WRHoliday")
        With lData
            Do While Not .EOF
                ' Clips the month to the absence period. VBegin and VEnd fall back to the amount
                ' row's dates when no month row joined.
                lBeginDate = If(CDate(.Field("BeginDate")) < CDate(.Field("VBegin")), CDate(.Field("VBegin")), CDate(.Field("BeginDate")))
                lEndDate = If(CDate(.Field("EndDate")) > CDate(.Field("VEnd")), CDate(.Field("VEnd")), CDate(.Field("EndDate")))
                ' lCreated starts at 0, so the first record of every WPVacationRow counts as a new
                ' period and is never gap-filled.
                If lCreated <> CInt(.Field("ID")) Then
                    ' Remembers the current row so the following records of the same row take the
                    ' gap test.
                    lCreated = CInt(.Field("ID"))
                    ' The first record of a row is inserted and the cursor then moves on.
                    lNewPeriod = True
                Else
                    ' When the month after the previous slice starts before this record's month,
                    ' this fills the gap with that whole month and keeps the same record
                    ' (lNewPeriod False). For an absence running from month 3 to month 5, the
                    ' union yields months 3 and 5, so month 4 is emitted here before month 5 is
                    ' read.
                    If Date.FromOADate(lPrevEnd.ToOADate + 1) < lBeginDate Then
                        lBeginDate = Date.FromOADate(lPrevEnd.ToOADate + 1)
                        ' The end of the gap month is one month after its start minus one day.
                        lEndDate = Date.FromOADate(DateAdd(DateInterval.Month, 1, lBeginDate).ToOADate - 1)
                        lNewPeriod = False
                    Else
                        lNewPeriod = True
                    End If
                End If
                ' The next record's gap test compares against this end, including the end of a gap
                ' month just emitted.
                lPrevEnd = lEndDate
                ' A fresh params object for each record, so a WorkDays value from the previous
                ' call is not read again.
                lListParams = mSAFConnect.Parent.newISAFParams
                ParamsValue(lListParams, "BeginDate") = lBeginDate
                ParamsValue(lListParams, "EndDate") = lEndDate
                ParamsValue(lListParams, "IDWRPerson") = .Field("IDWRPerson")
                ParamsValue(lListParams, "Calendar") = True
                ' WorkdayCount returns its result in the WorkDays entry of the same params.
                lXMLData.Execute("WorkdayCount", lListParams, 0)
                ' The worked days of the clipped month become VacationDays and the multiplier of
                ' the month amounts.
                lWorkDays = CDec(ParamsValue(lListParams, "WorkDays"))
                lListParams = Nothing
                ' These are the day amounts rounded to 2 places by the row pass update.
                lDayAmount = CDec(.Field("DayAmount"))
                lDayAmountBase = CDec(.Field("DayAmountBase"))
                lDayAmountRef = CDec(.Field("DayAmountRef"))
                ' Month amount = day amount × working days from WorkdayCount, rounded to cents
                ' before the MinValue step.
                lVacationAmount = Round(lDayAmount * lWorkDays, 2)
                lVacationAmountBase = Round(lDayAmountBase * lWorkDays, 2)
                lVacationAmountRef = Round(lDayAmountRef * lWorkDays, 2)

                If CDec(.Field("MinValue")) <> 0 Then
                    ' Same nearest-multiple rounding as in the row pass, applied to the amount
                    ' already rounded to cents.
                    If (lVacationAmount * 100) Mod (CDec(.Field("MinValue")) * 100) < (CDec(.Field("MinValue")) * 100) / 2 Then
                        lVacationAmount = lVacationAmount - ((lVacationAmount * 100) Mod (CDec(.Field("MinValue")) * 100)) / 100
                    Else
                        lVacationAmount = lVacationAmount + ((CDec(.Field("MinValue")) * 100) - ((lVacationAmount * 100) Mod (CDec(.Field("MinValue")) * 100))) / 100
                    End If
                    If (lVacationAmountBase * 100) Mod (CDec(.Field("MinValue")) * 100) < (CDec(.Field("MinValue")) * 100) / 2 Then
                        lVacationAmountBase = lVacationAmountBase - ((lVacationAmountBase * 100) Mod (CDec(.Field("MinValue")) * 100)) / 100
                    Else
                        lVacationAmountBase = lVacationAmountBase + ((CDec(.Field("MinValue")) * 100) - ((lVacationAmountBase * 100) Mod (CDec(.Field("MinValue")) * 100))) / 100
                    End If
                    If (lVacationAmountRef * 100) Mod (CDec(.Field("MinValue")) * 100) < (CDec(.Field("MinValue")) * 100) / 2 Then
                        lVacationAmountRef = lVacationAmountRef - ((lVacationAmountRef * 100) Mod (CDec(.Field("MinValue")) * 100)) / 100
                    Else
                        lVacationAmountRef = lVacationAmountRef + ((CDec(.Field("MinValue")) * 100) - ((lVacationAmountRef * 100) Mod (CDec(.Field("MinValue")) * 100))) / 100
                    End If
                End If
                ' Interim month rows are written with a null IDSAFUser. This marks them for the
                ' merge and delete that follow.
                mSAFConnect.ExecuteSQL("INSERT INTO WPVacationMonth (IDWPVacation, IDWPVacationRow, IDSAFUser, IDWRPerson" & vbCrLf & _
                        vbTab & ", BeginDate, EndDate, VacationDays" & vbCrLf & _
                        vbTab & ", DayAmount, DayAmountBase, DayAmountRef, VacationAmount" & vbCrLf & _
                        vbTab & ", VacationAmountBase, VacationAmountRef)" & vbCrLf & _
                        "VALUES (" & lID & ", " & CStr(.Field("ID")) & ", null, " & CStr(.Field("IDWRPerson")) & vbCrLf & _
                        vbTab & ", " & SQLDate(lBeginDate, False, False) & ", " & SQLDate(lEndDate, False, False) & ", " & SQLDouble(lWorkDays) & vbCrLf & _
                        vbTab & ", " & SQLDouble(lDayAmount) & ", " & SQLDouble(lDayAmountBase) & ", " & SQLDouble(lDayAmountRef) & vbCrLf & _
                        vbTab & ", " & SQLDouble(lVacationAmount) & ", " & SQLDouble(lVacationAmountBase) & ", " & SQLDouble(lVacationAmountRef) & ")", SQLExecuteEnum.SQLExecuteForwardOnly)
                ' The cursor advances only when no gap month was emitted, so one record can
                ' produce several WPVacationMonth rows.
                If lNewPeriod Then
                    ' When a gap month was emitted, the same record is read again on the next loop
                    ' pass. It is then compared against the gap month's end.
                    .NextRec()
                End If
            Loop
        End With
        ' Both objects are released before the merge statements run.
        lData = Nothing
        lXMLData = Nothing
        ' The left join to WPVacationAmount can repeat a month. Grouping by row, person and month
        ' merges the repeats into one row owned by the current user.
        mSAFConnect.ExecuteSQL("INSERT INTO WPVacationMonth (IDWPVacation, IDWPVacationRow, IDSAFUser, IDWRPerson, BeginDate, EndDate, VacationDays" & vbCrLf & _
            vbTab & ", DayAmount, DayAmountBase, DayAmountRef, VacationAmount, VacationAmountBase, VacationAmountRef)" & vbCrLf & _
            "select " & lID & ", IDWPVacationRow, " & mSAFConnect.UserID & ", IDWRPerson, BeginDate, EndDate, VacationDays" & vbCrLf & _
            vbTab & ", max(DayAmount), max(DayAmountBase), max(DayAmountRef), max(VacationAmount), max(VacationAmountBase), max(VacationAmountRef)" & vbCrLf & _
            "from WPVacationMonth" & vbCrLf & _
            "WHERE idsafuser is null" & vbCrLf & _
            vbTab & "and exists(select * from WPVacationRow R where R.IDWPVacation=" & lID & " and R.ID=WPVacationMonth.IDWPVacationRow)" & vbCrLf & _
            "group by IDWPVacationRow, IDWRPerson, BeginDate, EndDate, VacationDays" & vbCrLf & _
            "order by IDWPVacationRow, IDWRPerson, BeginDate", SQLExecuteEnum.SQLExecuteForwardOnly)

        ' Must run after the merge, or the interim rows would be gone before their maximum is taken.
        mSAFConnect.ExecuteSQL("DELETE FROM WPVacationMonth" & vbCrLf & _
            "WHERE idsafuser is null" & vbCrLf & _
            vbTab & "and exists(select * from WPVacationRow R where R.IDWPVacation=" & lID & " and R.ID=WPVacationMonth.IDWPVacationRow)", SQLExecuteEnum.SQLExecuteForwardOnly)

		' Cancel checkpoint before the currency fields are switched.
		If Not lCallBack Is Nothing Then
			If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
		End If

        ' The four tables are switched in this order, each limited to this report. If any switch
        ' fails, the run goes to ErrorPresent as a failure, with all computed rows left in place.
        If Not SwitchCurFields(mSAFConnect, "WPVacationRow", pParams, "IDWPVacation=" & lID) Then
            GoTo ErrorPresent
        End If
        If Not SwitchCurFields(mSAFConnect, "WPVacationAmount", pParams, "IDWPVacation=" & lID) Then
            GoTo ErrorPresent
        End If
        If Not SwitchCurFields(mSAFConnect, "WPVacationMonth", pParams, "IDWPVacation=" & lID) Then
            GoTo ErrorPresent
        End If
        If Not SwitchCurFields(mSAFConnect, "WPVacationYear", pParams, "IDWPVacation=" & lID) Then
            GoTo ErrorPresent
        End If
		
		' ReturnID is written only on the success path.
		ParamsValue(pParams, "ReturnID") = lID
		
		' The connection's current-table attribute is assigned twice. After both lines it holds
		' WPVacationAmount.
		mSAFConnect.Attributes(ISAFConnectAttributeEnum.ISAFConnectAttributeCurrentTable) = "WPVacationRow"
		mSAFConnect.Attributes(ISAFConnectAttributeEnum.ISAFConnectAttributeCurrentTable) = "WPVacationAmount"

        ' lReturn True suppresses the error message at ErrorPresent. The function result True is
        ' what the caller sees.
        lReturn = True
        CalculateDisabilityReport = True

' Success also reaches this label. lReturn decides whether the error message is shown.
ErrorPresent:
		' Errors raised during cleanup are ignored, so they cannot jump back into this handler.
		On Error Resume Next
		lData = Nothing
		
		If Not lCallBack Is Nothing Then
			' The result of this last check is ignored. It only lets the callback process the
			' final state.
			lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing)
			If Not lReturn Then
				' The message text is translated through the parent object before it is shown.
				lCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLangClient, SAFLanguageEnum.SAFLangDatabase), SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
			End If
			' The progress display is hidden on both success and failure.
			lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyHideProgress, "", Nothing)
		End If
		' Keeps the success and error paths from falling through into Cancelled.
		Exit Function
' Cancelling only sets the Cancelled flag. Rows written before the cancel remain.
Cancelled:
		' The cancel path returns False and skips ErrorPresent, so it neither shows the error
		' message nor hides the progress display.
		ParamsValue(pParams, "Cancelled") = True
	End Function

	''' <summary>
	''' Keeps only digits, commas and spaces so the text can go into an SQL IN list. For example,
	''' "12;x7, 15" becomes "127, 15". Nothing or an empty input returns an empty string.
	''' </summary>
	Private Function CleanReportIDList(ByVal pValue As String) As String
		Dim lResult As New System.Text.StringBuilder
		' Returns before the loop, because For Each over Nothing would fail.
		If pValue Is Nothing Then Return ""
		For Each lChar As Char In pValue
			' Every character outside the allowed set is dropped, including minus signs and dots,
			' so "-3.5" becomes "35".
			If "0123456789, ".IndexOf(lChar) >= 0 Then lResult.Append(lChar)
		Next
		Return lResult.ToString
	End Function
#End Region
End Class
