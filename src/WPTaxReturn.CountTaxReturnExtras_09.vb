' Computes a set of derived figures for one monthly tax return and saves them as a single row in
' WPTaxRetExtras2_09. CountTaxReturnExtras_09 reads the return header by ID, builds a person
' filter from its ID and category lists, and deletes any earlier result row. It then walks month
' by month from the start of the year up to and including the return's month, reading that month's
' extras row and several sub-tables. Some values are kept as running totals, and some are carried
' from one pass into the next. After the loop it finishes the remaining lines from the last
' month's row and return-level totals, then inserts one row; Option Compare Text makes string
' comparisons here case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class WPTaxReturn
Implements ISAFObject


	''' <summary>
	''' Results go only to the database, not to the return value. pParams supplies ID (default "1"),
	''' RptCurMode and an optional CallBack for progress and error messages.
	''' </summary>
	Public Function CountTaxReturnExtras_09(ByRef pParams As ISAFParams)
' Decimal locals start at zero. The section 5 running sums and the L6T7 carry values depend on
' that zero start, because they are read before their first assignment in the loop.
Dim L4R6 As Decimal, L4R7 As Decimal, L4R8 As Decimal, L4R15 As Decimal, L4R18 As Decimal, L4R19 As Decimal, L4R20 As Decimal, L5R2 As Decimal, L5R3 As Decimal, L5R4 As Decimal
dim L5R5 as Decimal, L5R7 as Decimal, L5R8 as Decimal, L5R9 as Decimal, L5R10 as Decimal, L5R11 as Decimal, L5R12 as Decimal, L5R13 as Decimal, L5R14 as Decimal, L5R15 as Decimal
dim L5R16 as Decimal,L5R17 as Decimal,L5R18 as Decimal,L5R19 as Decimal,L5R20 as Decimal,L5R21 as Decimal,L5R22 as Decimal,L5R24 as Decimal,L6T4V6 as Decimal
dim L6T5V10 as Decimal,L6T6V9 as Decimal,L6T7V1 as Decimal,L6T7V2 as Decimal,L6T7V3 as Decimal,L6T7V4 as Decimal,L6T7V5 as Decimal,L6R1 as Decimal
dim L6R1_4 as Decimal,L6R1_5 as Decimal,L6R1_7 as Decimal,L6R1_7_1 as Decimal,L6R1_7_2 as Decimal,L6R1_8 as Decimal,L6R2 as Decimal,L6R2_3 as Decimal,L6R2_4 as Decimal,L6R2_6 as Decimal
dim L6R2_6_1 as Decimal,L6R2_6_2 as Decimal,L6R2_7 as Decimal,L6R3 as Decimal,L6R3_3 as Decimal,L6R3_4 as Decimal,L6R3_6 as Decimal,L6R3_6_1 as Decimal,L6R3_6_2 as Decimal
dim L6R3_7 as Decimal,L6R4 as Decimal,L6R5 as Decimal,L6R5_1 as Decimal,L6R5_2 as Decimal,L6R5_3 as Decimal,L6R7 as Decimal,L6R8 as Decimal,L6R9 as Decimal,L6R26 as Decimal,L6R27 as Decimal,L6R28 as Decimal,L7T1T as Decimal
dim L7T1K1 as Decimal,L7T1F1 as Decimal,L7T1D1 as Decimal,L7K as Decimal,L7T2V10 as Decimal,L7T2AV11 as Decimal,L7T3V9 as Decimal,L7T4V6 as Decimal,L7R2 as Decimal
dim L7R3 as Decimal,L7R5 as Decimal,L7R6 as Decimal,L7R8 as Decimal,L7R9 as Decimal,L7R10 as Decimal,L7R10_1 as Decimal,L7R11 as Decimal,L7R11_1 as Decimal,L7R14 as Decimal
dim L7R15 as Decimal,XVASMAKS as Decimal,XVSMAKS as Decimal,XVAFMAKS as Decimal,XVKMAKS as Decimal,XVTMAKS as Decimal,XVPMAKS as Decimal,INF1V8 as Decimal,INF1V9 as Decimal
' WPTaxReturn is reused for every one-off query and released after each read. WPTaxReturnL4R17Ref
' holds the current month's extras row and is still open after the loop, so the post-loop code
' reads the last month's row.
dim SAFCallBack As ISAFCallback, WPTaxReturnL4R17Ref As ISAFObject, WPTaxReturn As ISAFObject
        dim dbRefresh As Boolean, IsIncomeTaxForTaxPayerAppliedByTaxSup As Boolean, FilterPersons As String, IDDoc As Integer, RptCurFields As String, EndOfMonth As Date
