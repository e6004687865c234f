' Regenerates the detail rows of one wage document: it refuses a document marked certified, asks
' before replacing existing rows, takes the period and the person and pay-account filters from the
' WDAccount header (the user may change them), then deletes the old rows and builds new ones for
' each matching person and pay account. For each pair the date window is cut into sub-intervals
' around rows of dependent pay accounts already posted. Days, hours and amount then come from user
' overrides, from formulas evaluated by one shared WQExprParser, or from tariff rules, and the
' amount is rounded to the account's MinValue. Totals posted by other documents in the period are
' then subtracted from the new rows, all-zero rows are deleted and SortNo is renumbered before
' AfterUpdate runs. Option Compare Text makes the string = and <> tests here case-insensitive, so
' tariff letters, field names and option values match in any case.
Option Compare Text
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Partial Public Class WDAccount
	Implements ISAFObject
	Implements ISAFCallback
	
	''' <summary>
	''' Reads the document ID from pParams "ID" (index "1"), an optional "CallBack" for dialogs and
	''' progress, and "NoUI", which suppresses the input box. On success it writes TargetID and
	''' ReturnID back into pParams; all outcomes are reported through the callback, if one is given.
	''' </summary>
	Function CreateWDAccount(ByRef pParams As ISAFParams)
		Dim lngWDAccountID As Integer, strErr As String = "", curDocAmount As Decimal
		' curDayCount, curHourCount, curDocAmount and curDocQuantity stay 0 unless the input box
		' sets them, and a nonzero value replaces the computed one on every generated row.
		' curDayCount, curHourCount, curCheckAmount and curCurrentQuantity are reused later as
		' running totals in the offset phase.
		Dim dtmBegin As Date, curDayCount As Decimal, curHourCount As Decimal
		Dim blnCheck As Boolean, curCheckAmount As Decimal, i As Integer, dtmBeginDate As Date, dtmEndDate As Date
		Dim dtmDocDate As Date, dtmPayoutDate As Date, dtmCurDate As Date, dcolDates() As Date, objCallBack As ISAFCallback
		Dim dcolEndDates() As Date, lngWorkDays As Decimal, curWorkDayAmount As Decimal
		Dim curWDADayCount As Decimal, lngMonthDays As Integer, strPayAccountIDs As String, strPersonIDs As String
		Dim strKFields As String, strKFields2 As String, strKFields3 As String, objTmp As ISAFObject
		Dim objFld As ISAFField, objFlds As ISAFFields, objBaseObj As ISAFObject, objParams1 As ISAFParams
		Dim varValue As Object, strSelectedFields As String, strSQL As String, strTmp As String
		Dim objList As ISAFObject, objParser As WQExprParser, objDoc As ISAFObject
		Dim objParams As ISAFParams, objDet As ISAFObject, curHours As Decimal, curDays As Decimal
		Dim curDocQuantity As Decimal, dtmCurEndDate As Date, curHourAmount As Decimal
		Dim CalcUsingHours As Boolean, curCurrentQuantity As Decimal, intDayCount As Integer
		Dim curTotalWorkHours As Decimal, lngTMPNo As Integer
		
		objCallBack = Nothing
		' Any runtime error jumps to Err_ with blnCheck still False, so the generic Err_CreateDoc
		' message is shown unless strErr was already set.
		On Error GoTo Err_
		Dim lngUserID As Integer = mSAFConnect.UserID
		
		lngWDAccountID = CInt(ParamsValue(pParams, "ID", "1"))
		If pParams.Exists("CallBack") Then
			objCallBack = ParamsValue(pParams, "CallBack")
		End If
		' A positive count means the document is certified; its rows must not change, so the
		' method stops with the translated error before anything is deleted.
		objTmp = mSAFConnect.Parent.InitObject("select count(*) as C from WDocument where ID=" & lngWDAccountID & " and IsCertified=1", "", "", "", SAFRecordSetType.saStaticSet)
		If CInt(objTmp.Field("c")) > 0 Then
			strErr = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", 2, 1)
			objTmp = Nothing
			GoTo Err_
		End If
		' Each lookup object gets these attribute flags before its reference is dropped, and most
		' later lookups are closed the same way.
		objTmp.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
		objTmp = Nothing
		objTmp = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM WDocumentRow WHERE IDWDocument=" & lngWDAccountID, "", "", "", SAFRecordSetType.saStaticSet)
		' The confirmation is asked only when rows already exist and a callback is present;
		' without a callback, existing rows are replaced silently. Answering No sets blnCheck, so
		' Err_ finishes without an error message.
		If CInt(objTmp.Field("c")) > 0 And Not (objCallBack Is Nothing) Then
			If objCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_WagesCreateDocConfirm", 2, 1), 36, "", "", 0) = SAFMsgBoxResult.saNo Then
				blnCheck = True
				GoTo Err_
			End If
		End If
		objTmp.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
		objTmp = Nothing
		
		Randomize()
		lngTMPNo = "9" & Format(Int(99999 * Rnd() + 1), "00000")
		
		strPayAccountIDs = ""
		strPersonIDs = ""
		' The header row supplies the period, the filter lists and the dimension values that
		' override per-person values. objBaseObj is kept open until the EOF check further down.
		objBaseObj = mSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, DocDate, PayoutDate" & vbCrLf & vbTab & _
			", WRPayAccountIDs, WRPayAccountCatIDs, WRPersonIDs, EREmployeeCatIDs" & vbCrLf & vbTab & _
			", IDGRCompany, NULL AS IDGRArticle, IDGRProject, IDGRDepartment, IDDRStore, IDWorker" & vbCrLf & vbTab & _
			", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf & _
			"FROM WDAccount" & vbCrLf & _
			"WHERE ID = " & lngWDAccountID, "", "", "", SAFRecordSetType.saDynamicSet)
		With objBaseObj
			If Not .EOF Then
				dtmDocDate = .Field("DocDate")
				' A date before 1900 counts as unset; if either one is unset, the period becomes
				' the whole month of DocDate, for example day 1 through day 30 of a 30-day month.
				If CDate(.Field("BeginDate")) < #1/1/1900# Or CDate(.Field("EndDate")) < #1/1/1900# Then
					dtmBeginDate = DateSerial(Year(.Field("DocDate")), Month(.Field("DocDate")), 1)
					dtmEndDate = DateSerial(Year(.Field("DocDate")), Month(.Field("DocDate")), 1).AddMonths(1).AddDays(-1)
				Else
					dtmBeginDate = .Field("BeginDate")
					dtmEndDate = .Field("EndDate")
				End If
				' Every character except digits, commas and spaces is removed before the list goes
				' into an IN clause, so a value such as "3; 7,9" becomes "3 7,9". An empty list
				' adds no condition. Alias A is WRPayAccount in the main query below.
				strPayAccountIDs = If(Trim(.Field("WRPayAccountIDs")) = "", "", " AND A.ID IN (" & Regex.Replace(Trim(.Field("WRPayAccountIDs")), "[^0-9, ]", "") & ")")
				
				If CStr(.Field("WRPayAccountCatIDs")) <> "" Then
					' The category filter keeps only accounts linked to at least one of the listed
					' categories through WRPayAccountCatRel.
					strPayAccountIDs = strPayAccountIDs & " AND EXISTS(SELECT * FROM WRPayAccountCatRel X WHERE A.ID = X.IDWRPayAccount AND X.IDWRPayAccountCat IN (" & Regex.Replace(Trim(.Field("WRPayAccountCatIDs")), "[^0-9, ]", "") & "))"
				End If
				
				' The person filter uses alias P (WRPerson) of the main query; employee categories
				' are matched through P.IDEREmployee.
				strPersonIDs = If(Trim(.Field("WRPERSONIDS")) = "", "", " AND P.ID IN (" & Regex.Replace(Trim(.Field("WRPERSONIDS")), "[^0-9, ]", "") & ")")
				
				If CStr(.Field("EREmployeeCatIDs")) <> "" Then
					strPersonIDs = strPersonIDs & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN (" & Regex.Replace(Trim(.Field("EREmployeeCatIDs")), "[^0-9, ]", "") & "))"
				End If
			Else
				' With no header row the period falls back to the current month, but the method
				' still stops at the EOF check after the old rows are deleted.
				dtmBeginDate = DateSerial(Year(Today), Month(Today), 1)
				dtmEndDate = DateSerial(Year(Today), Month(Today), 1).AddMonths(1).AddDays(-1)
			End If
		End With
		' Persons whose RECORD_STATE is 'A' are always excluded. The same string is reused in the
		' offset query further down.
		strPersonIDs = strPersonIDs & " AND P.RECORD_STATE<>'A'"
		
		objParams1 = mSAFConnect.Parent.newISAFParams()
		' The input box is shown only when a callback exists and NoUI is false. It is pre-filled
		' with the period, and 0 in the four numeric fields means "calculate".
		If Not (objCallBack Is Nothing) And Not CBool(ParamsValue(pParams, "NoUI")) Then
			'****************************************************************************************************
			'determinate properties
			'0 - beginDate
			'****************************************************************************************************
			ParamsValue(objParams1, "BeginDate") = dtmBeginDate
			ParamsValue(objParams1, "BeginDate", "DateFormat") = True
			ParamsValue(objParams1, "BeginDate", "DefaultValue") = dtmBeginDate
			ParamsValue(objParams1, "EndDate") = dtmEndDate
			ParamsValue(objParams1, "EndDate", "DateFormat") = True
			ParamsValue(objParams1, "EndDate", "DefaultValue") = dtmEndDate
			ParamsValue(objParams1, "DayCount") = 0
			ParamsValue(objParams1, "DayCount", "DefaultValue") = 0
			ParamsValue(objParams1, "HourCount") = 0
			ParamsValue(objParams1, "HourCount", "DefaultValue") = 0
			ParamsValue(objParams1, "Amount") = 0
			ParamsValue(objParams1, "Amount", "DefaultValue") = 0
			ParamsValue(objParams1, "Amount", "NumericFormat") = True
			ParamsValue(objParams1, "Quantity") = 0
			ParamsValue(objParams1, "Quantity", "DefaultValue") = 0
			ParamsValue(objParams1, "Quantity", "NumericFormat") = True
			' Accepting copies back the period and the overrides; cancelling sets blnCheck and
			' leaves through Err_ without a message.
			If objCallBack.InputBox(1001, objParams1, 1, "") = True Then
				dtmBeginDate = ParamsValue(objParams1, "BeginDate")
				dtmEndDate = ParamsValue(objParams1, "EndDate")
				curDayCount = ParamsValue(objParams1, "DayCount")
				curHourCount = ParamsValue(objParams1, "HourCount")
				curDocAmount = ParamsValue(objParams1, "Amount")
				curDocQuantity = ParamsValue(objParams1, "Quantity")
			Else
				blnCheck = True
				GoTo Err_
			End If
		End If
		objParams1 = Nothing
		
		If Not (objCallBack Is Nothing) Then
			Call objCallBack.Notify(1001, enuSAFNotifies.saStartOperation, "", 8)
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
		End If
		
		' All rows of this document are deleted before regeneration, so neither the dependency
		' query nor the offset query sees the document's previous rows.
		mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & lngWDAccountID, SQLExecuteEnum.saExecuteNoRecords)
		
		If Not (objCallBack Is Nothing) Then Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
		' Errors are ignored here, so a drop that fails or has nothing to drop does not abort the
		' run.
		On Error Resume Next
		mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpPayAccountList_" & lngUserID & "', N'U') IS NOT NULL DROP TABLE tmpPayAccountList_" & lngUserID, SQLExecuteEnum.saExecuteNoRecords)
		On Error GoTo Err_
		' The main query inner-joins this table, so only accounts listed in it are calculated,
		' ordered by its SortNo. It is a regular table named per user, not a #temp table.
		mSAFConnect.ExecuteSQL("CREATE TABLE tmpPayAccountList_" & lngUserID & " (AccountID int, SortNo int)", SQLExecuteEnum.saExecuteNoRecords)
		' The table is empty until SortPayAccount is called with its name; the main query reads
		' AccountID and SortNo from it.
		SortPayAccount(False, "tmpPayAccountList_" & lngUserID)
		If Not (objCallBack Is Nothing) Then Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
		strKFields = ""
		strKFields2 = ""
		strKFields3 = ""
		strSelectedFields = ""
		' FillQuantityOnDoc chooses what is written to each row's Quantity: "Days", "Hours", or
		' otherwise the account quantity.
		strSelectedFields = mSAFConnect.GetUserOption(0, "Wages", "FillQuantityOnDoc", "", False)
		' PersonIsWorker changes the fallback for IDWorker from the person-account's IDWorker to
		' the person's IDEREmployee.
		CalcUsingHours = mSAFConnect.GetUserOption(0, "Wages", "PersonIsWorker", 0, False)
		' A missing header leaves blnCheck False, so the generic creation error is reported.
		If objBaseObj.EOF Then
			objBaseObj = Nothing
			GoTo Err_
		End If
		With objBaseObj
			' The "0=1" filter matches nothing; the object is opened only to list WRPerson's field
			' names, so only dimension fields that exist in WRPerson are added to the queries.
			objTmp = mSAFConnect.Parent.InitObject("WRPerson", "", "0=1", "", SAFRecordSetType.saDynamicSet)
			objFlds = objTmp.Fields
			For Each objFld In objFlds
				strTmp = objFld.Name
				If strTmp = "IDWorker" Then
					If CalcUsingHours Then
						' A nonzero header value is written as a literal that overrides each row's
						' own value; zero falls back to the column. For example, a header
						' IDGRProject of 12 gives ", 12 As IDGRProject", and 0 gives ",
						' PA.IDGRProject As IDGRProject".
						strKFields = strKFields & ", " & If(CInt(.Field(strTmp)) = 0, "P.IDEREmployee", CStr(.Field(strTmp))) & " As " & strTmp
					Else
						strKFields = strKFields & ", " & If(CInt(.Field(strTmp)) = 0, "PA." & strTmp, CStr(.Field(strTmp))) & " As " & strTmp
					End If
				ElseIf strTmp = "IDGRCompany" Or strTmp = "IDGRProject" Or strTmp = "IDGRDepartment" Or _
						strTmp = "IDGRArticle" Or strTmp = "IDDRStore" Or strTmp = "IDGARegister1" Or _
						strTmp = "IDGARegister2" Or strTmp = "IDGARegister3" Or strTmp = "IDGARegister4" Or _
						strTmp = "IDGARegister5" Or strTmp = "IDGBRegister1" Or strTmp = "IDGBRegister2" Or _
						strTmp = "IDGBRegister3" Or strTmp = "IDGBRegister4" Or strTmp = "IDGBRegister5" Then
					strKFields = strKFields & ", " & If(CInt(.Field(strTmp)) = 0, "PA." & strTmp, CStr(.Field(strTmp))) & " As " & strTmp
					
					' The grouping expressions for the offset query set registers to NULL for
					' accounts whose AccountRegisters is 0, so such accounts are summed across all
					' register values. IDWorker is grouped there explicitly instead.
					strKFields2 = strKFields2 & ", Case When A.AccountRegisters=0 Then NULL Else R." & strTmp & " End As " & strTmp
					strKFields3 = strKFields3 & ", Case When A.AccountRegisters=0 Then NULL Else R." & strTmp & " End"
				End If
			Next
		End With
		objTmp.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
		objTmp = Nothing
		objBaseObj.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
		objBaseObj = Nothing
		'****************************************************************************************************
		'create SELECT statement
		'****************************************************************************************************
		strSQL = "select PA.ID, PA.Quantity, A.Tariff, A.Type As TariffCount, A.NotSaveWorkTime, P.WorkDayHours" & vbCrLf & vbTab & _
			", PA.TariffType, PA.IDWRPayAccount, PA.IDWRPerson, PA.Amount, PA.BeginDate, PA.EndDate" & vbCrLf & vbTab & _
			", P.NoPayout, PA.IDBRAccount, PA.IDExpenseAccount, PA.IDWRIncome, PA.IDWROECD, PA.IDGRArticle" & vbCrLf & vbTab & _
			", F.Formula, F2.Formula As AFormula, F3.Formula As DFormula, F4.Formula As DAFormula, F5.Formula As HFormula, F6.Formula As HAFormula" & vbCrLf & vbTab & _
			", P.WorkBeginDate As WBegin, P.WorkEndDate As Wend" & strKFields & vbCrLf & _
			"FROM WRPerson P INNER JOIN WRPersonAccount PA On P.ID=PA.IDWRPerson" & vbCrLf & vbTab & _
			"INNER JOIN WRPayAccount A On A.ID=PA.IDWRPayAccount" & vbCrLf & vbTab & _
			"INNER JOIN tmpPayAccountList_" & lngUserID & " T On A.ID=T.AccountID" & vbCrLf & vbTab & _
			"LEFT JOIN WRFormula F On PA.IDWRFormula=F.ID LEFT JOIN WRFormula F2 On A.IDWRFormula=F2.ID" & vbCrLf & vbTab & _
			"LEFT JOIN WRFormula F3 On PA.IDDayFormula=F3.ID LEFT JOIN WRFormula F4 On A.IDDayFormula=F4.ID" & vbCrLf & vbTab & _
			"LEFT JOIN WRFormula F5 On PA.IDHourFormula=F5.ID LEFT JOIN WRFormula F6 On A.IDHourFormula=F6.ID" & vbCrLf & _
			"WHERE (PA.BeginDate=cast('1899-12-30T00:00:00' as datetime) OR PA.BeginDate<=" & SQLDate(dtmEndDate, False, False) & ")" & vbCrLf & vbTab & _
			"AND P.WorkBeginDate<=" & SQLDate(dtmEndDate, False, False) & " AND (P.WorkEndDate=cast('1899-12-30T00:00:00' as datetime) OR P.WorkEndDate>=" & SQLDate(dtmBeginDate, False, False) & ")" & vbCrLf & vbTab & _
			"and (P.EmplFreezeDate=cast('1899-12-30T00:00:00' as datetime) OR P.EmplFreezeDate>=" & SQLDate(dtmBeginDate, False, False) & ")" & vbCrLf & _
			strPersonIDs & strPayAccountIDs & vbCrLf & _
			"ORDER BY PA.IDWRPerson, T.SortNo, PA.IDWRPayAccount, PA.BeginDate"
		objBaseObj = mSAFConnect.Parent.InitObject(strSQL, "", "", "", SAFRecordSetType.saDynamicSet)
		' No matching pairs goes to NoData, which counts as success; the old rows are already gone
		' at this point.
		If objBaseObj.EOF Then
			GoTo NoData
		End If
		If Not (objCallBack Is Nothing) Then
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
		End If
		' objDoc is used only to run WorkdayCount, which returns WorkDays and HourCount in the
		' params passed to it.
		objDoc = mSAFConnect.Parent.NewObject("WRHoliday")
		
		' The "0 = 1" filter opens an empty WDocumentRow set that serves only to add the new rows.
		objDet = mSAFConnect.Parent.InitObject("WDocumentRow", "", "0 = 1", "", SAFRecordSetType.saStaticSet)
		dtmCurDate = DateSerial(Year(dtmBeginDate), Month(dtmBeginDate), 1)
		dtmCurEndDate = DateSerial(Year(dtmBeginDate), Month(dtmBeginDate), 1).AddMonths(1).AddDays(-1)
		
		objParams1 = mSAFConnect.Parent.newISAFParams()
		ParamsValue(objParams1, "BeginDate") = dtmCurDate
		ParamsValue(objParams1, "EndDate") = dtmCurEndDate
		
		objDoc.Execute("WorkdayCount", objParams1, 0)
		lngWorkDays = ParamsValue(objParams1, "WorkDays")
		curWorkDayAmount = ParamsValue(objParams1, "HourCount")
		objParams1 = Nothing
		
		' One params collection is shared with the parser. Each formula's inputs are written into
		' it before Evaluate and its Error key is read after a failure. Keys are never cleared, so
		' Days and Hours set for one amount formula are still present when a later day or hour
		' formula runs.
		objParams = mSAFConnect.Parent.newISAFParams()
		ParamsValue(objParams, "SAFServer") = mSAFConnect.Parent
		ParamsValue(objParams, "QueryTable") = "WQList"
		
		objParser = New WQExprParser
		objParser.Init(objParams)
		
		With objBaseObj
			While Not .EOF
				' These values are reset for each person-account row; lngMonthDays starts at 1.
				dtmBegin = #12/30/1899#
				dtmPayoutDate = #12/30/1899#
				curTotalWorkHours = 0
				curCheckAmount = 0
				lngMonthDays = 1
				curHours = 0
				
				'****************************************************************************************************
				'i ukupnoj kolicini
				'****************************************************************************************************
				If curDocQuantity = 0 Then
					curCurrentQuantity = .Field("Quantity")
				Else
					curCurrentQuantity = curDocQuantity
				End If
				
				'****************************************************************************************************
				'checks information
				'****************************************************************************************************
				If (curCurrentQuantity = 0 And CDec(.Field("Amount")) = 0 And CStr(.Field("DFormula")) = "" And _
						CStr(.Field("DAFormula")) = "" And CStr(.Field("HFormula")) = "" And _
						CStr(.Field("HAFormula")) = "" And CStr(.Field("Formula")) = "" And _
						CStr(.Field("AFormula")) = "") Then
					GoTo NextDetField
				End If
				
				' The window is narrowed to the account's own dates when they are set (after 1900)
				' and tighter than the period, for example an account ending on day 20 of a period
				' that runs to day 30. Employment dates narrow it further; employment starting
				' after the window or ending before it skips the pair.
				If CDate(.Field("BeginDate")) > dtmBeginDate And CDate(.Field("BeginDate")) > #1/1/1900# Then
					dtmBegin = .Field("BeginDate")
				Else
					dtmBegin = dtmBeginDate
				End If
				If CDate(.Field("EndDate")) < dtmEndDate And CDate(.Field("EndDate")) > #1/1/1900# Then
					dtmPayoutDate = .Field("EndDate")
				Else
					dtmPayoutDate = dtmEndDate
				End If
				If CDate(.Field("WBegin")) > #1/1/1900# Then
					If CDate(.Field("WBegin")) > dtmBegin Then
						If CDate(.Field("WBegin")) > dtmPayoutDate Then
							GoTo NextDetField
						Else
							dtmBegin = .Field("WBegin")
						End If
					End If
				End If
				If CDate(.Field("Wend")) > #1/1/1900# Then
					If CDate(.Field("Wend")) < dtmPayoutDate Then
						If CDate(.Field("Wend")) < dtmBegin Then
							GoTo NextDetField
						Else
							dtmPayoutDate = .Field("Wend")
						End If
					End If
				End If
				
				If dtmPayoutDate < dtmBegin Then GoTo NextDetField
				' dcolDates and dcolEndDates are parallel arrays of sub-intervals still to be
				' paid, starting with the single whole window.
				ReDim dcolDates(0)
				dcolDates(0) = dtmBegin
				ReDim dcolEndDates(0)
				dcolEndDates(0) = dtmPayoutDate
				intDayCount = 0
				
				' Finds rows of any WDAccount for this person whose pay account is registered in
				' WRPayAccountDep as a dependency of the current account and which overlap the
				' window. A row that has another row with the same person, account and dates and a
				' negative DayCount is left out. The query does not exclude this document, so rows
				' written earlier in this loop are within its reach.
				strSQL = "select R.BeginDate, R.EndDate, R.DayCount" & vbCrLf & _
					"from WDAccount D inner join WDocumentRow R with (nolock) on D.ID=R.IDWDocument" & vbCrLf & _
					" inner join WRPayAccountDep DEP with (nolock) on R.IDWRPayAccount=DEP.IDDepPayAccount" & vbCrLf & _
					"where R.BeginDate<=" & SQLDate(dtmPayoutDate, False, True) & " and R.EndDate>=" & SQLDate(dtmBegin, False, True) & vbCrLf & _
					"     and R.IDWRPerson=" & CStr(.Field("IDWRPerson")) & " and DEP.IDWRPayAccount=" & CStr(.Field("IDWRPayAccount")) & vbCrLf & _
					"     and not exists (select * from WDocumentRow X with (nolock)" & vbCrLf & _
					"                     where R.IDWRPerson=X.IDWRPerson and R.IDWRPayAccount=X.IDWRPayAccount and R.BeginDate=X.BeginDate and R.EndDate=X.EndDate and X.DayCount<0 and R.ID<>X.ID)" & vbCrLf & _
					"order by R.BeginDate, R.DayCount desc, R.EndDate, R.ID"
				objTmp = mSAFConnect.Parent.InitObject(strSQL, "", "", "", SAFRecordSetType.saDynamicSet)
				While Not objTmp.EOF
					For i = 0 To UBound(dcolDates)
						'****************************************************************************************************
						'check holiday in period
						'****************************************************************************************************
						If CInt(objTmp.Field("DayCount")) < 0 Then
							If CDate(objTmp.Field("BeginDate")) = dcolEndDates(i).AddDays(1) And UBound(dcolDates) > i Then
								If CDate(objTmp.Field("EndDate")) < dcolDates(i + 1).AddDays(-1) Then
									dcolEndDates(i) = objTmp.Field("EndDate")
								End If
							ElseIf CDate(objTmp.Field("EndDate")) < dcolDates(i).AddDays(-1) And i > 0 Then
								If CDate(objTmp.Field("BeginDate")) > dcolEndDates(i - 1).AddDays(1) Then
									' Raising i inside the For makes the loop skip the piece just
									' inserted, so the same dependency row is not applied to it
									' again.
									i = i + 1
									ReDim Preserve dcolDates(i)
									ReDim Preserve dcolEndDates(i)
									dcolDates(i) = dcolDates(i - 1)
									dcolEndDates(i) = dcolEndDates(i - 1)
									dcolDates(i - 1) = objTmp.Field("BeginDate")
									dcolEndDates(i - 1) = objTmp.Field("EndDate")
								End If
							ElseIf CDate(objTmp.Field("BeginDate")) < dcolEndDates(i).AddDays(1) And CDate(objTmp.Field("EndDate")) = dcolDates(i).AddDays(-1) Then
								dcolDates(i) = objTmp.Field("BeginDate")
							End If
						ElseIf i > 0 And CDate(objTmp.Field("BeginDate")) = dcolDates(i) And CDate(objTmp.Field("EndDate")) >= dtmPayoutDate Then
							ReDim Preserve dcolDates(i - 1)
							ReDim Preserve dcolEndDates(i - 1)
							Exit For
						ElseIf CDate(objTmp.Field("BeginDate")) > dcolDates(i) Then
							If CDate(objTmp.Field("BeginDate")) <= dcolEndDates(i) Then
								If dcolEndDates(i) > CDate(objTmp.Field("EndDate")) Then
									i = i + 1
									ReDim Preserve dcolDates(i)
									ReDim Preserve dcolEndDates(i)
									dcolDates(i) = CDate(objTmp.Field("EndDate")).AddDays(1)
									dcolEndDates(i) = dcolEndDates(i - 1)
									dcolEndDates(i - 1) = CDate(objTmp.Field("BeginDate")).AddDays(-1)
								ElseIf dcolEndDates(i) = CDate(objTmp.Field("EndDate")) Then
									dcolEndDates(i) = CDate(objTmp.Field("BeginDate")).AddDays(-1)
								Else
									If i = 0 Then
										dcolEndDates(i) = CDate(objTmp.Field("BeginDate")).AddDays(-1)
									Else
										dcolEndDates(i - 1) = CDate(objTmp.Field("BeginDate")).AddDays(-1)
									End If
								End If
							End If
						ElseIf CDate(objTmp.Field("EndDate")) < dcolEndDates(i) Then
							dcolDates(i) = CDate(objTmp.Field("EndDate")).AddDays(1)
						Else
							dcolDates(i) = dcolEndDates(i).AddDays(1)
						End If
						' As soon as any interval starts after the window end, the whole pair is
						' skipped and none of its intervals is written.
						If dcolDates(i) > dtmPayoutDate Then GoTo NextDetField
					Next
					objTmp.NextRec()
				End While
				objTmp.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
				objTmp = Nothing
				For i = 0 To UBound(dcolDates)
					dtmBegin = dcolDates(i)
					dtmPayoutDate = dcolEndDates(i)
					' The counts below use whole calendar months around the interval; lngMonthDays
					' is the number of months spanned, for example 2 for an interval crossing one
					' month boundary.
					dtmCurDate = DateSerial(Year(dtmBegin), Month(dtmBegin), 1)
					dtmCurEndDate = DateSerial(Year(dtmPayoutDate), Month(dtmPayoutDate), 1).AddMonths(1).AddDays(-1)
					
					lngMonthDays = DateDiff(DateInterval.Month, dtmCurDate, dtmCurEndDate) + 1
					
					objParams1 = mSAFConnect.Parent.newISAFParams()
					ParamsValue(objParams1, "BeginDate") = dtmCurDate
					ParamsValue(objParams1, "EndDate") = dtmCurEndDate
					ParamsValue(objParams1, "IDWRPerson") = .Field("IDWRPerson")
					' Tariff counts "C" and "A" pass Calendar to WorkdayCount; the returned
					' WorkDays and HourCount feed the type P and default amount formulas.
					If CStr(.Field("TariffCount")) = "C" Or CStr(.Field("TariffCount")) = "A" Then
						ParamsValue(objParams1, "Calendar") = True
					End If
					objDoc.Execute("WorkdayCount", objParams1, 0)
					lngWorkDays = ParamsValue(objParams1, "WorkDays")
					curWorkDayAmount = ParamsValue(objParams1, "HourCount")
					objParams1 = Nothing
					
					' Daily hours come from the person's WorkDayHours, then the user option, then
					' 8.
					curTotalWorkHours = .Field("WorkDayHours")
					If curTotalWorkHours = 0 Then
						curTotalWorkHours = mSAFConnect.GetUserOption(0, "Wages", "WorkDayHours", 0, False)
					End If
					If curTotalWorkHours = 0 Then
						curTotalWorkHours = 8
					End If
					' This is the hour divisor for tariff type P, never below 0; for example, 21
					' work days × 8 hours − 8 gives 160. A result of 0 makes the type P division
					' fail, and that error is handled at Err_.
					curWDADayCount = lngWorkDays * curTotalWorkHours - curWorkDayAmount
					If curWDADayCount < 0 Then curWDADayCount = 0
					
					' Type A counts calendar days inclusive. Type C also subtracts WRHoliday rows
					' starting in the interval, so days 1–10 with one holiday give 9. Other types
					' ask WorkdayCount for the exact interval and account, which also sets
					' curHours.
					If CStr(.Field("TariffCount")) = "A" Then
						curDays = DateDiff(DateInterval.Day, dtmBegin, dtmPayoutDate) + 1
					ElseIf CStr(.Field("TariffCount")) = "C" Then
						curDays = DateDiff(DateInterval.Day, dtmBegin, dtmPayoutDate) + 1
						
						objTmp = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM WRHoliday" & vbCrLf & _
							"WHERE BeginDate BETWEEN " & SQLDate(dtmBegin, False, False) & " AND " & SQLDate(dtmPayoutDate, False, False), "", "", "", SAFRecordSetType.saDynamicSet)
						If Not objTmp.EOF Then
							curDays = curDays - CDec(objTmp.Field("c"))
						End If
						objTmp.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
						objTmp = Nothing
					Else
						objParams1 = mSAFConnect.Parent.newISAFParams()
						ParamsValue(objParams1, "BeginDate") = dtmBegin
						ParamsValue(objParams1, "EndDate") = dtmPayoutDate
						ParamsValue(objParams1, "IDWRPerson") = .Field("IDWRPerson")
						ParamsValue(objParams1, "IDWRPayAccount") = .Field("IDWRPayAccount")
						objDoc.Execute("WorkdayCount", objParams1, 0)
						curDays = ParamsValue(objParams1, "WorkDays")
						curHours = ParamsValue(objParams1, "HourCount")
						objParams1 = Nothing
					End If
					
					'****************************************************************************************************
					'calculate in Days
					'****************************************************************************************************
					If curDayCount <> 0 Then
						curDays = curDayCount
					ElseIf Trim(.Field("DFormula")) <> "" Or Trim(.Field("DAFormula")) <> "" Then
						ParamsValue(objParams, "Filter") = "IDWDocument <> " & lngWDAccountID
						ParamsValue(objParams, "WRPERSONIDS") = .Field("IDWRPerson")
						ParamsValue(objParams, "IDWRPayAccount") = .Field("IDWRPayAccount")
						ParamsValue(objParams, "BeginDate") = dtmBegin
						ParamsValue(objParams, "EndDate") = dtmPayoutDate
						ParamsValue(objParams, "DocDate") = dtmDocDate
						ParamsValue(objParams, "AmountField") = "DayCount"
						ParamsValue(objParams, "Quantity") = curCurrentQuantity
						ParamsValue(objParams, "Amount") = .Field("Amount")
						
						If Trim(.Field("DFormula")) = "" Then
							varValue = objParser.Evaluate(Trim(.Field("DAFormula")), False)
						Else
							varValue = objParser.Evaluate(Trim(.Field("DFormula")), False)
						End If
						
						If IsNothing(varValue) Then
							strErr = mSAFConnect.Parent.Translate("Err_FormulaDefinition", 2, 1) & ": " & CStr(ParamsValue(objParams, "Error"))
							GoTo Err_
						End If
						curDays = varValue
					End If
					
					'****************************************************************************************************
					'calculate in Hours
					'****************************************************************************************************
					If curHourCount <> 0 Then
						curHourAmount = curHourCount
					ElseIf Trim(.Field("HFormula")) <> "" Or Trim(.Field("HAFormula")) <> "" Then
						ParamsValue(objParams, "Filter") = "IDWDocument <> " & lngWDAccountID
						ParamsValue(objParams, "WRPERSONIDS") = .Field("IDWRPerson")
						ParamsValue(objParams, "IDWRPayAccount") = .Field("IDWRPayAccount")
						ParamsValue(objParams, "BeginDate") = dtmBegin
						ParamsValue(objParams, "EndDate") = dtmPayoutDate
						ParamsValue(objParams, "DocDate") = dtmDocDate
						ParamsValue(objParams, "AmountField") = "HourCount"
						ParamsValue(objParams, "Quantity") = curCurrentQuantity
						ParamsValue(objParams, "Amount") = .Field("Amount")
						
						If Trim(.Field("HFormula")) = "" Then
							varValue = objParser.Evaluate(Trim(.Field("HAFormula")), False)
						Else
							varValue = objParser.Evaluate(Trim(.Field("HFormula")), False)
						End If
						
						If IsNothing(varValue) Then
							strErr = mSAFConnect.Parent.Translate("Err_FormulaDefinition", 2, 1) & ": " & CStr(ParamsValue(objParams, "Error"))
							GoTo Err_
						End If
						curHourAmount = varValue
					Else
						' Default hours are days times daily hours minus curHours, set to 0 when
						' that would be negative; e.g. 10 * 8 - 6 = 74. curHours is assigned only
						' in the WorkdayCount branch above, and is 0 for types A and C.
						If curHours > 0 AndAlso curDays * curTotalWorkHours < curHours Then
							curHourAmount = 0
						Else
							curHourAmount = curDays * curTotalWorkHours - curHours
						End If
					End If
					
					'****************************************************************************************************
					'calculate amount
					'****************************************************************************************************
					If curDocAmount <> 0 Then
						curCheckAmount = curDocAmount
					ElseIf Not (Trim(.Field("Formula")) = "" And Trim(.Field("AFormula")) = "") Then
						curCheckAmount = .Field("Amount")
						ParamsValue(objParams, "Filter") = "IDWDocument <> " & lngWDAccountID
						ParamsValue(objParams, "WRPERSONIDS") = .Field("IDWRPerson")
						ParamsValue(objParams, "IDWRPayAccount") = .Field("IDWRPayAccount")
						ParamsValue(objParams, "BeginDate") = dtmBegin
						ParamsValue(objParams, "EndDate") = dtmPayoutDate
						ParamsValue(objParams, "DocDate") = dtmDocDate
						ParamsValue(objParams, "Days") = curDays
						ParamsValue(objParams, "Hours") = curHourAmount
						ParamsValue(objParams, "AmountField") = "AmountBase"
						ParamsValue(objParams, "Quantity") = curCurrentQuantity
						ParamsValue(objParams, "Amount") = curCheckAmount
						ParamsValue(objParams, "IDWRPayAccount") = .Field("IDWRPayAccount")
						If Trim(.Field("Formula")) = "" Then
							varValue = objParser.Evaluate(Trim(.Field("AFormula")), False)
						Else
							varValue = objParser.Evaluate(Trim(.Field("Formula")), False)
						End If
						
						If IsNothing(varValue) Then
							strErr = mSAFConnect.Parent.Translate("Err_FormulaDefinition", 2, 1) & ": " & CStr(ParamsValue(objParams, "Error"))
							GoTo Err_
						End If
						curCheckAmount = varValue
					ElseIf CDec(.Field("Amount")) = 0 And CDec(.Field("Tariff")) <> 0 And curCurrentQuantity <> 0 Then
						curCheckAmount = CDec(.Field("Tariff")) * curCurrentQuantity
					Else
						'****************************************************************************************************
						Select Case CStr(.Field("TariffType"))
							'According to tariff
							Case "T"
								' Type T pays the amount per hour, for example 10 × 74 hours =
								' 740.
								curCheckAmount = CDec(.Field("Amount")) * curHourAmount
								'Per month days
							Case "P"
								' Type P spreads the amount over the month's hour divisor, for
								' example 1600 / 160 × 80 hours × 1 month = 800.
								curCheckAmount = CDec(.Field("Amount")) / curWDADayCount * curHourAmount * lngMonthDays
								'Per Year
							Case Else
								' Other types spread the amount over work days, for example 2000 /
								' 20 × 10 days × 1 month = 1000. If lngWorkDays is 0, the division
								' fails and the error is handled at Err_.
								curCheckAmount = CDec(.Field("Amount")) / lngWorkDays * curDays * lngMonthDays
						End Select
					End If
					
					curCheckAmount = Round(curCheckAmount, 2)
					' A nonzero MinValue rounds the amount to its nearest multiple, working in
					' hundredths. With MinValue 0.05, 12.37 leaves remainder 2 (below 2.5) and
					' becomes 12.35, while 12.38 leaves 3 and becomes 12.40.
					objTmp = mSAFConnect.Parent.InitObject("SELECT MinValue FROM WRPayAccount WHERE ID=" & CStr(.Field("IDWRPayAccount")), "", "", "", SAFRecordSetType.saDynamicSet)
					If Not objTmp.EOF Then
						If CDec(objTmp.Field("MinValue")) <> 0 Then
							If ((curCheckAmount * 100) Mod (CDec(objTmp.Field("MinValue")) * 100)) < (CDec(objTmp.Field("MinValue")) * 100) / 2 Then
								curCheckAmount = curCheckAmount - (((curCheckAmount * 100) Mod (CDec(objTmp.Field("MinValue")) * 100)) / 100)
							Else
								curCheckAmount = curCheckAmount + ((CDec(objTmp.Field("MinValue")) * 100 - ((curCheckAmount * 100) Mod (CDec(objTmp.Field("MinValue")) * 100))) / 100)
							End If
						End If
					End If
					objTmp.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
					objTmp = Nothing
					
					objDet.AddNew()
					objDet.Field("Amount") = curCheckAmount
					' The Quantity column follows the FillQuantityOnDoc option read earlier.
					If strSelectedFields = "Days" Then
						objDet.Field("Quantity") = curDays
					ElseIf strSelectedFields = "Hours" Then
						objDet.Field("Quantity") = curHourAmount
					Else
						objDet.Field("Quantity") = curCurrentQuantity
					End If
					' Accounts marked NotSaveWorkTime do not store days and hours on the row, so
					' those columns keep whatever the new row starts with.
					If Not CBool(.Field("NotSaveWorkTime")) Then
						objDet.Field("DayCount") = curDays
						objDet.Field("HourCount") = curHourAmount
					End If
					objDet.Field("BeginDate") = dtmBegin
					objDet.Field("EndDate") = dtmPayoutDate
					objDet.Field("NoPayout") = .Field("NoPayout")
					objDet.Field("IDWRPayAccount") = .Field("IDWRPayAccount")
					objDet.Field("IDWRPerson") = .Field("IDWRPerson")
					objDet.Field("IDBRAccount") = .Field("IDBRAccount")
					objDet.Field("IDWRIncome") = .Field("IDWRIncome")
					objDet.Field("IDWROECD") = .Field("IDWROECD")
					objDet.Field("IDExpenseAccount") = .Field("IDExpenseAccount")
					objDet.Field("IDGRArticle") = .Field("IDGRArticle")
					' The dimension values come from the strKFields aliases of the main query, so
					' nonzero header values replace the person's own values here.
					objDet.Field("IDGRCompany") = .Field("IDGRCompany")
					objDet.Field("IDGRProject") = .Field("IDGRProject")
					objDet.Field("IDGRDepartment") = .Field("IDGRDepartment")
					objDet.Field("IDDRStore") = .Field("IDDRStore")
					objDet.Field("IDWorker") = .Field("IDWorker")
					objDet.Field("IDGARegister1") = .Field("IDGARegister1")
					objDet.Field("IDGARegister2") = .Field("IDGARegister2")
					objDet.Field("IDGARegister3") = .Field("IDGARegister3")
					objDet.Field("IDGARegister4") = .Field("IDGARegister4")
					objDet.Field("IDGARegister5") = .Field("IDGARegister5")
					objDet.Field("IDGBRegister1") = .Field("IDGBRegister1")
					objDet.Field("IDGBRegister2") = .Field("IDGBRegister2")
					objDet.Field("IDGBRegister3") = .Field("IDGBRegister3")
					objDet.Field("IDGBRegister4") = .Field("IDGBRegister4")
					objDet.Field("IDGBRegister5") = .Field("IDGBRegister5")
					objDet.Field("IDWDocument") = lngWDAccountID
					objDet.Update()
				Next
' Skipped pairs, including those left from inside the interval loop, continue with the next pair
' here.
NextDetField:
				.NextRec()
			End While
		End With
		objDet = Nothing
		objParser = Nothing
		objParams = Nothing
		
		If Not (objCallBack Is Nothing) Then
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
		End If
		
		' Totals already posted by other WDAccount documents dated in the period, counting only
		' rows inside their document's month. They are grouped by the same dimensions as this
		' document's rows and offset against them below. Days and hours of pay accounts marked
		' NotSaveWorkTime are not offset.
		strSQL = "SELECT R.IDWRPayAccount, R.IDWRPerson, R.IDWorker, R.IDBRAccount, R.IDWRIncome, R.IDWROECD, SUM(case when A.NotSaveWorkTime=0 then R.DayCount else 0 end) AS DCount, SUM(case when A.NotSaveWorkTime=0 then R.HourCount else 0 end) AS HCount" & vbCrLf & vbTab & _
			", SUM(R.AmountBase) AS Amount, SUM(R.Quantity) AS Quantity" & vbCrLf & vbTab & _
			", case when A.AccountRegisters=0 then NULL else R.IDGRArticle end AS IDGRArticle" & strKFields2 & vbCrLf & _
			"FROM WDAccount D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument" & vbCrLf & vbTab & _
			"INNER JOIN WRPerson P ON P.ID=R.IDWRPerson" & vbCrLf & vbTab & _
			"INNER JOIN WRPayAccount A ON A.ID=R.IDWRPayAccount" & vbCrLf & _
			"WHERE (D.DocDate BETWEEN " & SQLDate(dtmBeginDate, False, False) & " AND " & SQLDate(dtmEndDate, False, False) & ")" & vbCrLf & vbTab & _
			"and month(D.DocDate)=month(R.BeginDate) and month(D.DocDate)=month(R.EndDate) and year(D.DocDate)=year(R.BeginDate) and year(D.DocDate)=year(R.EndDate)" & vbCrLf & vbTab & _
			"AND D.ID<>" & lngWDAccountID & strPersonIDs & vbCrLf & _
			"GROUP BY R.IDWRPayAccount, R.IDWRPerson, R.IDWorker, R.IDBRAccount, R.IDWRIncome, R.IDWROECD" & vbCrLf & vbTab & _
			", case when A.AccountRegisters=0 then NULL else R.IDGRArticle end" & strKFields3
		
		' For each group of totals from other documents, the matching rows of this document are
		' loaded. A zero ID in the group adds no condition, so it matches rows with any value in
		' that column.
		objTmp = mSAFConnect.Parent.InitObject(strSQL, "", "", "", SAFRecordSetType.saDynamicSet)
		While Not objTmp.EOF
			curCheckAmount = objTmp.Field("Amount")
			curCurrentQuantity = objTmp.Field("Quantity")
			curDayCount = objTmp.Field("DCount")
			curHourCount = objTmp.Field("HCount")
			' i counts the rows visited, so objList.Count > i tells whether a later row can take a
			' remainder.
			i = 0
			
			objList = mSAFConnect.Parent.InitObject("WDocumentRow", "", "IDWDocument=" & lngWDAccountID & " AND IDWRPayAccount=" & CStr(objTmp.Field("IDWRPayAccount")) & _
				" AND IDWRPerson=" & CStr(objTmp.Field("IDWRPerson")) & If(CInt(objTmp.Field("IDWorker")) = 0, "", " AND IDWorker=" & CStr(objTmp.Field("IDWorker"))) & _
				If(CInt(objTmp.Field("IDBRAccount")) = 0, "", " AND IDBRAccount=" & CStr(objTmp.Field("IDBRAccount"))) & If(CInt(objTmp.Field("IDWRIncome")) = 0, "", " AND IDWRIncome=" & CStr(objTmp.Field("IDWRIncome"))) & _
				If(CInt(objTmp.Field("IDWROECD")) = 0, "", " AND IDWROECD=" & CStr(objTmp.Field("IDWROECD"))) & If(CInt(objTmp.Field("IDGRCompany")) = 0, "", " AND IDGRCompany=" & CStr(objTmp.Field("IDGRCompany"))) & _
				If(CInt(objTmp.Field("IDGRProject")) = 0, "", " AND IDGRProject=" & CStr(objTmp.Field("IDGRProject"))) & If(CInt(objTmp.Field("IDGRDepartment")) = 0, "", " AND IDGRDepartment=" & CStr(objTmp.Field("IDGRDepartment"))) & _
				If(CInt(objTmp.Field("IDGRArticle")) = 0, "", " AND IDGRArticle=" & CStr(objTmp.Field("IDGRArticle"))) & If(CInt(objTmp.Field("IDDRStore")) = 0, "", " AND IDDRStore=" & CStr(objTmp.Field("IDDRStore"))) & _
				If(CInt(objTmp.Field("IDGARegister1")) = 0, "", " AND IDGARegister1=" & CStr(objTmp.Field("IDGARegister1"))) & If(CInt(objTmp.Field("IDGARegister2")) = 0, "", " AND IDGARegister2=" & CStr(objTmp.Field("IDGARegister2"))) & _
				If(CInt(objTmp.Field("IDGARegister3")) = 0, "", " AND IDGARegister3=" & CStr(objTmp.Field("IDGARegister3"))) & If(CInt(objTmp.Field("IDGARegister4")) = 0, "", " AND IDGARegister4=" & CStr(objTmp.Field("IDGARegister4"))) & _
				If(CInt(objTmp.Field("IDGARegister5")) = 0, "", " AND IDGARegister5=" & CStr(objTmp.Field("IDGARegister5"))) & If(CInt(objTmp.Field("IDGBRegister1")) = 0, "", " AND IDGBRegister1=" & CStr(objTmp.Field("IDGBRegister1"))) & _
				If(CInt(objTmp.Field("IDGBRegister2")) = 0, "", " AND IDGBRegister2=" & CStr(objTmp.Field("IDGBRegister2"))) & If(CInt(objTmp.Field("IDGBRegister3")) = 0, "", " AND IDGBRegister3=" & CStr(objTmp.Field("IDGBRegister3"))) & _
				If(CInt(objTmp.Field("IDGBRegister4")) = 0, "", " AND IDGBRegister4=" & CStr(objTmp.Field("IDGBRegister4"))) & If(CInt(objTmp.Field("IDGBRegister5")) = 0, "", " AND IDGBRegister5=" & CStr(objTmp.Field("IDGBRegister5"))), _
				"", SAFRecordSetType.saStaticSet)
			With objList
				While Not .EOF
					i = i + 1
					' Offsetting stops once all four remaining totals reach zero.
					If curCheckAmount = 0 And curCurrentQuantity = 0 And curDayCount = 0 And curHourCount = 0 Then Exit While
					' Each measure is used up row by row: a smaller row value is set to 0 and the
					' rest carries over, while the last row takes the whole remainder and may go
					' negative. For example, with a total of 150 and rows of 100 and 80 the rows
					' become 0 and 30, but a single row of 100 becomes −50.
					If CDec(.Field("Amount")) < curCheckAmount And objList.Count > i Then
						curCheckAmount = curCheckAmount - CDec(.Field("Amount"))
						.Field("Amount") = 0
					Else
						.Field("Amount") = CDec(.Field("Amount")) - curCheckAmount
						curCheckAmount = 0
					End If
					If CDec(.Field("Quantity")) < curCurrentQuantity And objList.Count > i Then
						curCurrentQuantity = curCurrentQuantity - CDec(.Field("Quantity"))
						.Field("Quantity") = 0
					Else
						.Field("Quantity") = CDec(.Field("Quantity")) - curCurrentQuantity
						curCurrentQuantity = 0
					End If
					If CDec(.Field("DayCount")) < curDayCount And objList.Count > i Then
						curDayCount = curDayCount - CDec(.Field("DayCount"))
						.Field("DayCount") = 0
					Else
						.Field("DayCount") = CDec(.Field("DayCount")) - curDayCount
						curDayCount = 0
					End If
					If CDec(.Field("HourCount")) < curHourCount And objList.Count > i Then
						curHourCount = curHourCount - CDec(.Field("HourCount"))
						.Field("HourCount") = 0
					Else
						.Field("HourCount") = CDec(.Field("HourCount")) - curHourCount
						curHourCount = 0
					End If
					.Update()
					.NextRec()
				End While
			End With
			objTmp.NextRec()
		End While
		objTmp.Attributes(ISAFObjectAttributeEnum.saObjectPermanent Or ISAFObjectAttributeEnum.saNoLockDelete Or ISAFObjectAttributeEnum.saNoLockEdit Or ISAFObjectAttributeEnum.saNoLockView) = True
		objTmp = Nothing
		
		' Rows where offsetting or the calculation left every amount and count at zero are
		' removed.
		mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow" & vbCrLf & _
			"WHERE IDWDocument=" & lngWDAccountID & " AND Amount=0 AND AccountAmount=0 AND TaxFreeAmount=0 AND Quantity=0 AND DayCount=0 AND HourCount=0", SQLExecuteEnum.saExecuteDefault)
		' SortNo is renumbered from 1 in the order of account Code, then person Code.
		mSAFConnect.ExecuteSQL("update R" & vbCrLf & _
			"set SortNo=R1.SortNo" & vbCrLf & _
			"from WDocumentRow R" & vbCrLf & _
			"    inner join (select R.ID, row_number() over (order by A.Code, P.Code) as SortNo" & vbCrLf & _
			"            from WDocumentRow R" & vbCrLf & _
			"                inner join WRPayAccount A on A.ID=R.IDWRPayAccount" & vbCrLf & _
			"                inner join WRPerson P on P.ID=R.IDWRPerson" & vbCrLf & _
			"            where R.IDWDocument=" & lngWDAccountID & ") R1 on R.ID=R1.ID" & vbCrLf & _
			"where R.IDWDocument=" & lngWDAccountID, SQLExecuteEnum.saExecuteNoRecords)
		
		If Not (objCallBack Is Nothing) Then
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
		End If
		
		' The header is reopened to run AfterUpdate with IsCreated set; if it is missing, the
		' generic creation error is reported.
		objDet = mSAFConnect.Parent.InitObject("WDAccount", "", "ID=" & lngWDAccountID, "", SAFRecordSetType.saStaticSet)
		With objDet
			If .EOF Then
				GoTo Err_
			End If
			objParams = mSAFConnect.Parent.newISAFParams()
			ParamsValue(objParams, "ID", "1") = .Field("ID")
			ParamsValue(objParams, "IsCreated") = True
			.Execute("AfterUpdate", objParams, 0)
			
			' A log entry is written only when GetAudit returns 8, with DocDate passed as its OLE
			' Automation date number.
			If mSAFConnect.GetAudit(0, "Document", "WDAccount", 0, 8) = 8 Then
				mSAFConnect.WriteLog(LogActionEnum.saLogAdd, "WDAccount", CInt(.Field("ID")), "WDAccount", CStr(.Field("SourceDocNo")), CInt(CDate(.Field("DocDate")).ToOADate()))
			End If
			
			ParamsValue(pParams, "TargetID", 1) = .Field("ID")
		End With
		objDet = Nothing
		
		If Not (objCallBack Is Nothing) Then
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
		End If
' Reached both when no pairs match and after a normal run; blnCheck marks the run as handled so no
' error message is shown, and ReturnID echoes the input ID.
NoData:
		blnCheck = True
		ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")
' Err_ is reached by errors, by explicit jumps and by falling through from NoData. Only the error
' number tested here supplies its own description as the message; any other error is cleared and
' falls back to Err_CreateDoc.
Err_:
		If Err.Number = -2147220883 Then
			strErr = Err.Description
		End If
		Err.Clear()
		
		' From here on, errors in cleanup or callbacks are ignored.
		On Error Resume Next
		
		If (blnCheck = False) And (strErr = "") Then
			strErr = mSAFConnect.Parent.Translate("Err_CreateDoc", 2, 1)
		End If
		objBaseObj = Nothing
		objParams1 = Nothing
		
		' saFinishOperation is sent whenever a callback exists, even on exits taken before
		' saStartOperation was sent; a pending message is shown first.
		If Not (objCallBack Is Nothing) Then
			Call objCallBack.Notify(1001, enuSAFNotifies.saProgress, "", Nothing)
			If strErr <> "" Then
				Call objCallBack.MsgBox(1001, strErr, 48, "", "", 0)
			End If
			Call objCallBack.Notify(1001, enuSAFNotifies.saFinishOperation, "", Nothing)
		End If
	End Function
End Class
