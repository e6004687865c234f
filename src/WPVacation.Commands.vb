' Adds two commands to WPVacation, run through the SAF framework; AfterUpdate does nothing.
' UpdateTableStruc can rebuild a database view of yearly vacation figures per person, then always
' hands the structure update to mData. CreateWDHoldback copies the rows of one WPVacation into an
' existing WDHoldback document as WDocumentRow records, reporting progress through an optional
' callback. Its errors all jump to one cleanup block, which chooses and shows the message.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Params = Mellaria.SAF.SAFParamsTypeLib

Partial Public Class WPVacation
	Implements ISAFObject

	Function AfterUpdate(ByRef pParams As Params.ISAFParams)
	End Function

	Function UpdateTableStruc(ByRef pParams As Params.ISAFParams)

		' With Option Compare Text this match ignores case, so "update_view" also rebuilds the
		' view.
		If ParamsValue(pParams, "Action") = "Update_View" Then
			Dim mParams As Params.ISAFParams = mSAFConnect.Parent.newISAFParams
			ParamsValue(mParams, "Name") = "C_WPVacationYear"
			' For each row of type V, the view yields one line per calendar year from SAFDay, from
			' the later of the person's first balance year and work start year up to the plan's
			' BeginDateFrom year. Days taken are inclusive calendar days minus holidays, e.g. the
			' 1st to the 10th with 2 holidays gives 9+1-2 = 8. NextBeginDate is the person's next
			' balance start after that year's.
			ParamsValue(mParams, "Select") = "select V.IDWPVacation, V.IDWRPerson, V.YearNum, PV.VacationDays, VB.BeginDate, VB.TariffVacation, VB.VacationBalance
	, (select min(X.BeginDate) from WRPersonVBalance X where V.IDWRPerson=X.IDWRPerson and X.BeginDate>VB.BeginDate) as NextBeginDate