dim BeginOfYear As Date, Refresh As Boolean, CDocDate As Date, CurMonth As Date, RefreshAll As Boolean, WPTaxReturnExtras_09ID As Integer
        dim GetAmounts As Boolean, EDTaxCD As String, L6T6V9_1 As Decimal, VrRW33K As Decimal, VrRW33Ko As Decimal

 ' Any runtime error jumps to lError, which releases the recordset, sends a progress notify
 ' and, when the row was not written, shows the error message.
 On Error GoTo lError
	    	' The callback is optional, and every Notify and MsgBox call below checks it for
	    	' Nothing first.
	    	If pParams.Exists("CallBack") Then	'callback for progress bar
				SAFCallBack = SAFServFunctions.ParamsValue(pParams, "CallBack")
	    	End If
			IDDoc = CInt(SAFServFunctions.ParamsValue(pParams, "ID", "1"))
			RptCurFields=""
			' Because of Option Compare Text, "ref" or "Ref" also match. RptCurFields is appended
			' to most column names in later SQL, so L4R1 becomes L4R1Ref; it stays empty
			' otherwise.
			If CStr(SAFServFunctions.ParamsValue(pParams,"RptCurMode")) = "REF" Then
				Refresh=True
				RptCurFields="Ref"
			End If
			dbRefresh = CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0
			' This is an exclusive-or: GetAmounts is True when exactly one of dbRefresh and
			' Refresh holds. For example, a changed-currency option combined with RptCurMode "REF"
			' gives False.
			If (dbRefresh And Not Refresh) or ((Not dbRefresh) And Refresh) Then
				GetAmounts=True
			End If
			' EDTaxCD is the digit count passed to SQL round(): 2 decimals when GetAmounts is set,
			' whole units otherwise. GetAmounts itself is passed as the first argument to every
			' TSDRound call.
			EDTaxCD = If(GetAmounts, "2", "0")
	    	FilterPersons = ""
	    	
	    	    ' The left join brings the ID of the extras row for the same calendar month as the
	    	    ' return's DocDate. That ID is later written as the link column of the result row.
	    	    WPTaxReturn = mSAFConnect.Parent.InitObject("SELECT P.DocDate, E.ID, P.WRPersonIDS, P.EREmployeeCatIDs, P.EREmployeeCtgr" & vbCrLf & _
	    	    "FROM WPTaxReturn P LEFT JOIN WPTaxRetExtras_09 E ON MONTH(P.DocDate)=E.MonthNum AND YEAR(P.DocDate)=E.YearNum" & vbCrLf & _
	    	    "WHERE P.ID=" & CStr(IDDoc), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
	    	    
	    	' With no header row, control goes straight to lError while RefreshAll is still False.
	    	' The error message is shown and no delete or insert takes place.
	    	If WPTaxReturn.EOF Then
	    		GoTo lError
	    	Else
	    		' Last day of DocDate's month: 15 Feb 2009 gives 1 Feb 2009, plus one month is 1
	    		' Mar, minus one day is 28 Feb 2009.
	    		EndOfMonth = DateSerial(Year(WPTaxReturn("DocDate")), Month(WPTaxReturn("DocDate")), 1).AddMonths(1).AddDays(-1)
	    		WPTaxReturnExtras_09ID = CInt(WPTaxReturn("ID"))
	    		
	    	    ' The regex removes every character other than digits and commas before the list
	    	    ' goes inside IN (...). For example, "12, 15;x" becomes "12,15".
	    	    If Trim(WPTaxReturn("WRPERSONIDS")) <> "" Then
	    	    	FilterPersons = " AND R.IDWRPerson IN (" & System.Text.RegularExpressions.Regex.Replace(Trim(WPTaxReturn("WRPERSONIDS")), "[^0-9,]", "") & ")"
	    	    End If
	    	    
	    	    ' An extra EXISTS condition keeps only document rows whose person's employee
	    	    ' belongs to one of the listed category IDs. The IDs are cleaned with the same
	    	    ' regex.
	    	    If Trim(WPTaxReturn("EREmployeeCatIDs")) <> "" Then
				FilterPersons = FilterPersons & " AND EXISTS " & _
					"(SELECT * FROM WRPerson X INNER JOIN EREmployeeCatRel Y ON X.IDEREmployee=Y.IDEREmployee WHERE X.ID=R.IDWRPerson AND Y.IDEREmployeeCat IN (" & System.Text.RegularExpressions.Regex.Replace(Trim(WPTaxReturn("EREmployeeCatIDs")), "[^0-9,]", "") & "))"
	    	    End If
	    	    
	    	    ' Single quotes in the category text are doubled before it is placed in the N'...'
	    	    ' literal, so O'Hara becomes O''Hara.
	    	    If Trim(WPTaxReturn("EREmployeeCtgr")) <> "" Then
				FilterPersons = FilterPersons & " AND EXISTS " & _
					"(SELECT * FROM (WRPerson X INNER JOIN EREmployeeCatRel Y ON X.IDEREmployee=Y.IDEREmployee) INNER JOIN EREmployeeCat Z ON Z.ID=Y.IDEREmployeeCat WHERE X.ID=R.IDWRPerson AND Z.Category=N'" & Replace(Trim(WPTaxReturn("EREmployeeCtgr")), "'", "''") & "')"
	    	    End If
	    	End If
	    	' Releasing the header recordset here frees the variable before it is reused for the
	    	' monthly queries.
	    	WPTaxReturn = Nothing	
	    	
	    	' A January return starts the loop at 1 December of the previous year, so it runs for
	    	' December and January. Any other month starts at 1 January of the same year.
	    	If Month(EndOfMonth)=1 Then
	    	    BeginOfYear=DateSerial(Year(EndOfMonth)-1,12,1)
	    	Else
	    	    BeginOfYear=DateSerial(Year(EndOfMonth),1,1)
	    	End If
	    	
	    	If Month(EndOfMonth)=12 Then
	    		IsIncomeTaxForTaxPayerAppliedByTaxSup = True
	    	End If
	    	
	    	If Not(SAFCallBack  Is nothing) Then
				SAFCallBack.Notify(1001,enuSAFNotifies.NTF_SHOWPROGRESS,"",Nothing)
			End If	    	
	    	
	    	    ' The old result row for this return is removed before recomputing, so reruns
	    	    ' replace it. If an error occurs later, the row stays deleted and no new one is
	    	    ' inserted.
	    	    mSAFConnect.ExecuteSQL("DELETE FROM WPTaxRetExtras2_09 WHERE IDWPTaxReturn=" & CStr(IDDoc), SQLExecuteEnum.SQL_EXEC_NORECORDS)
	    	    
	    	    ' CurMonth is always the first of a month and EndOfMonth the last day, so the
	    	    ' return's own month is included. For a 31 March return, the passes are 1 Jan, 1
	    	    ' Feb and 1 Mar, and 1 Apr ends the loop.
	    	    CurMonth = BeginOfYear
			While CurMonth < EndOfMonth
				' Releases the previous month's extras recordset before the next query replaces
				' it.
				If Not WPTaxReturnL4R17Ref Is Nothing Then
					WPTaxReturnL4R17Ref=Nothing
				End If
				
				' CDocDate selects the form branch and the GetTax rate. After the loop it still
				' holds the first day of the return's month.
				CDocDate = CurMonth
				' The month's extras row is joined to a single row, so a month without one reads as zeros.
' form 2008
				If Year(CDocDate) = 2008 Then
					' Months of 2008 read WPTaxReturnExtras and map its columns onto the same
					' aliases as the later form: L4R11 becomes L4R10, and so on. Fields the older
					' table lacks come back as 0, so the code below reads one set of names for
					' both years.
					WPTaxReturnL4R17Ref = mSAFConnect.Parent.InitObject( _
	"SELECT W.L4R6_1" & RptCurFields & " AS L4R6_1, W.L4R6_2" & RptCurFields & " AS L4R6_2, W.L4R7_1" & RptCurFields & " AS L4R7_1, W.L4R7_2" & RptCurFields & " AS L4R7_2, W.L4R8_1" & RptCurFields & " AS L4R8_1, W.L4R8_2" & RptCurFields & " AS L4R8_2, W.L4R1" & RptCurFields & " AS L4R1, W.L4R2" & RptCurFields & " AS L4R2, W.L4R3" & RptCurFields & " AS L4R3, W.L4R4" & RptCurFields & " AS L4R4, W.L4R5" & RptCurFields & " AS L4R5, W.L4R9" & RptCurFields & " AS L4R9, W.L4R11 AS L4R10, W.L4R12 AS L4R11, W.L4R13 AS L4R12, W.L4R14 AS L4R13, W.L4R15 AS L4R14, 0 AS L4R16, 0 AS L4R17" & vbCrLf & _
	vbTab & ", W.L5R1" & RptCurFields & " AS L5R1, W.L5R3" & RptCurFields & " AS L5R3, W.L5R6" & RptCurFields & " AS L5R6, W.L5R13" & RptCurFields & " AS L5R13, W.L5R23" & RptCurFields & " AS L5R23" & vbCrLf & _
	vbTab & ", W.L6R1_1" & RptCurFields & " AS L6R1_1, W.L6R1_2" & RptCurFields & " AS L6R1_2, W.L6R1_3" & RptCurFields & " AS L6R1_3, W.L6R1_6" & RptCurFields & " AS L6R1_6, W.L6R2_1" & RptCurFields & " AS L6R2_1, W.L6R2_2" & RptCurFields & " AS L6R2_2, W.L6R2_5" & RptCurFields & " AS L6R2_5, W.L6R3_1" & RptCurFields & " AS L6R3_1, W.L6R3_2" & RptCurFields & " AS L6R3_2, W.L6R3_5" & RptCurFields & " AS L6R3_5, W.L6R6" & RptCurFields & " AS L6R6, 0 AS L6R10, W.L6R11" & RptCurFields & " AS L6R11, W.L6R12" & RptCurFields & " AS L6R12, W.L6R14" & RptCurFields & " AS L6R14, W.L6R15" & RptCurFields & " AS L6R15, W.L6R16" & RptCurFields & " AS L6R16, W.L6R17" & RptCurFields & " AS L6R17, W.L6R18" & RptCurFields & " AS L6R18, W.L6R20" & RptCurFields & " AS L6R20, W.L6R21" & RptCurFields & " AS L6R21, W.L6R22" & RptCurFields & " AS L6R22, W.L6R23" & RptCurFields & " AS L6R23, W.L6R24" & RptCurFields & " AS L6R24, W.L6R25" & RptCurFields & " AS L6R25" & vbCrLf & _
	vbTab & ", W.L7R1" & RptCurFields & " AS L7R1, W.L7R4" & RptCurFields & " AS L7R4, W.L7R7" & RptCurFields & " AS L7R7, W.L7R12" & RptCurFields & " AS L7R12, W.L7R13" & RptCurFields & " AS L7R13, 0 AS L7T5R1, 0 AS L7T5R2, 0 AS L7T5R3, 0 AS L7T5R4, 0 AS L7T5R5, 0 AS L7T5R6, 0 AS L7T5R7" & vbCrLf & _
	"FROM (SELECT 1 AS One) O LEFT JOIN WPTaxReturnExtras W" & vbCrLf & _
	"ON YearNum=" & CStr(Year(CurMonth)) & " AND MonthNum=" & CStr(Month(CurMonth)) _
					, "", "",	"", SAFRecordSetType.SAF_STATIC_RS)
					
' form 2009
				Else
					' Other years read WPTaxRetExtras_09 with every field under its own name.
					' L4R17 comes from L4R17Ref without the RptCurFields suffix.
					WPTaxReturnL4R17Ref = mSAFConnect.Parent.InitObject( _
	"SELECT W.L4R6_1" & RptCurFields & " AS L4R6_1, W.L4R6_2" & RptCurFields & " AS L4R6_2, W.L4R7_1" & RptCurFields & " AS L4R7_1, W.L4R7_2" & RptCurFields & " AS L4R7_2, W.L4R8_1" & RptCurFields & " AS L4R8_1, W.L4R8_2" & RptCurFields & " AS L4R8_2, W.L4R1" & RptCurFields & " AS L4R1, W.L4R2" & RptCurFields & " AS L4R2, W.L4R3" & RptCurFields & " AS L4R3, W.L4R4" & RptCurFields & " AS L4R4, W.L4R5" & RptCurFields & " AS L4R5, W.L4R9" & RptCurFields & " AS L4R9, W.L4R10" & RptCurFields & " AS L4R10, W.L4R11" & RptCurFields & " AS L4R11, W.L4R12" & RptCurFields & " AS L4R12, W.L4R13" & RptCurFields & " AS L4R13, W.L4R14" & RptCurFields & " AS L4R14, W.L4R16" & RptCurFields & " AS L4R16, W.L4R17Ref AS L4R17" & vbCrLf & _
	vbTab & ", W.L5R1" & RptCurFields & " AS L5R1, W.L5R3" & RptCurFields & " AS L5R3, W.L5R6" & RptCurFields & " AS L5R6, W.L5R13" & RptCurFields & " AS L5R13, W.L5R23" & RptCurFields & " AS L5R23" & vbCrLf & _
	vbTab & ", W.L6R1_1" & RptCurFields & " AS L6R1_1, W.L6R1_2" & RptCurFields & " AS L6R1_2, W.L6R1_3" & RptCurFields & " AS L6R1_3, W.L6R1_6" & RptCurFields & " AS L6R1_6, W.L6R2_1" & RptCurFields & " AS L6R2_1, W.L6R2_2" & RptCurFields & " AS L6R2_2, W.L6R2_5" & RptCurFields & " AS L6R2_5, W.L6R3_1" & RptCurFields & " AS L6R3_1, W.L6R3_2" & RptCurFields & " AS L6R3_2, W.L6R3_5" & RptCurFields & " AS L6R3_5, W.L6R6" & RptCurFields & " AS L6R6, W.L6R10" & RptCurFields & " AS L6R10, W.L6R11" & RptCurFields & " AS L6R11, W.L6R12" & RptCurFields & " AS L6R12, W.L6R14" & RptCurFields & " AS L6R14, W.L6R15" & RptCurFields & " AS L6R15, W.L6R16" & RptCurFields & " AS L6R16, W.L6R17" & RptCurFields & " AS L6R17, W.L6R18" & RptCurFields & " AS L6R18, W.L6R20" & RptCurFields & " AS L6R20, W.L6R21" & RptCurFields & " AS L6R21, W.L6R22" & RptCurFields & " AS L6R22, W.L6R23" & RptCurFields & " AS L6R23, W.L6R24" & RptCurFields & " AS L6R24, W.L6R25" & RptCurFields & " AS L6R25" & vbCrLf & _
	vbTab & ", W.L7R1" & RptCurFields & " AS L7R1, W.L7R4" & RptCurFields & " AS L7R4, W.L7R7" & RptCurFields & " AS L7R7, W.L7R12" & RptCurFields & " AS L7R12, W.L7R13" & RptCurFields & " AS L7R13, W.L7T5R1" & RptCurFields & " AS L7T5R1, W.L7T5R2" & RptCurFields & " AS L7T5R2, W.L7T5R3" & RptCurFields & " AS L7T5R3, W.L7T5R4" & RptCurFields & " AS L7T5R4, W.L7T5R5" & RptCurFields & " AS L7T5R5, W.L7T5R6" & RptCurFields & " AS L7T5R6, W.L7T5R7" & RptCurFields & " AS L7T5R7" & vbCrLf & _
	"FROM (SELECT 1 AS One) O LEFT JOIN WPTaxRetExtras_09 W" & vbCrLf & _
	"ON W.YearNum=" & CStr(Year(CurMonth)) & " AND W.MonthNum=" & CStr(Month(CurMonth)) _
					, "", "",	"", SAFRecordSetType.SAF_STATIC_RS)
				End If
					
					If WPTaxReturnL4R17Ref.EOF Then
						L4R6=0
						L4R7=0
						L4R8=0
						L4R15=0
						L4R18=0
						L4R19=0
					End If
					
			' Sums the AccountAmount column of payout document rows whose holdback type is 'O' in
			' the current month, using the Base suffix when RptCurFields is empty. The sum is
			' taken per person, each person's sum is rounded to EDTaxCD digits, and then the
			' person sums are totalled; FilterPersons limits the persons.
			WPTaxReturn = mSAFConnect.Parent.InitObject( _
			"SELECT SUM(round(X.XVASMAKS," & EDTaxCD & ")) AS XVASMAKS" & vbCrLf & _
			"FROM (SELECT R.IDWRPerson, SUM(R.AccountAmount" & If(RptCurFields="", "Base", RptCurFields) & ") AS XVASMAKS" & vbCrLf & _
			vbTab & vbTab & "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbCrLf & _
			vbTab & vbTab & vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf & _
			vbTab & vbTab & "WHERE PH.Type=N'O' AND Year(A.DocDate)=" & CStr(Year(CurMonth)) & " AND month(A.DocDate)=" & CStr(Month(CurMonth)) & FilterPersons & vbCrLf & _
			vbTab & vbTab & "GROUP BY R.IDWRPerson) X", "", "", "", SAFRecordSetType.SAF_STATIC_RS)
				
				If Not WPTaxReturn.EOF then				
					' XVASMAKS is overwritten on each pass, so the value written at the end is the
					' last month's figure.
					XVASMAKS=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("XVASMAKS"),0)				    
				End If

					WPTaxReturn = Nothing
					
					' Each of L4R6 to L4R8 is the rounded difference of its _1 and _2 fields,
					' clamped at zero. For example, 100 − 250 gives 0.
					L4R6 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L4R6_1")) - CDec(WPTaxReturnL4R17Ref("L4R6_2")),0)), 0)
					L4R7 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L4R7_1")) - CDec(WPTaxReturnL4R17Ref("L4R7_2")),0)), 0)
					L4R8 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L4R8_1")) - CDec(WPTaxReturnL4R17Ref("L4R8_2")),0)), 0)
					' L4R15 adds L4R1 to L4R14, using the clamped L4R6 to L4R8 in place of their
					' raw pairs.
					L4R15 = SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L4R1")) + CDec(WPTaxReturnL4R17Ref("L4R2")) + CDec(WPTaxReturnL4R17Ref("L4R3")) + CDec(WPTaxReturnL4R17Ref("L4R4")) + CDec(WPTaxReturnL4R17Ref("L4R5")) + L4R6 + L4R7 + L4R8 + CDec(WPTaxReturnL4R17Ref("L4R9")) + CDec(WPTaxReturnL4R17Ref("L4R10")) + CDec(WPTaxReturnL4R17Ref("L4R11")) + CDec(WPTaxReturnL4R17Ref("L4R12")) + CDec(WPTaxReturnL4R17Ref("L4R13")) + CDec(WPTaxReturnL4R17Ref("L4R14")), 0)
					' The gross-up used throughout is x · t / (100 − t), where t =
					' GetTax(CDocDate). With t = 25, L4R15 = 1000 and L4R16 = 200, this gives 800
					' · 25 / 75 = 266.67 before rounding.
					L4R18 = SAFServFunctions.TSDRound(GetAmounts, (L4R15 - CDec(WPTaxReturnL4R17Ref("L4R16"))) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)
					' L4R19 = round(L4R15 − L4R17 + L4R18) − round(L4R17 grossed up). With
					' whole-unit rounding, L4R15 = 1000, L4R18 = 267 and L4R17 = 0, this gives
					' 1267.
					L4R19 = CDec(SAFServFunctions.TSDRound(GetAmounts, L4R15 - CDec(WPTaxReturnL4R17Ref("L4R17")) + L4R18, 0)) - CDec(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L4R17")) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0))

					' This holds for every month of the same year. For a January return, the
					' December pass has 12 ≤ 1 false, so December adds nothing to section 5.
					If Month(CurMonth) <= Month(EndOfMonth) Then
						' L5R3 and L5R4 are year-to-date sums, and L5R5 is 3% of L5R4. For
						' example, L5R4 = 20000 gives 600, and a zero L5R4 short-circuits to 0.
						L5R3 = L5R3 + CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R3"),0))
						L5R4 = L5R4 + CDbl(SAFServFunctions.TSDRound(GetAmounts, XVASMAKS,0))
						L5R5 = If(L5R4 <> 0, CDbl(SAFServFunctions.TSDRound(GetAmounts, L5R4 * 3 / 100, 0)), 0)
						' L5R7 is 10% of this month's rounded L5R6. L5R8 subtracts L5R7 from L5R3
						' when L5R6 is nonzero, and L5R5 otherwise, never going below 0. For
						' example, L5R3 = 5000 and L5R6 = 0 with L5R5 = 600 give 4400.
						L5R7 = SAFServFunctions.TSDRound(GetAmounts, CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R6"),0)) * 10 / 100, 0) 
						L5R8 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R6"),0)) <> 0, SAFServFunctions.Max(L5R3 - L5R7, 0), SAFServFunctions.Max(L5R3 - L5R5, 0))
						L5R9 = SAFServFunctions.TSDRound(GetAmounts, L5R8 * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)
						' The second cumulative block: L5R13 and L5R14 are year-to-date sums, and
						' L5R15 is 2% of L5R14.
						L5R13 = L5R13 + CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R13"),0))
						L5R14 = L5R14 + CDbl(SAFServFunctions.TSDRound(GetAmounts, XVASMAKS,0))
						L5R15 = If(L5R14 <> 0, CDbl(SAFServFunctions.TSDRound(GetAmounts, L5R14 * 2 / 100, 0)), 0)
						' The allowance grows with the month number. In March with L5R15 = 300,
						' L5R16 = 3 · 500 + 300 = 1800. L5R17 is L5R13 minus that, clamped at 0,
						' and L5R18 is its gross-up.
						L5R16 = SAFServFunctions.TSDRound(GetAmounts, Month(CurMonth) * 500 + L5R15, 0)
						L5R17 = SAFServFunctions.Max(L5R13 - L5R16, 0)
						L5R18 = SAFServFunctions.TSDRound(GetAmounts, L5R17 * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)
					End If

					' The gross-up factor is computed in VB and written into the SQL text by
					' SQLDouble. Each row's V5 is grossed up and rounded in SQL before summing,
					' and only rows whose V4 date falls in the current month count.
					WPTaxReturn = mSAFConnect.Parent.InitObject( _
					"SELECT SUM(round((V5" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / (100 - GetTax(CDocDate))) & ")," & EDTaxCD & ")) AS L6T4V6" & vbCrLf & _
					"FROM WPTaxReturnL6T4" & vbCrLf & _
					"WHERE YEAR(V4)=" & CStr(Year(CurMonth)) & " AND MONTH(V4)=" & CStr(Month(CurMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
					If not WPTaxReturn.EOF Then
						L6T4V6 = WPTaxReturn("L6T4V6")
					End if
					WPTaxReturn=Nothing

					 ' Per row, the smaller of V6 · t/100 and V7 + V9 is taken and rounded, then
					 ' the rows are summed for the month of V5.
					 WPTaxReturn = mSAFConnect.Parent.InitObject( _
					"SELECT SUM(case when (V6" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")<(V7" & RptCurFields & " + V9" & RptCurFields & ") then round((V6" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")," & EDTaxCD & ") else round(V7" & RptCurFields & "+V9" & RptCurFields & "," & EDTaxCD & ") end) AS L6T5V10" & vbCrLf & _
					"FROM WPTaxReturnL6T5" & vbCrLf & _
					"WHERE YEAR(V5)=" & CStr(Year(CurMonth)) & " AND MONTH(V5)=" & CStr(Month(CurMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
					
					If not WPTaxReturn.EOF Then
						L6T5V10 = WPTaxReturn("L6T5V10")
					End if
					WPTaxReturn=Nothing
					 
					 ' The base is V6, or V7 when V6 is 0. Per row, base · t/100 is capped at V8
					 ' and rounded, then summed.
					 WPTaxReturn = mSAFConnect.Parent.InitObject( _
					"SELECT SUM(case when (case when V6" & RptCurFields & "=0 then V7" & RptCurFields & " else V6" & RptCurFields & " end*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")<V8" & RptCurFields & " then round((case when V6" & RptCurFields & "=0 then V7" & RptCurFields & " else V6" & RptCurFields & " end*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")," & EDTaxCD & ") else round(V8" & RptCurFields & "," & EDTaxCD & ") end) AS L6T6V9" & vbCrLf & _
					"FROM WPTaxReturnL6T6" & vbCrLf & _
					"WHERE YEAR(V5)=" & CStr(Year(CurMonth)) & " AND MONTH(V5)=" & CStr(Month(CurMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
					If not WPTaxReturn.EOF Then
						L6T6V9 = WPTaxReturn("L6T6V9")
					End if
					WPTaxReturn=Nothing

				' Both branches cap a value · t/100 at the next column per row. 2008 reads
				' WPTaxReturnL6T6_1 with V7/V8 dated by V6, and other years read WPTaxRetL6T6_1_09
				' with V8/V9 dated by V7.
				If Year(CDocDate) = 2008 Then
					WPTaxReturn = mSAFConnect.Parent.InitObject( _
					"SELECT SUM(case when (V7" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")<V8" & RptCurFields & " then round((V7" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")," & EDTaxCD & ") else round(V8" & RptCurFields & "," & EDTaxCD & ") end) AS L6T6_1V10" & vbCrLf & _
					"FROM WPTaxReturnL6T6_1" & vbCrLf & _
					"WHERE YEAR(V6)=" & CStr(Year(CurMonth)) & " AND MONTH(V6)=" & CStr(Month(CurMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
				Else
					WPTaxReturn = mSAFConnect.Parent.InitObject( _
					"SELECT SUM(case when (V8" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")<V9" & RptCurFields & " then round((V8" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")," & EDTaxCD & ") else round(V9" & RptCurFields & "," & EDTaxCD & ") end) AS L6T6_1V10" & vbCrLf & _
					"FROM WPTaxRetL6T6_1_09" & vbCrLf & _
					"WHERE YEAR(V7)=" & CStr(Year(CurMonth)) & " AND MONTH(V7)=" & CStr(Month(CurMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
				End If
					If not WPTaxReturn.EOF Then
						L6T6V9_1 = WPTaxReturn("L6T6_1V10")
					End if
					WPTaxReturn=Nothing

					' A second rounding is applied in VB, on top of the per-row rounding in SQL.
					L6T4V6 = SAFServFunctions.TSDRound(GetAmounts, L6T4V6,0)

                    ' L6R1_4 = L6R1_2 − L6R1_3 − L6R1_1. A positive result is used directly as
                    ' L6R1. In that case L6R1_5, L6R1_7, L6R1_7_1, L6R1_7_2 and L6R1_8 are not
                    ' reassigned and keep values from any earlier pass.
                    L6R1_4 = SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R1_2"))-CDec(WPTaxReturnL4R17Ref("L6R1_3"))-CDec(WPTaxReturnL4R17Ref("L6R1_1")),0)
                    
		    If L6R1_4 > 0 Then
		    	L6R1 = L6R1_4
		    Else
	    			' For L6R1_4 = −500 and L6R1_6 = 300: 300 ≤ 500 gives _7_1 = −300, and _7_2 =
	    			' 0. The min is −300, so L6R1 = 300 and L6R1_8 = 600. With L6R1_6 = 800
	    			' instead: _7_1 = 0 and _7_2 = −500, so L6R1 = 500.
	    			L6R1_5 = L6R1_4
	    			L6R1_7_1 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R1_6")),0)) <= -L6R1_5, -CDec(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R1_6")),0)), 0)
	    			L6R1_7_2 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R1_6"),0)) > -L6R1_5, L6R1_5, 0)
	    			L6R1_7 = SAFServFunctions.Min(L6R1_7_1, L6R1_7_2)
	    			L6R1 = -L6R1_7
                    L6R1_8 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R1_6"),0)) + L6R1, 0)
		    End If
		    		
                ' Same pattern as L6R1, using L6R2_1 − L6R2_2 and L6R2_5 as the offset field.
                L6R2_3 = SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R2_1"))-CDec(WPTaxReturnL4R17Ref("L6R2_2")),0)
		    If L6R2_3 > 0 Then
		    	L6R2 = L6R2_3
                    Else
                        L6R2_4 = L6R2_3
   			L6R2_6_1 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R2_5")),0)) <= -L6R2_4, -CDec(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R2_5"),0)), 0)
   			L6R2_6_2 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R2_5")),0)) > -L6R2_4, L6R2_4, 0)
   			L6R2_6 = SAFServFunctions.Min(L6R2_6_1, L6R2_6_2)
			L6R2 = -L6R2_6
			L6R2_7 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R2_5"),0)) + L6R2, 0)
		    End If
				
		    ' Same pattern again for L6R3, using L6R3_1 − L6R3_2 and L6R3_5.
		    L6R3_3 = SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R3_1"))-CDec(WPTaxReturnL4R17Ref("L6R3_2")),0)
		    If L6R3_3 > 0 Then
		    	L6R3 = L6R3_3
		    Else
                	    L6R3_4 = L6R3_3
                    L6R3_6_1 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R3_5"),0)) <= -L6R3_4, -CDec(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R3_5"),0)), 0)
                    L6R3_6_2 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R3_5"),0)) > -L6R3_4, L6R3_4, 0)
                    L6R3_6 = SAFServFunctions.Min(L6R3_6_1, L6R3_6_2)
		    L6R3 = -L6R3_6
		    L6R3_7 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L6R3_5"),0)) + L6R3, 0)
		    End If

		' L6R4 grosses up the sum of the three results and clamps it at 0.
		L6R4=SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, (L6R1 + L6R2 + L6R3) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)), 0)
		    L6R5=L6T4V6
		    L6R5_1=L6T5V10
                    L6R5_2=L6T6V9
		    L6R5_3=L6T6V9_1
		    ' L6R7 and L6R8 split the same difference D = L6R4 − L6R5 − L6R5_1 − L6R5_2 − L6R5_3 −
		    ' L6R6 into its negative and positive parts, so at most one is nonzero. For example, D
		    ' = −120 gives L6R7 = 120 and L6R8 = 0.
		    L6R7 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(GetAmounts, L6R4-L6R5-L6R5_1-L6R5_2-L6R5_3-CDec(WPTaxReturnL4R17Ref("L6R6")),0)), 0))

		    ' L6T7V2 must be set before L6R8 is recomputed: it takes the previous pass's L6R8,
		    ' which is zero on the first pass. Swapping these two lines would change the carry.
		    L6T7V2 = L6R8
		    L6R8 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L6R4-L6R5-L6R5_1-L6R5_2-L6R5_3-CDec(WPTaxReturnL4R17Ref("L6R6")),0)), 0)

		    ' L6T7V1 likewise takes the L6T7V5 left by the previous pass.
		    L6T7V1 = L6T7V5
		    L6T7V3 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(GetAmounts, (L6R1 + L6R2 + L6R3) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)), 0))
		    ' L6T7V4 = min(V1 + V2, V3), and V5 keeps the excess only when V3 was the smaller
		    ' value. With V1 = 100, V2 = 50 and V3 = 120: V4 = 120 and V5 = 30, which carries into
		    ' the next pass. With V3 = 200: V4 = 150 and V5 = 0. A tie also gives V5 = 0.
		    L6T7V4 = SAFServFunctions.Min(L6T7V1 + L6T7V2, L6T7V3)
		    L6T7V5 = If(L6T7V4 = L6T7V3, L6T7V1 + L6T7V2 - L6T7V3, 0)

					' The month is advanced before the test below, so that test sees the next
					' month.
					CurMonth = DateAdd(DateInterval.Month, 1, CurMonth)
			
					' This snapshot is taken after the pass for the month before the return's
					' month, so L5R10 and L5R19 hold that month's L5R9 and L5R18. The final pass
					' then recomputes L5R9 and L5R18. For a January return, the snapshot follows
					' the skipped December pass, so both stay 0.
					If Month(CurMonth) = Month(EndOfMonth) And Year(CurMonth) = Year(EndOfMonth) Then
						L5R10 = L5R9
						L5R19 = L5R18
					End If
			End While

	If Not(SAFCallBack  Is nothing) Then
		SAFCallBack.Notify(1001,enuSAFNotifies.NTF_SHOWPROGRESS,"",Nothing)
	End If		

		' L4R20 is 33% of the last month's L4R19: 1267 · 33 / 100 = 418.11 before rounding.
		L4R20 = SAFServFunctions.TSDRound(GetAmounts, L4R19 * 33 / 100, 0)
		' From here, field reads use the return month's extras row, and GetTax(CDocDate) uses that
		' month's rate.
		If Not WPTaxReturnL4R17Ref.EOF Then
			L5R2 = SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L5R1")) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)
		End If
		' L5R11 and L5R12 are the positive and negative parts of L5R9 − L5R10. They are set only
		' when the year-to-date L5R3 is nonzero.
		If L5R3 <> 0 Then
			L5R11 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L5R9 - L5R10, 0)), 0)
			L5R12 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L5R10 - L5R9, 0)), 0)
		End If
		L5R20 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L5R18 - L5R19, 0)), 0)
		If Not WPTaxReturnL4R17Ref.EOF Then
			L5R24 = SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L5R23")) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)
			' L5R22 has not been assigned at this point, so this test turns on the last month's
			' L5R1, L5R3 and L5R13 all rounding to 0. In that case the whole section 5 block is
			' cleared.
			If L5R22 = 0 And CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R1"), 0)) = 0 And CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R3"), 0)) = 0 And CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R13"), 0)) = 0 Then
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
				' The first subsection is cleared when it has no difference and no L5R3 this
				' month. Otherwise only one branch survives, chosen by L5R6: L5R4 and L5R5 when
				' L5R6 is 0, and L5R7 when it is nonzero.
				If L5R11 = 0 And L5R12 = 0 And CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R3"), 0)) = 0 Then
					L5R3 = 0
					L5R4 = 0
					L5R5 = 0
					L5R7 = 0
					L5R8 = 0
					L5R9 = 0
					L5R10 = 0
				Else
					L5R4 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R6"), 0)) = 0, L5R4, 0)
					L5R5 = If(L5R4 <> 0, L5R5, 0)
					L5R7 = If(CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R6"), 0)) <> 0, L5R7, 0)
				End If
				' The second subsection, L5R13 to L5R20, is cleared when the last month's L5R13 is
				' 0.
				If CDbl(SAFServFunctions.TSDRound(GetAmounts, WPTaxReturnL4R17Ref("L5R13"), 0)) = 0 Then
					L5R13 = 0
					L5R14 = 0
					L5R15 = 0
					L5R16 = 0
					L5R17 = 0
					L5R18 = 0
					L5R19 = 0
					L5R20 = 0
				End If
			End If
		Else
			' With no extras row for the last month, every section 5 value is zeroed, but L5R2 and
			' L5R24 keep their zero defaults.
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
		' L5R21 runs after the clearing above, so a cleared block yields 0 here as well.
		If L5R13 <> 0 Then
			L5R21 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L5R19 - L5R18, 0)), 0)
		End If
		' This is the net section 5 result. With L5R2 = 100, L5R11 = 40, L5R20 = 10, L5R12 = 0 and
		' L5R21 = 5, it gives 145.
		L5R22 = SAFServFunctions.TSDRound(GetAmounts, L5R2 + L5R11 + L5R20 - L5R12 - L5R21, 0)
		' L6R9 takes L6T7V4 from the final pass only.
		L6R9 = L6T7V4

	If Not WPTaxReturnL4R17Ref.EOF Then
					' L6R26 adds the listed section 6 fields of the last month and subtracts
					' L6R25.
					L6R26 = SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L6R10")) + CDec(WPTaxReturnL4R17Ref("L6R11")) + CDec(WPTaxReturnL4R17Ref("L6R12")) + CDec(WPTaxReturnL4R17Ref("L6R14")) + CDec(WPTaxReturnL4R17Ref("L6R15")) + CDec(WPTaxReturnL4R17Ref("L6R16")) + CDec(WPTaxReturnL4R17Ref("L6R17")) + CDec(WPTaxReturnL4R17Ref("L6R18")) + CDec(WPTaxReturnL4R17Ref("L6R20")) + CDec(WPTaxReturnL4R17Ref("L6R21")) + CDec(WPTaxReturnL4R17Ref("L6R22")) + CDec(WPTaxReturnL4R17Ref("L6R23")) + CDec(WPTaxReturnL4R17Ref("L6R24")) - CDec(WPTaxReturnL4R17Ref("L6R25")), 0)
	End If
                			' L6R27 and L6R28 are the positive and negative parts of the
                			' grossed-up L6R26 plus L6R8 minus L6R9.
                			L6R27 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L6R26 * GetTax(CDocDate) / (100 - GetTax(CDocDate)) + L6R8 - L6R9, 0)), 0)
		        	L6R28 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(GetAmounts, L6R26 * GetTax(CDocDate) / (100 - GetTax(CDocDate)) + L6R8 - L6R9, 0)), 0))
					
                ' These sums cover every row of WPTaxReturnL7T1, without any period filter.
                WPTaxReturn = mSAFConnect.Parent.InitObject( _
                "SELECT SUM(IncomeTax" & RptCurFields & ") AS L7T1T, SUM(NetProfit" & RptCurFields & ")" & _
                " AS L7T1K1, SUM(FundEmission" & RptCurFields & ") AS L7T1F1, SUM(Dividend" & _
                RptCurFields & ") AS L7T1D1 FROM WPTaxReturnL7T1", "", "", "", SAFRecordSetType.SAF_STATIC_RS)
                
                If not WPTaxReturn.EOF Then
                    L7T1T=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T1T"),0)
                    L7T1K1= SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T1K1"),0)
                    L7T1F1= SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T1F1"),0)
	                L7T1D1 = SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T1D1"),0)
                End If
                WPTaxReturn = nothing
                
                ' The guard avoids dividing by zero or by a negative base. The ratio is rounded to
                ' 3 places: T = 300, K1 = 1200 and F1 = 200 give 300 / 1000 = 0.3.
                If L7T1K1 <= 0 or L7T1K1-L7T1F1 <= 0 or L7T1T = 0 Then
                    L7K = 0
                Else
                    L7K = SAFServFunctions.TSDRound(GetAmounts, L7T1T / (L7T1K1-L7T1F1), 3)
                End If
                
                ' This query filters on the return's month via EndOfMonth and takes its rate from
                ' GetTax(EndOfMonth), not CDocDate.
                WPTaxReturn=mSAFConnect.Parent.InitObject( _
                "SELECT SUM(case when (V8" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(EndOfMonth) / 100) & ")<V9" & RptCurFields & " then round((V8" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(EndOfMonth) / 100) & ")," & EDTaxCD & ") else round(V9" & RptCurFields & "," & EDTaxCD & ") end) AS L7T2V10" & vbCrLf & _
                "FROM WPTaxRetL7T2_09" & vbCrLf & _
                "WHERE YEAR(V7)=" & CStr(Year(EndOfMonth)) & " AND MONTH(V7)=" & CStr(Month(EndOfMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
                If not WPTaxReturn.EOF Then
                	L7T2V10=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T2V10"),0)
                End If
                WPTaxReturn=Nothing
                
                ' Unlike the per-row caps elsewhere, this query compares the two column totals and
                ' keeps the smaller total. The result is rounded again on the next lines.
                WPTaxReturn=mSAFConnect.Parent.InitObject( _
                "SELECT case when SUM(round((V7" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")," & EDTaxCD & "))<SUM(round((V8" & RptCurFields & "+V10" & RptCurFields & ")," & EDTaxCD & ")) then SUM(round((V7" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")," & EDTaxCD & ")) else SUM(round((V8" & RptCurFields & "+V10" & RptCurFields & ")," & EDTaxCD & ")) end AS L7T2AV11" & vbCrLf & _
                "FROM WPTaxReturnL7T2A" & vbCrLf & _
                "WHERE YEAR(V6)=" & CStr(Year(EndOfMonth)) & " AND MONTH(V6)=" & CStr(Month(EndOfMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
                If not WPTaxReturn.EOF Then
               	L7T2AV11=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T2AV11"),0)
                End If
                WPTaxReturn=Nothing
                L7T2AV11=SAFServFunctions.TSDRound(GetAmounts, L7T2AV11,0)

                ' Grosses up V5 per row for rows whose V4 date falls in the return's month.
                WPTaxReturn=mSAFConnect.Parent.InitObject( _
                "SELECT SUM(round((V5" & RptCurFields & "*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / (100 - GetTax(CDocDate))) & ")," & EDTaxCD & ")) AS L7T4V6" & vbCrLf & _
                "FROM WPTaxReturnL7T4" & vbCrLf & _
                "WHERE YEAR(V4)=" & CStr(Year(EndOfMonth)) & " AND MONTH(V4)=" & CStr(Month(EndOfMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
                If not WPTaxReturn.EOF Then
                    L7T4V6=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T4V6"),0)					
				End if
                WPTaxReturn=Nothing
                
                ' Here the per-row base is V6 + V7, capped at V8.
                WPTaxReturn=mSAFConnect.Parent.InitObject( _
                "SELECT SUM(case when ((V6" & RptCurFields & "+V7" & RptCurFields & ")*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")<V8" & RptCurFields & " then round(((V6" & RptCurFields & "+V7" & RptCurFields & ")*" & SAFServFunctions.SQLDouble(GetTax(CDocDate) / 100) & ")," & EDTaxCD & ") else round(V8" & RptCurFields & "," & EDTaxCD & ") end) AS L7T3V9" & vbCrLf & _
                "FROM WPTaxReturnL7T3" & vbCrLf & _
                "WHERE YEAR(V5)=" & CStr(Year(EndOfMonth)) & " AND MONTH(V5)=" & CStr(Month(EndOfMonth)), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
                If not WPTaxReturn.EOF Then
                   	L7T3V9=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("L7T3V9"),0)
                End If
                WPTaxReturn=Nothing

		If Not WPTaxReturnL4R17Ref.EOF Then
		        ' L7R3 is L7K times L7R1, capped at L7R2. With L7K = 0.3 and L7R1 = 1000, the
		        ' first term is 300.
		        L7R2=SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L7R1")) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)
		        L7R3 = SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(GetAmounts, L7K * CDec(WPTaxReturnL4R17Ref("L7R1")), 0)), L7R2)
		        ' L7R5 and L7R6 are the negative and positive parts of L7R2 − L7R3 − L7R4.
		        L7R5 = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(GetAmounts, L7R2-L7R3-CDec(WPTaxReturnL4R17Ref("L7R4")), 0)), 0))
	        	L7R6 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L7R2-L7R3-CDec(WPTaxReturnL4R17Ref("L7R4")), 0)), 0)
        			' VrRW33K is the negative part of the L7T5R1..R7 balance, and it is added to
        			' L7R7 before the gross-up. For 2008 months the query returns zeros for these
        			' columns, so it adds nothing.
        			VrRW33K = -CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(GetAmounts, CDec(WPTaxReturnL4R17Ref("L7T5R1"))+CDec(WPTaxReturnL4R17Ref("L7T5R2"))-CDec(WPTaxReturnL4R17Ref("L7T5R3"))-CDec(WPTaxReturnL4R17Ref("L7T5R4"))-CDec(WPTaxReturnL4R17Ref("L7T5R5"))-CDec(WPTaxReturnL4R17Ref("L7T5R6"))-CDec(WPTaxReturnL4R17Ref("L7T5R7")), 0)), 0))
		        VrRW33Ko = VrRW33K
		        L7R8 = SAFServFunctions.TSDRound(GetAmounts, (CDec(WPTaxReturnL4R17Ref("L7R7")) + VrRW33Ko) * GetTax(CDocDate) / (100 - GetTax(CDocDate)), 0)
		End If
		
		        ' These run even without an extras row, and then use the zero defaults of L7R6 and
		        ' L7R8.
		        L7R9=L7R6+L7R8
		        L7R10=L7T2V10
		        L7R10_1=L7T2AV11
		        L7R11=L7T4V6
		        L7R11_1=L7T3V9
		If Not WPTaxReturnL4R17Ref.EOF Then
		        ' L7R14 and L7R15 split the final section 7 balance into its negative and positive
		        ' parts.
		        L7R14=-CDec(SAFServFunctions.Min(CDbl(SAFServFunctions.TSDRound(GetAmounts, L7R9-L7R10-L7R10_1-L7R11-L7R11_1-CDec(WPTaxReturnL4R17Ref("L7R12")) - CDec(WPTaxReturnL4R17Ref("L7R13")), 0)), 0))
		        L7R15 = SAFServFunctions.Max(CDbl(SAFServFunctions.TSDRound(GetAmounts, L7R9-L7R10-L7R10_1-L7R11-L7R11_1-CDec(WPTaxReturnL4R17Ref("L7R12")) - CDec(WPTaxReturnL4R17Ref("L7R13")), 0)), 0)
		End If

                ' Totals come from this return's own rows, and isnull turns an empty set into 0.
                ' XVTMAKS also adds the V8 sum of WPTaxReturnL3 for the return's month, while the
                ' row columns take no RptCurFields suffix.
                WPTaxReturn=mSAFConnect.Parent.InitObject( _
                "SELECT round(isnull(SUM(L1V4+L2V7),0)," & EDTaxCD & ") AS XVSMAKS" & vbCrLf & _
                vbTab & ", round(isnull(SUM(L1V9+L2V14),0)," & EDTaxCD & ") AS XVAFMAKS" & vbCrLf & _
                vbTab & ", round(isnull(SUM(L1V8+L2V13),0)," & EDTaxCD & ") AS XVKMAKS" & vbCrLf & _
                vbTab & ", round(isnull(SUM(L1V6+L2V10),0)+" & vbCrLf & _
		vbTab & vbTab & "isnull((SELECT SUM(V8" & RptCurFields & ") FROM WPTaxReturnL3 WHERE YearNum=" & CStr(Year(EndOfMonth)) & " AND MonthNum=" & CStr(Month(EndOfMonth)) & "),0)," & EDTaxCD & ") AS XVTMAKS" & vbCrLf & _
                vbTab & ", round(isnull(SUM(L1V10),0)," & EDTaxCD & ") AS XVPMAKS" & vbCrLf & _
                "FROM WPTaxReturnRow" & vbCrLf & _
                "WHERE IDWPTaxReturn=" & CStr(IDDoc), "", "", "", SAFRecordSetType.SAF_STATIC_RS)
                If not WPTaxReturn.EOF Then
                    XVSMAKS=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("XVSMAKS"),0)
                    XVAFMAKS=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("XVAFMAKS"),0)
                    XVKMAKS=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("XVKMAKS"),0)
                    XVTMAKS=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("XVTMAKS"),0)
                    XVPMAKS=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("XVPMAKS"),0)
                End If
                WPTaxReturn=Nothing

                ' A forward-only recordset is enough here, because the single result row is read
                ' once.
                WPTaxReturn=mSAFConnect.Parent.InitObject("SELECT SUM(B.V8" & RptCurFields & ") AS INF1V8, SUM(B.V9" & RptCurFields & ") AS INF1V9" & vbCrLf & _
                "FROM WPTaxRetINF1_09 A INNER JOIN WPTaxRetINF1Row_09 B ON A.ID=B.IDWPTaxRetINF1_09" & vbCrLf & _
                "WHERE A.YearNum=" & CStr(Year(EndOfMonth)) & " AND A.MonthNum=" & CStr(Month(EndOfMonth)),"","","",SAFRecordSetType.SAF_FORWARD_RS)
                If not WPTaxReturn.EOF Then
                    INF1V8=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("INF1V8"),0)
                    INF1V9=SAFServFunctions.TSDRound(GetAmounts, WPTaxReturn("INF1V9"),0)
                End If
                WPTaxReturn=Nothing
	

	If Not(SAFCallBack  Is nothing) Then
		SAFCallBack.Notify(1001,enuSAFNotifies.NTF_SHOWPROGRESS,"",Nothing)
	End If		


 		 ' The column list and the VALUES list must stay in the same order. Numbers are formatted
 		 ' by SQLDouble, and WPTaxReturnExtras_09ID links the row to the month's extras row.
 		 mSAFConnect.ExecuteSQL( _
    	"INSERT INTO WPTaxRetExtras2_09(IDWPTaxReturn, IDWPTaxRetExtras_09" & vbCrLf & _
    	vbTab & ", L4R6, L4R7, L4R8, L4R15, L4R18, L4R19, L4R20" & vbCrLf & _
    	vbTab & ", L5R2, L5R3, L5R4, L5R5, L5R7, L5R8, L5R9, L5R10, L5R11, L5R12, L5R13, L5R14, L5R15, L5R16, L5R17, L5R18, L5R19, L5R20, L5R21, L5R22, L5R24" & vbCrLf & _
    	vbTab & ", L6T4V6, L6T5V10, L6T6V9, L6T7V1, L6T7V2, L6T7V3, L6T7V4, L6T7V5, L6R1, L6R1_4, L6R1_5, L6R1_7, L6R1_7_1, L6R1_7_2, L6R1_8, L6R2, L6R2_3, L6R2_4, L6R2_6, L6R2_6_1, L6R2_6_2, L6R2_7, L6R3, L6R3_3, L6R3_4, L6R3_6, L6R3_6_1, L6R3_6_2, L6R3_7, L6R4, L6R5, L6R5_1, L6R5_2, L6R5_3, L6R7, L6R8, L6R9, L6R26, L6R27, L6R28" & vbCrLf & _
    	vbTab & ", L7T1T, L7T1K1, L7T1F1, L7T1D1, L7K, L7T2V10, L7T2AV11, L7T3V9, L7T4V6, L7R2, L7R3, L7R5, L7R6, L7R8, L7R9, L7R10, L7R10_1, L7R11, L7R11_1, L7R14, L7R15" & vbCrLf & _
    	vbTab & ", XVASMAKS, XVSMAKS, XVAFMAKS, XVKMAKS, XVTMAKS, XVPMAKS" & vbCrLf & _
    	vbTab & ", INF1V8, INF1V9)" & vbCrLf & _
    	"VALUES(" & CStr(IDDoc) & ", " & CStr(WPTaxReturnExtras_09ID) & vbCrLf & _
    	vbTab & ", " & SAFServFunctions.SQLDouble(L4R6) & ", " & SAFServFunctions.SQLDouble(L4R7) & ", " & SAFServFunctions.SQLDouble(L4R8) & ", " & SAFServFunctions.SQLDouble(L4R15) & ", " & SAFServFunctions.SQLDouble(L4R18) & ", " & SAFServFunctions.SQLDouble(L4R19) & ", " & SAFServFunctions.SQLDouble(L4R20) & vbCrLf & _
    	vbTab & ", " & SAFServFunctions.SQLDouble(L5R2) & ", " & SAFServFunctions.SQLDouble(L5R3) & ", " & SAFServFunctions.SQLDouble(L5R4) & ", " & SAFServFunctions.SQLDouble(L5R5) & ", " & SAFServFunctions.SQLDouble(L5R7) & ", " & SAFServFunctions.SQLDouble(L5R8) & ", " & SAFServFunctions.SQLDouble(L5R9) & ", " & SAFServFunctions.SQLDouble(L5R10) & ", " & SAFServFunctions.SQLDouble(L5R11) & ", " & SAFServFunctions.SQLDouble(L5R12) & ", " & SAFServFunctions.SQLDouble(L5R13) & ", " & SAFServFunctions.SQLDouble(L5R14) & ", " & SAFServFunctions.SQLDouble(L5R15) & ", " & SAFServFunctions.SQLDouble(L5R16) & ", " & SAFServFunctions.SQLDouble(L5R17) & ", " & SAFServFunctions.SQLDouble(L5R18) & ", " & SAFServFunctions.SQLDouble(L5R19) & ", " & SAFServFunctions.SQLDouble(L5R20) & ", " & SAFServFunctions.SQLDouble(L5R21) & ", " & SAFServFunctions.SQLDouble(L5R22) & ", " & SAFServFunctions.SQLDouble(L5R24) & vbCrLf & _
    	vbTab & ", " & SAFServFunctions.SQLDouble(L6T4V6) & ", " & SAFServFunctions.SQLDouble(L6T5V10) & ", " & SAFServFunctions.SQLDouble(L6T6V9) & ", " & SAFServFunctions.SQLDouble(L6T7V1) & ", " & SAFServFunctions.SQLDouble(L6T7V2) & ", " & SAFServFunctions.SQLDouble(L6T7V3) & ", " & SAFServFunctions.SQLDouble(L6T7V4) & ", " & SAFServFunctions.SQLDouble(L6T7V5) & ", " & SAFServFunctions.SQLDouble(L6R1) & ", " & SAFServFunctions.SQLDouble(L6R1_4) & ", " & SAFServFunctions.SQLDouble(L6R1_5) & ", " & SAFServFunctions.SQLDouble(L6R1_7) & ", " & SAFServFunctions.SQLDouble(L6R1_7_1) & ", " & SAFServFunctions.SQLDouble(L6R1_7_2) & ", " & SAFServFunctions.SQLDouble(L6R1_8) & ", " & SAFServFunctions.SQLDouble(L6R2) & ", " & SAFServFunctions.SQLDouble(L6R2_3) & ", " & SAFServFunctions.SQLDouble(L6R2_4) & ", " & SAFServFunctions.SQLDouble(L6R2_6) & ", " & SAFServFunctions.SQLDouble(L6R2_6_1) & ", " & SAFServFunctions.SQLDouble(L6R2_6_2) & ", " & SAFServFunctions.SQLDouble(L6R2_7) & ", " & SAFServFunctions.SQLDouble(L6R3) & ", " & SAFServFunctions.SQLDouble(L6R3_3) & ", " & SAFServFunctions.SQLDouble(L6R3_4) & ", " & SAFServFunctions.SQLDouble(L6R3_6) & ", " & SAFServFunctions.SQLDouble(L6R3_6_1) & ", " & SAFServFunctions.SQLDouble(L6R3_6_2) & ", " & SAFServFunctions.SQLDouble(L6R3_7) & ", " & SAFServFunctions.SQLDouble(L6R4) & ", " & SAFServFunctions.SQLDouble(L6R5) & ", " & SAFServFunctions.SQLDouble(L6R5_1) & ", " & SAFServFunctions.SQLDouble(L6R5_2) & ", " & SAFServFunctions.SQLDouble(L6R5_3) & ", " & SAFServFunctions.SQLDouble(L6R7) & ", " & SAFServFunctions.SQLDouble(L6R8) & ", " & SAFServFunctions.SQLDouble(L6R9) & ", " & SAFServFunctions.SQLDouble(L6R26) & ", " & SAFServFunctions.SQLDouble(L6R27) & ", " & SAFServFunctions.SQLDouble(L6R28) & vbCrLf & _
    	vbTab & ", " & SAFServFunctions.SQLDouble(L7T1T) & ", " & SAFServFunctions.SQLDouble(L7T1K1) & ", " & SAFServFunctions.SQLDouble(L7T1F1) & ", " & SAFServFunctions.SQLDouble(L7T1D1) & ", " & SAFServFunctions.SQLDouble(L7K) & ", " & SAFServFunctions.SQLDouble(L7T2V10) & ", " & SAFServFunctions.SQLDouble(L7T2AV11) & ", " & SAFServFunctions.SQLDouble(L7T3V9) & ", " & SAFServFunctions.SQLDouble(L7T4V6) & ", " & SAFServFunctions.SQLDouble(L7R2) & ", " & SAFServFunctions.SQLDouble(L7R3) & ", " & SAFServFunctions.SQLDouble(L7R5) & ", " & SAFServFunctions.SQLDouble(L7R6) & ", " & SAFServFunctions.SQLDouble(L7R8) & ", " & SAFServFunctions.SQLDouble(L7R9) & ", " & SAFServFunctions.SQLDouble(L7R10) & ", " & SAFServFunctions.SQLDouble(L7R10_1) & ", " & SAFServFunctions.SQLDouble(L7R11) & ", " & SAFServFunctions.SQLDouble(L7R11_1) & ", " & SAFServFunctions.SQLDouble(L7R14) & ", " & SAFServFunctions.SQLDouble(L7R15) & vbCrLf & _
    	vbTab & ", " & SAFServFunctions.SQLDouble(XVASMAKS) & ", " & SAFServFunctions.SQLDouble(XVSMAKS) & ", " & SAFServFunctions.SQLDouble(XVAFMAKS) & ", " & SAFServFunctions.SQLDouble(XVKMAKS) & ", " & SAFServFunctions.SQLDouble(XVTMAKS) & ", " & SAFServFunctions.SQLDouble(XVPMAKS) & vbCrLf & _
    	vbTab & ", " & SAFServFunctions.SQLDouble(INF1V8) & ", " & SAFServFunctions.SQLDouble(INF1V9) & ")", SQLExecuteEnum.SQL_EXEC_NORECORDS)
    	
    	If not SAFCallBack  is Nothing then  'callback for progress bar
			SAFCallBack.Notify(1001,enuSAFNotifies.NTF_SHOWPROGRESS,"",Nothing)
		End If
		
		' RefreshAll marks success. Execution then falls into lError, where the message is
		' skipped.
		RefreshAll = true
' This is reached after a successful insert as well as on error, and Resume Next keeps the cleanup
' from raising. On success the progress callback is notified twice in a row; the message is shown
' only when RefreshAll was not set.
lError:
	On Error Resume Next
	WPTaxReturn = nothing
	
	If Not(SAFCallBack  Is nothing) Then
		SAFCallBack.Notify(1001,enuSAFNotifies.NTF_SHOWPROGRESS,"",Nothing)
		' The error text is looked up by key in the current language with the default as fallback.
		' It is shown only through the callback, so without a CallBack a failure produces no
		' message.
		If Not RefreshAll Then SAFCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault), SAFMsgBoxStyle.SAFMsgBoxOKOnly Or SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
	End If		

End Function  
End Class  
