Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WPVacation
    Implements ISAFObject

#Region " Methods "
	''' <summary>
	''' A report of TYPE V calculates the persons' vacations; any other type is a disability
	''' report.
	''' </summary>
	Private Function MakeReport(ByRef pParams As ISAFParams) As Object
		' Only the Type column is read, using a forward-only recordset bound to the report ID
		' taken from the parameters.
		Dim lReport As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Type FROM WPVacation WHERE ID=@p0", "", "", "", SAFRecordSetType.SAFRecordSetForward, New Object() {ParamsValue(pParams, "ID", "1")})
		' Option Compare Text makes the comparison case-insensitive, so "v" also selects the
		' vacation report. A missing report row falls through to the disability report.
		If Not lReport.EOF AndAlso CStr(lReport.Field("Type")) = "V" Then
			MakeReport = CalculateVacationReport(pParams)
		Else
			MakeReport = CalculateDisabilityReport(pParams)
		End If
	End Function

	''' <summary>
	''' Vacation pay: the average day pay of the earnings over ACCOUNTBEGDATE..ACCOUNTENDDATE
	''' times the vacation's days without holidays, as rows of VacationType V with their months.
	''' Pay and extra pay accounts are the earnings; the days of missed, vacation and social pay
	''' accounts (or of MissedCodes) and of AddToWorkingYear vacations are left out of the days
	''' the earnings are averaged over. The vacation pay accounts' MinValue rounds the pay.
	''' </summary>
	Private Function CalculateVacationReport(ByRef pParams As ISAFParams) As Object
		Dim lReport As ISAFObject
		Dim lData As ISAFObject
		Dim lHoliday As ISAFObject
		Dim lCallBack As ISAFCallback = Nothing
		Dim lID As Integer
		Dim lValues() As Object
		Dim lPersonSQL As String = ""
		Dim lVacFilter As String
		Dim lPayFilter As String
		Dim lMissedFilter As String = "1=0"
		Dim lMissedCodes() As String = {}
		Dim lAccountBeg As Date, lAccountEnd As Date
		Dim lBeginDate As Date, lEndDate As Date, lMonth As Date
		Dim lMissedDays As Double
		Dim lExceptionCal As Object
		Dim lMinValue As Decimal
		Dim lDays As Double
		Dim lDayAmount As Decimal, lDayAmountBase As Decimal, lDayAmountRef As Decimal
		Dim lAmount As Decimal, lAmountBase As Decimal, lAmountRef As Decimal
		Dim lVacationAmount As Decimal, lVacationAmountBase As Decimal, lVacationAmountRef As Decimal
		Dim lListParser As WQExprParser
		Dim lListParams As ISAFParams
		Dim lReturn As Boolean
		' The result stays False unless the run reaches the end and sets lReturn, so cancelling or
		' failing returns False.
		CalculateVacationReport = False
		' Any runtime error jumps to ErrorPresent while lReturn is still False. The user then gets
		' the report error message and the progress bar is hidden.
		On Error GoTo ErrorPresent
		' Without an ID parameter nothing is read or deleted, and the call goes straight to the
		' error path.
		If ParamsCount(pParams, "ID") < 1 Then GoTo ErrorPresent
		lID = CInt(ParamsValue(pParams, "ID", "1"))
		If pParams.Exists("CallBack") Then
			lCallBack = ParamsValue(pParams, "CallBack")
		End If
		If Not lCallBack Is Nothing Then
			lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyShowProgress, "", 14)
		End If
		' The report's settings row stays open in lReport. CalculateBalance and
		' VacationBalanceBegin are read from it again after all rows are written.
		lReport = mSAFConnect.Parent.InitObject("SELECT * FROM WPVacation WHERE ID=@p0", "", "", "", SAFRecordSetType.SAFRecordSetForward, New Object() {lID})
		With lReport
			' An unknown report ID is treated as an error before any table is cleared.
			If .EOF Then GoTo ErrorPresent
			' @p0 to @p3 are the same in every statement that takes these filters: the report,
			' BeginDateFrom, BeginDateTo and the user.
			lValues = New Object() {lID, CDate(.Field("BeginDateFrom")), CDate(.Field("BeginDateTo")), mSAFConnect.UserID}
			' The earnings period bounds every amount row. Its months are walked from the first of
			' AccountBegDate's month up to AccountEndDate.
			lAccountBeg = CDate(.Field("AccountBegDate"))
			lAccountEnd = CDate(.Field("AccountEndDate"))
			' An explicit list of person vacations replaces the date range. Otherwise every
			' vacation beginning between BeginDateFrom and BeginDateTo, both inclusive, is taken.
			If Trim(CStr(.Field("PersonVacationIDs"))) <> "" Then
				lVacFilter = " AND V.ID IN (" & CleanReportIDList(Trim(CStr(.Field("PersonVacationIDs")))) & ")"
			Else
				lVacFilter = " AND V.BeginDate BETWEEN @p1 AND @p2"
			End If
			If Trim(CStr(.Field("WRPERSONIDS"))) <> "" Then
				' The person restrictions are collected in one string that the amount loop and the
				' row insert both use, so both select the same vacations.
				lPersonSQL = " AND P.ID IN (" & CleanReportIDList(Trim(CStr(.Field("WRPERSONIDS")))) & ")"
			End If
			If Trim(CStr(.Field("EREmployeeCatIDs"))) <> "" Then
				lPersonSQL = lPersonSQL & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL WHERE P.IDEREmployee=REL.IDEREmployee AND REL.IDEREmployeeCat IN (" & CleanReportIDList(Trim(CStr(.Field("EREmployeeCatIDs")))) & "))"
			End If
			' Any value other than YES or NO, compared without case, leaves PaidLeaveWithWages
			' unfiltered.
			If CStr(.Field("PaidLeaveWithWages")) = "YES" Then
				lPersonSQL = lPersonSQL & " and P.PaidLeaveWithWages=1"
			ElseIf CStr(.Field("PaidLeaveWithWages")) = "NO" Then
				lPersonSQL = lPersonSQL & " and P.PaidLeaveWithWages=0"
			End If
			' The leading 1=1 keeps the group valid when no accounts are given, and then every
			' document row counts as earnings. IDs and category 0 give "(1=1 AND R.IDWRPayAccount
			' IN (<list>))".
			lPayFilter = "(1=1" & AccountFilter(.Field("WRPayAccountIDs"), .Field("IDWRPayAccountCat"), "R.IDWRPayAccount") & ")"
			' Extra pay is ORed in only when it has a filter, because an empty "(1=1)" would make
			' every row count as earnings.
			If AccountFilter(.Field("ExtraPAccountIDs"), .Field("IDExtraPACat"), "R.IDWRPayAccount") <> "" Then
				lPayFilter = lPayFilter & " OR (1=1" & AccountFilter(.Field("ExtraPAccountIDs"), .Field("IDExtraPACat"), "R.IDWRPayAccount") & ")"
			End If
			' As in the disability report, MissedCodes wins over the missed pay accounts.
			If Trim(CStr(.Field("MissedCodes"))) <> "" Then
				' Each code is trimmed later, when it is evaluated. When codes are given, the
				' missed pay accounts are not added to lMissedFilter.
				lMissedCodes = Split(Trim(CStr(.Field("MissedCodes"))), ",")
			ElseIf AccountFilter(.Field("MissedPAccountIDs"), .Field("IDMissedPAccountCat"), "R.IDWRPayAccount") <> "" Then
				' lMissedFilter starts as 1=0, so it matches nothing until a group is ORed in.
				' With social accounts only, it reads "1=0 OR (1=1 AND ...)".
				lMissedFilter = lMissedFilter & " OR (1=1" & AccountFilter(.Field("MissedPAccountIDs"), .Field("IDMissedPAccountCat"), "R.IDWRPayAccount") & ")"
			End If
			If AccountFilter(.Field("SocialPAccountIDs"), .Field("IDSocialPACat"), "R.IDWRPayAccount") <> "" Then
				lMissedFilter = lMissedFilter & " OR (1=1" & AccountFilter(.Field("SocialPAccountIDs"), .Field("IDSocialPACat"), "R.IDWRPayAccount") & ")"
			End If
			If AccountFilter(.Field("VacationPAccountIDs"), .Field("IDVacationPACat"), "R.IDWRPayAccount") <> "" Then
				lMissedFilter = lMissedFilter & " OR (1=1" & AccountFilter(.Field("VacationPAccountIDs"), .Field("IDVacationPACat"), "R.IDWRPayAccount") & ")"
				' This query reads WRPayAccount itself, so the filter is built on R.ID. The
				' largest MinValue among the vacation accounts is used, or 0 when none is set.
				' lMinValue stays 0 when no vacation accounts are given, and RoundToMinValue then
				' leaves amounts as they are.
				lData = mSAFConnect.Parent.InitObject("SELECT isnull(MAX(R.MinValue),0) AS MinValue FROM WRPayAccount R WHERE 1=1" & AccountFilter(.Field("VacationPAccountIDs"), .Field("IDVacationPACat"), "R.ID"), "", "", "", SAFRecordSetType.SAFRecordSetForward)
				lMinValue = CDec(lData.Field("MinValue"))
			End If
		End With

		' The user's table filters on persons and their categories, as in the disability report.
		Dim lPersonFilter As String = Trim(GetTableFilter(mSAFConnect, "WRPerson", True, "", False, False))
		' The table filter is used as a subquery inside IN, so it has to return person IDs.
		If lPersonFilter <> "" Then
			lPersonSQL = lPersonSQL & " AND P.ID IN (" & lPersonFilter & ")"
		End If
		Dim lHasEmptyEREmployeeCats As Boolean = False
		lPersonFilter = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, lHasEmptyEREmployeeCats))
		If lPersonFilter <> "" Then
			' When lHasEmptyEREmployeeCats is True, persons with no category relation at all also
			' pass the category filter.
			lPersonSQL &= " AND (EXISTS(SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN (" & lPersonFilter & "))" & If(lHasEmptyEREmployeeCats, " OR NOT EXISTS (SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee)", "") & ")"
		End If

		' Rows of this report, and rows with no report, are cleared from all four result tables
		' before anything is inserted. Only @p0 of lValues is used here.
		mSAFConnect.ExecuteSQL("DELETE FROM WPVacationAmount WHERE (IDWPVacation=@p0 OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteSimple, lValues)
		mSAFConnect.ExecuteSQL("DELETE FROM WPVacationMonth WHERE (IDWPVacation=@p0 OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteSimple, lValues)
		mSAFConnect.ExecuteSQL("DELETE FROM WPVacationYear WHERE (IDWPVacation=@p0 OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteSimple, lValues)
		mSAFConnect.ExecuteSQL("DELETE FROM WPVacationRow WHERE (IDWPVacation=@p0 OR IDWPVacation IS NULL)", SQLExecuteEnum.SQLExecuteSimple, lValues)

		' The expression parser is set up once for the missed codes. Its dates, amount field and
		' person are reset before each evaluation.
		lListParams = mSAFConnect.Parent.newISAFParams
		ParamsValue(lListParams, "SAFServer") = mSAFConnect.Parent
		ParamsValue(lListParams, "QueryTable") = "WQList"
		lListParser = New WQExprParser
		lListParser.Init(lListParams)

		' One amount row per vacation and month of the earnings period, clipped to the person's
		' work: its earnings, calendar days, missed days and days of AddToWorkingYear vacations.
		lData = mSAFConnect.Parent.InitObject("SELECT V.ID, V.IDWRPerson, P.WorkBeginDate, P.WorkEndDate" & vbCrLf &
			"FROM WRPersonVacation V INNER JOIN WRPerson P ON P.ID=V.IDWRPerson" & vbCrLf &
			"WHERE 1=1" & lPersonSQL & lVacFilter, "", "", "", SAFRecordSetType.SAFRecordSetForward, lValues)
		With lData
			Do While Not .EOF
				' Each vacation walks every month of the earnings period. A period from the 15th
				' of one month to the 10th of the month two later gives three slices: the 15th to
				' the month's end, the whole middle month, and the 1st to the 10th.
				lMonth = DateSerial(Year(lAccountBeg), Month(lAccountBeg), 1)
				Do While lMonth <= lAccountEnd
					lBeginDate = If(lMonth < lAccountBeg, lAccountBeg, lMonth)
					' Days before the person's work began are cut from the slice.
					If lBeginDate < CDate(.Field("WorkBeginDate")) Then lBeginDate = CDate(.Field("WorkBeginDate"))
					lEndDate = If(lMonth.AddMonths(1).AddDays(-1) > lAccountEnd, lAccountEnd, lMonth.AddMonths(1).AddDays(-1))
					' A WorkEndDate not after the 1900 literal is treated as no end of work, so
					' the slice keeps the period's end.
					If lEndDate > CDate(.Field("WorkEndDate")) And CDate(.Field("WorkEndDate")) > #1/1/1900# Then lEndDate = CDate(.Field("WorkEndDate"))
					' A month that lies entirely outside the person's work gets no amount row.
					If lBeginDate <= lEndDate Then
						lMissedDays = 0
						' With no MissedCodes this loop runs zero times, and missed days come only
						' from the missed, social and vacation accounts.
						For Each lCode As String In lMissedCodes
							ParamsValue(lListParams, "BeginDate") = lBeginDate
							ParamsValue(lListParams, "EndDate") = lEndDate
							ParamsValue(lListParams, "AmountField") = "DayCount"
							ParamsValue(lListParams, "WRPERSONIDS") = .Field("IDWRPerson")
							' AP is evaluated on the DayCount field for this person over the
							' clipped slice. Nothing counts as 0 missed days.
							lExceptionCal = lListParser.Evaluate("AP('" & Trim(lCode) & "')", False)
							If IsNothing(lExceptionCal) Then lExceptionCal = 0
							lMissedDays = lMissedDays + CDec(lExceptionCal)
						Next
						' The aggregate has no GROUP BY, so one row is inserted even when the
						' person has no document rows, with zero sums. Earnings are the
						' WDocumentRow rows lying wholly inside the calendar month (@p9..@p10),
						' not the clipped slice. DayCount is the slice's inclusive length.
						' AddToWorkingYear vacations are clipped to the slice, so such a vacation
						' from the 25th into the next month adds 30-25+1=6 days to a 30-day month.
						' @p1 and @p2 are unused here.
						mSAFConnect.ExecuteSQL("INSERT INTO WPVacationAmount (IDSAFUser, IDWPVacation, IDWRPerson, IDWRPersonVacation, BeginDate, EndDate" & vbCrLf &
							vbTab & ", Amount, AmountBase, AmountRef, DayCount, Missed, VacationException)" & vbCrLf &
							"SELECT @p3, @p0, @p4, @p5, @p6, @p7" & vbCrLf &
							vbTab & ", isnull(sum(case when " & lPayFilter & " then R.Amount else 0 end),0), isnull(sum(case when " & lPayFilter & " then R.AmountBase else 0 end),0), isnull(sum(case when " & lPayFilter & " then R.AmountRef else 0 end),0)" & vbCrLf &
							vbTab & ", datediff(d,@p6,@p7)+1, @p8+isnull(sum(case when " & lMissedFilter & " then R.DayCount else 0 end),0)" & vbCrLf &
							vbTab & ", isnull((SELECT sum(datediff(d,case when X.BeginDate<@p6 then @p6 else X.BeginDate end,case when X.EndDate>@p7 then @p7 else X.EndDate end)+1) FROM WRPersonVacation X WHERE X.IDWRPerson=@p4 AND X.AddToWorkingYear=1 AND X.BeginDate<=@p7 AND X.EndDate>=@p6),0)" & vbCrLf &
							"FROM WDocumentRow R" & vbCrLf &
							"WHERE R.IDWRPerson=@p4 AND R.BeginDate>=@p9 AND R.EndDate<=@p10", SQLExecuteEnum.SQLExecuteForwardOnly,
							New Object() {lID, Nothing, Nothing, mSAFConnect.UserID, .Field("IDWRPerson"), .Field("ID"), lBeginDate, lEndDate, lMissedDays, lMonth, lMonth.AddMonths(1).AddDays(-1)})
					End If
					lMonth = lMonth.AddMonths(1)
				Loop
				.NextRec()
			Loop
		End With
		lData = Nothing
		lListParams = Nothing
		If Not lCallBack Is Nothing Then
			' Cancelling here skips the rows and months. The amount rows inserted so far remain in
			' the table.
			If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyCheckContinue, "", Nothing) Then GoTo Cancelled
		End If
		' Example: 30 calendar days, 4 missed and 6 exception days leave 20 work days to average
		' the earnings over.
		mSAFConnect.ExecuteSQL("UPDATE WPVacationAmount SET WorkDays=DayCount-Missed-VacationException WHERE IDWPVacation=@p0", SQLExecuteEnum.SQLExecuteSimple, lValues)

		' One row of VacationType V per vacation: its days without holidays and the day pay of
		' the earnings over the days worked.
		mSAFConnect.ExecuteSQL("INSERT INTO WPVacationRow (IDSAFUser, IDWPVacation, IDWRPerson, IDWRPersonVacation, VacationType, Method, BeginDate, EndDate" & vbCrLf &
			vbTab & ", DayCount, Missed, VacationException, WorkDays, HolidayCount, VacationDays" & vbCrLf &
			vbTab & ", AccountAmount, AccountAmountBase, AccountAmountRef, DayAmount, DayAmountBase, DayAmountRef)" & vbCrLf &
			"SELECT @p3, @p0, V.IDWRPerson, V.ID, N'V', V.Method, V.BeginDate, V.EndDate" & vbCrLf &
			vbTab & ", isnull(sum(W.DayCount),0), isnull(sum(W.Missed),0), isnull(sum(W.VacationException),0), isnull(sum(W.WorkDays),0)" & vbCrLf &
			vbTab & ", (SELECT count(*) FROM WRHoliday X WHERE X.BeginDate BETWEEN V.BeginDate AND V.EndDate)" & vbCrLf &
			vbTab & ", datediff(d,V.BeginDate,V.EndDate)+1-(SELECT count(*) FROM WRHoliday X WHERE X.BeginDate BETWEEN V.BeginDate AND V.EndDate)" & vbCrLf &
			vbTab & ", isnull(sum(W.Amount),0), isnull(sum(W.AmountBase),0), isnull(sum(W.AmountRef),0)" & vbCrLf &
			vbTab & ", case when sum(W.WorkDays)>0 then sum(W.Amount)/sum(W.WorkDays) else 0 end, case when sum(W.WorkDays)>0 then sum(W.AmountBase)/sum(W.WorkDays) else 0 end, case when sum(W.WorkDays)>0 then sum(W.AmountRef)/sum(W.WorkDays) else 0 end" & vbCrLf &
			"FROM WRPersonVacation V INNER JOIN WRPerson P ON P.ID=V.IDWRPerson" & vbCrLf &
			vbTab & "LEFT JOIN WPVacationAmount W ON W.IDWRPersonVacation=V.ID AND W.IDWPVacation=@p0" & vbCrLf &
			"WHERE 1=1" & lPersonSQL & lVacFilter & vbCrLf &
			"GROUP BY V.IDWRPerson, V.ID, V.Method, V.BeginDate, V.EndDate", SQLExecuteEnum.SQLExecuteForwardOnly, lValues)
		' The join on the person vacation is one-to-one within the report, because the row insert
		' groups by V.ID.
		mSAFConnect.ExecuteSQL("UPDATE A SET IDWPVacationRow=R.ID" & vbCrLf &
			"FROM WPVacationAmount A INNER JOIN WPVacationRow R ON R.IDWRPersonVacation=A.IDWRPersonVacation" & vbCrLf &
			"WHERE A.IDWPVacation=@p0 AND R.IDWPVacation=@p0", SQLExecuteEnum.SQLExecuteForwardOnly, lValues)

		' Each month of the vacation pays its days without holidays at the day pay rounded to
		' cents, then to the MinValue; the row's pay is the sum of its months.
		lHoliday = mSAFConnect.Parent.NewObject("WRHoliday")
		' These are the rows just inserted, with the unrounded averages of the earnings per work
		' day.
		lData = mSAFConnect.Parent.InitObject("SELECT ID, IDWRPerson, BeginDate, EndDate, DayAmount, DayAmountBase, DayAmountRef FROM WPVacationRow WHERE IDWPVacation=@p0", "", "", "", SAFRecordSetType.SAFRecordSetForward, lValues)
		With lData
			Do While Not .EOF
				' The day pay is rounded to cents once per row. The rounded values are written
				' back at the end and replace the averages.
				lDayAmount = Round(CDec(.Field("DayAmount")), 2)
				lDayAmountBase = Round(CDec(.Field("DayAmountBase")), 2)
				lDayAmountRef = Round(CDec(.Field("DayAmountRef")), 2)
				lVacationAmount = 0
				lVacationAmountBase = 0
				lVacationAmountRef = 0
				' The vacation's own dates are split into months the same way the earnings period
				' was.
				lMonth = DateSerial(Year(CDate(.Field("BeginDate"))), Month(CDate(.Field("BeginDate"))), 1)
				Do While lMonth <= CDate(.Field("EndDate"))
					lBeginDate = If(lMonth < CDate(.Field("BeginDate")), CDate(.Field("BeginDate")), lMonth)
					lEndDate = If(lMonth.AddMonths(1).AddDays(-1) > CDate(.Field("EndDate")), CDate(.Field("EndDate")), lMonth.AddMonths(1).AddDays(-1))
					' A fresh parameter set is built each month, because WorkdayCount writes
					' WorkDays and HoliDays into it.
					lListParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(lListParams, "BeginDate") = lBeginDate
					ParamsValue(lListParams, "EndDate") = lEndDate
					ParamsValue(lListParams, "IDWRPerson") = .Field("IDWRPerson")
					ParamsValue(lListParams, "Calendar") = True
					lHoliday.Execute("WorkdayCount", lListParams, 0)
					' With Calendar every day is a work day, holidays too.
					lDays = CDec(ParamsValue(lListParams, "WorkDays")) - CDec(ParamsValue(lListParams, "HoliDays"))
					lListParams = Nothing
					' Example: a day pay of 85.37 times 9 days is 768.33. With a MinValue of 0.05
					' this becomes 768.35.
					lAmount = RoundToMinValue(Round(lDayAmount * lDays, 2), lMinValue)
					lAmountBase = RoundToMinValue(Round(lDayAmountBase * lDays, 2), lMinValue)
					lAmountRef = RoundToMinValue(Round(lDayAmountRef * lDays, 2), lMinValue)
					mSAFConnect.ExecuteSQL("INSERT INTO WPVacationMonth (IDWPVacation, IDWPVacationRow, IDSAFUser, IDWRPerson, BeginDate, EndDate, VacationDays" & vbCrLf &
						vbTab & ", DayAmount, DayAmountBase, DayAmountRef, VacationAmount, VacationAmountBase, VacationAmountRef)" & vbCrLf &
						"VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)", SQLExecuteEnum.SQLExecuteForwardOnly,
						New Object() {lID, .Field("ID"), mSAFConnect.UserID, .Field("IDWRPerson"), lBeginDate, lEndDate, lDays, lDayAmount, lDayAmountBase, lDayAmountRef, lAmount, lAmountBase, lAmountRef})
					' The row's pay is the sum of the rounded months, so it can differ from the
					' day pay times VacationDays.
					lVacationAmount = lVacationAmount + lAmount
					lVacationAmountBase = lVacationAmountBase + lAmountBase
					lVacationAmountRef = lVacationAmountRef + lAmountRef
					lMonth = lMonth.AddMonths(1)
				Loop
				' The day pay columns are overwritten with the cent-rounded values that the months
				' used.
				mSAFConnect.ExecuteSQL("UPDATE WPVacationRow SET DayAmount=@p1, DayAmountBase=@p2, DayAmountRef=@p3, VacationAmount=@p4, VacationAmountBase=@p5, VacationAmountRef=@p6 WHERE ID=@p0", SQLExecuteEnum.SQLExecuteSimple,
					New Object() {.Field("ID"), lDayAmount, lDayAmountBase, lDayAmountRef, lVacationAmount, lVacationAmountBase, lVacationAmountRef})
				.NextRec()
			Loop
		End With
		lData = Nothing
		lHoliday = Nothing

		' The balance: the person's WRPersonVBalance of the vacation's begin gives the yearly
		' TariffVacation and the VacationBalance carried in; the vacations begun since
		' VacationBalanceBegin and before this one are the UsedVacation. What is left after this
		' vacation is the row's VacationBalance, and each person's year row sums it up.
		If CBool(lReport.Field("CalculateBalance")) Then
			' Only rows whose person has a WRPersonVBalance on or before the vacation's begin are
			' updated, and the later balance steps take only rows with YearNum>0. UsedVacation
			' counts the days without holidays of every vacation of the person begun from
			' VacationBalanceBegin up to this one, whatever the report's filters.
			mSAFConnect.ExecuteSQL("UPDATE R SET YearNum=year(VB.BeginDate), TariffVacation=VB.TariffVacation, VacationBalance=VB.VacationBalance" & vbCrLf &
				vbTab & ", UsedVacation=isnull((SELECT sum(datediff(d,X.BeginDate,X.EndDate)+1-(SELECT count(*) FROM WRHoliday H WHERE H.BeginDate BETWEEN X.BeginDate AND X.EndDate)) FROM WRPersonVacation X WHERE X.IDWRPerson=R.IDWRPerson AND X.BeginDate>=@p1 AND X.BeginDate<R.BeginDate),0)" & vbCrLf &
				"FROM WPVacationRow R INNER JOIN WRPersonVBalance VB ON VB.IDWRPerson=R.IDWRPerson" & vbCrLf &
				"WHERE R.IDWPVacation=@p0 AND VB.BeginDate=(SELECT MAX(X.BeginDate) FROM WRPersonVBalance X WHERE X.IDWRPerson=R.IDWRPerson AND X.BeginDate<=R.BeginDate)", SQLExecuteEnum.SQLExecuteForwardOnly,
				New Object() {lID, CDate(lReport.Field("VacationBalanceBegin"))})
			' Example: 5 days carried in plus 25 tariff days, minus 10 used and 8 in this
			' vacation, leaves a balance of 12.
			mSAFConnect.ExecuteSQL("UPDATE WPVacationRow SET VacationBalance=VacationBalance+TariffVacation-UsedVacation-VacationDays WHERE IDWPVacation=@p0 AND YearNum>0", SQLExecuteEnum.SQLExecuteSimple, lValues)
			' UsedVacation grows with each later vacation, so the MAX per person and year is the
			' cumulative use up to the year's latest vacation. The year row begins at
			' VacationBalanceBegin.
			mSAFConnect.ExecuteSQL("INSERT INTO WPVacationYear (IDWPVacation, IDWRPerson, VacationType, YearNum, BeginDate, EndDate, TVacationDays, VacationDays)" & vbCrLf &
				"SELECT R.IDWPVacation, R.IDWRPerson, N'V', R.YearNum, @p1, MAX(R.EndDate), MAX(R.TariffVacation), MAX(R.UsedVacation+R.VacationDays)" & vbCrLf &
				"FROM WPVacationRow R" & vbCrLf &
				"WHERE R.IDWPVacation=@p0 AND R.YearNum>0" & vbCrLf &
				"GROUP BY R.IDWPVacation, R.IDWRPerson, R.YearNum", SQLExecuteEnum.SQLExecuteForwardOnly,
				New Object() {lID, CDate(lReport.Field("VacationBalanceBegin"))})
		End If

		' The rows, amounts and months each go through SwitchCurFields, filtered on this report. A
		' False result is handled like a runtime error.
		If Not SwitchCurFields(mSAFConnect, "WPVacationRow", pParams, "IDWPVacation=" & lID) Then
			GoTo ErrorPresent
		End If
		If Not SwitchCurFields(mSAFConnect, "WPVacationAmount", pParams, "IDWPVacation=" & lID) Then
			GoTo ErrorPresent
		End If
		If Not SwitchCurFields(mSAFConnect, "WPVacationMonth", pParams, "IDWPVacation=" & lID) Then
			GoTo ErrorPresent
		End If

		' The caller gets the report ID back to show its results.
		ParamsValue(pParams, "ReturnID") = lID
		lReturn = True

' Success also reaches this label. lReturn decides whether the error message is shown.
ErrorPresent:
		' Resume Next keeps the clean-up and the message from raising a second error.
		On Error Resume Next
		CalculateVacationReport = lReturn
		lData = Nothing
		If Not lCallBack Is Nothing Then
			If Not lReturn Then
				lCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLangClient, SAFLanguageEnum.SAFLangDatabase), SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
			End If
			lCallBack.Notify(1001, enuSAFNotifies.SAFNotifyHideProgress, "", Nothing)
		End If
		Exit Function
Cancelled:
		' The caller sees Cancelled=True, and the function returns the False it was given at its
		' start.
		ParamsValue(pParams, "Cancelled") = True
	End Function

	''' <summary>
	''' The filter of a pay account list and category on pColumn, as the disability report
	''' writes it; empty when neither is given.
	''' </summary>
	Private Function AccountFilter(ByVal pIDs As Object, ByVal pCategory As Object, ByVal pColumn As String) As String
		' Both parts are ANDed. An empty ID list and category 0 give "", which the callers test
		' for before ORing a group in. IDs "" with category 4 give " AND EXISTS (...
		' REL.IDWRPayAccountCat=4)".
		AccountFilter = ""
		If Trim(CStr(pIDs)) <> "" Then
			AccountFilter = " AND " & pColumn & " IN (" & CleanReportIDList(Trim(CStr(pIDs))) & ")"
		End If
		If CInt(pCategory) <> 0 Then
			AccountFilter = AccountFilter & " AND EXISTS (SELECT * FROM WRPayAccountCatRel REL WHERE " & pColumn & "=REL.IDWRPayAccount AND REL.IDWRPayAccountCat=" & CInt(pCategory) & ")"
		End If
	End Function

	''' <summary>
	''' Rounds to the nearest multiple of pMinValue as the disability report does; 0 leaves the
	''' amount.
	''' </summary>
	Private Function RoundToMinValue(ByVal pAmount As Decimal, ByVal pMinValue As Decimal) As Decimal
		RoundToMinValue = pAmount
		If pMinValue <> 0 Then
			' The amount is worked in cents. A remainder below half the step rounds down, and an
			' exact half rounds up: 768.33 with 0.05 has remainder 3 of 5, which is not below 2.5,
			' so it becomes 768.35. VB's Mod keeps the dividend's sign, so a negative amount has a
			' negative remainder and moves toward zero: -7.63 becomes -7.60.
			If (pAmount * 100) Mod (pMinValue * 100) < (pMinValue * 100) / 2 Then
				RoundToMinValue = pAmount - ((pAmount * 100) Mod (pMinValue * 100)) / 100
			Else
				RoundToMinValue = pAmount + ((pMinValue * 100) - ((pAmount * 100) Mod (pMinValue * 100))) / 100
			End If
		End If
	End Function
#End Region
End Class
