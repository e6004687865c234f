Option Compare Text

Partial Public Class WPTaxReturn
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

#Region "Main Functions"
	''' <summary>
	''' Rebuilds the stored rows of one WPTaxReturn record from the payout documents of the month
	''' and year of its DocDate. Section 1 rows (resident persons) and section 2 rows
	''' (non-residents) are each built in a per-user work table and then summed into WPTaxReturnRow.
	''' After that, the year-specific CountTaxReturnExtras variant runs and the L1Data to L8Data
	''' flags of the record are set. Results go to the database and to the ReturnID parameter; the
	''' function value is never assigned, so callers get Nothing.
	''' </summary>
	Public Function MakeReport(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
		' ok becomes True only after the whole ID branch has run. The cleanup at exit1 shows the
		' error message whenever ok is still False, including when no ID was passed.
		Dim ok As Boolean, allowNoCat As Boolean, callBack As Mellaria.SAF.SAFTypeLibNET.ISAFCallback
		Dim objTaxReturn As Mellaria.SAF.SAFTypeLibNET.ISAFObject, objTaxFree As Mellaria.SAF.SAFTypeLibNET.ISAFObject
		' tblData stays empty until the work table name is built, so exit1 tries a DROP only once
		' a name exists. sqlSendedTest holds the decimal count passed to every SQL round() below.
		Dim tblData As String = "", condition As String = "", sqlSendedTest As String
		Dim isSkipProfitUsing As Boolean
		' iOldPerson and dMaxTaxFree carry state between rows of the tax-free offset loop. Because
		' iOldPerson starts at 0, a first row with any non-zero person ID loads a fresh budget.
		Dim iOldPerson As Integer, dMaxTaxFree As Decimal, dTaxFree As Decimal = 0
		Dim sFldComplete As String = "", sOrder As String = ""
		Dim txtStr1 As String, sWRFilter As String

		' Any runtime error jumps to exit1, including the ArgumentException thrown by IdList.
		' exit1 drops the work table and reports failure because ok is still False.
		On Error GoTo exit1

		' The callback is optional; every notification and the final message box check it for
		' Nothing first.
		If pParams.Exists("CallBack") Then callBack = SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "CallBack")
		' Pushes the value 20 with SAFNPushValue. Each stage below then sends SAFNPopValue, and
		' exit1 finishes with SAFNResetValue.
		If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPushValue, "", 20)

		' Work is done only when at least one ID parameter exists. The query uses the one value
		' that ParamsValue returns for it.
		Select Case SAF.ServFunctions.SAFServFunctions.ParamsCount(pParams, "ID")
			Case Is >= 1 'existuje parametr ID
				' IdList rejects anything that is not a comma-separated list of integers, so only
				' digits, signs and commas reach this WHERE clause. The record is opened as a
				' write recordset.
				objTaxReturn = Me.mSAFConnect.Parent.InitObject("SELECT * FROM WPTaxReturn WHERE ID=" & IdList(CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1"))), "", "", "", SAF.SAFTypeLibNET.SAFRecordSetType.SAFRSTWrite)

				With objTaxReturn
					' No matching WPTaxReturn record means a jump to cleanup with ok False, so the
					' user sees the report error message.
					If .EOF Then GoTo exit1
					Dim amountField As String

					' Option Compare Text makes this comparison case-insensitive, so "ref" also
					' selects reference amounts. amountField is a column suffix: with REF the
					' queries read R.AmountRef, R.TaxFreeAmountRef and R.AccountAmountRef,
					' otherwise the Base columns.
					If CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "RptCurMode")) = "REF" Then
						amountField = "AmountRef"
					Else
						amountField = "AmountBase"
					End If
					' The GRCurrency/CurrencyChanged option is read with a default of 0; any
					' non-zero value counts as changed.
					Dim currencyChanged As Boolean = (CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0)
					' isSkipProfitUsing is True exactly when the currency-changed flag and REF
					' mode disagree: changed with base mode, or unchanged with REF mode. Changed
					' with REF, or unchanged with base mode, leaves it False.
					If (currencyChanged And (CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "RptCurMode")) <> "REF")) Or (Not currencyChanged And CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "RptCurMode")) = "REF") Then isSkipProfitUsing = True
					' The flag sets the precision of every later SQL round(): "2" keeps two
					' decimals and "0" rounds to whole units. For example, 123.456 becomes 123.46
					' with "2" and 123 with "0".
					sqlSendedTest = If(isSkipProfitUsing, "2", "0")
					'Delete RETURN
					mSAFConnect.ExecuteSQL("DELETE FROM WPTaxReturnRow" & vbNewLine & _
						"WHERE (IDWPTaxReturn=" & .Field("ID") & " OR (IDWPTaxReturn IS NULL AND IDWPTSM IS NULL))", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)


					' The DELETE above has already removed this record's rows and any rows that
					' have neither IDWPTaxReturn nor IDWPTSM. A rerun therefore rebuilds the
					' return from scratch instead of adding to old rows.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
					' EmpOrder chooses the column that orders the two final INSERT...SELECT
					' statements: E.SurName, P.Code or E.IdentityCode, matched case-insensitively.
					' Any other value adds neither the column nor an ORDER BY. The column is also
					' appended to GROUP BY, because a grouped query can only sort by grouped
					' columns.
					If Trim(.Field("EmpOrder")) = "N" Then
						sFldComplete = ", E.SurName"
						sOrder = " ORDER BY E.SurName"
					ElseIf Trim(.Field("EmpOrder")) = "T" Then
						sFldComplete = ", P.Code"
						sOrder = " ORDER BY P.Code"
					ElseIf Trim(.Field("EmpOrder")) = "I" Then
						sFldComplete = ", E.IdentityCode"
						sOrder = " ORDER BY E.IdentityCode"
					End If

					' condition is one string of AND clauses appended to the WHERE of every source
					' query below. Each of those queries must therefore keep the aliases R for
					' WDocumentRow and P for WRPerson. An empty WRPERSONIDS adds no person
					' restriction.
					If Trim(.Field("WRPERSONIDS")) <> "" Then
						condition = " AND R.IDWRPerson IN (" & IdList(Trim(.Field("WRPERSONIDS"))) & ")"
					End If
					' Keeps only persons whose employee is linked to at least one of the listed
					' category IDs.
					If Trim(.Field("EREmployeeCatIDs")) <> "" Then
						condition = condition & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL WHERE P.IDEREmployee=REL.IDEREmployee AND REL.IDEREmployeeCat IN (" & IdList(Trim(.Field("EREmployeeCatIDs"))) & "))"
					End If
					' Matches categories by their Category text. Single quotes are doubled so the
					' value stays inside one N'' literal.
					If Trim(.Field("EREmployeeCtgr")) <> "" Then
						condition = condition & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL INNER JOIN EREmployeeCat CAT ON CAT.ID=REL.IDEREmployeeCat WHERE P.IDEREmployee=REL.IDEREmployee AND CAT.Category=N'" & Replace(Trim(.Field("EREmployeeCtgr")), "'", "''") & "')"
					End If
					' The GetTableFilter result is placed verbatim inside IN (...). A result that
					' is empty after Trim adds no WRPerson restriction.
					sWRFilter = Trim(SAF.ServFunctions.SAFServFunctions.GetTableFilter(Me.mSAFConnect, "WRPerson", True, "", False, False))
					If sWRFilter <> "" Then
						condition = condition & " AND R.IDWRPerson IN (" & sWRFilter & ")"
					End If
					' allowNoCat is reset to False before the call and read after it. When it
					' comes back True, the category filter also admits persons whose employee has
					' no category link at all.
					allowNoCat = False
					sWRFilter = Trim(SAF.ServFunctions.SAFServFunctions.GetTableFilter(Me.mSAFConnect, "EREmployeeCat", True, "", True, allowNoCat))
					If sWRFilter <> "" Then
						condition = condition & " AND (EXISTS (SELECT * FROM EREmployeeCatRel X INNER JOIN WRPerson Y ON Y.IDEREmployee=X.IDEREmployee WHERE R.IDWRPerson=Y.ID AND X.IDEREmployeeCat IN (" & sWRFilter & "))" & If(allowNoCat, " OR NOT EXISTS (SELECT * FROM EREmployeeCatRel X INNER JOIN WRPerson Y ON Y.IDEREmployee=X.IDEREmployee WHERE R.IDWRPerson=Y.ID)", "") & ")"
					End If

					'necham new
					tblData = "tmpTaxReturn_" & mSAFConnect.UserID
					' The work table is named by user ID, so two users building reports do not
					' share rows. A table left by an earlier run is dropped first, and errors from
					' that DROP are ignored.
					On Error Resume Next
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tblData & "', N'U') IS NOT NULL DROP TABLE " & tblData, SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
					On Error GoTo exit1
					' Each insert below adds one row per source group, fills one or two amount
					' columns and zeroes the rest; the final INSERT sums them per person, income
					' and L1V3. L1V3 takes the IsTaxFreeIncome of the month's WRPersonTimeSheet
					' row when one exists, otherwise the person's own value.
					mSAFConnect.ExecuteSQL("CREATE TABLE " & tblData & " (IDWRPerson int, IDWRIncome int, L1V3 tinyint, L1V3_1 money, L1V3_2 money, L1V4 money, L1V5 money, L1V6 money, L1V7 money, L1V8 money, L1V9 money, L1V10 money, H_Type nvarchar(2))", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
					' Next come the K3 holdbacks of resident persons for the record's month,
					' summed per person, IDWRIncome and L1V3. Their tax-free amounts go to L1V3_2,
					' and the rows are tagged H_Type K3 for the offset query later.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					'1-uni
					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, IDWRIncome" & vbNewLine _
						& "	, L1V3, L1V3_1, L1V3_2, H_Type, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT R.IDWRPerson, PH.IDWRIncome" & vbNewLine _
						& "	, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome), 0, SUM(R.TaxFree" & amountField & "), 'K3', 0, 0, 0, 0, 0, 0, 0" & vbNewLine _
						& "FROM WDocumentRow R INNER JOIN WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	INNER JOIN WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	INNER JOIN WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	LEFT JOIN (SELECT IDWRPerson, IsTaxFreeIncome" & vbNewLine _
						& "			from WRPersonTimeSheet" & vbNewLine _
						& "			where YearNum=" & Year(.Field("DocDate")) & " AND MonthNum=" & Month(.Field("DocDate")) & ") PTS on P.ID=PTS.IDWRPerson" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND PH.Type=N'K3' AND P.IsResident=1" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, PH.IDWRIncome, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome)")
					' Next come the O holdbacks, one row per person and L1V3, with the amount in
					' L1V4 and the account amount in L1V5. IDWRIncome and H_Type stay NULL on
					' these rows.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					'K-uni
					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, L1V3, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome), 0, 0, SUM(R." & amountField & "), SUM(R.Account" & amountField & "), 0, 0, 0, 0, 0" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	left join (select IDWRPerson, IsTaxFreeIncome" & vbNewLine _
						& "			from WRPersonTimeSheet" & vbNewLine _
						& "			where YearNum=" & Year(.Field("DocDate")) & " AND MonthNum=" & Month(.Field("DocDate")) & ") PTS on P.ID=PTS.IDWRPerson" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND PH.Type=N'O' AND P.IsResident=1" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome)")

					' Next come the T holdbacks per person and L1V3, with the tax-free amount in
					' L1V3_1 and the amount in L1V6.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					'I-uni
					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, L1V3, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome), SUM(R.TaxFree" & amountField & "), 0, 0, 0, SUM(R." & amountField & "), 0, 0, 0, 0" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	left join (select IDWRPerson, IsTaxFreeIncome" & vbNewLine _
						& "			from WRPersonTimeSheet" & vbNewLine _
						& "			where YearNum=" & Year(.Field("DocDate")) & " AND MonthNum=" & Month(.Field("DocDate")) & ") PTS on P.ID=PTS.IDWRPerson" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND PH.Type=N'T' AND P.IsResident=1" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome)", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
					' Next come the T and K3 holdbacks again, per person, income and type, with
					' the account amount in L1V7. IDWRIncome is kept only when that income's Code
					' is outside the listed set; otherwise it becomes NULL, so those incomes merge
					' in the final grouping. These rows carry H_Type, which the following query
					' uses to pair T rows with the person's K3 total.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					'I, K3-nerozpisatelne
					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, IDWRIncome, H_Type" & vbNewLine _
						& "	, L1V3, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT R.IDWRPerson" & vbNewLine _
						& "	, (SELECT X.ID FROM WRIncome X WHERE X.ID=R.IDWRIncome AND X.Code NOT IN('0','1','01','001','0001','00001','000001')), PH.Type" & vbNewLine _
						& "	, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome), 0, 0, 0, 0, 0, SUM(R.Account" & amountField & "), 0, 0, 0" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	left join (select IDWRPerson, IsTaxFreeIncome" & vbNewLine _
						& "			from WRPersonTimeSheet" & vbNewLine _
						& "			where YearNum=" & Year(.Field("DocDate")) & " AND MonthNum=" & Month(.Field("DocDate")) & ") PTS on P.ID=PTS.IDWRPerson" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND (PH.Type=N'T' OR PH.Type=N'K3') AND P.IsResident=1" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, R.IDWRIncome, PH.Type, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome)", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)

					'hladam danovku
					objTaxFree = mSAFConnect.Parent.InitObject("SELECT T.IDWRPerson, T.IDWRIncome, T.L1V3, T.L1V7, T2.A" & vbNewLine _
						& "FROM " & tblData & " T" & vbNewLine _
						& "	INNER JOIN (SELECT IDWRPerson, SUM(L1V7) AS A FROM " & tblData & " WHERE H_Type=N'K3' GROUP BY IDWRPerson) T2 ON T.IDWRPerson=T2.IDWRPerson" & vbNewLine _
						& "WHERE T.H_Type=N'T'" & vbNewLine _
						& "ORDER BY T.IDWRPerson, T.L1V7 DESC", "", "", "", SAF.SAFTypeLibNET.SAFRecordSetType.SAFRSTRead)
					' Offsets K3 account amounts against T account amounts per person. The query
					' returns each T row, largest L1V7 first, with A, the person's summed K3 L1V7;
					' persons without K3 rows are absent because of the inner join. Each T row
					' gets a negative L1V7 row for the smaller of the remaining budget and its own
					' L1V7. Example: A = 500 and T rows of 300, 250 and 100 give offsets of 300
					' and 200 and none for 100, so their net L1V7 becomes 0, 50 and 100.
					With objTaxFree
						Do While Not .EOF
							' Rows arrive sorted by person, so a change of IDWRPerson starts a new
							' budget taken from A.
							If iOldPerson <> CInt(.Field("IDWRPerson")) Then dMaxTaxFree = .Field("A")

							' A zero or used-up budget inserts nothing for the person's remaining
							' rows.
							If dMaxTaxFree = 0 Then
							Else
								' A strictly larger budget offsets the whole L1V7 and shrinks. An
								' equal or smaller budget is used in full and set to 0.
								If dMaxTaxFree > CDec(.Field("L1V7")) Then
									dTaxFree = CDec(.Field("L1V7"))
									dMaxTaxFree = dMaxTaxFree - CDec(.Field("L1V7"))
								Else
									dTaxFree = dMaxTaxFree
									dMaxTaxFree = 0
								End If
								' The offset row has a NULL H_Type, so it never feeds a K3 total.
								' An IDWRIncome that reads as 0 is written as NULL, so the row
								' groups with the NULL-income rows.
								mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, IDWRIncome, L1V3, L1V7, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V8, L1V9, L1V10)" & vbNewLine _
									& "VALUES (" & .Field("IDWRPerson") & ", " & If(CInt(.Field("IDWRIncome")) = 0, "NULL", CStr(.Field("IDWRIncome"))) & ", " & .Field("L1V3") & ", " & SAF.ServFunctions.SAFServFunctions.SQLDouble(-dTaxFree) & ", 0, 0, 0, 0, 0, 0, 0, 0)", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
							End If
							' Remembers the person so the next row knows whether to reload the
							' budget.
							iOldPerson = .Field("IDWRPerson")
							.NextRec()
						Loop
					End With
					objTaxFree = Nothing
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, L1V3, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome), 0, 0, 0, 0, 0, 0, SUM(R." & amountField & "), 0, 0" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	left join (select IDWRPerson, IsTaxFreeIncome" & vbNewLine _
						& "			from WRPersonTimeSheet" & vbNewLine _
						& "			where YearNum=" & Year(.Field("DocDate")) & " AND MonthNum=" & Month(.Field("DocDate")) & ") PTS on P.ID=PTS.IDWRPerson" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND PH.Type=N'I' AND P.IsResident=1" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome)")
					' Next come the F holdbacks per person and L1V3, with the account amount in
					' L1V9.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					'F-nerozpisatelne
					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, L1V3, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome), 0, 0, 0, 0, 0, 0, 0, SUM(R.Account" & amountField & "), 0" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	left join (select IDWRPerson, IsTaxFreeIncome" & vbNewLine _
						& "			from WRPersonTimeSheet" & vbNewLine _
						& "			where YearNum=" & Year(.Field("DocDate")) & " AND MonthNum=" & Month(.Field("DocDate")) & ") PTS on P.ID=PTS.IDWRPerson" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND PH.Type=N'F' AND P.IsResident=1" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome)")
					' Next come the K holdbacks per person and L1V3, with the amount in L1V10.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					'L4
					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, L1V3, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome), 0, 0, 0, 0, 0, 0, 0, 0, SUM(R." & amountField & ")" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	left join (select IDWRPerson, IsTaxFreeIncome" & vbNewLine _
						& "			from WRPersonTimeSheet" & vbNewLine _
						& "			where YearNum=" & Year(.Field("DocDate")) & " AND MonthNum=" & Month(.Field("DocDate")) & ") PTS on P.ID=PTS.IDWRPerson" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND PH.Type=N'K' AND P.IsResident=1" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, isnull(PTS.IsTaxFreeIncome,P.IsTaxFreeIncome)", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)

					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
					' Collapses the work table into one WPTaxReturnRow per person, IDWRIncome and
					' L1V3, plus the sort column. Each work row is rounded before summing, which
					' can differ from rounding the total: two rows of 10.40 at precision 0 give
					' 20, while round(20.80) would give 21. Persons without a matching EREmployee
					' are dropped by the inner join.
					mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnRow (IDWPTaxReturn, IDWRPerson, IDWRIncome" & vbNewLine _
						& "	, L1V3, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10)" & vbNewLine _
						& "SELECT " & .Field("ID") & ", T.IDWRPerson, T.IDWRIncome" & vbNewLine _
						& "	, round(T.L1V3,2), SUM(round(T.L1V3_1," & sqlSendedTest & ")), SUM(round(T.L1V3_2," & sqlSendedTest & ")), SUM(round(T.L1V4," & sqlSendedTest & ")), SUM(round(T.L1V5," & sqlSendedTest & ")), SUM(round(T.L1V6," & sqlSendedTest & ")), SUM(round(T.L1V7," & sqlSendedTest & ")), SUM(round(T.L1V8," & sqlSendedTest & ")), SUM(round(T.L1V9," & sqlSendedTest & ")), SUM(round(T.L1V10," & sqlSendedTest & "))" & vbNewLine _
						& "FROM " & tblData & " T INNER JOIN WRPerson P ON P.ID=T.IDWRPerson" & vbNewLine _
						& "	INNER JOIN EREmployee E ON E.ID=P.IDEREmployee" & vbNewLine _
						& "GROUP BY T.IDWRPerson, T.IDWRIncome, T.L1V3" & sFldComplete & vbNewLine & sOrder, SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)

					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
					' The section 1 table is dropped so the same name can be recreated with the
					' section 2 columns; errors here are ignored.
					On Error Resume Next
					If Trim(tblData) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tblData & "', N'U') IS NOT NULL DROP TABLE " & tblData, SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
					On Error GoTo exit1

					'necham new
					mSAFConnect.ExecuteSQL("CREATE TABLE " & tblData & " (IDWRPerson int, IDWROECD int, L2V7 money, L2V8 money, L2V9 money, L2V10 money, L2V11 int, L2V13 money, L2V14 money, L2V14F money)", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
					' Next comes section 2 for non-residents, with one work row per person,
					' IDWROECD and T tax rate.
					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)

					' txtStr1 is a derived table of non-resident T holdbacks per person, IDWROECD
					' and TaxPercent, with summed account amount and amount. It is joined into the
					' insert below, and condition applies to it as well.
					txtStr1 = "SELECT R.IDWRPerson, R.IDWROECD, SUM(R.Account" & amountField & ") AS AccountAmount, SUM(R." & amountField & ") AS Amount, PH.TaxPercent" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & vbNewLine _
						& "	AND PH.Type=N'T' AND NOT (P.IsResident=1)" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, R.IDWROECD, PH.TaxPercent"
					mSAFConnect.ExecuteSQL("INSERT INTO " & tblData & " (IDWRPerson, IDWROECD, L2V7, L2V8, L2V9, L2V10, L2V11, L2V13, L2V14, L2V14F)" & vbNewLine _
						& "SELECT R.IDWRPerson, R.IDWROECD" & vbNewLine _
						& "	, SUM(case when PH.Type=N'O' then R." & amountField & " else 0 end)" & vbNewLine _
						& "	, SUM(case when PH.Type=N'O' then R.Account" & amountField & " else 0 end)" & vbNewLine _
						& "	, isnull(MAX(round(TMX.AccountAmount," & sqlSendedTest & ")),0)" & vbNewLine _
						& "	, isnull(MAX(round(TMX.Amount," & sqlSendedTest & ")),0)" & vbNewLine _
						& "	, isnull(TMX.TaxPercent,0)" & vbNewLine _
						& "	, SUM(case when PH.Type=N'I' then R." & amountField & " else 0 end)" & vbNewLine _
						& "	, SUM(case when PH.Type=N'I' then R.Account" & amountField & " else 0 end)" & vbNewLine _
						& "	, SUM(case when PH.Type=N'F' then R.Account" & amountField & " else 0 end)" & vbNewLine _
						& "FROM WDocumentRow R inner join WDPayout A on R.IDWDocument=A.ID" & vbNewLine _
						& "	inner join WRPerson P on R.IDWRPerson=P.ID" & vbNewLine _
						& "	inner join WRPayHoldback PH on R.IDWRPayHoldback=PH.ID" & vbNewLine _
						& "	left join (" & txtStr1 & " ) TMX on R.IDWRPerson=TMX.IDWRPerson and R.IDWROECD=TMX.IDWROECD" & vbNewLine _
						& "WHERE Year(A.DocDate)=" & Year(.Field("DocDate")) & " AND month(A.DocDate)=" & Month(.Field("DocDate")) & "" & vbNewLine _
						& "	AND PH.Type in ('O','I','T','F') AND NOT (P.IsResident=1)" & condition & vbNewLine _
						& "GROUP BY R.IDWRPerson, R.IDWROECD, isnull(TMX.TaxPercent,0)", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)

					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
					mSAFConnect.ExecuteSQL("UPDATE TR SET L2V7=0, L2V8=0, L2V13=0, L2V14=0, L2V14F=0" & vbNewLine _
									& " from " & tblData & " TR WHERE not exists (" & vbNewLine _
									& "		SELECT T2.*" & vbNewLine _
									& "		FROM (SELECT MIN(L2V11) as TaxPercent, IDWRPerson, IDWROECD" & vbNewLine _
									& "				FROM " & tblData & vbNewLine _
									& "				GROUP BY IDWRPerson, IDWROECD) T2" & vbNewLine _
									& "		WHERE TR.L2V11=T2.TaxPercent AND TR.IDWRPerson=T2.IDWRPerson AND TR.IDWROECD=T2.IDWROECD)", SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)

					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
					' Writes the section 2 rows, rounding each value to the chosen precision
					' before summing. The L2V14 column of WPTaxReturnRow receives the summed
					' L2V14F (F account amounts); the work table's own L2V14 is not copied.
					mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnRow (IDWPTaxReturn, IDWRPerson, IDWROECD" & vbNewLine _
						& "	, L2V7, L2V8, L2V9, L2V10, L2V11, L2V13, L2V14)" & vbNewLine _
						& "SELECT " & .Field("ID") & ", T.IDWRPerson, T.IDWROECD" & vbNewLine _
						& "	, SUM(round(T.L2V7," & sqlSendedTest & ")), SUM(round(T.L2V8," & sqlSendedTest & ")), SUM(round(T.L2V9," & sqlSendedTest & ")), SUM(round(T.L2V10," & sqlSendedTest & ")), round(T.L2V11," & sqlSendedTest & "), SUM(round(T.L2V13," & sqlSendedTest & ")), SUM(round(T.L2V14F," & sqlSendedTest & "))" & vbNewLine _
						& "FROM " & tblData & " T INNER JOIN WRPerson P ON P.ID=T.IDWRPerson" & vbNewLine _
						& "	INNER JOIN EREmployee E ON E.ID=P.IDEREmployee" & vbNewLine _
						& "GROUP BY T.IDWRPerson, T.IDWROECD, T.L2V11" & sFldComplete & vbNewLine & sOrder, SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)

					If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
					' ReturnID is stored in pParams before the CountTaxReturnExtras variants
					' below, which receive the same pParams.
					SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ReturnID") = .Field("ID")
				End With

				' The record's year selects the variant: 2011 and later use _11, 2009 and 2010 use
				' _09, and earlier years use the base one. For example, a 2010 DocDate runs
				' CountTaxReturnExtras_09.
				Select Case Year(objTaxReturn.Field("DocDate"))
					Case Is > 2010
						CountTaxReturnExtras_11(pParams)
					Case Is > 2008
						CountTaxReturnExtras_09(pParams)
					Case Else
						CountTaxReturnExtras(pParams)
				End Select

				If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
				If Not callBack Is Nothing Then callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
				' Sets L1Data and L2Data to 1 when any stored row of this return has a non-zero
				' value in the listed section columns. L3Data instead checks WPTaxReturnL3 for the
				' record's year and month, not the return ID.
				mSAFConnect.ExecuteSQL("UPDATE P " & vbNewLine _
					& "SET L1Data=case when EXISTS(SELECT * FROM WPTaxReturnRow X WHERE P.ID=X.IDWPTaxReturn AND (X.L1V3_1<>0 OR X.L1V3_2<>0 OR X.L1V4<>0 OR X.L1V5<>0 OR X.L1V6<>0 OR X.L1V7<>0 OR X.L1V8<>0 OR X.L1V9<>0 OR X.L1V10<>0)) then 1 else 0 end" & vbNewLine _
					& "	, L2Data=case when EXISTS(SELECT * FROM WPTaxReturnRow X WHERE P.ID=X.IDWPTaxReturn AND (X.L2V7<>0 OR X.L2V8<>0 OR X.L2V9<>0 OR X.L2V10<>0 OR X.L2V11<>0 OR X.L2V13<>0)) then 1 else 0 end" & vbNewLine _
					& "	, L3Data=case when EXISTS(SELECT * FROM WPTaxReturnL3 X WHERE YearNum=YEAR(P.DocDate) AND MonthNum=MONTH(P.DocDate) AND (X.V7<>0 OR X.V8<>0 OR X.V9<>0)) then 1 else 0 end" & vbNewLine _
					& " from WPTaxReturn P " & vbNewLine _
					& "WHERE P.ID=" & objTaxReturn.Field("ID"), SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)

				' L4Data to L7Data are read from the extras table filled by the variant above.
				' That table is WPTaxRetExtras2_09 from 2009 on and WPTaxReturnExtras2 before,
				' where L8Data is also set. The year thresholds match the dispatch above.
				Select Case Year(objTaxReturn.Field("DocDate"))
					Case Is > 2010
						' With the user option L7T1Sended set, the L7 flag ignores L7KT, L7KK1,
						' L7KF1 and L7KD1; otherwise those columns also count.
						If mSAFConnect.GetUserOption(0, "Wages", "L7T1Sended", 0, False) Then
							mSAFConnect.ExecuteSQL("UPDATE P " & vbNewLine _
								& "SET L4Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L4R6<>0 OR X.L4R7<>0 OR X.L4R8<>0 OR X.L4R18<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L5Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L5R2<>0 OR X.L5R3<>0 OR X.L5R4<>0 OR X.L5R5<>0 OR X.L5R7<>0 OR X.L5R8<>0 OR X.L5R10<>0 OR X.L5R13<>0 OR X.L5R14<>0 OR X.L5R16<>0 OR X.L5R18<>0 OR X.L5R19<>0 OR X.L5R24<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L6Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L6T1V10<>0 OR X.L6R4<>0 OR X.L6R5_3<>0 OR X.L6R7<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L7Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L7T1R8<>0 OR X.L7T2V10<>0 OR X.L7R2<>0 OR X.L7R3<>0 OR X.L7R5<>0 OR X.L7R6<>0 OR X.L7R7_1<>0 OR X.L7R8<>0 OR X.L7R14<>0 OR X.L7R15<>0)) then 1 else 0 end" & vbNewLine _
								& " from WPTaxReturn P " & vbNewLine _
								& "WHERE P.ID=" & objTaxReturn.Field("ID"), SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
						Else
							mSAFConnect.ExecuteSQL("UPDATE P " & vbNewLine _
								& "SET L4Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L4R6<>0 OR X.L4R7<>0 OR X.L4R8<>0 OR X.L4R18<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L5Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L5R2<>0 OR X.L5R3<>0 OR X.L5R4<>0 OR X.L5R5<>0 OR X.L5R7<>0 OR X.L5R8<>0 OR X.L5R10<>0 OR X.L5R13<>0 OR X.L5R14<>0 OR X.L5R16<>0 OR X.L5R18<>0 OR X.L5R19<>0 OR X.L5R24<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L6Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L6T1V10<>0 OR X.L6R4<>0 OR X.L6R5_3<>0 OR X.L6R7<>0)) then 1 else 0 end " _
								& "	, L7Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L7KT<>0 OR X.L7KK1<>0 OR X.L7KF1<>0 OR X.L7KD1<>0 OR X.L7T1R8<>0 OR X.L7T2V10<>0 OR X.L7R2<>0 OR X.L7R3<>0 OR X.L7R5<>0 OR X.L7R6<>0 OR X.L7R7_1<>0 OR X.L7R8<>0 OR X.L7R14<>0 OR X.L7R15<>0)) then 1 else 0 end" & vbNewLine _
								& " from WPTaxReturn P " & vbNewLine _
								& "WHERE P.ID=" & objTaxReturn.Field("ID"), SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
						End If
					Case Is > 2008
						' For 2009 and 2010 with L7T1Sended set, L7T1T, L7T1K1, L7T1F1 and L7T1D1
						' do not count toward L7Data. The L6 and L7 columns checked here differ
						' from the 2011 set.
						If mSAFConnect.GetUserOption(0, "Wages", "L7T1Sended", 0, False) Then
							mSAFConnect.ExecuteSQL("UPDATE P " & vbNewLine _
								& "SET L4Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L4R6<>0 OR X.L4R7<>0 OR X.L4R8<>0 OR X.L4R18<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L5Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L5R2<>0 OR X.L5R3<>0 OR X.L5R4<>0 OR X.L5R5<>0 OR X.L5R7<>0 OR X.L5R8<>0 OR X.L5R10<>0 OR X.L5R13<>0 OR X.L5R14<>0 OR X.L5R16<>0 OR X.L5R18<>0 OR X.L5R19<>0 OR X.L5R24<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L6Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L6T4V6<>0 OR X.L6T5V10<>0 OR X.L6T6V9<>0 OR X.L6T6_1V10<>0 OR X.L6T7V1<>0 OR X.L6T7V2<>0 OR X.L6T7V3<>0 OR X.L6T7V4<>0 OR X.L6T7V5<>0 OR X.L6R1_4<>0 OR X.L6R2_3<>0 OR X.L6R3_3<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L7Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L7T2V10<>0 OR X.L7T2AV11<>0 OR X.L7T4V6<>0 OR X.L7T3V9<>0 OR X.L7R2<>0 OR X.L7R3<>0 OR X.L7R5<>0 OR X.L7R6<>0 OR X.L7R8<>0 OR X.L7R14<>0 OR X.L7R15<>0 OR X.L7T5R8<>0 OR X.L7T5R9<>0)) then 1 else 0 end" & vbNewLine _
								& " from WPTaxReturn P " & vbNewLine _
								& "WHERE P.ID=" & objTaxReturn.Field("ID"), SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
						Else
							mSAFConnect.ExecuteSQL("UPDATE P " & vbNewLine _
								& "SET L4Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L4R6<>0 OR X.L4R7<>0 OR X.L4R8<>0 OR X.L4R18<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L5Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L5R2<>0 OR X.L5R3<>0 OR X.L5R4<>0 OR X.L5R5<>0 OR X.L5R7<>0 OR X.L5R8<>0 OR X.L5R10<>0 OR X.L5R13<>0 OR X.L5R14<>0 OR X.L5R16<>0 OR X.L5R18<>0 OR X.L5R19<>0 OR X.L5R24<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L6Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L6T4V6<>0 OR X.L6T5V10<>0 OR X.L6T6V9<>0 OR X.L6T6_1V10<>0 OR X.L6T7V1<>0 OR X.L6T7V2<>0 OR X.L6T7V3<>0 OR X.L6T7V4<>0 OR X.L6T7V5<>0 OR X.L6R1_4<>0 OR X.L6R2_3<>0 OR X.L6R3_3<>0)) then 1 else 0 end" & vbNewLine _
								& "	, L7Data=case when EXISTS(SELECT * FROM WPTaxRetExtras2_09 X WHERE P.ID=X.IDWPTaxReturn AND (X.L7T1T<>0 OR X.L7T1K1<>0 OR X.L7T1F1<>0 OR X.L7T1D1<>0 OR X.L7T2V10<>0 OR X.L7T2AV11<>0 OR X.L7T4V6<>0 OR X.L7T3V9<>0 OR X.L7R2<>0 OR X.L7R3<>0 OR X.L7R5<>0 OR X.L7R6<>0 OR X.L7R8<>0 OR X.L7R14<>0 OR X.L7R15<>0 OR X.L7T5R8<>0 OR X.L7T5R9<>0)) then 1 else 0 end" & vbNewLine _
								& " from WPTaxReturn P " & vbNewLine _
								& "WHERE P.ID=" & objTaxReturn.Field("ID"), SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
						End If
					Case Else
						mSAFConnect.ExecuteSQL("UPDATE P " & vbNewLine _
							& "SET L4Data=case when EXISTS(SELECT * FROM WPTaxReturnExtras2 X WHERE P.ID=X.IDWPTaxReturn AND (X.L4R6<>0 OR X.L4R7<>0 OR X.L4R8<>0 OR X.L4R17<>0 OR X.L4R18<>0)) then 1 else 0 end" & vbNewLine _
							& "	, L5Data=case when EXISTS(SELECT * FROM WPTaxReturnExtras2 X WHERE P.ID=X.IDWPTaxReturn AND (X.L5R2<>0 OR X.L5R3<>0 OR X.L5R4<>0 OR X.L5R5<>0 OR X.L5R7<>0 OR X.L5R8<>0 OR X.L5R10<>0 OR X.L5R13<>0 OR X.L5R14<>0 OR X.L5R16<>0 OR X.L5R18<>0 OR X.L5R19<>0 OR X.L5R24<>0)) then 1 else 0 end" & vbNewLine _
							& "	, L6Data=case when EXISTS(SELECT * FROM WPTaxReturnExtras2 X WHERE P.ID=X.IDWPTaxReturn AND (X.L6T4V6<>0 OR X.L6T5V10<>0 OR X.L6T6V9<>0 OR X.L6T6_1V9<>0 OR X.L6T6_2V11<>0 OR X.L6T7V1<>0 OR X.L6T7V2<>0 OR X.L6T7V3<>0 OR X.L6T7V4<>0 OR X.L6T7V5<>0 OR X.L6R1_4<>0 OR X.L6R2_3<>0 OR X.L6R3_3<>0)) then 1 else 0 end" & vbNewLine _
							& "	, L7Data=case when EXISTS(SELECT * FROM WPTaxReturnExtras2 X WHERE P.ID=X.IDWPTaxReturn AND (X.L7T1T<>0 OR X.L7T1K1<>0 OR X.L7T1F1<>0 OR X.L7T1D1<>0 OR X.L7T2V9<>0 OR X.L7T2AV11<>0 OR X.L7T4V6<>0 OR X.L7T3V9<>0 OR X.L7R2<>0 OR X.L7R3<>0 OR X.L7R5<>0 OR X.L7R6<>0 OR X.L7R8<>0 OR X.L7R14<>0 OR X.L7R15<>0)) then 1 else 0 end" & vbNewLine _
							& "	, L8Data=case when EXISTS(SELECT * FROM WPTaxReturnExtras2 X WHERE P.ID=X.IDWPTaxReturn AND (X.L8T1V11<>0 OR X.L8R3<>0 OR X.L8R4<>0)) then 1 else 0 end" & vbNewLine _
							& " from WPTaxReturn P " & vbNewLine _
							& "WHERE P.ID=" & objTaxReturn.Field("ID"), SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
				End Select

				' Reports WPTaxReturnRow through the ConnectChanged attribute after all writes. ok
				' is set only after this step, so any earlier error still triggers the message.
				mSAFConnect.Attributes(SAF.SAFTypeLibNET.ISAFConnectAttributeEnum.ConnectChanged) = "WPTaxReturnRow"
				ok = True
			' Without any ID parameter nothing is computed and ok stays False, so exit1 shows the
			' error message.
			Case Else
				'ImPort vseobecneho vypoctu
		End Select

' Reached on success as well as from every error jump.
exit1:
		' Errors are ignored from here on. The DROP removes whichever section table currently
		' exists under tblData.
		On Error Resume Next
		If Trim(tblData) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tblData & "', N'U') IS NOT NULL DROP TABLE " & tblData, SAF.SAFTypeLibNET.SQLExecuteEnum.SAFSQLCommandExecute)
		objTaxReturn = Nothing
		If Not callBack Is Nothing Then
			callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNPopValue, "", vbNullString)
			' Only a failed run shows a message; its text comes from Translate.
			If Not ok Then callBack.MsgBox(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, Me.mSAFConnect.Parent.Translate("Mes_ReportError", SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLngWPF, SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLngAccount), SAF.SAFTypeLibNET.SAFMsgBoxStyle.SAFicnVBExclamation, "", "", 0)
			callBack.Notify(SAF.SAFTypeLibNET.enuSAFNotifies.SAFNotifyGlobalChange, SAF.SAFTypeLibNET.enuSAFNotifies.SAFNResetValue, "", vbNullString)
		End If
	End Function

	''' <summary>
	''' Normalises a comma-separated list of integer IDs for use inside SQL IN (...) or after =.
	''' Each item is trimmed of spaces, parsed as a Long with an optional sign in the invariant
	''' culture, and written back in canonical form, so " 7, +8,-3" becomes "7,8,-3". Any empty or
	''' non-numeric item throws ArgumentException, so "" and "1,,2" both fail; in MakeReport this
	''' lands at exit1.
	''' </summary>
	Private Function IdList(ByVal value As String) As String
		Dim ids As New System.Collections.Generic.List(Of String)
		For Each item As String In value.Split(","c)
			Dim id As Long
			If Not Long.TryParse(Trim(item), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, id) Then
				Throw New ArgumentException("Invalid ID list.")
			End If
			ids.Add(id.ToString(System.Globalization.CultureInfo.InvariantCulture))
		Next
		' Split always yields at least one item, so a returned list is never empty and contains no
		' spaces.
		Return String.Join(",", ids)
	End Function

#End Region

End Class
