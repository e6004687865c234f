' Defines a COM-visible business object for a personal-account report record. All storage,
' navigation and field access are handed on to an inner generic object, which is created the first
' time the connection is assigned, so SAFConnect must be set before any other member is used.
' InitFields declares the record's columns, and IsValid checks its three optional date ranges.
' MakeReport reads one settings record and rebuilds that record's WPReportRow lines: it fills two
' per-user work tables with periods and day totals, then inserts aggregated payroll document rows.
' Option Compare Text makes every string comparison in this module case-insensitive, including the
' mode codes and command names.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' Registered for COM under this ProgId with no generated class interface, so COM clients reach the
''' object only through ISAFObject.
''' </summary>
<ProgId("WPPersonalAccount_NET.WPPersonalAccount"), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject)), _
ComVisibleAttribute(True)> _
Public Class WPPersonalAccount
	Implements ISAFObject

	''' <summary>
	''' Connection assigned through the SAFConnect property; used for SQL execution, translations,
	''' the user ID and creating parameter sets.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner generic object that does the real record work; nearly every ISAFObject member forwards
	''' to it. It stays Nothing until SAFConnect is first assigned.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Set by IsValid when a range check fails and read back through the sfErrorDescription
	''' attribute.
	''' </summary>
	Private mErrorDescription As String = ""


	''' <summary>
	''' Checks the document, payout and account ranges in that order and stops at the first failure.
	''' An end date equal to 1899-12-30 counts as unset, so that range is skipped; an unset begin
	''' date with a set end date passes, because the zero date is earlier than any real date.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			If CDate(mData.Field("DocEndDate")) <> New Date(1899, 12, 30) AndAlso CDate(mData.Field("DocBegDate")) > CDate(mData.Field("DocEndDate")) Then
				mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.sfEnglish, SAFLanguageEnum.sfRussian)
				Return False
			ElseIf CDate(mData.Field("PayoutEndDate")) <> New Date(1899, 12, 30) AndAlso CDate(mData.Field("PayoutBegDate")) > CDate(mData.Field("PayoutEndDate")) Then
				mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.sfEnglish, SAFLanguageEnum.sfRussian)
				Return False
			ElseIf CDate(mData.Field("AccountEndDate")) <> New Date(1899, 12, 30) AndAlso CDate(mData.Field("AccountBegDate")) > CDate(mData.Field("AccountEndDate")) Then
				mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.sfEnglish, SAFLanguageEnum.sfRussian)
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	''' <summary>
	''' Returns False unless every step succeeds. It loads the record named by the first ID
	''' parameter and deletes its old report rows. It then builds filter strings, creates the
	''' per-user work tables and fills them according to IsGrouping. Finally it inserts the
	''' aggregated rows, runs SwitchCurFields on them and sets ReturnID. Both success and failure
	''' end in the Err_Handler cleanup.
	''' </summary>
	Public Function MakeReport(ByRef pParams As ISAFParams)
		Dim sCondDocDate As String
		Dim sCondSAFDate As String
		Dim sPersMonthCalc As String
		Dim sCriter As String
		Dim NoErrors As Boolean
		Dim Callback As ISAFCallback = Nothing
		Dim s As String
		Dim WPDocAccount As String
		Dim vWRPersonList As String
		Dim rstTmp As ISAFObject
		Dim rstPersonalAccount As ISAFObject
		Dim vFieldsAdd As String
		Dim vJoinPersMonthCalc As String
		Dim vFieldsGroup As String
		Dim vSort As String
		Dim tmp_PersonalAccount_1_Name As String = ""
		Dim tmp_PersonalAccount_2_Name As String = ""

		MakeReport = False
		' From here on, any runtime error jumps to Err_Handler. NoErrors is still False there, so
		' the error message box is shown.
		On Error GoTo Err_Handler

		' The callback is optional, and every progress or cancel notification below checks it for
		' Nothing first.
		If pParams.Exists("CallBack") Then
			Callback = ParamsValue(pParams, "CallBack")
		End If

		If Not Callback Is Nothing Then
			Callback.Notify(1001, enuSAFNotifies.sfMESINFO, "", 5)
		End If

		' Only a count of one or more IDs is handled, and only the first ID value is used. With no
		' ID the code falls straight to Err_Handler. The work-table names are still empty, so no
		' drop is run, but the error message is still shown.
		Select Case ParamsCount(pParams, "ID")

			Case Is >= 1 'Создание отчёта за конкретного сотрудника
				' Read-only snapshot of the settings row; every filter and mode below is read from
				' it through the With block.
				rstPersonalAccount = mSAFConnect.Parent.InitObject("SELECT * FROM WPPersonalAccount WHERE ID=" & CStr(ParamsValue(pParams, "ID", "1")), "", "", "", SAFRecordSetType.sfReadOnly)
				vWRPersonList = ""
				sCondDocDate = ""
				sCondSAFDate = ""
				rstTmp = Nothing
				sPersMonthCalc = ""
				vJoinPersMonthCalc = ""
				vSort = ""
				' Suffixing the work-table names with the user ID keeps concurrent users apart;
				' for example, user 7 gets tmpPersonalAccount_1_7 and tmpPersonalAccount_2_7. Once
				' these names are set, Err_Handler drops the tables.
				tmp_PersonalAccount_1_Name = "tmpPersonalAccount_1_" & CStr(mSAFConnect.UserID)
				tmp_PersonalAccount_2_Name = "tmpPersonalAccount_2_" & CStr(mSAFConnect.UserID)
				With rstPersonalAccount
					' A missing settings row is reported as a failure, not as an empty report.
					If .EOF = True Then GoTo Err_Handler

					'Сохраняем параметры отчёта
					If Not Callback Is Nothing Then
						' A False answer from Notify means the user cancelled, so the method jumps
						' to Cancel_Make.
						If Callback.Notify(1001, enuSAFNotifies.sfMESBEGINLONGTASK, "", Nothing) = False Then GoTo Cancel_Make
					End If
					' Removing earlier rows for this record first means that running the report
					' again replaces its output instead of adding to it.
					mSAFConnect.ExecuteSQL("DELETE FROM WPReportRow WHERE IDWPPersonalAccount=" & CStr(.Field("ID")), SQLExecuteEnum.sfExecAll)

					If Not Callback Is Nothing Then
						If Callback.Notify(1001, enuSAFNotifies.sfMESBEGINLONGTASK, "", Nothing) = False Then GoTo Cancel_Make
					End If

					' Each person filter refers to alias R (WDocumentRow) and is appended to both
					' the period fill and the final insert. IDList rewrites the comma list as
					' integers, and a non-numeric entry throws, which leads to Err_Handler.
					If Trim(.Field("WRPERSONIDS")) <> "" Then
						vWRPersonList = " AND R.IDWRPerson IN (" & IDList(Trim(.Field("WRPERSONIDS"))) & ")"
					End If
					If Trim(.Field("EREmployeeCatIDs")) <> "" Then
						vWRPersonList = vWRPersonList & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee WHERE R.IDWRPerson=WP.ID AND REL.IDEREmployeeCat IN (" & IDList(Trim(.Field("EREmployeeCatIDs"))) & "))"
					End If
					If Trim(.Field("EREmployeeCtgr")) <> "" Then
						' Matches persons by category name; single quotes in the name are doubled
						' so that the literal stays well formed.
						vWRPersonList = vWRPersonList & " AND EXISTS (SELECT * FROM (EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee) INNER JOIN EREmployeeCat CAT ON CAT.ID=REL.IDEREmployeeCat WHERE R.IDWRPerson=WP.ID AND CAT.Category=N'" & Replace(Trim(.Field("EREmployeeCtgr")), "'", "''") & "')"
					End If

					' Each bound is added only when it is not the zero date, so an unset bound
					' means no restriction. Document and payout bounds test the document header
					' (A). The account bounds require the row's own BeginDate and EndDate to lie
					' inside the chosen range.
					If CDate(.Field("DocBegDate")) <> New Date(1899, 12, 30) Then
						sCondDocDate = " AND A.DocDate>=" & SQLDate(.Field("DocBegDate"), False, False)
						sCondSAFDate = " AND SAFDate>=" & SQLDate(.Field("DocBegDate"), False, False)
					End If
					If CDate(.Field("DocEndDate")) <> New Date(1899, 12, 30) Then
						sCondDocDate = sCondDocDate & " AND A.DocDate<=" & SQLDate(.Field("DocEndDate"), False, False)
						sCondSAFDate = sCondSAFDate & " AND SAFDate<=" & SQLDate(.Field("DocEndDate"), False, False)
					End If
					If CDate(.Field("PayoutBegDate")) <> New Date(1899, 12, 30) Then
						sCondDocDate = sCondDocDate & " AND A.PayoutDate>=" & SQLDate(.Field("PayoutBegDate"), False, False)
					End If
					If CDate(.Field("PayoutEndDate")) <> New Date(1899, 12, 30) Then
						sCondDocDate = sCondDocDate & " AND A.PayoutDate<=" & SQLDate(.Field("PayoutEndDate"), False, False)
					End If
					If CDate(.Field("AccountBegDate")) <> New Date(1899, 12, 30) Then
						sCondDocDate = sCondDocDate & " AND R.BeginDate>=" & SQLDate(.Field("AccountBegDate"), False, False)
					End If
					If CDate(.Field("AccountEndDate")) <> New Date(1899, 12, 30) Then
						sCondDocDate = sCondDocDate & " AND R.EndDate<=" & SQLDate(.Field("AccountEndDate"), False, False)
					End If

					'Список сотрудников
					s = Trim(GetTableFilter(mSAFConnect, "WRPerson", True, "", False, False))
					' A non-empty filter from GetTableFilter for WRPerson is used as a further IN
					' list on person IDs.
					If s <> "" Then
						vWRPersonList = vWRPersonList & " AND R.IDWRPerson IN (" & s & ")"
					End If

					'Список категорий сотрудников
					s = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", False, False))
					' The same applies to employee categories: a person passes only if they hold
					' at least one of the filtered categories.
					If s <> "" Then
						vWRPersonList = vWRPersonList & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee WHERE R.IDWRPerson = WP.ID AND REL.IDEREmployeeCat IN (" & s & "))"
					End If

					'Проверка на наличие таблиц с рабочими днями
					On Error Resume Next
					' Drops leftover work tables from an earlier run by the same user; errors are
					' ignored here, and normal error handling resumes just after.
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmp_PersonalAccount_1_Name & "', N'U') IS NOT NULL drop table " & tmp_PersonalAccount_1_Name, SQLExecuteEnum.sfExecAll)
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmp_PersonalAccount_2_Name & "', N'U') IS NOT NULL drop table " & tmp_PersonalAccount_2_Name, SQLExecuteEnum.sfExecAll)
					On Error GoTo Err_Handler

					'Создание таблиц с рабочими днями и календарными днями
					mSAFConnect.ExecuteSQL("create table " & tmp_PersonalAccount_1_Name & " (IDWRPerson int, BeginDate datetime, EndDate datetime" & vbCrLf & _
															"	, TDays decimal(19,5), THolidays decimal(19,5), THours decimal(19,5), CDays decimal(19,5), CHolidays decimal(19,5), CHours decimal(19,5))" & vbCrLf & vbCrLf & _
															"create table " & tmp_PersonalAccount_2_Name & " (IDWRPerson int, BeginDate datetime, EndDate datetime)" & vbCrLf & vbCrLf & _
															"create index IX_IDWRPerson on " & tmp_PersonalAccount_2_Name & " (IDWRPerson)", SQLExecuteEnum.sfExecAll)
					' The second work table holds periods, as person, begin and end; the first
					' holds day totals per period. Empty or O keeps each distinct row period. K
					' uses the calendar month of DocDate. L uses one period taken from the first
					' complete pair of bounds, checked in the order document, payout, account. Any
					' other code fails.
					If Trim(.Field("IsGrouping")) = "" Or (Trim(.Field("IsGrouping")) = "O") Then 'Подсчёт для каждого периода
						mSAFConnect.ExecuteSQL("insert into " & tmp_PersonalAccount_2_Name & " (IDWRPerson, BeginDate, EndDate)" & vbCrLf & _
																"select distinct R.IDWRPerson, R.BeginDate, R.EndDate" & vbCrLf & _
																"from WDocumentRow R inner join WDocument A ON R.IDWDocument=A.ID" & vbCrLf & _
																"where 1=1" & sCondDocDate & vWRPersonList, SQLExecuteEnum.sfExecAll)
						' Later join between rows and day totals for these modes: an exact match
						' on person and both period dates.
						sPersMonthCalc = " ON R.IDWRPerson=T.IDWRPerson AND R.BeginDate=T.BeginDate AND R.EndDate=T.EndDate"

					ElseIf Trim(.Field("IsGrouping")) = "K" Then 'Подсчёт по всему месяцу
						' dateadd(d,-day+1) moves DocDate to the first of its month; adding one
						' month and then subtracting one day gives the last day. For example, the
						' 17th of a 30-day month goes back 16 days to the 1st, forward to the next
						' month's 1st, then back to the 30th.
						mSAFConnect.ExecuteSQL("insert into " & tmp_PersonalAccount_2_Name & " (IDWRPerson, BeginDate, EndDate)" & vbCrLf & _
																"select distinct R.IDWRPerson, dateadd(d,-day(A.DocDate)+1,A.DocDate), dateadd(d,-1,dateadd(m,1,dateadd(d,-day(A.DocDate)+1,A.DocDate)))" & vbCrLf & _
																"from WDocumentRow R inner join WDocument A ON R.IDWDocument=A.ID" & vbCrLf & _
																"where 1=1" & sCondDocDate & vWRPersonList, SQLExecuteEnum.sfExecAll)
						sPersMonthCalc = " ON R.IDWRPerson=T.IDWRPerson"
						' Placed in the WHERE clause of the final insert, so document rows whose
						' month has no matching day-total row are left out, not kept with null
						' totals.
						vJoinPersMonthCalc = " AND T.BeginDate=(A.DocDate-(DATEPART(d,A.DocDate))+1)"


					ElseIf (Trim(.Field("IsGrouping")) = "L") And (CDate(rstPersonalAccount.Field("DocBegDate")) > New Date(1900, 1, 1)) And (CDate(rstPersonalAccount.Field("DocEndDate")) > New Date(1900, 1, 1)) Then 'Подсчёт за выбранный период
						' Inserts exactly one period row, taking the first ID returned from
						' WRPerson and the chosen bounds. The join condition below matches only on
						' person.
						mSAFConnect.ExecuteSQL("insert into " & tmp_PersonalAccount_2_Name & " (IDWRPerson, BeginDate, EndDate)" & vbCrLf & _
															"select top 1 ID, " & SQLDate(rstPersonalAccount.Field("DocBegDate"), False, True) & ", " & SQLDate(rstPersonalAccount.Field("DocEndDate"), False, True) & " from WRPerson", SQLExecuteEnum.sfExecAll)
						sPersMonthCalc = " ON R.IDWRPerson=T.IDWRPerson"

					ElseIf (Trim(.Field("IsGrouping")) = "L") And (CDate(rstPersonalAccount.Field("PayoutBegDate")) > New Date(1900, 1, 1)) And (CDate(rstPersonalAccount.Field("PayoutEndDate")) > New Date(1900, 1, 1)) Then 'Подсчёт за выбранный период
						mSAFConnect.ExecuteSQL("insert into " & tmp_PersonalAccount_2_Name & " (IDWRPerson, BeginDate, EndDate)" & vbCrLf & _
																"select top 1 ID, " & SQLDate(rstPersonalAccount.Field("PayoutBegDate"), False, True) & ", " & SQLDate(rstPersonalAccount.Field("PayoutEndDate"), False, True) & " from WRPerson", SQLExecuteEnum.sfExecAll)
						sPersMonthCalc = " ON R.IDWRPerson=T.IDWRPerson"


					ElseIf (Trim(.Field("IsGrouping")) = "L") And (CDate(rstPersonalAccount.Field("AccountBegDate")) > New Date(1900, 1, 1)) And (CDate(rstPersonalAccount.Field("AccountEndDate")) > New Date(1900, 1, 1)) Then 'Подсчёт за выбранный период
						mSAFConnect.ExecuteSQL("insert into " & tmp_PersonalAccount_2_Name & " (IDWRPerson, BeginDate, EndDate)" & vbCrLf & _
																"select top 1 ID, " & SQLDate(rstPersonalAccount.Field("AccountBegDate"), False, True) & ", " & SQLDate(rstPersonalAccount.Field("AccountEndDate"), False, True) & " from WRPerson", SQLExecuteEnum.sfExecAll)
						sPersMonthCalc = " ON R.IDWRPerson=T.IDWRPerson"


					Else
						' Reached for unknown codes and for L when no pair of bounds is fully set;
						' the user sees the report error message.
						GoTo Err_Handler
					End If

					' Expands every period into distinct person-days from SAFDay and joins each
					' day to both per-day views. Because these are inner joins, a day missing from
					' either view adds nothing. The days are then summed back per period.
					' Overlapping periods share the day rows, but each period still sums its whole
					' range. CDays is calendar days plus holidays.
					mSAFConnect.ExecuteSQL("insert into " & tmp_PersonalAccount_1_Name & " (IDWRPerson, BeginDate, EndDate, TDays, THolidays, THours, CDays, CHolidays, CHours)" & vbCrLf & _
															"select T.IDWRPerson, T.BeginDate, T.EndDate, sum(Q.workdays), sum(Q.holiday_W), sum(Q.resthours), sum(Q.CalendarDay)+sum(Q.Holiday), sum(Q.Holiday), sum(Q.resthours)" & vbCrLf & _
															"from " & tmp_PersonalAccount_2_Name & " T" & vbCrLf & _
															"	inner join (" & vbCrLf & _
															"		select R.IDWRPerson, R.SAFDate, Q1.CalendarDay, Q1.Holiday, Q2.workdays, Q2.holidays as holiday_W, Q2.resthours" & vbCrLf & _
															"		from (" & vbCrLf & _
															"				select T.IDWRPerson, D.SAFDate" & vbCrLf & _
															"				from " & tmp_PersonalAccount_2_Name & " T" & vbCrLf & _
															"					inner join SAFDay D on D.SAFDate between T.BeginDate and T.EndDate" & vbCrLf & _
															"				group by T.IDWRPerson, D.SAFDate" & vbCrLf & _
															"				) R" & vbCrLf & _
															"			inner join Q_PersonCalendarDays Q1 on R.IDWRPerson=Q1.IDWRPerson and R.SAFDate=Q1.SAFDate" & vbCrLf & _
															"			inner join Q_PersonWorkdays Q2 on R.IDWRPerson=Q2.IDWRPerson and R.SAFDate=Q2.SAFDate" & vbCrLf & _
															"		) Q on T.IDWRPerson=Q.IDWRPerson and Q.SAFDate between T.BeginDate and T.EndDate" & vbCrLf & _
															"group by T.IDWRPerson, T.BeginDate, T.EndDate", SQLExecuteEnum.sfExecAll)


					' Combined date and person filter appended to the WHERE clause of the final
					' insert.
					WPDocAccount = sCondDocDate & vWRPersonList


					' vFieldsGroup lists target columns and vFieldsAdd the matching select
					' expressions; both must keep the same count and order. sCriter feeds GROUP
					' BY, so every extra selected expression must also appear there. It also adds
					' PH.Code and PA.Code so that they can be sorted on.
					vFieldsGroup = ", IDWRPayAccount, IDWRPayHoldback"
					vFieldsAdd = ", R.IDWRPayAccount, R.IDWRPayHoldback"

					sCriter = " , R.IDWRPayHoldback, PH.Code, R.IDWRPayAccount, PA.Code"


					' Sort codes: empty sorts by person ID, K by person code, N by surname, first
					' name and then code.
					If Trim(.Field("Sort")) = "" Then  'Сортировка

						vSort = " ORDER BY R.IDWRPerson"

					ElseIf Trim(.Field("Sort")) = "K" Then

						vSort = " ORDER BY WP.Code"
					ElseIf Trim(.Field("Sort")) = "N" Then

						vSort = " ORDER BY EE.SurName, EE.FirstName, WP.Code"
					End If

					' Empty keeps one output line per document row, since R.ID goes into
					' IDWDocumentRow. O merges rows that share dates and department. K collapses
					' each month into one line. L groups by person and pay item only.
					If Trim(.Field("IsGrouping")) = "" Then
						vFieldsGroup = vFieldsGroup & ", DocDate, PayOutDate, BeginDate, EndDate, IDGRDepartment, IDWDocumentRow"
						vFieldsAdd = vFieldsAdd & ", A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate, R.IDGRDepartment, R.ID"
						sCriter = sCriter & ", A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate, R.IDGRDepartment, R.ID"

						vSort = vSort & ", PH.Code, PA.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
					ElseIf Trim(.Field("IsGrouping")) = "O" Then
						vFieldsGroup = vFieldsGroup & ", DocDate, PayOutDate, BeginDate, EndDate, IDGRDepartment"
						vFieldsAdd = vFieldsAdd & ", A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate, R.IDGRDepartment"
						sCriter = sCriter & ", A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate, R.IDGRDepartment"

						vSort = vSort & ", PH.Code, PA.Code, A.DocDate, A.PayOutDate, R.BeginDate, R.EndDate"
					ElseIf Trim(.Field("IsGrouping")) = "K" Then
						vFieldsGroup = vFieldsGroup & ", DocDate"
						' The month start is stored in the DocDate column. A.DocDate minus its day
						' number plus one lands on day 1; for example, the 17th minus 17 plus 1
						' gives the 1st.
						vFieldsAdd = vFieldsAdd & ", (A.DocDate-(DATEPART(d,A.DocDate))+1)"
						sCriter = sCriter & ", (A.DocDate-(DATEPART(d,A.DocDate))+1)"
						vSort = vSort & ", (A.DocDate-(DATEPART(d,A.DocDate))+1), PH.Code, PA.Code"
					ElseIf Trim(.Field("IsGrouping")) = "L" Then
						vSort = vSort & ", PH.Code, PA.Code"
					End If


					If Not Callback Is Nothing Then
						If Callback.Notify(1001, enuSAFNotifies.sfMESBEGINLONGTASK, "", Nothing) = False Then GoTo Cancel_Make
					End If

					' Only documents named WDAccount or WDHoldback are included. Rows without a
					' holdback go into the A-prefixed amounts and holdback rows into the plain
					' ones. For example, an accrual row of 100 gives AAmount 100 and Amount 0.
					' Grouping by IDWRPayHoldback keeps the two kinds on separate lines, and the
					' period day totals repeat on each line of that period.
					mSAFConnect.ExecuteSQL("INSERT INTO WPReportRow (IDWPPersonalAccount, IDSAFUser, IDWRPerson" & vFieldsGroup & vbCrLf & _
															"	, AAmount, AAmountBase, AAmountRef" & vbCrLf & _
															"	, Amount, AmountBase, AmountRef" & vbCrLf & _
															"	, AccountAmount, AccountAmountBase, AccountAmountRef" & vbCrLf & _
															"	, TaxFreeAmount, TaxFreeAmountBase, TaxFreeAmountRef" & vbCrLf & _
															"	, Quantity, DayCount, HourCount" & vbCrLf & _
															"	, TDays, THolidays, THours, CDays, CHolidays, CHours)" & vbCrLf & _
															"SELECT " & CStr(.Field("ID")) & ", " & CStr(mSAFConnect.UserID) & ", R.IDWRPerson" & vFieldsAdd & vbCrLf & _
															"	, SUM(case when R.IDWRPayHoldback is null then R.Amount else 0 end), SUM(case when R.IDWRPayHoldback is null then R.AmountBase else 0 end), SUM(case when R.IDWRPayHoldback is null then R.AmountRef else 0 end)" & vbCrLf & _
															"	, SUM(case when R.IDWRPayHoldback is null then 0 else R.Amount end), SUM(case when R.IDWRPayHoldback is null then 0 else R.AmountBase end), SUM(case when R.IDWRPayHoldback is null then 0 else R.AmountRef end)" & vbCrLf & _
															"	, SUM(R.AccountAmount), SUM(R.AccountAmountBase), SUM(R.AccountAmountRef)" & vbCrLf & _
															"	, SUM(R.TaxFreeAmount), SUM(R.TaxFreeAmountBase), SUM(R.TaxFreeAmountRef)" & vbCrLf & _
															"	, round(SUM(R.Quantity),10), SUM(R.DayCount), SUM(R.HourCount)" & vbCrLf & _
															"	, T.TDays, T.THolidays, T.THours, T.CDays, T.CHolidays, T.CHours" & vbCrLf & _
															"FROM WDocumentRow R inner join WDocument A on R.IDWDocument=A.ID" & vbCrLf & _
															"	left join WRPayAccount PA on R.IDWRPayAccount=PA.ID" & vbCrLf & _
															"	left join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbCrLf & _
															"	left join WRPerson WP on R.IDWRPerson=WP.ID" & vbCrLf & _
															"	left join EREmployee EE on WP.IDEREmployee=EE.ID" & vbCrLf & _
															"	LEFT JOIN " & tmp_PersonalAccount_1_Name & " T" & sPersMonthCalc & vbCrLf & _
															"WHERE R.IDWDocument=A.ID AND A.DocName IN ('WDAccount','WDHoldback')" & WPDocAccount & vJoinPersMonthCalc & vbCrLf & _
															"GROUP BY R.IDWRPerson, WP.Code, EE.SurName, EE.FirstName, T.TDays, T.THolidays, T.THours, T.CDays, T.CHolidays, T.CHours" & sCriter & vbCrLf & _
															vSort, SQLExecuteEnum.sfExecAll)

					If Not Callback Is Nothing Then
						If Callback.Notify(1001, enuSAFNotifies.sfMESBEGINLONGTASK, "", Nothing) = False Then GoTo Cancel_Make
					End If

					' Runs SwitchCurFields over the rows just inserted for this record, passing
					' the caller's parameters; a False result is handled as a failure. ReturnID
					' then hands the record ID back to the caller.
					If SwitchCurFields(mSAFConnect, "WPReportRow", pParams, "IDWPPersonalAccount=" & CStr(.Field("ID"))) = False Then GoTo Err_Handler
					ParamsValue(pParams, "ReturnID") = .Field("ID")
				End With

				' Names WPReportRow in the connection's sfModifiedObjects attribute once the rows
				' are written.
				mSAFConnect.Attributes(ISAFConnectAttributeEnum.sfModifiedObjects) = "WPReportRow"
				' Success also falls through into Err_Handler, and NoErrors=True is what
				' suppresses the error message box there.
				NoErrors = True
				MakeReport = True

		End Select

' Shared exit for success and failure. Errors during cleanup are ignored so that every step is
' attempted.
Err_Handler:

		'Free
		On Error Resume Next
		rstTmp = Nothing

		'Удаление таблиц с рабочими
		If tmp_PersonalAccount_1_Name <> "" Then
			' The tables are dropped only when their names were assigned, which means the ID
			' branch ran.
			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmp_PersonalAccount_1_Name & "', N'U') IS NOT NULL drop table " & tmp_PersonalAccount_1_Name, SQLExecuteEnum.sfExecAll)
			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmp_PersonalAccount_2_Name & "', N'U') IS NOT NULL drop table " & tmp_PersonalAccount_2_Name, SQLExecuteEnum.sfExecAll)
		End If

		If Not Callback Is Nothing Then
			Callback.Notify(1001, enuSAFNotifies.sfMESBEGINLONGTASK, "", Nothing)
			' The translated report error message is shown only on failure; completion is always
			' signalled afterwards.
			If NoErrors = False Then Call Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.sfEnglish, SAFLanguageEnum.sfRussian), 48, "", "", 0)
			Callback.Notify(1001, enuSAFNotifies.sfMESCOMPLETE, "", Nothing)
		End If

		Exit Function

Cancel_Make:
		' Reached only from a cancelled Notify. It flags Cancelled for the caller and returns with
		' MakeReport still False.
		ParamsValue(pParams, "Cancelled") = True

	End Function


	''' <summary>
	''' Has no body and returns Nothing; Execute routes "AfterUpdate" here.
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As ISAFParams)

	End Function


	''' <summary>
	''' Splits on commas and parses each part as an invariant-culture integer; surrounding spaces
	''' and a sign are allowed. Each part is rewritten in canonical form, so " 12, +5" becomes
	''' "12,5". An empty entry, as in "3,,4" or a trailing comma, throws FormatException.
	''' </summary>
	Private Function IDList(ByVal pList As String) As String
		Dim parts() As String = Split(pList, ",")
		Dim id As Integer
		For i As Integer = 0 To UBound(parts)
			If Not Integer.TryParse(parts(i), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, id) Then
				Throw New FormatException("Invalid ID list")
			End If
			parts(i) = id.ToString(System.Globalization.CultureInfo.InvariantCulture)
		Next
		Return Join(parts, ",")
	End Function


	''' <summary>
	''' Applies SwitchCurFields to the report rows of the record whose ID is the first ID parameter.
	''' Errors are ignored, and it returns Nothing.
	''' </summary>
	Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
		Dim IDPersonalAccount As Integer

		On Error Resume Next

		IDPersonalAccount = ParamsValue(pParams, "ID", "1")
		SwitchCurFields(mSAFConnect, "WPReportRow", pParams, "IDWPPersonalAccount=" & CStr(IDPersonalAccount))

	End Function


	''' <summary>
	''' Creates a parameter set when none is given and stores a non-zero pID as its first ID. It
	''' then dispatches the named command, and any other name is passed to the inner object with pID
	''' 0.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute


		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID <> 0 Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If

		Select Case name
			Case "AfterUpdate"
				ISAFObject_Execute = AfterUpdate(params)

			Case "SwitchBaseRefFields"
				ISAFObject_Execute = SwitchBaseRefFields(params)

			Case "MakeReport"
				ISAFObject_Execute = MakeReport(params)

			Case Else
				ISAFObject_Execute = mData.Execute(name, params, 0)
		End Select

	End Function


	''' <summary>
	''' Clears the inner field list and declares the full column set, so calling it again rebuilds
	''' the schema instead of duplicating it. The query is set last so that it reads the declared
	''' table.
	''' </summary>
	Private Sub InitFields()
		Dim Field As ISAFField, Fields As ISAFFields

		Fields = mData.Fields
		Fields.Clear()

		Field = Fields.newField
		With Field
			.name = "ID"
			.FType = SAFDataType.sfInteger
			.Attributes(ISAFFieldAttributeEnum.sfRecID) = True
			.Attributes(ISAFFieldAttributeEnum.sfNeedField) = True
			.IndexType = IndexTypeEnum.sfPrimary
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "SYS_FLAGS"
			.FType = SAFDataType.sfBoolean
			.Attributes(ISAFFieldAttributeEnum.sfNeedField) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "ACCOUNTBEGDATE"
			.FType = SAFDataType.sfDate
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)


		Field = Fields.newField
		With Field
			.name = "ACCOUNTENDDATE"
			.FType = SAFDataType.sfDate
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)


		Field = Fields.newField
		With Field
			.name = "CDAYS"
			.FType = SAFDataType.sfCurrency
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "DOCBEGDATE"
			.FType = SAFDataType.sfDate
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "DOCENDDATE"
			.FType = SAFDataType.sfDate
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "EREMPLOYEECATIDS"
			.FType = SAFDataType.sfText
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "EREMPLOYEECTGR"
			.FType = SAFDataType.sfString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.sfSaveField) = True
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "ISGROUPING"
			.FType = SAFDataType.sfString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.sfSaveField) = True
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "PAYOUTBEGDATE"
			.FType = SAFDataType.sfDate
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "PAYOUTENDDATE"
			.FType = SAFDataType.sfDate
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "SORT"
			.FType = SAFDataType.sfString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.sfSaveField) = True
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "TDAYS"
			.FType = SAFDataType.sfCurrency
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "WRPERSONIDS"
			.FType = SAFDataType.sfText
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "IDSAFUSER"
			.FType = SAFDataType.sfInteger
			.Attributes(ISAFFieldAttributeEnum.sfNeedField) = True
			.Attributes(ISAFFieldAttributeEnum.sfSystemField) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "IDSAFShortCut"
			.FType = SAFDataType.sfInteger
			.Attributes(ISAFFieldAttributeEnum.sfNeedField) = True
			.Attributes(ISAFFieldAttributeEnum.sfSystemField) = True
			.IndexType = IndexTypeEnum.sfSecondary
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "IDSAFForms"
			.FType = SAFDataType.sfInteger
			.Attributes(ISAFFieldAttributeEnum.sfNeedField) = True
			.Attributes(ISAFFieldAttributeEnum.sfSystemField) = True
			.IndexType = IndexTypeEnum.sfSecondary
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.name = "CurrencyMode"
			.FType = SAFDataType.sfString
			.Size = 10
			.Attributes(ISAFFieldAttributeEnum.sfVisible) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			' Child link: the report rows whose IDWPPERSONALACCOUNT equals this record's ID are
			' loaded, and they are saved with the link.
			.name = "WPREPORTROW"
			.FType = SAFDataType.sfObject
			.LinkObject = "WPREPORTROW"
			.LinkAttributes = LinkAttributeEnum.sfLinkChildren + LinkAttributeEnum.sfSaveLink
			.LinkQuery = "IDWPPERSONALACCOUNT=<?>"
			With .LinkProperty
				.name = "IDWPPERSONALACCOUNT"
				.Value = "ID"
			End With
		End With
		Fields.Add(Field)

		' Master link to the owning user, resolved through IDSAFUSER.
		Field = Fields.newField
		With Field
			.name = "SAFUSER"
			.FType = SAFDataType.sfObject
			.LinkObject = "SAFUSER"
			.LinkAttributes = LinkAttributeEnum.sfLinkMaster
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.name = "ID"
				.Value = "IDSAFUSER"
			End With
		End With
		Fields.Add(Field)

		mData.Query = "SELECT * FROM WPPERSONALACCOUNT"
	End Sub


	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "WPPersonalAccount"
		End Get
	End Property

	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew()
	End Function

	''' <summary>
	''' CheckIDFields runs on the inner record before every save.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		CheckIDFields(mData)
		ISAFObject_Update = mData.Update()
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

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfFindForward) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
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
		ISAFObject_Field(pIndex) = pValue
	End Sub

	''' <summary>
	''' Reads forward directly. Writes go one of three ways: object references go through property
	''' assignment; a dotted name such as "SAFUSER.Name" loads the linked object in field SAFUSER
	''' and sets its Name field; everything else goes through let_Field. The dot search uses a
	''' binary compare.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			Dim i As Integer
			Dim o As ISAFObject
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				mData.let_Attributes(ISAFObjectAttributeEnum.sfObjectLoad, True)
				i = InStr(1, pIndex, ".", CompareMethod.Binary)
				o = mData.Field(Left(pIndex, i - 1))
				o.Field(Mid(pIndex, i + 1)) = value
			Else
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

	''' <summary>
	''' Several attributes are answered locally and the rest are forwarded. sfDetailedInfo returns a
	''' one-row array naming the child table, its link column and False. Writes use the same
	''' reference/value split as Field.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim mConstr As ISAFParams, mTmp(,) As Object
			Select Case index
				Case ISAFObjectAttributeEnum.sfFilteredColumns
					mConstr = mSAFConnect.Parent.newISAFParams()
					ParamsValue(mConstr, "Clustered") = "ID"
					ParamsValue(mConstr, "Primary") = "ID"
					Return mConstr

				Case ISAFObjectAttributeEnum.sfDetailedInfo
					ReDim mTmp(0, 2)
					mTmp(0, 0) = "WPReportRow"
					mTmp(0, 1) = "IDWPPERSONALACCOUNT"
					mTmp(0, 2) = False
					Return mTmp

				Case ISAFObjectAttributeEnum.sfErrorDescription
					Return (mErrorDescription)

				Case ISAFObjectAttributeEnum.sfIsComplexKey
					Return False

				Case ISAFObjectAttributeEnum.sfIsSystemObject
					Return False

				Case ISAFObjectAttributeEnum.sfObjectDefVer
					Return 3125

				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal value As Object)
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

	''' <summary>
	''' The inner object is created and its schema built only on the first assignment. Later
	''' assignments replace mSAFConnect but leave the inner object with the connection it was given.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal value As ISAFConnect)
			mSAFConnect = value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Stored only here; it is not passed on to the inner object, whose Parent is this instance.
	''' </summary>
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal value As ISAFObject)
			mParent = value
		End Set
	End Property

End Class