from ((select R.ID as IDWPVacationRow, P.IDSAFUser, P.BeginDateFrom, Y.YearNum, R.IDWPVacation, R.VacationDays, R.IDWRPerson
		from WRPerson A, WPVacation P, WPVacationRow R, (select distinct year(SAFDate) as YearNum from SAFDay) Y
		where A.ID=R.IDWRPerson and P.ID=R.IDWPVacation and R.VacationType=N'V' and Y.YearNum<=year(P.BeginDateFrom)
			and Y.YearNum>=(select min(year(X.BeginDate)) from WRPersonVBalance X where R.IDWRPerson=X.IDWRPerson)
			and Y.YearNum>=year(A.WorkBeginDate)) V
	left join (select PV2.IDWRPerson, PV2.YearNum, sum(PV2.VacationDays) as VacationDays
		from (select PV3.IDWRPerson, PV3.AddToWorkingYear, PV3.YearNum
				, (datediff(d,PV3.BeginDate,PV3.EndDate)+1-(select count(*) from WRHoliDay X where X.BeginDate between PV3.BeginDate and PV3.EndDate)) as VacationDays
				from WRPersonVacation PV3) PV2
		group by PV2.IDWRPerson, PV2.YearNum) AS PV ON PV.YearNum=V.YearNum AND PV.IDWRPerson=V.IDWRPerson)
	left join WRPersonVBalance VB on VB.IDWRPerson=V.IDWRPerson and V.YearNum=year(VB.BeginDate)"
			mSAFConnect.Execute("CreateView", mParams)
			mParams = Nothing
		End If

		' Runs whatever Action is, after any view rebuild.
		mData.Execute("UpdateTableStruc", pParams, 0)

	End Function

	Function CreateWDHoldback(ByRef pParams As Params.ISAFParams)

		On Error GoTo Err
		Dim mFinished As Boolean
		Dim mError As String = ""
		Dim mCallBack As ISAFCallback = Nothing
		Dim mIDWDHoldback As Integer
		Dim mIDWPVacation As Integer

		If pParams.Exists("CallBack") Then
			mCallBack = ParamsValue(pParams, "CallBack")
		End If

		If Not (mCallBack Is Nothing) Then
			mCallBack.Notify(1001, enuSAFNotifies.enuNotifyStatus, "", 5) 'Kreiranje povratka razlike
			mCallBack.Notify(1001, enuSAFNotifies.enuNotifyStart, "", Nothing)
		End If

		mIDWDHoldback = ParamsValue(pParams, "IDWDHoldback")
		mIDWPVacation = ParamsValue(pParams, "IDWPVacation")
		' A zero for either ID skips the insert with mError still empty, so the generic
		' Err_CreateDoc message is shown.
		If mIDWDHoldback = 0 Or mIDWPVacation = 0 Then GoTo Err

		Dim mData2 As ISAFObject = mSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, WRPayHoldbackIDs, IsCertified " & _
																 "FROM WDHoldback " & _
																 "WHERE ID=" & mIDWDHoldback, "", "", "", enuNewRecord)
		' A certified document must not change; this message replaces the generic one because
		' mError is no longer empty.
		If mData2.Field("ISCertified") Then
			mError = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", enuTLWages, enuTLMsgCodes) & "!"
			GoTo Err
		End If

		If Not (mCallBack Is Nothing) Then mCallBack.Notify(1001, enuSAFNotifies.enuNotifyStart, "", Nothing)

		' Adds one row per vacation row not using method S, valued from the row's days and
		' VacationAmountBase. The pay holdback comes from the person's latest balance record, and
		' each dimension from the person, falling back to the holdback. The NOT EXISTS test
		' ignores R apart from its plan, so if any two method-S rows of the plan match on person,
		' type and dates, nothing is inserted.
		mSAFConnect.ExecuteSQL("INSERT INTO WDocumentRow (IDWDocument, IDWRPerson, IDWRPayHoldback, BeginDate, EndDate" & vbNewLine & _
					"	, DayCount, HourCount, Amount, AccountAmount, Quantity, TaxFreeAmount" & vbNewLine & _
					"	, IDBRAccount, IDGRCompany, IDWorker, IDGRDepartment, IDGRProject, IDGRArticle, IDDRStore" & vbNewLine & _
					"	, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbNewLine & _
				"Select " & mIDWDHoldback & ", P.ID, H.ID, " & SQLDate(mData2!BeginDate, False, False) & ", " & SQLDate(mData2!EndDate, False, False) & vbNewLine & _
					"	, R.VacationDays, 0, R.VacationAmountBase, 0, 0, 0" & vbNewLine & _
					"	, NULL, isnull(P.IDGRCompany, H.IDGRCompany), isnull(P.IDWorker,H.IDWorker), isnull(P.IDGRDepartment,H.IDGRDepartment), isnull(P.IDGRProject,H.IDGRProject), H.IDGRArticle, isnull(P.IDDRStore,H.IDDRStore)" & vbNewLine & _
					"	, isnull(P.IDGARegister1,H.IDGARegister1), isnull(P.IDGARegister2,H.IDGARegister2), isnull(P.IDGARegister3,H.IDGARegister3), isnull(P.IDGARegister4,H.IDGARegister4), isnull(P.IDGARegister5,H.IDGARegister5), isnull(P.IDGBRegister1,H.IDGBRegister1), isnull(P.IDGBRegister2,H.IDGBRegister2), isnull(P.IDGBRegister3,H.IDGBRegister3), isnull(P.IDGBRegister4,H.IDGBRegister4), isnull(P.IDGBRegister5,H.IDGBRegister5)" & vbNewLine & _
				"FROM WPVacationRow R, WRPerson P, WRPayHoldback H" & vbNewLine & _
				"WHERE P.ID=R.IDWRPerson And R.IDWPVacation=" & mIDWPVacation & " And R.Method <> 'S'" & vbNewLine & _
				"	AND H.ID=(SELECT TOP 1 X.IDWRPayHoldback FROM WRPersonVBalance X WHERE P.ID=X.IDWRPerson ORDER BY X.BeginDate DESC)" & vbNewLine & _
				"	AND NOT EXISTS (SELECT * FROM WPVacationRow X WHERE X.IDWPVacation=R.IDWPVacation" & vbNewLine & _
				"	AND EXISTS(SELECT * FROM WRPersonVacation Y WHERE Y.ID=X.IDWRPersonVacation AND Y.Method=N'S')" & vbNewLine & _
				"	AND EXISTS(SELECT * FROM WPVacationRow X2 INNER JOIN WRPersonVacation Y ON Y.ID=X2.IDWRPersonVacation" & vbNewLine & _
				"			WHERE X.IDWPVacation=X2.IDWPVacation AND Y.Method=N'S' AND X2.ID<>X.ID" & vbNewLine & _
				"				AND X2.VacationType=X.VacationType AND X2.IDWRPerson=X.IDWRPerson AND X2.BeginDate=X.BeginDate AND X2.EndDate=X.EndDate" & vbNewLine & _
				"				AND X2.VacationAmountBase<=X.VacationAmountBase))", SQLExecuteEnum.enuSQLExecNoRecords)

		If Not (mCallBack Is Nothing) Then
			mCallBack.Notify(1001, enuSAFNotifies.enuNotifyStart, "", Nothing)
			mCallBack.Notify(1001, enuSAFNotifies.enuNotifyStart, "", Nothing)
		End If

		mFinished = True
' Reached both after success, with mFinished set, and from every failure.
Err:
		' Keeps the cleanup and notifications going even if one of them fails.
		On Error Resume Next
		mData2 = Nothing

		If Not mFinished And mError = "" Then
			mError = mSAFConnect.Parent.Translate("Err_CreateDoc", enuTLWages, enuTLMsgCodes)
		End If

		If Not (mCallBack Is Nothing) Then
			mCallBack.Notify(1001, enuSAFNotifies.enuNotifyStart, "", Nothing)
			If mError <> "" Then
				' The message reaches the user only through the callback.
				mCallBack.MsgBox(1001, mError, enuSAFMsgBoxExclamation, "", "", 0)
			End If
			mCallBack.Notify(1001, enuSAFNotifies.enuNotifyStop, "", Nothing)
		End If

	End Function

End Class
