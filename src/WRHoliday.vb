Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Wraps an inner ISAFObject (mData) and forwards most interface members to it. It adds its own
''' column layout, validation, save rules and two named operations, WorkdayCount and CreateNewYear,
''' which callers reach through Execute. Option Compare Text makes string comparisons, InStr
''' defaults and Select Case matching case-insensitive.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True), ComDefaultInterface(GetType(ISAFObject)), ProgId("WRHoliday_NET.WRHoliday")> Public Class WRHoliday
	Implements ISAFObject
	
	''' <summary>
	''' Set through the SAFConnect property, whose setter also creates mData, so it must be assigned
	''' before any other member is used.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that does the real data work. It is created once, on the first SAFConnect
	''' assignment, with this wrapper as its Parent.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Last error text, filled by IsValid and Update and returned by
	''' Attributes(SAFAttr_ErrorDescription) instead of the inner object's own value.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' The checks run in order. An invalid inner object copies its error text. At EOF there is no
	''' current record, so the result is True. Otherwise Code must be neither null nor empty, and
	''' the message is the translated field name followed by the translated "Err_MustHaveAValue"
	''' text.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			If Not mData.isValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFAttr_ErrorDescription)
				Return False
			End If
			If mData.EOF Then Return True
			If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
				mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguage_Default, SAFLanguageEnum.SAFLanguage_User) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguage_Default, SAFLanguageEnum.SAFLanguage_User)
				Return False
			End If
			'''Žadná speciální kontrola prozatím neprobíhá
			Return True
		End Get
	End Property

	''' <summary>
	''' Reads BeginDate, EndDate, Calendar, CountPersonWorkTime, IDWRPerson and Filter from Params,
	''' and writes WorkDays, FreeDays, HoliDays and HourCount back into the same Params. The
	''' function's own return value is only ever set to -1, so callers read the results from Params.
	''' </summary>
	Public Function WorkdayCount(ByRef Params As ISAFParams)
		'params:
		'begindate, enddate - obdobi (vstup)
		'return:
		'workdays - pocet workdays bez svatku (navratova hodnota)
		'freedays - pocet sobot, nedel (navratova hodnota)
		'holidays - pocet svatku (workdays - bez hodnoceni na workdays nebo freedays) (navratova hodnota)
		Dim d As Integer
		Dim WorkDays As Integer
		Dim FreeDays As Integer
		Dim BeginDate As Date
		Dim EndDate As Date
		Dim Calendar As Boolean
		Dim BeginDate2 As Date
		Dim ParamBeginDate, ParamEndDate As Date
		' Indexed directly by OLE Automation day serial. -1 means the day has no WRHoliday record;
		' any other value is that record's HourCount.
		Dim HoliArray() As Integer
		Dim HoliDays As Integer
		Dim RecPerson As ISAFObject
		Dim HourCount As Integer
		Dim WorkPattern As String
		
		WorkdayCount = -1
		
		'datum od do
		BeginDate = CDate(SAFServFunctions.ParamsValue(Params, "BeginDate"))
		EndDate = CDate(SAFServFunctions.ParamsValue(Params, "EndDate"))
		Calendar = CBool(SAFServFunctions.ParamsValue(Params, "Calendar"))
		' #12/30/1899# is day serial 0. A BeginDate equal to it ends the method before any output
		' is written.
		If BeginDate = #12/30/1899# Then
			'pokud neni zadano datum, pak nic!!!
			Exit Function
		End If
		' One month after BeginDate minus one day: 1 March gives 31 March, and 15 March gives 14
		' April.
		If EndDate = #12/30/1899# Then
			'pokud neni zadano datum, nastav konec mesice
			EndDate = Date.FromOADate(DateAdd(DateInterval.Month, 1, BeginDate).ToOADate - 1)
		End If
		
		'datum od
		BeginDate2 = BeginDate
		WorkDays = 0
		FreeDays = 0
		HoliDays = 0
		HourCount = 0
		' Person mode: the totals are summed over the person's employment periods by calling this
		' method again once per period.
		If CBool(SAFServFunctions.ParamsValue(Params, "CountPersonWorkTime")) Then
			'pokud chci spoctit pracovni dobu pro konkretniho pracovnika, pak prochazim zaznam po zaznamu
			If CInt(SAFServFunctions.ParamsValue(Params, "IDWRPerson")) > 0 Then
				'pokud je urcen konkretni pracovnik
				WorkDays = 0
				FreeDays = 0
				HoliDays = 0
				HourCount = 0
				' The ID passes through CInt before it goes into the SQL. The optional Filter is
				' added as an extra AND condition.
				RecPerson = mSAFConnect.Parent.InitObject("SELECT WorkBeginDate AS BeginDate, WorkEndDate AS EndDate FROM WRPerson WHERE ID = " & CStr(CInt(SAFServFunctions.ParamsValue(Params, "IDWRPerson"))) & If(Len(SAFServFunctions.ParamsValue(Params, "Filter")) > 0, " AND (" & CStr(SAFServFunctions.ParamsValue(Params, "Filter")) & ")", "") & " ORDER BY WorkBeginDate, WorkEndDate DESC", "", "", "", SAFRecordSetType.SAFRecordSet_SQL)
				If Not RecPerson.EOF Then
					' Switched off so the nested calls skip this branch and do the plain day
					' count. It is set back to True afterwards, and the caller's dates are
					' restored from ParamBeginDate and ParamEndDate.
					SAFServFunctions.ParamsValue(Params, "CountPersonWorkTime") = False
					ParamBeginDate = CDate(SAFServFunctions.ParamsValue(Params, "BeginDate"))
					ParamEndDate = CDate(SAFServFunctions.ParamsValue(Params, "EndDate"))
					With RecPerson
						Do While Not .EOF
							' Clips the period to the request. The start becomes the later of
							' BeginDate and the period start; for a request of 1–31 March and a
							' period from 10 March, the nested call starts on 10 March.
							SAFServFunctions.ParamsValue(Params, "BeginDate") = If(BeginDate < CDate(.Field("BeginDate")), CDate(.Field("BeginDate")), BeginDate)
							' The period end is used only when it is earlier than EndDate and its
							' year is after 1900. A blank end therefore counts as open and keeps
							' the requested EndDate. A period wholly outside the range gives
							' BeginDate after EndDate, and its nested count adds 0.
							SAFServFunctions.ParamsValue(Params, "EndDate") = If(EndDate > CDate(.Field("EndDate")) And Year(CDate(.Field("EndDate"))) > 1900, CDate(.Field("EndDate")), EndDate)
							' The nested call leaves its four results in Params, and they are read
							' back and added to the running totals.
							Call WorkdayCount(Params)
							WorkDays = WorkDays + CInt(SAFServFunctions.ParamsValue(Params, "WorkDays"))
							FreeDays = FreeDays + CInt(SAFServFunctions.ParamsValue(Params, "FreeDays"))
							HoliDays = HoliDays + CInt(SAFServFunctions.ParamsValue(Params, "HoliDays"))
							HourCount = HourCount + CInt(SAFServFunctions.ParamsValue(Params, "HourCount"))
							.NextRec()
						Loop
					End With
					RecPerson.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
					RecPerson = Nothing
					SAFServFunctions.ParamsValue(Params, "WorkDays") = WorkDays
					SAFServFunctions.ParamsValue(Params, "FreeDays") = FreeDays
					SAFServFunctions.ParamsValue(Params, "HoliDays") = HoliDays
					SAFServFunctions.ParamsValue(Params, "HourCount") = HourCount
					SAFServFunctions.ParamsValue(Params, "CountPersonWorkTime") = True
					SAFServFunctions.ParamsValue(Params, "BeginDate") = ParamBeginDate
					SAFServFunctions.ParamsValue(Params, "EndDate") = ParamEndDate
					Exit Function
				End If
				' No period row matched. The second query only checks whether the person exists:
				' if so, zeros are written and the method ends. If not, the general count below
				' runs with the default work pattern.
				RecPerson.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
				RecPerson = mSAFConnect.Parent.InitObject("SELECT ID FROM WRPerson WHERE ID = " & CStr(CInt(SAFServFunctions.ParamsValue(Params, "IDWRPerson"))), "", "", "", SAFRecordSetType.SAFRecordSet_SQL)
				If Not RecPerson.EOF Then
					RecPerson.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
					RecPerson = Nothing
					SAFServFunctions.ParamsValue(Params, "WorkDays") = WorkDays
					SAFServFunctions.ParamsValue(Params, "FreeDays") = FreeDays
					SAFServFunctions.ParamsValue(Params, "HoliDays") = HoliDays
					SAFServFunctions.ParamsValue(Params, "HourCount") = HourCount
					SAFServFunctions.ParamsValue(Params, "CountPersonWorkTime") = True
					Exit Function
				End If
				RecPerson.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
			End If
		End If
		
		'pokud je parametr kalendar True, pak pro dany mesic vygeneruji workdays (ruzne od 0)
		'a freedays (sob, ned)
		If Calendar Then
			' Every digit from 1 to 7 is present, so every weekday counts as a working day.
			WorkPattern = "1234567"
		Else
			WorkPattern = ""
			' Pattern priority: the person's non-empty WorkDays column, then the user option
			' Wages/WorkDays, then "12345". The digits are matched against Weekday(..., vbMonday),
			' where 1 is Monday and 7 is Sunday.
			If CInt(SAFServFunctions.ParamsValue(Params, "IDWRPerson")) > 0 Then
				RecPerson = mSAFConnect.Parent.InitObject("SELECT * FROM WRPerson WHERE ID=" & CStr(CInt(SAFServFunctions.ParamsValue(Params, "IDWRPerson"))) & " And WorkDays<>''", "", "", "", SAFRecordSetType.SAFRecordSet_SQL)
				If Not RecPerson.EOF Then WorkPattern = CStr(RecPerson.Field("WorkDays"))
				RecPerson.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
				RecPerson = Nothing
			End If
			If WorkPattern = "" Then WorkPattern = CStr(mSAFConnect.GetUserOption(0, "Wages", "WorkDays", "", False))
			If WorkPattern = "" Then WorkPattern = "12345"
		End If
		'naplneni HoliArray
		ReDim HoliArray(CInt(EndDate.ToOADate + 1))
		For d = CInt(BeginDate.ToOADate) To CInt(EndDate.ToOADate + 1)
			HoliArray(d) = -1
		Next d
		'naplneni HoliArray
		RecPerson = mSAFConnect.Parent.InitObject("SELECT BeginDate, HourCount FROM WRHoliday WHERE BeginDate BETWEEN " & SAFServFunctions.SQLDate(BeginDate) & " AND " & SAFServFunctions.SQLDate(Date.FromOADate(EndDate.ToOADate + 1)), "", "", "", SAFRecordSetType.SAFRecordSet_Dynamic)
		With RecPerson
			Do While Not .EOF
				HoliArray(CInt(CDate(.Field("BeginDate")).ToOADate)) = CInt(.Field("HourCount"))
				.NextRec()
			Loop
		End With
		RecPerson.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
		RecPerson = Nothing
		'vygenerovani WorkDays, FreeDays, HoliDays
		For d = CInt(BeginDate.ToOADate) To CInt(EndDate.ToOADate)
			If HoliArray(d) <> -1 Then
				'je-li to svatek
				If Calendar Or InStr(1, WorkPattern, Weekday(Date.FromOADate(d), vbMonday), CompareMethod.Text) > 0 Then
					HoliDays = HoliDays + 1
				End If
				If Calendar Then
					WorkDays = WorkDays + 1
				End If
			Else
				If InStr(1, WorkPattern, Weekday(Date.FromOADate(d), vbMonday), CompareMethod.Text) > 0 Then
					'nejedna se o svatek
					WorkDays = WorkDays + 1
					If HoliArray(d + 1) <> -1 Then HourCount = HourCount + HoliArray(d + 1)
				End If
			End If
			If InStr(1, WorkPattern, Weekday(Date.FromOADate(d), vbMonday), CompareMethod.Text) = 0 Then
				FreeDays = FreeDays + 1
			End If
		Next d
		SAFServFunctions.ParamsValue(Params, "WorkDays") = WorkDays
		SAFServFunctions.ParamsValue(Params, "FreeDays") = FreeDays
		SAFServFunctions.ParamsValue(Params, "HoliDays") = HoliDays
		SAFServFunctions.ParamsValue(Params, "HourCount") = HourCount
		
	End Function
	
	''' <summary>
	''' Copies the holidays of the year holding the WRHoliday record named by pParams "ID"
	''' (attribute "1") into a target year. The target defaults to that year + 1, or is asked for in
	''' input box 1001. After the copy, the Easter and Pentecost records in the target year are
	''' moved to their computed dates. On success it sets ReturnID to the source ID and RefreshAll
	''' to True. The function's return value is never assigned, so results reach the caller only
	''' through pParams.
	''' </summary>
	Public Function CreateNewYear(ByRef pParams As ISAFParams)
		Dim lngActYear As Integer
		Dim lngYear As Integer
		Dim DialogParams As ISAFParams
		Dim RecGlobal As ISAFObject
		Dim pEasterFriday As Date
		Dim objCallBack As ISAFCallback
		
		' Runtime errors and the input checks below all jump to ErrorHandler, which is also where
		' the successful path ends.
		On Error GoTo ErrorHandler
		lngActYear = SAFServFunctions.ParamsValue(pParams, "ID", "1")
		If lngActYear = 0 Then
			'neni zadano aktualni rocni obdobi
			GoTo ErrorHandler
		End If
		
		' The callback is optional; without it there is no dialog and no duplicate-year message.
		If pParams.Exists("CallBack") Then
			objCallBack = SAFServFunctions.ParamsValue(pParams, "CallBack")
		End If
		
		RecGlobal = mSAFConnect.Parent.InitObject("SELECT BeginDate FROM WRHoliday WHERE ID=" & CStr(lngActYear), "", "", "", SAFRecordSetType.SAFRecordSet_SQL)
		If RecGlobal.EOF Then
			'aktualni rocni obdobi bylo zadano spatne
			GoTo ErrorHandler
		End If
		
		DialogParams = mSAFConnect.Parent.newISAFParams()
		lngYear = Year(RecGlobal.Field("BeginDate")) + 1
		' The dialog appears only with a callback and NoUI not set. Cancelling or entering a
		' non-numeric year leaves without inserting anything.
		If objCallBack IsNot Nothing And Not CBool(SAFServFunctions.ParamsValue(pParams, "NoUI")) Then
			SAFServFunctions.ParamsValue(DialogParams, "YearNum") = Year(RecGlobal.Field("BeginDate")) + 1
			SAFServFunctions.ParamsValue(DialogParams, "YearNum", "DefaultValue") = Year(RecGlobal.Field("BeginDate")) + 1
			If objCallBack.InputBox(1001, DialogParams, SAFMsgBoxStyle.SAFMsgBox_OKCancel, "") Then
				If IsNumeric(SAFServFunctions.ParamsValue(DialogParams, "YearNum")) Then
					lngYear = SAFServFunctions.ParamsValue(DialogParams, "YearNum")
				Else
					GoTo ErrorHandler
				End If
			Else
				GoTo ErrorHandler
			End If
		End If
		
		'zalozeni noveho roku
		Call mSAFConnect.ExecuteSQL("INSERT INTO WRHoliday (Code, DXCode, Name, BeginDate, HourCount)" & vbNewLine & "SELECT '" & CStr(lngYear) & "' + case when ISNUMERIC(LEFT(H.Code,4))<>0 then RIGHT(H.Code,LEN(H.Code)-4) else H.Code end" & vbNewLine & "	, '" & CStr(lngYear) & "' + case when ISNUMERIC(LEFT(H.Code,4))<>0 then RIGHT(H.Code,LEN(H.Code)-4) else H.Code end" & vbNewLine & "	, H.Name, Dateadd(day, day(h.begindate)-1, dateadd(month, month(h.begindate)-1, dateadd(year, " & CStr(lngYear) & "-1900,0))), H.HourCount" & vbNewLine & "FROM WRHoliday H" & vbNewLine & "WHERE Year(H.BeginDate)=" & Year(RecGlobal.Field("BeginDate")) & vbNewLine & "	and not exists (select * from WRHoliday X where X.BeginDate=Dateadd(day, day(h.begindate)-1, dateadd(month, month(h.begindate)-1, dateadd(year, " & CStr(lngYear) & "-1900,0))))" & vbNewLine & "	and not exists (select * from WRHoliday X where X.BeginDate BETWEEN " & SAFServFunctions.SQLDate(DateSerial(lngYear, 3, 20)) & " AND " & SAFServFunctions.SQLDate(DateSerial(lngYear, 4, 25)) & vbNewLine & "	and H.BeginDate BETWEEN " & SAFServFunctions.SQLDate(DateSerial(lngYear - 1, 3, 20)) & " AND " & SAFServFunctions.SQLDate(DateSerial(lngYear - 1, 4, 25)) & ")", SQLExecuteEnum.SQLCommand_NoSAFTriggers)
		
		'nastaveni velikonoc
		pEasterFriday = Date.FromOADate(EasterSunday(CShort(lngYear)).ToOADate - 2)
		' The INSERT just run copies each source-year holiday to the same day and month in the
		' target year, built as 1 January of the target year plus (month - 1) months plus (day -
		' 1) days. A source 29 February therefore lands on 1 March in a non-leap year. Code and
		' DXCode get the target year in front, replacing the first four characters when those are
		' numeric: "2023XMAS" becomes "2024XMAS", and "XMAS" becomes "2024XMAS". Dates already
		' present in the target year are skipped, and so are all source holidays from 20 March to
		' 25 April if the target year already has any holiday in that window.
		RecGlobal.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
		RecGlobal = Nothing
		' Easter Sunday falls between 22 March and 25 April, so Good Friday lies within 20
		' March–25 April. Only when exactly two records fall in that window is the first given the
		' Friday two days before Easter Sunday and the next the date two days after that. With any
		' other count, the copied dates stay unchanged.
		RecGlobal = mSAFConnect.Parent.InitObject("WRHoliday", "BeginDate", "BeginDate BETWEEN " & SAFServFunctions.SQLDate(DateSerial(lngYear, 3, 20)) & " AND " & SAFServFunctions.SQLDate(DateSerial(lngYear, 4, 25)), "", SAFRecordSetType.SAFRecordSet_Updateable)
		If RecGlobal.Count = 2 Then
			'zakladni svatky
			Do While Not RecGlobal.EOF
				RecGlobal.Field("BeginDate") = pEasterFriday
				RecGlobal.Update()
				pEasterFriday = pEasterFriday.FromOADate(pEasterFriday.ToOADate + 2)
				RecGlobal.NextRec()
			Loop
		Else
		End If
		RecGlobal.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
		RecGlobal = Nothing
		'letnici
		RecGlobal = mSAFConnect.Parent.InitObject("WRHoliday", "BeginDate", "BeginDate BETWEEN " & SAFServFunctions.SQLDate(DateSerial(lngYear, 5, 8)) & " AND " & SAFServFunctions.SQLDate(DateSerial(lngYear, 6, 13)), "", SAFRecordSetType.SAFRecordSet_Updateable)
		If RecGlobal.Count = 1 Then
			'zakladni svatek
			RecGlobal.Field("BeginDate") = Date.FromOADate(EasterSunday(CShort(lngYear)).ToOADate + 49)
			RecGlobal.Update()
		Else
		End If
		RecGlobal.Attributes(ISAFObjectAttributeEnum.SAFAttr_Close) = True
		RecGlobal = Nothing
		' ReturnID is the source record's ID, not that of any inserted row.
		SAFServFunctions.ParamsValue(pParams, "ReturnID") = lngActYear
		SAFServFunctions.ParamsValue(pParams, "RefreshAll") = True
		
		mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttr_UpdateItem) = "WRHoliday"
' Reached both after success and on error. The error is not re-raised. A message is shown only
' when a callback exists and the error text contains "duplicate key"; after a clean run
' Err.Description is empty, so nothing is shown.
ErrorHandler:
		If objCallBack IsNot Nothing AndAlso InStr(1, Err.Description, "duplicate key", CompareMethod.Text) > 0 Then
			objCallBack.MsgBox(1, mSAFConnect.Parent.Translate("Err_YearExists", SAFLanguageEnum.SAFLanguage_Default, SAFLanguageEnum.SAFLanguage_User), SAFMsgBoxStyle.SAFMsgBox_Exclamation, "", "", 0)
		End If
		RecGlobal = Nothing
	End Function
	
	''' <summary>
	''' Computes Gregorian Easter Sunday. Gold_Number is the year mod 19, and XXX_Number and
	''' YYY_Number are century corrections. Days counts from 1 March, so 32 or more means April
	''' (Days - 31). Leap_day first holds year mod 7 and is then overwritten with the weekday
	''' offset. Century * 100 + Year rebuilds the input year. For 2024: Gold 10, Epac 0, year mod 7
	''' = 1, XXX 24, YYY 5, Epact 4, Leap_day 5, Days 31, giving 31 March.
	''' </summary>
	Private Function EasterSunday(ByRef CalendarYear As Integer) As Date
		' This function calculates the date of Easter Sunday.
		Dim Century As Integer
		Dim Gold_Number As Integer
		Dim Epac_Number As Integer
		Dim Year As Integer
		Dim Leap_day As Integer
		Dim XXX_Number As Integer
		Dim YYY_Number As Integer
		Dim Epact_Number As Integer
		Dim Days As Integer
		
		Century = CalendarYear \ 100
		Year = CalendarYear Mod 100
		Gold_Number = CalendarYear Mod 19
		Epac_Number = CalendarYear Mod 4
		Leap_day = CalendarYear Mod 7
		XXX_Number = (15 + Century - Century \ 3 - Century \ 4) Mod 30
		YYY_Number = (Century - Century \ 4 + 4) Mod 7
		Epact_Number = (19 * Gold_Number + XXX_Number) Mod 30
		Leap_day = (2 * Epac_Number + 4 * Leap_day + 6 * Epact_Number + YYY_Number) Mod 7
		Days = 22 + Epact_Number + Leap_day
		' Two special cases cap the date: 50 becomes 19 April, and 49 (when Gold_Number > 10)
		' becomes 18 April.
		If Epact_Number = 29 And Leap_day = 6 Then
			Days = 19 * 2 + 12
		End If
		If Epact_Number = 28 And Leap_day = 6 And Gold_Number > 10 Then
			Days = 19 * 2 + 11
		End If
		If Days <= 31 Then
			'days is less than or equal to 31 it is March
			EasterSunday = DateSerial((Century * 100) + Year, 3, Days)
		Else
			EasterSunday = DateSerial((Century * 100) + Year, 4, Days - 31)
		End If
	End Function
	
	''' <summary>
	''' With no params supplied, a new set is created and pID is stored as "ID" attribute "1", which
	''' CreateNewYear reads. Because params is ByRef, the caller gets that set back. Any other name
	''' is passed to mData with pID dropped.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If Not pID = 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
		End If
		Select Case name
			Case "CreateNewYear"
				ISAFObject_Execute = CreateNewYear(params)
			Case "WorkdayCount"
				ISAFObject_Execute = WorkdayCount(params)
			Case Else
				Return mData.Execute(name, params, 0)
		End Select
	End Function
	
	''' <summary>
	''' Rebuilds the inner column list from scratch and sets the query to the whole WRHOLIDAY table.
	''' It runs only from the first SAFConnect assignment.
	''' </summary>
	Private Sub InitFields()
		Dim Fields As ISAFFields
		Dim Field As ISAFField
		
		Fields = mData.Fields
		Fields.Clear()
		
		Field = Fields.newField
		With Field
			.Name = "ID"
			.FType = SAFDataType.SAFData_INTEGER
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_Unique) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
			.IndexType = IndexTypeEnum.SAFIndex_Primary
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFData_LONG
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "RECORD_STATE"
			.FType = SAFDataType.SAFData_CHAR
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_DontTranslate) = True
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "BEGINDATE"
			.FType = SAFDataType.SAFData_DATETIME
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_DontTranslate) = True
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "CODE"
			.FType = SAFDataType.SAFData_CHAR
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_AutoOID) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_DontTranslate) = True
			' CODE and DXCODE are also declared unique indexes in
			' Attributes(SAFAttr_UserAttributes).
			.IndexType = IndexTypeEnum.SAFIndex_Secondary
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "DXCODE"
			.FType = SAFDataType.SAFData_CHAR
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_AutoOID) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_DontTranslate) = True
			.IndexType = IndexTypeEnum.SAFIndex_Secondary
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "HOURCOUNT"
			.FType = SAFDataType.SAFData_LONG
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_DontTranslate) = True
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "NAME"
			.FType = SAFDataType.SAFData_CHAR
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_AutoOID) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_DontTranslate) = True
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "SAFINDEX"
			.FType = SAFDataType.SAFData_CHAR
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_AutoOID) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_DontTranslate) = True
		End With
		Fields.Add(Field)
		
		Field = Fields.newField
		With Field
			.Name = "TS"
			.FType = SAFDataType.SAFData_DATETIME
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttr_ReadOnly) = True
		End With
		Fields.Add(Field)
		
		mData.Query = "SELECT * FROM WRHOLIDAY"
	End Sub
	
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "WRHoliday"
		End Get
	End Property
	
	''' <summary>
	''' These members and the navigation and property members below forward unchanged to mData.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew()
	End Function
	
	''' <summary>
	''' DXCode is filled in before the uniqueness check so the generated value is checked as well.
	''' It comes from GetDXCode when empty, or is copied from Code when the user option
	''' GDocument/UpdateRegisterXML is set.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim retValue As String
		If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
			mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
		ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then 
			mData.Field("DXCode") = mData.Field("Code")
		End If
		
		mData.Field("TS") = Now
		
		'pri kazdem updatu se prepise sys_flag nebo odstrani flag neplatneho zaznamu
		mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
		
		retValue = SAFServFunctions.CheckUniqueFields(mData)
		' On a uniqueness failure the pending edit is cancelled, mData is disabled, and the
		' message is stored in both places. False is returned without calling mData.Update.
		If retValue <> "" Then
			Call ISAFObject_CancelUpdate()
			mData.Attributes(ISAFObjectAttributeEnum.SAFAttr_Enabled) = False
			mData.Attributes(ISAFObjectAttributeEnum.SAFAttr_ErrorDescription) = retValue
			mErrorDescription = retValue
			Return False
		End If
		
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
			ISAFObject_Count = mData.Count()
		End Get
	End Property
	
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFind_Forward) As Boolean Implements ISAFObject.Find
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
	''' Non-string object values go straight to mData.Field. A dotted name turns on
	''' read/write-through and sets the rest of the name on the object held in the part before the
	''' first dot, so "A.B.C" sets "B.C" on A's object. Plain names go through let_Field.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			Dim i As Integer
			Dim Ref As ISAFObject
			If IsReference(Value) Then
				If Not TypeOf Value Is String Then
					mData.Field(pIndex) = Value
					Exit Property
				End If
			End If
			If InStr(1, pIndex, ".") > 0 Then
				mData.let_Attributes(ISAFObjectAttributeEnum.SAFAttr_ReadWriteThrough, True)
				i = InStr(1, pIndex, ".")
				Ref = mData.Field(Left(pIndex, i - 1))
				Ref.Field(Mid(pIndex, i + 1)) = Value
			Else
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property
	
	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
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
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		ISAFObject_Attributes(pIndex) = pValue
	End Sub
	
	''' <summary>
	''' Attributes that are answered here are not taken from mData. UserAttributes describes ID as
	''' the clustered primary key and unique indexes on CODE and DXCODE. The setter follows the same
	''' object/string split as the Field setter.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				Case ISAFObjectAttributeEnum.SAFAttr_UserAttributes
					Dim Params As ISAFParams
					Params = mSAFConnect.Parent.newISAFParams()
					SAFServFunctions.ParamsValue(Params, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(Params, "Primary") = "ID"
					SAFServFunctions.ParamsValue(Params, "U_WRHoliday_CODE", "Unique") = True
					SAFServFunctions.ParamsValue(Params, "U_WRHoliday_CODE", "Field_1") = "CODE"
					SAFServFunctions.ParamsValue(Params, "U_WRHoliday_DXCODE", "Unique") = True
					SAFServFunctions.ParamsValue(Params, "U_WRHoliday_DXCODE", "Field_1") = "DXCODE"
					Return Params
				Case ISAFObjectAttributeEnum.SAFAttr_ErrorDescription
					Return mErrorDescription
				Case ISAFObjectAttributeEnum.SAFAttr_IsGroup
					Return False
				Case ISAFObjectAttributeEnum.SAFAttr_CanExistOutOfGroup
					Return False
				Case ISAFObjectAttributeEnum.SAFAttr_CodeAuthorizations
					Return 3176 'povoleni prac. doby
				Case Else
					ISAFObject_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			If IsReference(Value) Then
				If Not TypeOf Value Is String Then
					mData.Attributes(index) = Value
					Exit Property
				End If
			End If
			mData.let_Attributes(index, Value)
		End Set
	End Property
	
	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	''' <summary>
	''' Only the first assignment creates mData and its fields. Later assignments replace
	''' mSAFConnect only, and mData keeps the connection it was given.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property
End Class
