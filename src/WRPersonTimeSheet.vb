' Provides a COM-visible ISAFObject for monthly person time sheets by wrapping an inner
' ISAFObject, mData, which the connection supplies, and most interface members pass straight
' through to it. Assigning SAFConnect creates mData and defines its fields through InitFields, so
' that assignment must come before any other member is used. Execute adds one command of its own,
' TimeSheetCount, which reads a person's monthly rows, walks the day columns D1 to D31 plus
' AdditionalHours, and writes a day count and an hour total back into the caller's params.
' SplitTimeSheet supports it by cutting a cell's text into number tokens and symbol tokens. Option
' Compare Text makes string comparisons in this file case-insensitive, including symbol matching
' and the command name in Execute.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients reach the object
''' only through ISAFObject, under the ProgId given here.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("WRPersonTimeSheet_NET.WRPersonTimeSheet")> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class WRPersonTimeSheet
    Implements ISAFObject
    ''' <summary>
    ''' Connection used to create params and objects and to run queries. It is set through the
    ''' SAFConnect property.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and field definitions. It stays Nothing until SAFConnect
    ''' is first assigned, and any forwarding member used before then fails on it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. The inner object's Parent is this wrapper,
    ''' not this value.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Filled by IsValid from the inner object's status text and returned when ftFStatus is
    ''' requested from Attributes.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Totals one person's time sheet between BeginDate and EndDate. The results go into the params
    ''' entries Days and Hours, and no value is returned. With Tariff or Holidays set, only days
    ''' that pass the calendar or holiday flags are counted. Symbol chooses between summing plain
    ''' numeric cells and matching a symbol inside each cell.
    ''' </summary>
    Public Function TimeSheetCount(ByRef pParams As ISAFParams)
        Dim i As Integer
        Dim vRes As Decimal
        Dim DBeg As Date
        Dim DEnd As Date
        Dim vField As Integer
        Dim vDateField As Integer
        Dim Tariff As Boolean
        Dim Holidays As Boolean
        Dim vDays() As String
        Dim vMark As String
        Dim SQL As String
        Dim WRHoliday As ISAFObject = Nothing
        Dim vRS As ISAFObject
        Dim pHoliday As ISAFParams = Nothing

        ' Any error, such as a NULL T or H column reaching CInt, jumps straight to Exception. The
        ' totals gathered so far are still written to Days and Hours, and the error is then raised
        ' to the caller.
        On Error GoTo Exception


        DBeg = ParamsValue(pParams, "BeginDate")
        DEnd = ParamsValue(pParams, "EndDate")
        ' An empty symbol after trimming selects the plain numeric branch further down. Any other
        ' text is matched against the tokens of each cell.
        vMark = Trim(ParamsValue(pParams, "Symbol"))
        Tariff = ParamsValue(pParams, "Tariff")
        Holidays = ParamsValue(pParams, "Holidays")

        If Tariff OrElse Holidays Then
            WRHoliday = mSAFConnect.Parent.NewObject("WRHoliday")
            pHoliday = mSAFConnect.Parent.NewISAFParams()


            ' The T columns pivot each calendar day's TariffDay into T1..T31 for the same person,
            ' year and month. The H columns mark each SAFDay as 1 when a WRHoliday begins on it
            ' and 0 otherwise, joined on year and month only. Left joins keep time sheet rows that
            ' have no calendar data. The ID passes through Val and CLng, so text such as "12abc"
            ' becomes 12 and non-numeric text becomes 0. Periods compare as YearNum*100+MonthNum:
            ' December of year Y is Y*100+12, which sorts below January of Y+1, (Y+1)*100+1.
            SQL = "select S.*, T.*, H.*
from WRPersonTimeSheet S with (nolock)
	left join(
		select *
		from	(select IDWRPerson as TIDWRPerson, year(SAFDate) as TYearNum, month(SAFDate) as TMonthNum, N'T'+cast(day(SAFDate) as nvarchar(2)) DayNum, TariffDay
				from Q_PersonCalendarDays) X
				pivot (max(TariffDay) for DayNum in (T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15, T16, T17, T18, T19, T20, T21, T22, T23, T24, T25, T26, T27, T28, T29, T30, T31)) as TDays
		) T on S.IDWRPerson=T.TIDWRPerson and S.YearNum=T.TYearNum and S.MonthNum=T.TMonthNum
	left join(
		select * from
		(select year(D.SAFDate) as HYearNum, month(D.SAFDate) as HMonthNum, N'H'+cast(day(SAFDate) as nvarchar(2)) DayNum, case when H.ID is null then 0 else 1 end as Holiday
			from SAFDay D with (nolock) left join WRHoliday H with (nolock) on D.SAFDate=H.BeginDate) X
			pivot (max(Holiday) for DayNum in (H1, H2, H3, H4, H5, H6, H7, H8, H9, H10, H11, H12, H13, H14, H15, H16, H17, H18, H19, H20, H21, H22, H23, H24, H25, H26, H27, H28, H29, H30, H31)) as HDays
		) H on S.YearNum=H.HYearNum and S.MonthNum=H.HMonthNum
where IDWRPerson=" & CStr(CLng(Val(CStr(ParamsValue(pParams, "IDWRPerson"))))) &
"
	AND (YearNum * 100 + MonthNum) >= " & CStr(Year(DBeg) * 100 + Month(DBeg)) &
" AND (YearNum * 100 + MonthNum) <= " & CStr(Year(DEnd) * 100 + Month(DEnd)) &
"
ORDER BY YearNum, MonthNum"
        Else
            ' Same person and period filter as above, without the tariff and holiday columns. The
            ' loop below reads T or H columns only when Tariff or Holidays is set, so their
            ' absence here is harmless.
            SQL = "SELECT *" & vbNewLine &
"FROM WRPersonTimeSheet" & vbNewLine &
"WHERE IDWRPerson = " & CStr(CLng(Val(CStr(ParamsValue(pParams, "IDWRPerson"))))) & vbNewLine &
"	AND (YearNum * 100 + MonthNum) >= " & CStr(Year(DBeg) * 100 + Month(DBeg)) &
" AND (YearNum * 100 + MonthNum) <= " & CStr(Year(DEnd) * 100 + Month(DEnd)) & vbNewLine &
"ORDER BY YearNum, MonthNum"
        End If


        ' The SQL runs as a read-only result set that is walked once from start to end.
        vRS = mSAFConnect.Parent.InitObject(SQL, , , , SAFRecordSetType.ResultSet)


        With vRS
            Do While Not .EOF
                ' Each month row carries 31 day columns. Days before BeginDate's day in its own
                ' month and after EndDate's day in its own month are skipped. Any month in between
                ' is read in full, including D29..D31 for shorter months.
                For vDateField = 1 To 31
                    ' When both dates fall in the same month, both bounds apply to one row. For
                    ' example, begin day 10 and end day 20 leave only columns 10 to 20.
                    If (CInt(.Field("YearNum")) = Year(DBeg) And CInt(.Field("MonthNum")) = Month(DBeg) And vDateField < DBeg.Day) Or
                            (CInt(.Field("YearNum")) = Year(DEnd) And CInt(.Field("MonthNum")) = Month(DEnd) And vDateField > DEnd.Day) Then
                        Continue For
                    End If
                    If Tariff OrElse Holidays Then
                        ' A day is dropped when Tariff is on and its TariffDay is 0, or when
                        ' Holidays is on and no holiday begins that day. With both flags on, a day
                        ' must pass both tests.
                        If (Tariff AndAlso CInt(.Field("T" + CStr(vDateField))) = 0) OrElse (Holidays AndAlso CInt(.Field("H" + CStr(vDateField))) = 0) Then
                            Continue For
                        End If
                    End If

                    ' Without a symbol, every numeric cell counts as one day and adds its value to
                    ' the hours. Cells holding letters are ignored.
                    If vMark = "" Then
                        If IsNumeric(vRS.Field("D" + CStr(vDateField))) Then
                            vField += 1
                            vRes = vRes + CDec(vRS.Field("D" + CStr(vDateField)))
                        End If
                    Else
                        ' The cell is split into tokens such as "8" and "A". A symbol is counted
                        ' when it matches a token. The token just before it, if there is one,
                        ' supplies the hours.
                        vDays = SplitTimeSheet(vRS.Field("D" + CStr(vDateField)))
                        For i = 0 To 9
                            ' Unfilled slots of the split array are Nothing, which equals "" in a
                            ' VB string comparison, so the scan stops at the first unused slot.
                            If vDays(i) = "" Then
                                Exit For
                            ElseIf vMark = vDays(i) Then
                                ' A symbol with no number before it, such as a cell of just "A",
                                ' counts the day but adds no hours.
                                If i = 0 Then
                                    vField += 1
                                ElseIf i > 0 Then
                                    vField += 1
                                    ' For a cell "7.5A" and symbol "A", the tokens are "7.5" and
                                    ' "A", so Days grows by 1 and Hours by 7.5. The dot in
                                    ' SQLDouble's text is swapped for the current culture's
                                    ' decimal separator, taken as the first character of Format(0,
                                    ' "#.0"), before CDec parses it.
                                    vRes = vRes + CDec(Replace(SQLDouble(vDays(i - 1)), ".", Left(Format(0, "#.0"), 1)))
                                End If
                            ElseIf vDays(i + 1) = "" AndAlso vMark = "''" Then
                                If SAFNumeric(vDays(i)) Then
                                    vField += 1
                                    vRes = vRes + CDec(SAFDbl(Replace(SQLDouble(vDays(i)), ".", Left(Format(0, "#.0"), 1))))
                                End If
                            End If
                        Next
                    End If
                Next vDateField
                ' AdditionalHours uses the same parsing rules as the day cells but adds only to
                ' the hours, never to the day count.
                If vMark = "" Then
                    If SAFNumeric(vRS.Field("AdditionalHours")) Then
                        vRes = vRes + CDec(SAFDbl(vRS.Field("AdditionalHours")))
                    End If
                Else
                    vDays = SplitTimeSheet(vRS.Field("AdditionalHours"))
                    For i = 0 To 9
                        If vDays(i) = "" Then
                            Exit For
                        ElseIf vMark = vDays(i) Then
                            ' A symbol that stands first in AdditionalHours has no number before
                            ' it, so it adds nothing.
                            If i = 0 Then
                            ElseIf i > 0 Then
                                vRes = vRes + CDec(SAFDbl(Replace(SQLDouble(vDays(i - 1)), ".", Left(Format(0, "#.0"), 1))))
                            End If
                        ElseIf vDays(i + 1) = "" AndAlso vMark = "''" Then
                            If SAFNumeric(vDays(i)) Then
                                vRes = vRes + CDec(SAFDbl(Replace(SQLDouble(vDays(i)), ".", Left(Format(0, "#.0"), 1))))
                            End If
                        End If
                    Next
                End If
                .NextRec()
            Loop
        End With

        ' The same attribute is set on both objects created by this method before their references
        ' are released.
        vRS.Attributes(&HFFFFFFA3) = True
        vRS = Nothing
        If Not WRHoliday Is Nothing Then WRHoliday.Attributes(&HFFFFFFA3) = True
        WRHoliday = Nothing
        pHoliday = Nothing

' Normal execution also falls through to this label. Err.Number is then 0, so the totals are
' written and nothing is raised.
Exception:
        ParamsValue(pParams, "Days") = vField
        ParamsValue(pParams, "Hours") = vRes
        ' The error is raised again with its original number, source and description, so the
        ' caller sees the failure that stopped the loop.
        If Err.Number <> 0 Then Err.Raise(Err.Number, Err.Source, Err.Description)

    End Function


    ''' <summary>
    ''' Cuts a cell into runs of characters. Digits, comma, dot and minus form number runs, and
    ''' every other character forms symbol runs. For example, "7.5N2" gives "7.5", "N", "2", while
    ''' "AB" stays one token. An empty string returns all slots unset.
    ''' </summary>
    Private Function SplitTimeSheet(ByVal pField As String) As String()
        Dim i As Integer, cnt As Integer
        Dim vText As String
        Dim vChar As String, vPrevChar As String
        ' The array holds 11 slots, 0 to 10, so at most 11 tokens fit. A twelfth run would raise
        ' an index error, which TimeSheetCount's handler then passes on.
        Dim vResult(10) As String

        cnt = 0
        vText = ""
        vPrevChar = ""
        For i = 1 To Len(pField)
            vChar = Mid(pField, i, 1)
            ' A character stays in the current run when it and the previous character are both
            ' number-like, or when neither is. A switch between the two kinds starts a new token.
            If vChar = "" Then
            ElseIf ((IsNumeric(vChar) OrElse (vChar = ",") OrElse (vChar = ".") OrElse (vChar = "-")) AndAlso
                    (IsNumeric(vPrevChar) OrElse (vPrevChar = ",") OrElse (vPrevChar = ".") OrElse (vPrevChar = "-"))) OrElse
                   Not ((IsNumeric(vChar)) OrElse (vChar = ",") OrElse (vChar = ".") OrElse (vChar = "-") OrElse
                    (IsNumeric(vPrevChar)) OrElse (vPrevChar = ",") OrElse (vPrevChar = ".") OrElse (vPrevChar = "-")) Then
                vText = vText & vChar
            Else
                ' On the first character the previous one is "", so a leading digit reaches this
                ' branch with an empty run, and nothing is stored before the new run begins.
                If Len(vText) > 0 Then
                    vResult(cnt) = vText
                    cnt = cnt + 1
                End If
                vText = vChar
            End If
            vPrevChar = vChar
        Next i
        ' The last run has no following boundary, so it is stored after the loop.
        If Len(vText) > 0 Then
            vResult(cnt) = vText
        End If
        SplitTimeSheet = vResult

    End Function

