' Implements a COM-visible holdback document object that wraps the data record mData and reaches
' the database, translations, options and user callbacks through mSAFConnect. IsValid, Update and
' Delete run document-level checks or side effects first and then hand the final result to mData.
' Update runs the generic GDocument "DocUpdate" step before saving, and Delete removes linked
' WDPayout documents and their notes before the record itself. AfterUpdate receives a parameter
' set carrying the saved document's ID. It converts row amounts, copies reasoning texts, runs the
' generic GDocument AfterUpdate, prunes dangling relations and finally calls CreateWDPayout.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None), ProgId("WDHoldback_NET.WDHoldback"), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True)>
Partial Public Class WDHoldback : Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

	''' <summary>
	''' Every SQL statement, translation lookup, option read and message-box callback in this class
	''' goes through this connection or its Parent.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Record that all field reads and writes target; Update and Delete return whatever its own
	''' Update or Delete returns.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject

	''' <summary>
	''' Holds the translated message of the last failed IsValid check; a later successful check does
	''' not clear it.
	''' </summary>
	Private mErrorDescription As String = ""

    ''' <summary>
    ''' Stamps the document and reference type names on a newly added record.
    ''' </summary>
    Private Sub OnAddNew()
        mData.Field("DocName") = "WDHoldback"
        mData.Field("REFTYPE") = "WDocument"
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure returns False, so mData's own error text
    ''' has priority over the certification and payout-date messages.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
			If Not mData.IsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.AttrErrorDescription)
				Return False
			End If
			If mData.Field("ISCertified") Then
				mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.slEnumerationLanguage, SAFLanguageEnum.slInterfaceLanguage)
				Return False
			End If
			' The OLE Automation base date is treated here as an unassigned payout date.
			If CDate(mData.Field("PayoutDate")) = #12/30/1899# Then
				' The message joins the translated field label and the translated "must be
				' assigned" text.
				mErrorDescription = mSAFConnect.Parent.Translate("PayoutDate",  	SAFLanguageEnum.slEnumerationLanguage, SAFLanguageEnum.slInterfaceLanguage) & _
					mSAFConnect.Parent.Translate("Err_MustBeAssign", SAFLanguageEnum.slEnumerationLanguage, SAFLanguageEnum.slInterfaceLanguage)
				Return False
			End If
			Return True
		End Get
	End Property

	''' <summary>
	''' Raises an error instead of returning a flag, so Delete stops here and no SQL runs for a
	''' certified document.
	''' </summary>
	Private Sub OnDelete()
		If CBool(mData.Field("ISCertified")) Then
			Err.Clear()
			Err.Source = "SAFServer"
			Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc",  	SAFLanguageEnum.slEnumerationLanguage, SAFLanguageEnum.slInterfaceLanguage)
			Err.Raise(-2147220892)
		End If
	End Sub

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		OnDelete()
		' Counts this document's rows that are already linked to a voucher row.
		Dim CRs As ISAFObject = mSAFConnect.Parent.InitObject("select count(*) as C" & ControlChars.NewLine & _
			"from WDocumentRow" & ControlChars.NewLine & _
			"where IDWDocument=" & CLng(mData.Field("ID")) & ControlChars.NewLine & _
			vbTab & "and IDVDVoucherRow is not null", "", "", "", SAFRecordSetType.slForwardOnly)
		If Not CRs.EOF Then
			' If linked rows exist, the user is asked through the connection's callback; answering
			' No exits with the default False and nothing is deleted.
			If CInt(CRs.Field("C")) > 0 Then
				Dim SAFCallback As ISAFCallback = mSAFConnect.Attributes(ISAFConnectAttributeEnum.CBObject)
				If SAFCallback.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Err_HoldbackRelatedPayments", SAFLanguageEnum.slEnumerationLanguage, SAFLanguageEnum.slInterfaceLanguage), _
					SAFMsgBoxStyle.mbIconQuestion + SAFMsgBoxStyle.mbYesNo, "", "", 0) = SAFMsgBoxResult.mbNo Then
					CRs = Nothing : SAFCallback = Nothing
					Exit Function
				End If
			End If
		End If
		CRs = Nothing
		' Notes of WDPayout documents related to this holdback are deleted through GDocRel before
		' the next statement removes those documents.
		mSAFConnect.ExecuteSQL("delete N" & ControlChars.NewLine & _
			"from SAFNote N inner join GDocRel REL with (nolock) on N.IDGDocument=REL.IDNextDoc" & ControlChars.NewLine & _
			"where REL.IDPrevDoc=" & CLng(mData.Field("ID")) & " and REL.PrevDocName=N'WDHoldback' and REL.NextDocName=N'WDPayout'", )
		mSAFConnect.ExecuteSQL("DELETE FROM GDocument" & ControlChars.NewLine & _
			"WHERE EXISTS(SELECT * FROM GDocRel REL WHERE REL.PrevDocName=N'WDHoldback' AND REL.NextDocName=N'WDPayout'" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "AND GDocument.ID=REL.IDNextDoc AND REL.IDPrevDoc=" & CLng(mData.Field("ID")) & ")", )
		' Only after the related documents are gone is the holdback record itself deleted.
		Return mData.Delete
	End Function

    ''' <summary>
    ''' A new record with empty WRPersonIDs gets a single space before saving.
    ''' </summary>
    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		Dim AddNew As Boolean = mData.Attributes(ISAFObjectAttributeEnum.AttrAddNew)
		If AddNew AndAlso CStr(mData.Field("WRPersonIDs")) = "" Then
			mData.let_Field("WRPersonIDs", " ")
		End If
		Dim DocObj As ISAFObject : Dim DocPar As ISAFParams
		DocObj = mSAFConnect.Parent.NewObject("GDocument")
		DocPar = mSAFConnect.Parent.newISAFParams()
		SAFServFunctions.ParamsValue(DocPar, "DocObj") = mData
		' If the generic DocUpdate fails, pending changes are cancelled and the Updated attribute
		' is cleared, so the caller sees False and the record is not saved.
		If Not CBool(DocObj.Execute("DocUpdate", DocPar, 0)) Then
			ISAFObject_CancelUpdate()
			mData.let_Attributes(ISAFObjectAttributeEnum.AttrUpdated, False)
			Return False
		End If
		DocPar = Nothing : DocObj = Nothing
		' A GUID is assigned only when none exists and only after DocUpdate succeeded.
		If CStr(mData.Field("DocGUID")) = "" Then
			mData.let_Field("DocGUID", System.Guid.NewGuid().ToString)
		End If
		Return mData.Update
	End Function

	''' <summary>
	''' Writes every holdback into TableName with a running SortNo and a level. Level 1 means no
	''' relation excludes it. Level 2 means it is excluded only by relations whose IDWRPayHoldback
	''' is a level-1 holdback. Level 3 means it is excluded by some relation whose IDWRPayHoldback
	''' is not level 1. For example, A with no exclusions is 1, B excluded via A is 2, and C
	''' excluded via B is 3.
	''' </summary>
	Private Sub SortPayHoldback(Optional ByVal DescOrder As Boolean = False, Optional ByVal TableName As String = "")
		If TableName = "" Then TableName = "tmpPayHoldbackList"
		Dim X As Integer
		Dim SF As ISAFObject
		SF = mSAFConnect.Parent.InitObject("SELECT DISTINCT A.ID, A.Name, A.OCount, A.[Type], A.TaxPercent" & ControlChars.NewLine & _
			"FROM (SELECT H.ID, H.Name, H.[Type], H.TaxPercent, 1 AS OCount FROM WRPayHoldback H WHERE NOT EXISTS (SELECT * FROM WRPayHoldbackRel REL WHERE H.ID=REL.IDNotCountHoldback)" & ControlChars.NewLine & _
			vbTab & vbTab & "UNION SELECT H.ID, H.Name, H.[Type], H.TaxPercent, 2 AS OCount" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "FROM WRPayHoldback H INNER JOIN WRPayHoldbackRel REL ON H.ID=REL.IDNotCountHoldback" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "WHERE H.ID NOT IN(" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & vbTab & vbTab & "SELECT X.ID FROM WRPayHoldback X INNER JOIN WRPayHoldbackRel Y ON X.ID=Y.IDNotCountHoldback" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE NOT EXISTS (SELECT * FROM WRPayHoldback XX WHERE NOT EXISTS (SELECT * FROM WRPayHoldbackRel YY WHERE XX.ID=YY.IDNotCountHoldback) AND Y.IDWRPayHoldback=XX.ID)" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")" & ControlChars.NewLine & _
			vbTab & vbTab & "UNION SELECT H.ID, H.Name, H.[Type], H.TaxPercent, 3 AS OCount" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "FROM WRPayHoldback H INNER JOIN WRPayHoldbackRel REL ON H.ID=REL.IDNotCountHoldback" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "WHERE H.ID IN(" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & vbTab & vbTab & "SELECT X.ID FROM WRPayHoldback X INNER JOIN WRPayHoldbackRel Y ON X.ID=Y.IDNotCountHoldback" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE NOT EXISTS (SELECT * FROM WRPayHoldback XX WHERE NOT EXISTS (SELECT * FROM WRPayHoldbackRel YY WHERE XX.ID=YY.IDNotCountHoldback) AND Y.IDWRPayHoldback=XX.ID)" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")) A" & ControlChars.NewLine & _
			"ORDER BY A.OCount" & If(DescOrder, " DESC", ""), "", "", "", SAFRecordSetType.slForwardOnly)
		' SortNo follows the query order: 1, 2, 3 and so on by ascending level, or descending when
		' DescOrder is set; order within one level is not fixed.
		With SF
			Do While Not .EOF
				X += 1
				' Quotes in Type are doubled so the N'...' literal stays intact.
				mSAFConnect.ExecuteSQL("INSERT INTO " & TableName & "(HoldbackID, SortNo, HoldbackLevel, [Type], TaxPercent)" & ControlChars.NewLine & _
					"VALUES (" & CLng(.Field("ID")) & ", " & X & ", " & CType(.Field("OCount"), String) & ", N'" & Replace(CStr(.Field("Type")), "'", "''") & "', " & SAFServFunctions.SQLDouble(.Field("TaxPercent")) & ")",  )
				.NextRec()
			Loop
		End With
		SF = Nothing
	End Sub

	Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
		' A missing "DocObj" parameter is tolerated here; the error handler is restored right
		' after the read.
		On Error Resume Next
        Dim DocObj As ISAFObject = ParamsValue(pParams, "DocObj")
        On Error GoTo 0
        ' The loaded record is stored back into pParams only; the local DocObj stays Nothing.
        If DocObj Is Nothing Then
            ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "ID=" & CLng(ParamsValue(pParams, "ID", "1")), "", SAFRecordSetType.slSingleRec)
        End If
		' Only for a newly created document without CreateBrutoAmounts: if its currency equals the
		' reference currency option, each row amount is saved to its *Base column and then divided
		' by the rate at DealDate, rounded to 2 places.
		If CBool(ParamsValue(pParams, "IsCreated")) And (Not CBool(ParamsValue(pParams, "CreateBrutoAmounts"))) Then
			Dim X As Integer = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
			DocObj = mSAFConnect.Parent.InitObject("SELECT IDGRCurrency, DealDate FROM GDocument WHERE ID=" & CLng(ParamsValue(pParams, "ID", "1")), "", "", "", SAFRecordSetType.slForwardOnly)
			If Not DocObj.EOF Then
				If CInt(DocObj.Field("IDGRCurrency")) = X Then
					Dim CurVal As Decimal = CurRate(mSAFConnect, X, DocObj.Field("DealDate"))
					' A zero rate skips the update, avoiding division by zero; with rate 2, Amount
					' 100 becomes AmountBase 100 and Amount 50.
					If CurVal Then
                        mSAFConnect.ExecuteSQL("UPDATE WDocumentRow" & ControlChars.NewLine & _
                            "SET AmountBase=Amount, Amount=round(Amount/" & SQLDouble(CurVal) & ",2)" & ControlChars.NewLine & _
                            vbTab & ", AccountAmountBase=AccountAmount, AccountAmount=round(AccountAmount/" & SQLDouble(CurVal) & ",2)" & ControlChars.NewLine & _
                            vbTab & ", TaxFreeAmountBase=TaxFreeAmount, TaxFreeAmount=round(TaxFreeAmount/" & SQLDouble(CurVal) & ",2)" & ControlChars.NewLine & _
                            "WHERE IDWDocument=" & CLng(ParamsValue(pParams, "ID", "1")), SQLExecuteEnum.sqlNoTransaction)
                    End If
                End If
			End If
			DocObj = Nothing
		End If
		' For each row with a non-empty TSDReasoning, TSDReasoningText is copied from the
		' lowest-ID row of a 'T3' holdback with the same person and reasoning; that source row
		' itself is left unchanged.
		mSAFConnect.ExecuteSQL("update R" & ControlChars.NewLine & _
			"set TSDReasoningText=R1.TSDReasoningText" & ControlChars.NewLine & _
			"from WDocumentRow R" & ControlChars.NewLine & _
			vbTab & "inner join WRPayHoldback H with (nolock) on H.ID=R.IDWRPayHoldback" & ControlChars.NewLine & _
			vbTab & "inner join (select X.IDWDocument, X.IDWRPerson, X.TSDReasoning, min(X.ID) as ID" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "from WDocumentRow X inner join WRPayHoldback Y with (nolock) on Y.ID=X.IDWRPayHoldback" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "where Y.[Type]=N'T3'" & ControlChars.NewLine & _
			vbTab & vbTab & vbTab & "group by X.IDWDocument, X.IDWRPerson, TSDReasoning) R11 on R.IDWDocument=R11.IDWDocument and R.IDWRPerson=R11.IDWRPerson and R.TSDReasoning=R11.TSDReasoning" & ControlChars.NewLine & _
			vbTab & "inner join WDocumentRow R1 on R1.ID=R11.ID" & ControlChars.NewLine & _
			"where R.IDWDocument=" & _
			CLng(ParamsValue(pParams, "ID", "1")) & ControlChars.NewLine & _
			vbTab & "and R.TSDReasoning<>N'' and R1.ID<>R.ID", SQLExecuteEnum.sqlNoTransaction)
		' The generic GDocument AfterUpdate runs with the same parameter set.
		DocObj = mSAFConnect.Parent.NewObject("GDocument")
		DocObj.Execute("AfterUpdate", pParams, 0)
		DocObj = Nothing
        ' Relations from this document whose next document no longer exists are removed before
        ' CreateWDPayout is called.
        mSAFConnect.ExecuteSQL("delete from GDocRel where IDPrevDoc=" & _
            CLng(ParamsValue(pParams, "ID", "1")) & " and not exists(select * from GDocument X where X.ID=GDocRel.IDNextDoc)", SQLExecuteEnum.sqlNoTransaction)
        CreateWDPayout(pParams)
    End Function

End Class
