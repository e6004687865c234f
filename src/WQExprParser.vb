' Evaluates workquotation formulas for an expression engine, acting as its callback object for
' names and functions. Init must run first: it stores the caller's parameter bag, the server, the
' query table and the language strings. Evaluate runs one formula through a new Expression and
' writes any failure to the "Error" parameter. ComputeFunction resolves each name or function. It
' can use a fixed parameter, a record field (GetFieldValue), a stored formula evaluated
' recursively, a query sum, a timesheet count or a workday count, with GetDates picking the date
' range. Errors build up in _error during one evaluation, and with Option Compare Text all string
' comparisons and Like patterns here ignore case.
Option Compare Text
Imports System.Globalization
Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Workquotation expression parser    
''' </summary>
<ComVisible(True),
    ProgId("WQExprParser_NET.WQExprParser")>
    Public Class WQExprParser
    Implements ISAFParserCallback
    ''' <summary>
    ''' Server taken from the "SAFServer" parameter; every object load and query goes through it, so
    ''' Init must set it before any evaluation.
    ''' </summary>
    Private _safServer As ISAFServer
    ''' <summary>
    ''' Set on each Evaluate call; while True, ComputeFunction returns 1 without any lookups, so a
    ''' formula can be checked without data.
    ''' </summary>
    Private _checkOnly As Boolean
    ''' <summary>
    ''' Error text for the current evaluation; Evaluate clears it, helpers set it, and a non-empty
    ''' value makes Evaluate return Nothing.
    ''' </summary>
    Private _error As String
    ''' <summary>
    ''' Caller's parameter bag, read for inputs such as dates, amounts and person IDs, and written
    ''' with "Error" on failure.
    ''' </summary>
    Private _params As ISAFParams
    ''' <summary>
    ''' Source table for the sum functions, defaulting to "BQList"; the value "WQList" also passes
    ''' person IDs and filter, and forces period dates to be recalculated in GetDates.
    ''' </summary>
    Private _queryTable As String


    Public Function Init(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Boolean Implements ISAFParserCallback.Init
1:      Init = True
        ' Any runtime error jumps to Err_Init, which only ends the function, so Init still returns
        ' True and the fields after the failing step stay unset.
        On Error GoTo Err_Init
2:      _params = pParams
3:      _safServer = CType(ParamsValue(pParams, "SAFServer"), ISAFServer)
4:      _queryTable = CType(ParamsValue(pParams, "QueryTable"), String)
5:      If _queryTable = "" Then
6:          _queryTable = "BQList"
7:      End If
8:      gSAFLanguage = _safServer.Attributes(SAFServerAttributeEnum.satSAFLanguage)
9:      LoadSAFStrings()
        ' Leaves before the label so the normal path does not run into the error handler.
        Exit Function
Err_Init:
    End Function

    ''' <summary>
    ''' Evaluates expression
    ''' </summary>
    ''' <param name="pExpression">Formula</param>
    ''' <param name="pCheckOnly">Is formula check</param>
    ''' <returns>Formula value</returns>
    Public Function Evaluate(ByVal pExpression As String, Optional pCheckOnly As Boolean = False) As Object Implements ISAFParserCallback.Evaluate
        ' Each call builds its own Expression, so a stored formula evaluated from ComputeFunction
        ' does not share parser state with the outer formula.
        Dim expr = New Expression(Me)

        _checkOnly = pCheckOnly
        ' Clearing here also clears errors raised by an outer evaluation, which is why the formula
        ' case in ComputeFunction saves and re-prepends _error around its nested call.
        _error = ""

        Evaluate = expr.Evaluate(pExpression)
        ' Either a parser error or an error from the lookups discards the result, and both
        ' messages are joined into the "Error" parameter.
        If expr.IsError OrElse _error <> "" Then
            Evaluate = Nothing
            ParamsValue(_params, "Error") = expr.ErrMsg & _error
        End If
    End Function

    ''' <summary>
    ''' Computes expression function
    ''' </summary>
    ''' <param name="name">Function name</param>
    ''' <param name="paramValues">Function values</param>
    ''' <returns>Value</returns>
    Public Function ComputeFunction(ByVal name As String, ByVal ParamArray paramValues() As String) _
        As Object Implements ISAFParserCallback.ComputeFunction
        ' In check mode, every name and function counts as the number 1, so only the formula's
        ' syntax is tested.
        If _checkOnly Then
            Return 1
        Else
            name = name.ToUpper
            Dim fValue11 As String
            Dim fValue12 As String
            Dim fValue13 As String
            ' Names without arguments first map to fixed parameters, and the first matching Case
            ' wins, so "P" returns "Days" rather than "ProportionAmount". Otherwise the name is
            ' tried as a field, for example "WRPayAccount.Rate" or a plain WRPerson field. If that
            ' gives Nothing, the second Select runs with empty arguments.
            If paramValues.Count = 0 Then
                Select Case name
                    Case "S", "SUM", "SUMMA"
                        Return CDec(ParamsValue(_params, "Amount"))
                    Case "SA" 'Sum of Account Amount 
                        Return CDec(ParamsValue(_params, "AccountAmount"))
                    Case "Q", "QUANTITY", "K", "KOGUS"
                        Return CDec(ParamsValue(_params, "Quantity"))
                    Case "D", "DAYS", "P", "PÄEVAD"
                        Return CDec(ParamsValue(_params, "Days"))
                    Case "H", "HOURS", "T", "TUNNID"
                        Return CDec(ParamsValue(_params, "Hours"))
                    Case "P", "PROPORTSIOON", "PROPORTIONAL"
                        Return CDec(ParamsValue(_params, "ProportionAmount"))
                    Case "C", "CONST", "CONSTANT"
                        Return CDec(ParamsValue(_params, "Constant"))
                End Select
                Dim vField As Object
                vField = GetFieldValue(name)
                If vField IsNot Nothing Then Return vField
            End If

            'Paramters
            fValue11 = If(paramValues.Count > 0, paramValues(0), "")
            ' At most three arguments are used; missing ones become empty strings and extra ones
            ' are ignored.
            fValue12 = If(paramValues.Count > 1, paramValues(1), "")
            fValue13 = If(paramValues.Count > 2, paramValues(2), "")

            Select Case name
                Case "IF", "IIF"
                    ' Arguments arrive as strings and are parsed with the invariant culture; any
                    ' non-zero condition is true. For example, IF(1;5;7) gives "1" → 1 → True → 5.
                    ' Both branches are converted first, so a non-numeric branch throws even when
                    ' it is not chosen.
                    Return If(Convert.ToBoolean(Convert.ToDecimal(fValue11, CultureInfo.InvariantCulture)),
                              Convert.ToDecimal(fValue12, CultureInfo.InvariantCulture),
                              Convert.ToDecimal(fValue13, CultureInfo.InvariantCulture))
                Case "F", "FORMULA", "V", "VALEM"
                    Dim loWRFormula As ISAFObject
                    ' Looks up the stored formula by its trimmed code, with single quotes doubled
                    ' so the code stays inside the SQL literal.
                    loWRFormula = _safServer.InitObject("SELECT Formula FROM WRFormula " &
                                              "WHERE Code = '" & Replace(Trim(fValue11), "'", "''") & "'", "", "", "")
                    If loWRFormula.EOF Then
                        _error = SStr(safStrings.strWQCodeNotFound, Trim(fValue11))
                        ' Marks the object read-only and not to be saved before the reference is
                        ' dropped; every loaded object in this file is released this way.
                        loWRFormula.Attributes(DirectCast(
                        ISAFObjectAttributeEnum.satReadOnly +
                        ISAFObjectAttributeEnum.satDontSaveParams +
                        ISAFObjectAttributeEnum.satDontSaveThis,
                        ISAFObjectAttributeEnum)) = True
                        loWRFormula = Nothing
                        Return 0
                    End If

                    ' The nested Evaluate clears _error, so the earlier text is saved and put back
                    ' in front of whatever the nested formula reports.
                    Dim savedError As String = _error
                    ' The nested formula is evaluated with the same check mode; if it fails, it
                    ' returns Nothing and CDec turns that into 0.
                    ComputeFunction = CDec(Evaluate(loWRFormula.Field("Formula"), _checkOnly))
                    _error = savedError & _error
                    loWRFormula.Attributes(DirectCast(
                        ISAFObjectAttributeEnum.satReadOnly +
                        ISAFObjectAttributeEnum.satDontSaveParams +
                        ISAFObjectAttributeEnum.satDontSaveThis,
                        ISAFObjectAttributeEnum)) = True
                    loWRFormula = Nothing
                    Exit Function
                ' Sum functions take (query code, period code, date code). They run the query
                ' table's MakeQuery for the row with that code over the chosen dates and return
                ' one summed field.
                Case "S", "SUM", "SUMMA", "Q", "QUANTITY", "K", "KOGUS", "D", "DAYS", "P", "PÄEVAD", "H", "HOURS", "T", "TUNNID"
                    Dim Dates As Object
                    ' The query code is passed to GetDates, where a non-empty code stops date code
                    ' "P" from choosing EndDate as the reference date.
                    Dates = GetDates(fValue11, fValue12, fValue13)
                    If Dates Is Nothing Then Return 0

                    Dim WQCalc As ISAFObject, lParams As ISAFParams
                    WQCalc = _safServer.InitObject(_queryTable, "", "Code = '" & Replace(fValue11, "'", "''") & "'", "")
                    If WQCalc.EOF Then
                        _error = SStr(safStrings.strWorkQuotationCodeNotFound, fValue11)
                        WQCalc.Attributes(DirectCast(
                            ISAFObjectAttributeEnum.satReadOnly +
                            ISAFObjectAttributeEnum.satDontSaveParams +
                            ISAFObjectAttributeEnum.satDontSaveThis,
                            ISAFObjectAttributeEnum)) = True
                        WQCalc = Nothing
                        Return 0
                    End If
                    ' MakeQuery gets the row ID as item 1, typed begin and end dates, the third
                    ' argument as PeriodType, and SwitchDB_CR set to False.
                    lParams = _safServer.NewISAFParams()
                    ParamsValue(lParams, "ID", "1") = WQCalc.Field("ID")
                    ParamsValue(lParams, "BeginDate") = CDate(DirectCast(Dates, Object())(0))
                    ParamsValue(lParams, "BeginDate", "Type") = SAFDataType.satDateTime
                    ParamsValue(lParams, "EndDate") = CDate(DirectCast(Dates, Object())(1))
                    ParamsValue(lParams, "EndDate", "Type") = SAFDataType.satDateTime
                    ParamsValue(lParams, "PeriodType") = fValue13
                    ParamsValue(lParams, "SwitchDB_CR") = False
                    ' The function name picks the summed field; for sums, the field name itself
                    ' comes from the caller's "AmountField" parameter.
                    Select Case name.ToUpper
                        Case "S", "SUM", "SUMMA"
                            ParamsValue(lParams, "SumFields", "1", "Name") = _
                                           ParamsValue(_params, "AmountField")
                        Case "Q", "QUANTITY", "K", "KOGUS"
                            ParamsValue(lParams, "SumFields", "1", "Name") = _
                                           "Quantity"
                        Case "D", "DAYS", "P", "PÄEVAD"
                            ParamsValue(lParams, "SumFields", "1", "Name") = _
                                           "DayCount"
                        Case "H", "HOURS", "T", "TUNNID"
                            ParamsValue(lParams, "SumFields", "1", "Name") = _
                                           "HourCount"
                    End Select
                    If _queryTable = "WQList" Then ParamsValue(lParams, "WRPERSONIDS") = ParamsValue(_params, "WRPERSONIDS")
                    If _queryTable = "WQList" Then ParamsValue(lParams, "Filter") = ParamsValue(_params, "Filter")
                    WQCalc.Execute("MakeQuery", lParams)
                    ' The result is read back from the same SumFields entry that named the field.
                    ComputeFunction = CDec(ParamsValue(lParams, "SumFields", "1", "Value"))

                    WQCalc.Attributes(DirectCast(
                        ISAFObjectAttributeEnum.satReadOnly +
                        ISAFObjectAttributeEnum.satDontSaveParams +
                        ISAFObjectAttributeEnum.satDontSaveThis,
                        ISAFObjectAttributeEnum)) = True
                    WQCalc = Nothing
                    Exit Function
                ' AF/AV(field; period; date code): a numeric first argument is returned as is.
                ' Otherwise the field is totalled over every matching record in the period's
                ' range, with the name split as in GetFieldValue.
                Case "AF", "AV"
                    If IsNumeric(fValue11) Then Return CDec(fValue11)
                    Dim Dates As Object
                    Dates = GetDates("", fValue12, fValue13)
                    If Dates Is Nothing Then Return 0

                    Return CDec(GetFieldValue(fValue11, CDate(DirectCast(Dates, Object())(0)), CDate(DirectCast(Dates, Object())(1)), True))
                ' Timesheet counts: the second letter picks days (P, D) or hours (T, H), and a
                ' third letter T or H adds the Tariff or Holidays flag. For example, "ATH" matches
                ' "A?H", so it sets Holidays and returns Hours. Two-letter names set neither flag.
                ' The first argument is used both as the query code for GetDates and as the
                ' timesheet Symbol.
                Case "AT", "AH", "AP", "AD", "ATT", "AHT", "APT", "ADT", "ATH", "AHH", "APH", "ADH"
                    Dim TimeSheet As ISAFObject, lParams As ISAFParams, Dates As Object
                    Dates = GetDates(fValue11, fValue12, fValue13)
                    If Dates Is Nothing Then Return 0

                    TimeSheet = _safServer.NewObject("WRPersonTimeSheet")
                    lParams = _safServer.NewISAFParams()
                    ParamsValue(lParams, "BeginDate") = CDate(DirectCast(Dates, Object())(0))
                    ParamsValue(lParams, "EndDate") = CDate(DirectCast(Dates, Object())(1))
                    ParamsValue(lParams, "Symbol") = fValue11
                    ParamsValue(lParams, "IDWRPerson") = ParamsValue(_params, "WRPERSONIDS")
                    If name Like "A?T" Then
                        ParamsValue(lParams, "Tariff") = True
                    ElseIf name Like "A?H" Then
                        ParamsValue(lParams, "Holidays") = True
                    End If
                    TimeSheet.Execute("TimeSheetCount", lParams)
                    If name Like "?P*" OrElse name Like "?D*" Then
                        Return CDec(ParamsValue(lParams, "Days"))
                    ElseIf name Like "?T*" OrElse name Like "?H*" Then
                        Return CDec(ParamsValue(lParams, "Hours"))
                    End If
                ' Every other name becomes a workday count with arguments (period code, date code,
                ' flag). A leading "K" means calendar mode, the second letter picks the result,
                ' and names matching no pattern return 0.
                Case Else
                    Dim Holiday As ISAFObject, lParams As ISAFParams, Dates As Object
                    ' An empty query code is passed, so date code "P" uses the caller's EndDate as
                    ' the reference date whenever GetDates recalculates the period.
                    Dates = GetDates("", fValue11, fValue12)
                    If Dates Is Nothing Then Return 0

                    Holiday = _safServer.NewObject("WRHoliday")
                    lParams = _safServer.NewISAFParams()
                    ParamsValue(lParams, "BeginDate") = CDate(DirectCast(Dates, Object())(0))
                    ParamsValue(lParams, "EndDate") = CDate(DirectCast(Dates, Object())(1))
                    ParamsValue(lParams, "IDWRPerson") = ParamsValue(_params, "WRPERSONIDS")
                    ' Only the listed yes-values turn on counting the person's work time; anything
                    ' else, including an empty argument, leaves it off.
                    Select Case fValue13.ToUpper
                        Case "1", "JAH", "TRUE", "YES"
                            ParamsValue(lParams, "CountPersonWorkTime") = True
                    End Select
                    If Left(name, 1) = "K" Then ParamsValue(lParams, "Calendar") = True
                    Holiday.Execute("WorkdayCount", lParams)
                    ' Hours per workday come from the person's record, then the "Wages" user
                    ' option, then 8. Calendar names return workdays × hours. Others subtract the
                    ' HourCount from WorkdayCount, for example 21 × 8 − 4 = 164.
                    If name Like "?H*" OrElse name Like "?T*" Then
                        Dim WRPerson As ISAFObject, WorkDayHours As Decimal

                        ' WRPERSONIDS is inserted as an ID list, and the first record's
                        ' WorkDayHours is used.
                        WRPerson = _safServer.InitObject("WRPerson", "", "ID In (" & CStr(ParamsValue(_params, "WRPERSONIDS")) & ")", "")

                        WorkDayHours = WRPerson.Field("WorkDayHours")
                        If WorkDayHours = 0 Then WorkDayHours = _safServer.SAFConnect.GetUserOption(0, "Wages", "WorkDayHours")
                        If WorkDayHours = 0 Then WorkDayHours = 8
                        If Left(name, 1) = "K" Then
                            ParamsValue(lParams, "HourCount") = CDec(ParamsValue(lParams, "WorkDays")) * WorkDayHours
                        Else
                            ParamsValue(lParams, "HourCount") = CDec(ParamsValue(lParams, "WorkDays")) * WorkDayHours - CDec(ParamsValue(lParams, "HourCount"))
                        End If

                        WRPerson.Attributes(DirectCast(
                            ISAFObjectAttributeEnum.satReadOnly +
                            ISAFObjectAttributeEnum.satDontSaveParams +
                            ISAFObjectAttributeEnum.satDontSaveThis,
                            ISAFObjectAttributeEnum)) = True
                        WRPerson = Nothing
                    End If
                    ' "PY" is tested before the wider "?Y", so it returns FreeDays while other
                    ' "?Y" names return HoliDays.
                    If name Like "?D*" OrElse name Like "?P*" Then
                        Return CDec(ParamsValue(lParams, "WorkDays"))
                    ElseIf name Like "?H*" OrElse name Like "?T*" Then
                        Return CDec(ParamsValue(lParams, "HourCount"))
                    ElseIf name Like "PY*" Then
                        Return CDec(ParamsValue(lParams, "FreeDays"))
                    ElseIf name Like "?Y*" Then
                        Return CDec(ParamsValue(lParams, "HoliDays"))
                    End If
            End Select
            ' Reached by sum-function names that arrive here with no arguments, and by names whose
            ' Select ends without a Return.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns a two-item array {begin, end}, by default the caller's BeginDate and EndDate. With a
    ''' period code, the BRPeriod row must exist. The range is recalculated from it only when
    ''' BeginDate is 1 Jan 1900 or the table is "WQList"; otherwise the caller's dates stand. The
    ''' reference date is EndDate for date code "P" with no query code, PayoutDate for "V" when it
    ''' holds a date, and DocDate otherwise. On failure it sets _error and returns Nothing, which
    ''' callers turn into 0.
    ''' </summary>
    Private Function GetDates(wqlistCode As String, periodCode As String, dateCode As String) As Object
        ' Upper bound 1 gives exactly two items, index 0 for begin and 1 for end, which callers
        ' cast and read.
        Dim vDates As Object() = New Object(1) {}
        vDates(0) = ParamsValue(_params, "BeginDate")
        vDates(1) = ParamsValue(_params, "EndDate")
        GetDates = vDates

        If periodCode <> "" Then
            Dim Period As ISAFObject, lParams As ISAFParams
            Period = _safServer.InitObject("BRPeriod", "", "Code = '" & Replace(periodCode, "'", "''") & "'", "")
            If Period.EOF Then
                _error = SStr(safStrings.strPeriodCodeNotFound, periodCode)
                Return Nothing
            End If
            lParams = _safServer.NewISAFParams()
            ParamsValue(lParams, "ID", "1") = Period.Field("ID")
            If CDate(ParamsValue(_params, "BeginDate")) = #1/1/1900# OrElse _queryTable = "WQList" Then
                If wqlistCode = "" AndAlso dateCode = "P" Then
                    ParamsValue(lParams, "RefDate") = ParamsValue(_params, "EndDate")
                Else
                    If dateCode = "V" AndAlso IsDate(ParamsValue(_params, "PayoutDate")) Then
                        ParamsValue(lParams, "RefDate") = ParamsValue(_params, "PayoutDate")
                    Else
                        ParamsValue(lParams, "RefDate") = ParamsValue(_params, "DocDate")
                    End If
                End If
                ' CalcPeriod must return an array; callers read its items 0 and 1 as begin and end
                ' dates.
                GetDates = Period.Execute("CalcPeriod", lParams)
                If Not IsArray(GetDates) Then
                    _error = SStr(safStrings.strPeriodDoesntExist, periodCode)
                    Return Nothing
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads one field, or with pTotal the sum over all matching records, from a table named as
    ''' "Table.Field"; a bare name means WRPerson. Unset dates (year 1) fall back to the caller's
    ''' BeginDate and EndDate. Date code "P" always uses them, and "V" keeps the dates passed in.
    ''' The result is Nothing for an unknown table, no record, or a missing field.
    ''' </summary>
    Private Function GetFieldValue(pFieldName As String, Optional pBeginDate As Date = Nothing,
                                   Optional pEndDate As Date = Nothing, Optional pTotal As Boolean = False,
                                   Optional pDateCode As String = "") As Object
        Dim Position As Integer, TotalValue As Object = Nothing
        Dim WRMellariaTable As ISAFObject = Nothing
        Dim TableName As String
        Dim FieldName As String

        Select Case pDateCode
            Case "V"
            Case "P"
                pBeginDate = ParamsValue(_params, "BeginDate")
                pEndDate = ParamsValue(_params, "EndDate")
        End Select
        If Year(pBeginDate) < 1900 Then pBeginDate = ParamsValue(_params, "BeginDate")
        If Year(pEndDate) < 1900 Then pEndDate = ParamsValue(_params, "EndDate")

        ' Splits at the first dot, case-sensitively, so "WRPayAccount.Rate" gives table
        ' "WRPayAccount" and field "Rate".
        Position = InStr(1, pFieldName, ".", CompareMethod.Binary)
        If Position = 0 Then
            TableName = "WRPerson"
            FieldName = pFieldName
        Else
            TableName = Left(pFieldName, Position - 1)
            FieldName = Mid(pFieldName, Position + 1)
        End If
        Select Case TableName
            Case "WRPerson"
                WRMellariaTable = _safServer.InitObject("WRPerson", "", "ID = " & CStr(ParamsValue(_params, "WRPERSONIDS")), "")

            ' Kui ei oleks aluseks tabelid, siis tuleb seda varianti rakendada, samuti teise tabeli välju otsades
            Case "WRPersonTimeSheet"
                ' Keeps timesheet months from the begin month through the end month. For example,
                ' a begin date of 15 Mar 2023 gives YearNum > 2023 OR (YearNum = 2023 AND MonthNum
                ' >= 3).
                WRMellariaTable = _safServer.InitObject("WRPersonTimeSheet", "YearNum, MonthNum",
                                            "IDWRPerson = " & CStr(ParamsValue(_params, "WRPERSONIDS")) &
                                            If(Year(pBeginDate) >= 1900, " AND (YearNum > " & Year(pBeginDate) &
                                            " OR (YearNum = " & Year(pBeginDate) & " AND MonthNum >= " &
                                                      Month(pBeginDate) & ")) ", "") &
                                            If(Year(pEndDate) >= 1900, " AND (YearNum < " & Year(pEndDate) &
                                            " OR (YearNum = " & Year(pEndDate) & " AND MonthNum <= " &
                                            Month(pEndDate) & ")) ", ""), "")
            Case "WRPersonAccount"
                ' Keeps rows whose validity covers the whole range: BeginDate on or before the
                ' range start and EndDate on or after its end, with pre-1900 dates treated as
                ' open.
                WRMellariaTable = _safServer.SAFConnect.Parent.InitObject("WRPersonAccount", "",
                   "IDWRPerson = " & CStr(ParamsValue(_params, "WRPERSONIDS")) &
                   " AND (Year(BeginDate) < 1900 OR BeginDate <= " &
                       SAF.ServFunctions.SQLDate(pBeginDate, False, False) &
                   ") AND (Year(EndDate) < 1900 OR EndDate >= " &
                       SAF.ServFunctions.SQLDate(pEndDate, False, False) &
                    ") AND IDWRPayAccount = " & CStr(ParamsValue(_params, "IDWRPayAccount")), "")
            Case "WRPersonHoldBack"
                WRMellariaTable = _safServer.SAFConnect.Parent.InitObject("WRPersonHoldBack", "",
                   "IDWRPerson = " & CStr(ParamsValue(_params, "WRPERSONIDS")) &
                   " AND (Year(BeginDate) < 1900 OR BeginDate <= " &
                       SAF.ServFunctions.SQLDate(pBeginDate, False, False) &
                   ") AND (Year(EndDate) < 1900 OR EndDate >= " &
                       SAF.ServFunctions.SQLDate(pEndDate, False, False) &
                    ") AND IDWRPayHoldback = " & CStr(ParamsValue(_params, "IDWRPayHoldback")), "")
            Case "WRPayAccount"
                WRMellariaTable = _safServer.SAFConnect.Parent.InitObject("WRPayAccount", "",
                                                 "ID = " & CStr(ParamsValue(_params, "IDWRPayAccount")), "")
            Case "WRPayHoldback"
                WRMellariaTable = _safServer.SAFConnect.Parent.InitObject("WRPayHoldback", "",
                   "ID = " & CStr(ParamsValue(_params, "IDWRPayHoldback")), "")
        End Select

        ' Table names not listed above leave no object, and the Nothing result makes
        ' ComputeFunction skip the field lookup.
        If WRMellariaTable Is Nothing Then Return Nothing
        If WRMellariaTable.EOF = False Then
            If WRMellariaTable.Fields.Exists(FieldName) Then
                If pTotal Then
                    WRMellariaTable.FirstRec()
                    Do Until WRMellariaTable.EOF
                        ' TotalValue starts as Nothing, which CDec turns into 0, so the first
                        ' record starts the sum.
                        TotalValue = CDec(TotalValue) + CDec(WRMellariaTable.Field(FieldName))
                        WRMellariaTable.NextRec()
                    Loop
                Else
                    TotalValue = WRMellariaTable.Field(FieldName)
                End If
            Else
                TotalValue = Nothing
            End If
        End If

        ' Releases the object whether or not a value was found.
        WRMellariaTable.Attributes(DirectCast(
            ISAFObjectAttributeEnum.satReadOnly +
            ISAFObjectAttributeEnum.satDontSaveParams +
            ISAFObjectAttributeEnum.satDontSaveThis,
            ISAFObjectAttributeEnum)) = True
        WRMellariaTable = Nothing
        GetFieldValue = TotalValue
    End Function
End Class