#Region "Implementation"

    ''' <summary>
    ''' Runs a named command. When the caller passes no params, a fresh set is created, filled with
    ''' pID when it is nonzero, and handed back through the ByRef argument, so TimeSheetCount's Days
    ''' and Hours can still be read from it.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.NewISAFParams()
            If pID <> 0 Then
                ParamsValue(params, {"ID", "1"}) = pID
            End If
        End If
        ' Under Option Compare Text the name matches regardless of case. Any other name goes to
        ' the inner object.
        Select Case name

            Case "TimeSheetCount"
                Return TimeSheetCount(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Defines the inner object's schema and default query. Clear first means a repeated call
    ''' rebuilds the list instead of adding duplicates.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As ISAFField
        With mData.Fields
            .Clear()

            ' ID is the auto-increment primary key and is marked protected. It is also the
            ' clustered key that Attributes reports.
            vField = .newField()
            With vField
                .Name = "ID"
                .FType = SAFDataType.ftInteger
                .Attributes(ISAFFieldAttributeEnum.ftAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.ftProtected) = True
                .IndexType = IndexTypeEnum.ftPrimary
            End With
            .Add(vField)

            vField = .newField()
            With vField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.ftLongInteger
                .Attributes(ISAFFieldAttributeEnum.ftProtected) = True
            End With
            .Add(vField)

            ' ADDITIONALHOURS and D1..D31 all use money type with size 16. They are the columns
            ' TimeSheetCount reads, added here in text order, so D10 follows D1.
            vField = .newField()
            With vField
                .Name = "ADDITIONALHOURS"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D1"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D10"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D11"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D12"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D13"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D14"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D15"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D16"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D17"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D18"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D19"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D2"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D20"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D21"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D22"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D23"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D24"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D25"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D26"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D27"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D28"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D29"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D3"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D30"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D31"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D4"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D5"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D6"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D7"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D8"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "D9"
                .FType = SAFDataType.ftMoney
                .Size = 16
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)

            ' DAYCOUNT and HOURCOUNT are marked ftNoSave. TimeSheetCount does not fill them,
            ' because it writes its totals to params instead.
            vField = .newField()
            With vField
                .Name = "DAYCOUNT"
                .FType = SAFDataType.ftMoney
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ftNoSave) = True
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)
            vField = .newField()
            With vField
                .Name = "HOURCOUNT"
                .FType = SAFDataType.ftMoney
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ftNoSave) = True
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)

            vField = .newField()
            With vField
                .Name = "ISTAXFREEINCOME"
                .FType = SAFDataType.ftBoolean
                ' The default is given as the text "TRUE" for a boolean field.
                .DefaultValue = "TRUE"
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)

            vField = .newField()
            With vField
                .Name = "MONTHNUM"
                .FType = SAFDataType.ftLongInteger
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)

            vField = .newField()
            With vField
                .Name = "YEARNUM"
                .FType = SAFDataType.ftLongInteger
                .Attributes(ISAFFieldAttributeEnum.ftSystem) = True
            End With
            .Add(vField)

            ' IDWRPERSON is mandatory and indexed. It matches the secondary index
            ' I_WRPersonTimeSheet_IDWRPERSON listed under ftClusterOptions in Attributes.
            vField = .newField()
            With vField
                .Name = "IDWRPERSON"
                .FType = SAFDataType.ftInteger
                .Attributes(ISAFFieldAttributeEnum.ftProtected) = True
                .Attributes(ISAFFieldAttributeEnum.ftMandatory) = True
                .IndexType = IndexTypeEnum.ftIndex
            End With
            .Add(vField)
            ' WRPERSON is a link field that resolves a WRPERSON record through the query "ID=<?>",
            ' with the link's ID property bound to this row's IDWRPERSON value.
            vField = .newField()
            With vField
                .Name = "WRPERSON"
                .FType = SAFDataType.ftLink
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.laExclusive
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(vField)
        End With
        mData.Query = "SELECT * FROM WRPERSONTIMESHEET"

    End Sub

#Region "ISAFObject"
    ''' <summary>
    ''' The type name returned here matches the class part of the ProgId.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "WRPersonTimeSheet"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record-navigation and editing members that follow pass their arguments
    ''' unchanged to mData and return its result.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, _
                            Optional ByVal deep As Boolean = False, _
                            Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, _
                            Optional ByVal start As Object = Nothing, _
                            Optional ByVal fields As Object = Nothing, _
                            Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The Let form goes through the Field property, so dotted names get the same handling in both
    ''' forms.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reads go directly to mData. Writes are routed by value kind and by whether the name contains
    ''' a dot.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned by reference. Strings and plain values go
            ' through let_Field, or through the dotted-path branch.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A name such as "WRPERSON.X" writes field X of the record held in the WRPERSON
                ' link field. The split happens at the first dot only.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Mandatory and protected are switched on for mData before the linked record
                    ' is reached.
                    mData.let_Attributes(ISAFObjectAttributeEnum.ftMandatory Or _
                                         ISAFObjectAttributeEnum.ftProtected, True)
                    Dim vName As String
                    Dim vRec As ISAFObject
                    Dim i As Integer

                    ' For "WRPERSON.X" the first dot is at position 9, so vName is "WRPERSON" and
                    ' the rest, "X", names the field on the linked record.
                    i = InStr(1, pIndex, ".", CompareMethod.Binary)
                    vName = Left(pIndex, i - 1)
                    vRec = mData.Field(vName)

                    vRec.Field(Mid(pIndex, i + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property


    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Reports the inner object's validity. When it is invalid, the status text is kept so that
    ''' Attributes(ftFStatus) can return it later.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = mData.IsValid

            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ftFStatus)
                Exit Property
            End If

            If mData.EOF Then
                Exit Property
            End If


        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' The Let form goes through the Attributes property, so reference and value arguments are
    ''' routed the same way in both forms.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case (index)
                ' The index layout is built fresh on each request: clustered and primary on ID,
                ' plus one secondary index on IDWRPERSON.
                Case ISAFObjectAttributeEnum.ftClusterOptions
                    params = mSAFConnect.Parent.NewISAFParams()
                    ParamsValue(params, {"Clustered"}) = "ID"
                    ParamsValue(params, {"Primary"}) = "ID"
                    ParamsValue(params, {"I_WRPersonTimeSheet_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
                    Return params
                ' This returns the text saved by the last failed IsValid check, not the inner
                ' object's own status.
                Case ISAFObjectAttributeEnum.ftFStatus
                    Return mErrorDescription
                ' Disposed and add-new mode always read as False here, whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.ftDisposed
                    Return False
                Case ISAFObjectAttributeEnum.ftAddNewMode
                    Return False
                Case ISAFObjectAttributeEnum.ftDebugMode
                    Return 3159
                ' Every other attribute is read from mData.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned by reference, and other values go through
            ' let_Attributes, just as in the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The inner object is created only on the first assignment. Later assignments change
            ' mSAFConnect but leave mData bound to the first connection.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object's parent is set to this wrapper, and its fields are defined
                ' only after it has its own connection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' The parent is stored and returned as it is. Nothing in this class reads it for its own work.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
#End Region

#End Region

End Class
