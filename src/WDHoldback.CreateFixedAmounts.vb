' Regenerates the rows of a holdback wage document from each person's standing fixed holdback
' amounts, and runs legacy data repairs during structure updates. CreateFixedAmounts reads the
' document header and settles the period and payout date, letting the user edit the period through
' the callback if one is given. It then deletes the document's rows, inserts one row per matching
' person holdback, writes the period back to the header and runs AfterUpdate on it.
' UpdateTableStruc runs cleanup SQL only on databases whose last structure change is older than
' fixed serials, then passes the call to mData. ExecuteFct routes named calls to these methods and
' forwards all other names to mData.
Option Compare Text
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Partial Public Class WDHoldback
	Implements ISAFObject
	
	'private members

	Public function CreateFixedAmounts(byRef pParams as ISAFParams)
		' Returns Nothing on every path. The outcome is reported through pParams (HoldbackOK,
		' ReturnID, TargetID) and the callback. pParams must hold the document ID under ID/"1";
		' CallBack and NoUI are optional.
		CreateFixedAmounts = nothing
		
		dim lSuccess as boolean
		dim lBeginDate as date
		dim lEndDate as date
		dim c as ISAFObject
		dim p as ISAFParams
		dim p2 as ISAFParams
		dim d as ISAFObject
		dim cb as ISAFCallBack
		dim sErrMsg as string
		dim wd as ISAFObject
		dim PayoutDate as Date
		dim sWDPayHoldbackIDs as string
		dim sWDPersonIDs as string
		dim lUserID as integer
		dim wIDGRCompany as integer
		dim lIDWDocument as integer
		dim UserPayoutDate as string
		dim lEndDateOfMonth as date
		dim lBeginDateOfMonth as date
		
		sErrMsg = ""
		cb = nothing
		
		' Every failure jumps to Err_Proc. lSuccess stays False there unless a path set it, and
		' that decides whether a generic error message is shown.
		On error goto Err_Proc
		
		lUserID = mSAFConnect.UserID
		lIDWDocument = pParams.ParamsValue("ID", "1")
		if pParams.Exists("CallBack") then
			cb = pParams.ParamsValue("CallBack")
		end if
		
		' Counts rows already on the document so the user can confirm before they are deleted
		' below. Without a callback the rows are replaced without asking.
		c = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM WDocumentRow WHERE IDWDocument=" & lIDWDocument, "", "", "", SAFRecordSetType.saf_RecordSet_Dynamic)
		If CInt(c.Field("c")) > 0 And not cb is nothing Then
			' Answering No ends the run as a success, so nothing changes and no error message
			' appears.
			If cb.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_WagesCreateDocConfirm", SAFLanguageEnum.saf_Language_Viet, SAFLanguageEnum.saf_Language_English), SAFMsgBoxStyle.saf_vbYesNo Or SAFMsgBoxStyle.saf_vbQuestion) = SAFMsgBoxResult.saf_vbNo Then
				lSuccess = True
				Goto Err_Proc
			End If
		End If
		c = nothing
	
		if not cb is nothing then
			' Starts a progress bar with a range of 7; each later StepProgress advances it.
			cb.Notify(1001, enuSAFNotifies.saf_nt_BeginProgress, "", 7)
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
		end if
		
		d = mSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, DocDate, PayoutDate, WRPayHoldbackIDs, WRPayHoldbackCatIDs, WRPersonIDs, EREmployeeCatIDs, IDGRCompany" & vbCrLf & _
			"FROM WDHoldback D" & vbCrLf & _
			"WHERE ID=" & lIDWDocument, "", "", "", SAFRecordSetType.saf_RecordSet_Static)
		with d
			if not .EOF then
				' A period date before 1900 means the header has no period. The whole calendar
				' month of DocDate is used instead, or of today when DocDate is also empty.
				if CDate(.Field("BeginDate")) < #1/1/1900# or CDate(.Field("EndDate")) < #1/1/1900# then
					if CDate(.Field("DocDate")) < #1/1/1900# then
						'Current
						lBeginDate = DateSerial(Year(today), Month(today), 1)
						lBeginDateOfMonth = DateSerial(Year(today), Month(today), 1)
						lEndDateOfMonth = lBeginDateOfMonth.AddMonths(1)
						' Example: a DocDate on the 15th of a 30-day month gives BeginDate on day
						' 1. Adding one month to day 1 and stepping back one day gives EndDate on
						' day 30.
						lEndDate = lEndDateOfMonth.AddDays(-1)
						
					else
						lBeginDate = DateSerial(Year(.Field("DocDate")), Month(.Field("DocDate")), 1)
						lBeginDateOfMonth = DateSerial(Year(.Field("DocDate")), Month(.Field("DocDate")), 1)
						lEndDateOfMonth = lBeginDateOfMonth.AddMonths(1)
						lEndDate = lEndDateOfMonth.AddDays(-1)
					end if
				else
					lBeginDate = .Field("BeginDate")
					lEndDate = .Field("EndDate")
				end if
				PayoutDate = .Field("PayoutDate")
				wIDGRCompany = .Field("IDGRCompany")
				' Filter lists are stored as text, and every character except digits and commas is
				' removed before the list goes into an IN clause, so "12, 15 " becomes "12,15". An
				' empty list adds no condition.
				sWDPayHoldbackIDs = If(trim(.Field("WRPayHoldbackIDs"))="", "", " AND H.ID IN (" & Regex.Replace(trim(.Field("WRPayHoldbackIDs")), "[^0-9,]", "") & ")")
				if CStr(.Field("WRPayHoldbackCatIDs")) <> "" then
					' Category filters add EXISTS conditions and are joined to the ID list by AND,
					' so when both are set a holdback must match both.
					sWDPayHoldbackIDs = sWDPayHoldbackIDs & " AND EXISTS(SELECT * FROM WRPayHoldbackCatRel X WHERE H.ID=X.IDWRPayHoldback AND X.IDWRPayHoldbackCat IN (" & Regex.Replace(trim(.Field("WRPayHoldbackCatIDs")), "[^0-9,]", "") & "))"
				end if
				sWDPersonIDs = If(trim(.Field("WRPERSONIDS"))="", "", " AND P.ID IN (" & Regex.Replace(trim(.Field("WRPERSONIDS")), "[^0-9,]", "") & ")")
				if CStr(.Field("EREmployeeCatIDs")) <> "" then
					sWDPersonIDs = sWDPersonIDs & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN (" & Regex.Replace(trim(.Field("EREmployeeCatIDs")), "[^0-9,]", "") & "))"
				end if
			else
				' A missing header reaches Err_Proc with lSuccess False, which produces the
				' generic create-document error.
				Goto Err_Proc
			end if
		End With
		
		if not cb is nothing then
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
		end if
		
		' Per-user option, "Next" by default, that decides how an empty PayoutDate is derived
		' below.
		UserPayoutDate = mSAFConnect.GetUserOption(lUserID, "WDHoldback", "PayoutDate", "Next")
		
		
		
		p = mSAFConnect.Parent.newISAFParams()
		' The period dialog appears only when a callback exists and NoUI is not set. Cancelling it
		' ends the run as a success and leaves the rows untouched.
		if not cb is nothing And not CBool(pParams.ParamsValue("NoUI")) then
			p.ParamsValue("BeginDate") = lBeginDate
			p.ParamsValue("BeginDate", "DateFormat") = True
			p.ParamsValue("BeginDate", "DefaultValue") = lBeginDate
			p.ParamsValue("EndDate") = lEndDate
			p.ParamsValue("EndDate", "DateFormat") = True
			p.ParamsValue("EndDate", "DefaultValue") = lEndDate
			If cb.InputBox(1001,p) Then
				lBeginDate = p.ParamsValue("BeginDate")
				lEndDate = p.ParamsValue("EndDate")
			Else
				lSuccess = True
				Goto Err_Proc
			End If
		end if
		
		' Example: with EndDate on day 30 and the option "Next", an empty PayoutDate becomes day 1
		' of the following month; with "Current" it becomes day 30.
		If PayoutDate < #1/1/1900# Then
			If UserPayoutDate = "Current" Then
				PayoutDate = lEndDate
			Else
				PayoutDate = lEndDate.AddDays(1)
			End If
		End If
		
		'Clear detail and master
		mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & lIDWDocument, SQLExecuteEnum.saf_SQL_FillLog)
		
		' The INSERT that follows rebuilds the deleted rows, one per person holdback with a
		' non-zero amount whose range covers PayoutDate; the OLE zero date on either bound counts
		' as open. A non-zero header IDGRCompany overrides each row's company, otherwise the
		' person holdback's company falls back to the holdback's. The expense account is filled
		' only for holdback types O, F and E.
		if not cb is nothing then
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
		end if
		
		'Fixed amounts
		mSAFConnect.ExecuteSQL("INSERT INTO WDocumentRow(IDWDocument, IDWRPayHoldback, IDWRPerson, BeginDate, EndDate" & vbCrLf & _
		vbTab & ", AccountAmount, Amount, TaxFreeAmount, Quantity, DayCount, HourCount" & vbCrLf & _
		vbTab & ", IDExpenseAccount, IDWRIncome, IDWROECD, IDGRCompany, IDGRArticle, IDGRProject, IDGRDepartment, IDDRStore, IDWorker" & vbCrLf & _
		vbTab & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbCrLf & _
		"SELECT " & lIDWDocument & ", H.ID, P.ID, " & SQLDate(lBeginDate) & ", " & SQLDate(lEndDate) & vbCrLf & _
		vbTab & ", 0, PH.Amount, 0, 0, 0, 0" & vbCrLf & _
		vbTab & ", case when H.Type IN (N'O',N'F',N'E') then isnull(PH.IDExpenseAccount,H.IDExpenseAccount) else NULL end, NULL, NULL" & vbCrLf & _
		vbTab & ", " & If(wIDGRCompany=0,"isnull(PH.IDGRCompany,H.IDGRCompany)",CStr(wIDGRCompany)) & ", PH.IDGRArticle, PH.IDGRProject, PH.IDGRDepartment, PH.IDDRStore, PH.IDWorker" & vbCrLf & _
		vbTab & ", PH.IDGARegister1, PH.IDGARegister2, PH.IDGARegister3, PH.IDGARegister4, PH.IDGARegister5, PH.IDGBRegister1, PH.IDGBRegister2, PH.IDGBRegister3, PH.IDGBRegister4, PH.IDGBRegister5" & vbCrLf & _
		"FROM WRPerson P with (nolock) INNER JOIN WRPersonHoldback PH with (nolock) ON P.ID=PH.IDWRPerson" & vbCrLf & _
		vbTab & "INNER JOIN WRPayHoldback H with (nolock) ON H.ID=PH.IDWRPayHoldback" & vbCrLf & _
		"WHERE (PH.BeginDate=cast('1899-12-30T00:00:00' as datetime) OR PH.BeginDate<=" & SQLDate(PayoutDate) & ")" & vbCrLf & _
		vbTab & "AND (PH.EndDate=cast('1899-12-30T00:00:00' as datetime) OR PH.EndDate>=" & SQLDate(PayoutDate) & ")" & vbCrLf & _
		vbTab & "AND PH.Amount<>0" & sWDPersonIDs & sWDPayHoldbackIDs, SQLExecuteEnum.saf_SQL_FillLog)
		
		if not cb is nothing then
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
		end if

		' The header is reopened as a dynamic object so the possibly edited period can be saved
		' and AfterUpdate can run with flags marking the document as created.
		wd = mSAFConnect.Parent.InitObject("WDHoldback", "", "ID=" & lIDWDocument, "", SAFRecordSetType.saf_RecordSet_Dynamic)
		with wd
			If .EOF Then
				Goto Err_Proc
			End If
			.Field("BeginDate") = lBeginDate
			.Field("EndDate") = lEndDate
			.Update
		
			p2 = mSAFConnect.Parent.newISAFParams()
	
			p2.ParamsValue("ID", "1") = .Field("ID")
			p2.ParamsValue("IsCreated") = True
			p2.ParamsValue("CreatedByWDAccount") = True
			p2.ParamsValue("BeginDate") = lBeginDate
			p2.ParamsValue("EndDate") = lEndDate
			p2.ParamsValue("PayoutDate") = PayoutDate
			
			' AfterUpdate gets the payout date passed in, because a derived PayoutDate is never
			' written to the header here.
			.Execute("AfterUpdate", p2)
			
			'Ghi log
			If mSAFConnect.GetAudit(0,"Document", "WDHoldback",0, SAFEnum.saf_atAddLogRecord) = SAFEnum.saf_atAddLogRecord Then
				' A log entry is written only when auditing of added records is enabled for
				' WDHoldback documents.
				mSAFConnect.WriteLog(LogActionEnum.saf_Insert, "WDHoldback", .Field("ID"), "WDHoldback Created/Updated (from: WDAccount)", .Field("SourceDocNo"), CDate(.Field("DocDate")).ToOADate())
			End If
			
			'End ghi log
			pParams.ParamsValue("TargetID", "1") = .Field("ID")
		end with
		wd = nothing
			
		if not cb is nothing then
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
		end if
		
		' Reached only on success; ReturnID echoes the incoming document ID.
		pParams.ParamsValue("HoldbackOK") = true
		pParams.ParamsValue("ReturnID") =  pParams.ParamsValue("ID", "1")
		lSuccess = true
		
		Err_Proc:
			' Only errors with this exact number keep their own description. Any other failure
			' gets the translated generic message below.
			If Err.number = &H8004026D Then
				sErrMsg = Err.Description
			End If
			Err.Clear
			
		' Errors are ignored from here on so that the progress bar is always closed.
		on error resume next
		
		If not lSuccess And sErrMsg = "" Then
			sErrMsg = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.saf_Language_Viet, SAFLanguageEnum.saf_Language_English)
		End If
	        
	    If not cb is nothing then
			cb.Notify(1001, enuSAFNotifies.saf_nt_StepProgress, "", nothing)
			' Message boxes are suppressed when NoUI is set, but progress notifications still go
			' out.
			If sErrMsg <> "" And not CBool(pParams.ParamsValue("NoUI")) then
				cb.MsgBox(1001, sErrMsg, SAFMsgBoxStyle.saf_vbExclamation)
			End If
			cb.Notify(1001, enuSAFNotifies.saf_nt_EndProgress, "", nothing)
		end if
		
	End Function

	''' <summary>
	''' Runs one-off data repairs only when Action is "Update_View" and the recorded last structure
	''' change lies before fixed OLE date serials, then always delegates to mData's own
	''' UpdateTableStruc.
	''' </summary>
	Public function UpdateTableStruc(byRef pParams as ISAFParams)
		UpdateTableStruc = nothing

		dim lLastChange as date
		dim Detail as ISAFObject
		
		' LastStrucChange is kept as an OLE date serial and CInt drops any time part. A missing
		' option yields 0, which the 1900 checks treat as unset, so no repair runs.
		lLastChange = Date.FromOADate(CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0)))
		If lLastChange > #1/1/1900# and lLastChange < date.FromOADate(40549) then 'before 2011-01-06
			If CStr(pParams.ParamsValue("Action")) = "Update_View" then
				' This repair runs only if a partial-payout document lies after the cutoff.
				' BookState must be set to DE before the final delete, because that delete picks
				' holdback documents by BookState DE to find their linked payouts.
				Detail = mSAFConnect.Parent.InitObject("select count(*) as C from WDocument where PartialPayout<>0 and DocDate>cast('2010-11-30T00:00:00' as datetime)", "", "", "", SAFRecordSetType.saf_RecordSet_Static)
				If CInt(Detail.Field("c")) > 0 Then
					mSAFConnect.ExecuteSQL("delete from GDocRel where NextDocName=N'WDPayout' and not exists(select * from GDocument X where X.ID=GDocRel.IDNextDoc)", SQLExecuteEnum.saf_sql_system)
					mSAFConnect.ExecuteSQL("update L set PartialPayout=0" & vbCrLf & _
						"from L_WDocument L inner join GDocument D on D.ID=L.IDRef" & vbCrLf & _
						"where L.PartialPayout<>0 and D.DocDate>cast('2010-11-30T00:00:00' as datetime)", SQLExecuteEnum.saf_SQL_System)
					mSAFConnect.ExecuteSQL("update GDocument set BookState=N'DE' where DocName=N'WDHoldback' and DocDate>cast('2010-11-30T00:00:00' as datetime)", SQLExecuteEnum.saf_SQL_System)
					mSAFConnect.ExecuteSQL("delete from GDocument" & vbCrLf & _
						"where DocName=N'WDPayout'" & vbCrLf & _
						vbTab & "and ID in(select R.IDNextDoc" & vbCrLf & _
						vbTAb & vbTAb & vbTAb & "from GDocRel R inner join GDocument H on H.ID=R.IDPrevDoc" & vbCrLf & _
						vbTAb & vbTAb & vbTAb & "where H.DocName=N'WDHoldback' and H.DocDate>cast('2010-11-30T00:00:00' as datetime) and H.BookState=N'DE')", SQLExecuteEnum.saf_SQL_FillLog)
				End If
				Detail = nothing
			End If
		End If
		If lLastChange > #1/1/1900# and lLastChange < date.FromOADate(40555) then 'Truoc 12/01/2011
			If CStr(pParams.ParamsValue("Action")) = "Update_View" then
				' Removes links, wage rows and bookings whose document no longer exists, then
				' booking rows whose booking is gone; that last delete must follow the booking
				' delete. Bookings are removed only after the DateFixed/Booking option date, which
				' defaults to now.
				mSAFConnect.ExecuteSQL("delete from GDocRel where not exists (select * from GDocument X where X.ID=GDocRel.IDNextDoc)", SQLExecuteEnum.saf_sql_system)
				mSAFConnect.ExecuteSQL("delete from WDocumentRow where not exists (select * from GDocument X where X.ID=WDocumentRow.IDWDocument)", SQLExecuteEnum.saf_sql_system)
				mSAFConnect.ExecuteSQL("delete A from BBooking A" & vbCrLf & _
						"where A.DealDate>" & SQLDate(date.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Booking", Now.ToOADate))) & vbCrLf & _
						vbTAb & "and not exists(select * from GDocument X with (nolock) where A.IDDoc=X.ID)", SQLExecuteEnum.saf_SQL_System)
				mSAFConnect.ExecuteSQL("delete from BBookingRow where not exists (select * from BBooking X where X.ID=BBookingRow.IDBBooking)", SQLExecuteEnum.saf_SQL_FillLog)
			End If
		End If
		
		mData.Execute("UpdateTableStruc", pParams)
		
	End Function
	
	  ''' <summary>
	  ''' Implements ISAFObject.Execute. A missing pParams is replaced with a new set that holds pID
	  ''' under ID/"1" when pID is non-zero, so the called method can always read pParams.
	  ''' </summary>
	  Private Function ExecuteFct(ByVal pName As String, Optional ByRef pParams As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
	
		if pParams is nothing then
			pParams = mSAFConnect.Parent.newISAFParams()
			if pID <> 0 then pParams.ParamsValue("ID", "1") = pID
		end if
	
	  Select Case pName
	  
	  Case "AfterUpdate"
	      ExecuteFct = AfterUpdate(pParams)
	  Case "CreateBrutoAmounts"
	      ExecuteFct = CreateBrutoAmounts(pParams)
	  Case "CreateFixedAmounts"
	      ExecuteFct = CreateFixedAmounts(pParams)
	  Case "CreateWDHoldback"
	      ExecuteFct = CreateWDHoldback(pParams)
	  Case "CreateWDPayout"
	      ExecuteFct = CreateWDPayout(pParams)
	  Case "UpdateTableStruc"
	      ExecuteFct = UpdateTableStruc(pParams)
	  ' Unrecognised names go to mData, which UpdateTableStruc also calls after its own work.
	  Case Else
	     ExecuteFct = mData.Execute(pName, pParams)
	  End Select
	End Function
	
	
End Class
