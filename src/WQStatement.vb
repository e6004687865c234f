Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Scripting
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Imports Mellaria.SAF.ServFunctions
Imports WinWrap.Basic

''' <summary>
''' COM-visible business object for a statement definition. It implements ISAFObject by wrapping an
''' inner generic ISAFObject (mData) and forwarding most members to it. On top of that it adds
''' validation, the upkeep of system fields when saving, and two named operations reached through
''' Execute. AfterUpdate syntax-checks the rows' formulas, and MakeQuery fills WPStatmAmount with
''' computed amounts for the current user. Every member reads mData or mSAFConnect, and mData is
''' created only when SAFConnect is first assigned, so SAFConnect must be set before anything else
''' is called.
''' </summary>
<ProgId("WQStatement_NET.WQStatement"), ClassInterface(ClassInterfaceType.None), ComVisible(True), ComDefaultInterface(GetType(ISAFObject))> _
Public Class WQStatement
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect property. It is used for raw SQL, user options,
    ''' translated texts, the current user ID and the language that picks message text.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object obtained from the connection. It holds the fields defined in InitFields
    ''' and the current record, and it receives every call this class does not handle itself. It
    ''' stays Nothing until SAFConnect is set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; unlike most members it is not forwarded to
    ''' mData.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last message produced by IsValid or Update. It is returned when the ErrorText attribute is
    ''' read through this object.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Declared WithEvents so that its DoEvents event reaches tScript_DoEvents. MakeQuery creates a
    ''' fresh engine here for each work-data row and disposes of it afterwards. The local engine in
    ''' AfterUpdate is not connected to that handler.
    ''' </summary>
    Private WithEvents tScript As BasicNoUIObj
    ''' <summary>
    ''' Dictionary handed to the formula script under the name SV. The generated ComputeAll function
    ''' adds one entry per formula variable, and ComputeScripts reads them back to update
    ''' WPStatmAmount. It is cleared and released together with tScript.
    ''' </summary>
    Private mScriptValues As Dictionary

    ''' <summary>
    ''' Assigned as the Secret of every script engine before Initialize, both in AfterUpdate and in
    ''' MakeQuery.
    ''' </summary>
    Friend Const SAXKey As String = "{00000000-0000-0000-0000-000000000000}"

    ''' <summary>
    ''' Despite its name, returns True when S can be used as a script identifier. The first
    ''' character must be an ASCII letter, underscore, dot or one of the listed accented letters;
    ''' every later character may also be a digit. Because S is ByRef it is trimmed in the caller's
    ''' variable, although the callers here pass expressions. Examples: "Sum_2" gives True, while
    ''' "2Sum" and "Net pay" give False. An empty or blank string gives False because the result is
    ''' never set.
    ''' </summary>
    Private Function IsKeyword(ByRef S As String) As Boolean
        Dim i As Integer, iChar As Integer
        ' Trimming first means leading or trailing blanks never cause a rejection, and a value
        ' made only of blanks reaches the empty check below.
        S = Trim(S)
        ' Leaving here keeps the default False, so an empty name is never accepted.
        If Len(S) = 0 Then
            Exit Function
        End If
        ' Only this first-character test leaves out the digit range, so a name such as "1Total" is
        ' rejected here even though the loop below accepts digits.
        iChar = AscW(Left$(S, 1))
        ' Code points 97 to 122 and 65 to 90 are the ASCII lower and upper case letters. The
        ' nested tests reject the character only when it matches none of the allowed groups.
        If iChar < 97 Or iChar > 122 Then
            If iChar < 65 Or iChar > 90 Then
                If iChar <> 95 And iChar <> 46 Then '_ means also .
                    If iChar <> AscW("ä") And iChar <> AscW("Ä") Then
                        If iChar <> AscW("õ") And iChar <> AscW("Õ") Then
                            If iChar <> AscW("ö") And iChar <> AscW("Ö") Then
                                If iChar <> AscW("ü") And iChar <> AscW("Ü") Then
                                    Exit Function ' No good: 1st char not a letter
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' The loop visits the first character again, which has already passed, and accepts digits
        ' (48 to 57) from here on. Any other character, such as a space or a hyphen, makes the
        ' function return False.
        For i = 1 To Len(S)
            iChar = AscW(Mid$(S, i, 1))
            If iChar < 48 Or iChar > 57 Then
                If iChar > 122 Or iChar < 97 Then
                    If iChar > 90 Or iChar < 65 Then
                        If iChar <> 95 And iChar <> 46 Then '_ means also .
                            If iChar <> AscW("ä") And iChar <> AscW("Ä") Then
                                If iChar <> AscW("õ") And iChar <> AscW("Õ") Then
                                    If iChar <> AscW("ö") And iChar <> AscW("Ö") Then
                                        If iChar <> AscW("ü") And iChar <> AscW("Ü") Then
                                            Exit Function ' No good
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        ' Reached only when every character has passed the tests above.
        IsKeyword = True
    End Function

    ''' <summary>
    ''' Runs the inner object's generic checks first and copies its error text, so callers reading
    ''' ErrorText from this object see it. A record at EOF counts as valid. Otherwise the Code field
    ''' must be neither DBNull nor an empty string. The message is built from two translated strings
    ''' joined without a separator.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not (mData.IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ErrorText)
                Return False
            End If

            If mData.EOF Then ' Should not save EOF record (happens when new record was entered and cancelled)
                Return True
            End If
            ' OrElse stops CStr from being applied to a DBNull value when Code is missing.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Prepares system fields before saving. DXCode is generated when empty, or copied from Code
    ''' when the user option UpdateRegisterXML is on. TS gets the current time and bit 256 of
    ''' SYS_FLAGS is cleared. If CheckUniqueFields reports a clash, the update is cancelled, the
    ''' message is stored and False is returned; otherwise the inner Update result is returned.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        ' A non-empty DXCode is kept as it is unless the UpdateRegisterXML option is set, in which
        ' case it follows Code on every save.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML") Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' The expression x And (x Xor 256) keeps every bit except 256. For 257: 257 Xor 256 is 1,
        ' and 257 And 1 is 1. For 1: 1 Xor 256 is 257, and 1 And 257 is still 1.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))   'Clear flag 256 of SYS_FLAGS

        Dim res As String
        ' The uniqueness check runs after DXCode and TS are filled in, so a freshly generated
        ' DXCode is part of what is checked.
        res = CheckUniqueFields(mData)
        If res <> "" Then
            ' The update is cancelled through this object's own CancelUpdate. The message is then
            ' stored both as the inner object's ErrorText and in mErrorDescription, so either path
            ' returns it.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.ErrorTextFocus) = False
            mData.Attributes(ISAFObjectAttributeEnum.ErrorText) = res
            mErrorDescription = res
            Return False
        End If
        ISAFObject_Update = mData.Update()
    End Function

    ''' <summary>
    ''' Checks the formulas of the statement rows belonging to the statement whose ID comes from the
    ''' ID/1 parameter. A first pass writes a stub function returning 1 for every ReportVar usable
    ''' as an identifier, so formulas can refer to one another. A second pass evaluates each
    ''' non-empty formula against those stubs. The first bad name or failing formula is reported
    ''' through the optional CallBack parameter and ends the check. The return value is never
    ''' assigned, so callers always get Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        ' Local engine used only for this check. It is not the WithEvents field, so its events are
        ' not handled.
        Dim vScript As BasicNoUIObj
        ' Collects the stub functions, one block per valid ReportVar, each starting with CRLF. The
        ' error lookup below splits it on the same separator.
        Dim vCode As String = ""
        Dim vPKey As ISAFObject
        Dim eMsg As String
        ' Filled from the CallBack parameter only when a message has to be shown. Without that
        ' parameter, errors are still found but not reported.
        Dim vCallback As ISAFCallback = Nothing

1:      On Error GoTo Err_Handler

2:      vScript = New BasicNoUIObj
3:      vScript.Secret = New Guid(SAXKey)
4:      vScript.Initialize()
5:      vScript.EventMode = True
6:      vScript.AddExtension("$Feature IgnoreOnErrorIntoWithError On")

7:      vPKey = mSAFConnect.Parent.InitObject( _
                "SELECT ReportVar, Formula FROM WQStatementRow WHERE IDWQStatement = " & _
                CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")), , , , SAFRecordSetType.SAFReadOnly)
8:      With vPKey
9:          Do While Not .EOF
                'Check whether report var name is VB keyword
10:             If IsKeyword(Replace(CStr(.Field("ReportVar")), ".", "_", , , CompareMethod.Text)) Then
11:                 vCode = vCode & vbCrLf & _
                    "Public Function " & Trim(Replace(CStr(.Field("ReportVar")), ".", "_", , , CompareMethod.Text)) & _
                    vbCrLf & vbTab & Trim(Replace(CStr(.Field("ReportVar")), ".", "_", , , CompareMethod.Text)) & "=1" & vbCrLf & _
                    "End Function"
12:             End If
13:             .NextRec()
14:         Loop
15:         .FirstRec()
16:         Do While Not .EOF
                'Check for formula - in that case create function
17:             If CStr(.Field("Formula")) <> "" Then
                    'Check whether report var name is VB keyword
18:                 If Not IsKeyword(Replace(CStr(.Field("ReportVar")), ".", "_", , , CompareMethod.Text)) Then
19:                     Select Case CType(mSAFConnect.Attributes(ISAFConnectAttributeEnum.Language), SAFLanguageEnum)
                            ' Messages follow the connection's language: Estonian text for
                            ' Estonian, English for every other language.
                            Case SAFLanguageEnum.Estonian
20:                             eMsg = "Vigane lühinimi: " + CStr(.Field("ReportVar"))
                            Case Else
21:                             eMsg = "Incorrect formula name: " + CStr(.Field("ReportVar"))
22:                     End Select
23:                     If pParams.Exists("CallBack") Then
24:                         vCallback = SAFServFunctions.ParamsValue(pParams, "CallBack")
25:                         vCallback.MsgBox(1001, eMsg, )
26:                     End If
27:                     Exit Function
28:                 End If
                    'Syntax test
                    Dim sRes As String
29:                 vScript.Code = vCode
30:                 vScript.Run = True
31:                 sRes = vScript.Evaluate(Trim(CStr(.Field("Formula"))))
32:                 vScript.Run = False
33:                 If Not vScript.SyntaxCheck() Or Trim(sRes) = "" Then
34:                     Select Case CType(mSAFConnect.Attributes(ISAFConnectAttributeEnum.Language), SAFLanguageEnum)
                            ' A formula fails when the stub code does not pass SyntaxCheck or when
                            ' evaluating the formula gives a blank result. The message language is
                            ' chosen the same way as above.
                            Case SAFLanguageEnum.Estonian
35:                             eMsg = "Viga valemi kirjelduses: "
                            Case Else
36:                             eMsg = "Error in formula definiton: "
37:                     End Select
38:                     If vScript.Error.Line > 0 Then
                            Dim sa() As String
39:                         sa = Split(vCode, vbCrLf)
40:                         If Left(sa(vScript.Error.Line - 1), Len("Public Function ")) = "Public Function " Then
41:                             eMsg = eMsg & Mid(sa(vScript.Error.Line - 1), vScript.Error.Offset)
42:                         Else
43:                             eMsg = eMsg & If(CStr(.Field("ReportVar")) = "", Left(CStr(.Field("Formula")), 20) & "...", CStr(.Field("ReportVar")))
44:                         End If
45:                     Else
46:                         eMsg = eMsg & If(CStr(.Field("ReportVar")) = "", Left(CStr(.Field("Formula")), 20) & "...", CStr(.Field("ReportVar")))
47:                     End If
48:                     eMsg = eMsg & If(Trim(vScript.Error.Text) = "", "", " - " & vScript.Error.Text)
49:                     If pParams.Exists("CallBack") Then
50:                         vCallback = SAFServFunctions.ParamsValue(pParams, "CallBack")
51:                         vCallback.MsgBox(1001, eMsg, )
52:                     End If
53:                     Exit Function
54:                 End If
55:             End If
56:             .NextRec()
57:         Loop
58:     End With
59:     vPKey = Nothing

' Reached both after the loops finish normally and on any runtime error. The engine is shut down
' and disconnected either way, and the error is not re-raised, so the caller receives Nothing in
' both cases.
Err_Handler:
60:     If Not vScript Is Nothing Then
61:         vScript.Shutdown()
62:         vScript.Disconnect()
63:         vScript = Nothing
64:     End If
65:     vPKey = Nothing
    End Function

    ''' <summary>
    ''' Handles the DoEvents event of the engine held in tScript while MakeQuery's formulas run,
    ''' passing control on to Util.DoEvents.
    ''' </summary>
    Private Sub tScript_DoEvents() Handles tScript.DoEvents
        Util.DoEvents()
    End Sub

    ''' <summary>
    ''' Fills WPStatmAmount for the current user with one row per statement row and work-data entry.
    ''' Work data is either one row per selected person (IsGrouping = "WRPerson") or a single row
    ''' with ID 0 standing for all selected persons. Each statement row is stored as a formula
    ''' placeholder, a constant, or a computed query amount. Formulas are then evaluated for each
    ''' work-data entry by ComputeScripts, and SwitchCurFields runs last. The result is True on
    ''' success and Nothing when stopped early; runtime errors are re-raised after cleanup.
    ''' </summary>
    Public Function MakeQuery(ByRef pParams As ISAFParams) As Object
        ' Stays Nothing when no CallBack parameter is given. All the notifications below are then
        ' skipped, so the run cannot be cancelled.
        Dim nCallBack As ISAFCallback = Nothing
        ' These three hold the error details captured at Err_Handler before On Error Resume Next
        ' clears them, so the original error can be raised again.
        Dim sErrMsg As String
        Dim nErrNo As Integer
        Dim nErrLine As Integer

        ' Statement ID from the ID/1 parameter. Before anything is computed, this user's earlier
        ' WPStatmAmount rows for this statement are deleted and the cache is refreshed. After
        ' that, every insert and update uses this ID.
        Dim nIDwqstatement As Integer
        ' Query description passed to SAFQuery.MakeQuery. The branches that use it fill in its
        ' table names again each time. However, FilterRenamed set in the person-count branch
        ' carries over until another branch assigns it.
        Dim vInfo As SAFQuery.QueryInfo
        ' WQStatementRow rows of the statement ordered by SortNo, opened read-only. They are also
        ' passed to ComputeScripts, which walks them twice per call.
        Dim nStatmRows As ISAFObject
        ' WQList object whose MakeQuery operation produces sums or SQL text for the query-based
        ' rows.
        Dim oQueryData As ISAFObject
        ' A fresh parameter set for each query-based row, holding that row's date range and query
        ' options. It is released after the row's insert.
        Dim vParams As ISAFParams
        ' Resolved by GetDates for each query row. GetDates can leave them unchanged, in which
        ' case the previous row's dates are used again.
        Dim vBeginDate As Date
        Dim vEndDate As Date
        ' Reused for several short-lived objects in turn: condition existence checks, person
        ' counts, the WRHoliday object, and finally each person's WPStatmAmount rows handed to
        ' ComputeScripts.
        Dim nStatmAmounts As ISAFObject
        ' WorkDayHours of a single person, opened and released once per person in the
        ' calendar-hours loop.
        Dim nWorkPeriod As ISAFObject
        ' First holds the WHERE condition for WRPerson, and later the SQL text generated by the
        ' query builders.
        Dim vSQL As String
        ' Written to the Amount column, while nAmountBase and nAmountRef go to AmountBase and
        ' AmountRef. In the calendar branch nAmountBase briefly holds the hours per workday.
        Dim nQuantity As Decimal
        Dim nAmountBase As Decimal
        Dim nAmountRef As Decimal
        ' When not grouping, this is the single row from SELECT TOP 1 (0) AS ID FROM WRPerson.
        ' That row exists only if WRPerson has at least one row; with an empty table the run stops
        ' before any amount is written.
        Dim nWorkData As ISAFObject
        ' Persons employed during the period for the calendar branch, one row per person.
        Dim nWorkDataQuery As ISAFObject
        ' Comma-separated IDs of the persons matching the filter, built only when not grouping by
        ' person. Wherever the work-data ID is 0 it narrows counts and sums; an empty list means
        ' no narrowing.
        Dim vWPersonIDs As String = ""
        ' Set when any formula row has been written, which triggers the script pass after the main
        ' loop.
        Dim vCalculateCount As Boolean

1:      vInfo = Nothing
        ' Example of the filter built next: WRPersonIDs "3,5" and WRPersonCatIDs "2" give ID In
        ' (3,5) AND Exists (SELECT * FROM EREmployeeCatRel ERC WHERE ... AND ERC.IDEREmployeeCat
        ' In (2)).
        vSQL = ""
2:      On Error GoTo Err_Handler

3:      nIDwqstatement = SAFServFunctions.ParamsValue(pParams, "ID", "1")

4:      UIStrings.gSAFLanguage = mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.Language)

5:      If pParams.Exists("CallBack") Then
6:          nCallBack = SAFServFunctions.ParamsValue(pParams, "CallBack")
7:      End If

8:      If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
9:          If Not (nCallBack.Notify(LogMsgId:=1001, _
                NotifyType:=enuSAFNotifies.notifyProgress, _
                NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingQuery))) Then
                ' A False from Notify means the user cancelled. Jumping to the handler with no
                ' error pending skips the re-raise, so the function returns Nothing.
                GoTo Err_Handler
            End If
10:     End If

        'Delete earlier statm amounts
11:     mSAFConnect.ExecuteSQL("DELETE FROM WPStatmAmount WHERE IDSAFUser = " & mSAFConnect.UserID & " AND IDWQSTATEMENT = " & CStr(nIDwqstatement), SQLExecuteEnum.SAFSQLExecuteDirect)
12:     mSAFConnect.Execute("RefreshCache")

        'Create WorkData with condition
13:     If Trim(SAFServFunctions.ParamsValue(pParams, "WRPersonIDs")) <> "" Then
14:         vSQL = "ID In (" & SQLIDList(Trim(SAFServFunctions.ParamsValue(pParams, "WRPersonIDs"))) & ")"
15:     End If

16:     If Trim(SAFServFunctions.ParamsValue(pParams, "WRPersonCatIDs")) <> "" Then
17:         vSQL = vSQL & If(vSQL = "", "", " AND ") & _
            "Exists (SELECT * FROM EREmployeeCatRel ERC WHERE ERC.IDEREmployee = WRPerson.IDEREmployee" & _
                    " AND ERC.IDEREmployeeCat In (" & SQLIDList(Trim(SAFServFunctions.ParamsValue(pParams, "WRPersonCatIDs"))) & "))"
18:     End If

19:     If CStr(SAFServFunctions.ParamsValue(pParams, "IsGrouping")) = "WRPerson" Then
            ' Iga isiku kohta eraldi rida
20:         nWorkData = mSAFConnect.Parent.InitObject( _
                    "SELECT ID FROM WRPerson " & If(vSQL = "", "", "WHERE ") & vSQL & " ORDER BY Code", , , , SAFRecordSetType.SAFNoSQL)
21:     Else
22:         If Len(vSQL) > 0 Then
23:             nWorkData = mSAFConnect.Parent.InitObject( _
                    "SELECT DISTINCT ID FROM WRPerson " & If(vSQL = "", "", "WHERE ") & vSQL, , , , SAFRecordSetType.SAFNoSQL)
24:             Do While Not nWorkData.EOF
25:                 vWPersonIDs = vWPersonIDs & CStr(nWorkData.Field("ID")) & ","
26:                 nWorkData.NextRec()
27:             Loop
28:             If Len(vWPersonIDs) > 0 Then
29:                 vWPersonIDs = Left(vWPersonIDs, Len(vWPersonIDs) - 1)
30:             End If
31:         End If
32:         nWorkData = mSAFConnect.Parent.InitObject( _
                    "SELECT TOP 1 (0) AS ID FROM WRPerson", , , , SAFRecordSetType.SAFNoSQL)
33:     End If
34:     If nWorkData.EOF Then
35:         GoTo Err_Handler
36:     End If

37:     nStatmRows = mSAFConnect.Parent.InitObject( _
                "WQStatementRow", "SortNo", _
                "IDWQStatement=" & nIDwqstatement, , SAFRecordSetType.SAFReadOnly)
38:     oQueryData = mSAFConnect.Parent.NewObject("WQList")

39:     With nStatmRows
40:         If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
41:             If Not .EOF Then
42:                 If Not (nCallBack.Notify(LogMsgId:=1001, _
                        NotifyType:=enuSAFNotifies.notifyInitialise, _
                        NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingQuery), _
                        LogData:=.Count * nWorkData.Count)) Then
                        ' Cancelling at initialisation leaves directly. No script engine exists
                        ' yet, so the handler has nothing to release.
                        Exit Function
                    End If
43:             End If
44:         End If
45:         While Not .EOF ' Query rows
46:             nWorkData.FirstRec()
47:             While Not nWorkData.EOF
48:                 nQuantity = 0
49:                 If Len(Trim(.Field("Formula"))) > 0 Then
                        'Formula-based statmamount
50:                     mSAFConnect.ExecuteSQL( _
                                "INSERT INTO WPStatmAmount (Name, Description, ReportData, SortNo" & Chr(13) & Chr(10) & vbTab & _
                                ", IDWQStatement, IDWQStatementRow, IDSAFUser, IDWRPerson)" & Chr(13) & Chr(10) & _
                                "VALUES ('" & Replace(Trim(.Field("ReportVar")), "'", "''") & "', '" & _
                                Replace(Trim(.Field("Description")), "'", "''") & "', 'Formula', " & _
                                CStr(.Field("SortNo")) & Chr(13) & Chr(10) & vbTab & _
                                ", " & CStr(nIDwqstatement) & _
                                ", " & CStr(.Field("ID")) & _
                                ", " & mSAFConnect.UserID & _
                                ", " & CStr(nWorkData.Field("ID")) & ")", SQLExecuteEnum.SAFSQLExecuteCommit)
51:                     If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
52:                         If Not (nCallBack.Notify(LogMsgId:=1001, _
                                NotifyType:=enuSAFNotifies.notifyProgress, _
                                NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingQuery))) Then
                                ' Cancellation between rows works the same way as the first Notify
                                ' check: the handler runs, nothing is raised and the result stays
                                ' Nothing.
                                GoTo Err_Handler
                            End If
53:                     End If
54:                     vCalculateCount = True
55:                 ElseIf Len(Trim(.Field("ReportData"))) > 0 Then
                        'Constant-based statmamount
56:                     mSAFConnect.ExecuteSQL( _
                                "INSERT INTO WPStatmAmount (Name, Description, ReportData, SortNo" & Chr(13) & Chr(10) & vbTab & _
                                ", IDWQStatement, IDWQStatementRow, IDSAFUser, IDWRPerson)" & Chr(13) & Chr(10) & _
                                "VALUES ('" & Replace(Trim(.Field("ReportVar")), "'", "''") & "', '" & _
                                Replace(Trim(.Field("Description")), "'", "''") & "', '" & _
                                Replace(Trim(.Field("ReportData")), "'", "''") & "', " & _
                                CStr(.Field("SortNo")) & Chr(13) & Chr(10) & vbTab & _
                                ", " & CStr(nIDwqstatement) & _
                                ", " & CStr(.Field("ID")) & _
                                ", " & mSAFConnect.UserID & _
                                ", " & CStr(nWorkData.Field("ID")) & ")", SQLExecuteEnum.SAFSQLExecuteCommit)
57:                     If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
58:                         If Not (nCallBack.Notify(LogMsgId:=1001, _
                                NotifyType:=enuSAFNotifies.notifyProgress, _
                                NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingQuery))) Then
                                GoTo Err_Handler
                            End If
59:                     End If
60:                 Else

                        'Compute periods
61:                     GetDates(.Field("BRPeriod"), SAFServFunctions.ParamsValue(pParams, "BeginDate"), SAFServFunctions.ParamsValue(pParams, "EndDate"), _
                                vBeginDate, vEndDate)
62:                     vParams = mSAFConnect.Parent.NewISAFParams()
63:                     SAFServFunctions.ParamsValue(vParams, "BeginDate") = vBeginDate
64:                     SAFServFunctions.ParamsValue(vParams, "BeginDate", "Type") = SAFDataType.SAFDateTimeType
65:                     SAFServFunctions.ParamsValue(vParams, "EndDate") = vEndDate
66:                     SAFServFunctions.ParamsValue(vParams, "EndDate", "Type") = SAFDataType.SAFDateTimeType

67:                     If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
68:                         If Not (nCallBack.Notify(LogMsgId:=1001, _
                                NotifyType:=enuSAFNotifies.notifyProgress, _
                                NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingQuery))) Then
                                GoTo Err_Handler
                            End If
69:                     End If

                        'Calculate statm amount
70:                     Select Case CStr(.Field("QuantField"))
                            ' Counts days over the period for the first WRPerson row found, not
                            ' for the current work-data entry, by calling WorkdayCount with
                            ' Calendar set. The WorkDays result is used for all three amounts.
                            Case "PeriodCalendarDays"
                                ' WRHoliday object providing WorkdayCount. Its results come back
                                ' in the same parameter set as WorkDays, HoliDays and HourCount.
                                Dim nHoliday As ISAFObject
                                Dim nWRPerson As ISAFObject
71:                             nHoliday = mSAFConnect.Parent.NewObject("WRHoliday")
72:                             nWRPerson = mSAFConnect.Parent.InitObject("SELECT TOP 1 ID FROM WRPerson", , , , SAFRecordSetType.SAFNoSQL)
73:                             SAFServFunctions.ParamsValue(vParams, "IDWRPerson") = nWRPerson.Field("ID")
74:                             SAFServFunctions.ParamsValue(vParams, "Calendar") = True
75:                             nHoliday.Execute("WorkdayCount", vParams)
76:                             nQuantity = SAFServFunctions.ParamsValue(vParams, "WorkDays")
77:                             nAmountBase = nQuantity
78:                             nAmountRef = nQuantity
79:                             nWRPerson = Nothing
80:                             nHoliday = Nothing

                            ' Sums WorkdayCount results over each person employed in the period:
                            ' WorkBeginDate not after the end date, and WorkEndDate before 1900 or
                            ' not before the begin date. The sum is limited to the current person
                            ' or to vWPersonIDs. Hours use the person's WorkDayHours, else the
                            ' Wages/WorkDayHours option, else 8. Holiday names take HoliDays times
                            ' hours, Calendar names take WorkDays times hours, and tariff hours
                            ' take WorkDays times hours minus HourCount. For TariffHours, 20
                            ' workdays at 8 hours with HourCount 4 gives 156. Names containing
                            ' Person first build a condition filter through SAFQuery when
                            ' WQStatmCondition rows exist.
                            Case "CalendarDays", "CalendarHours", "CalendarHolidayDays", "CalendarHolidayHours", _
                                 "HolidayDays", "HolidayHours", "TariffDays", "TariffHours", _
                                 "PersonCalendarDays", "PersonCalendarHours", "PersonTariffDays", "PersonTariffHours"
81:                             If CStr(.Field("QuantField")) Like "*Calendar*" Then
82:                                 SAFServFunctions.ParamsValue(vParams, "Calendar") = True
83:                             End If
84:                             If CStr(.Field("QuantField")) Like "*Person*" Then
85:                                 nStatmAmounts = mSAFConnect.Parent.InitObject( _
                                        "SELECT TOP 1 ID " & vbCrLf & _
                                        "FROM WQStatmCondition " & vbCrLf & _
                                        "WHERE IDWQStatementRow = " & CStr(.Field("ID")), , , , SAFRecordSetType.SAFNoSQL)
86:                                 If Not nStatmAmounts.EOF Then
87:                                     nStatmAmounts = Nothing
88:                                     SAFServFunctions.ParamsValue(vParams, "ID", "1") = .Field("IDWQList")
89:                                     SAFServFunctions.ParamsValue(vParams, "IDWQStatementRow") = .Field("ID")
90:                                     SAFServFunctions.ParamsValue(vParams, "PeriodType") = .Field("PeriodType")
91:                                     SAFServFunctions.ParamsValue(vParams, "SwitchDB_CR") = False
92:                                     SAFServFunctions.ParamsValue(vParams, "SQLOnly") = True
93:                                     SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "Amount"
94:                                     With vInfo
95:                                         .HeaderTable = "WRPersonWork"
96:                                         .RowTable = "WRPerson"
97:                                         .RowIDField = "ID"
98:                                         .OutputTable = "WQReportRow"
99:                                         .QueryTable = "WQStatement"
100:                                        .QueryRowTable = "WQListRow"
101:                                        .QueryIDField = "IDWQList"
102:                                        .StatmTable = "WQStatmCondition"
103:                                        .StatmIDField = "IDWQStatementRow"
104:                                        .SortTable = ""
105:                                        .SortIDField = ""
106:                                        .FilterRenamed = ""
107:                                    End With
108:                                    SAFQuery.MakeQuery(mSAFConnect, vInfo, vParams)
109:                                    vSQL = SAFServFunctions.ParamsValue(vParams, "SQL")
110:                                    SAFServFunctions.ParamsValue(vParams, "Filter") = "ID IN (SELECT " & _
                                            Mid(vSQL, InStr(1, vSQL, "FROM WRPerson ", CompareMethod.Text) + Len("FROM WRPerson "), 3) & _
                                            ".ID " & Mid(vSQL, InStr(1, vSQL, "FROM WRPerson ", CompareMethod.Text)) & ")"
111:                                End If
112:                            End If

113:                            nQuantity = 0
114:                            nStatmAmounts = mSAFConnect.Parent.NewObject("WRHoliday")
115:                            nWorkDataQuery = mSAFConnect.Parent.InitObject( _
                                    "SELECT ID " & vbCrLf & _
                                    "FROM WRPerson A " & vbCrLf & _
                                    "WHERE A.WorkBeginDate <= " & SQLDate(vEndDate) & vbCrLf & _
                                    vbTab & "AND (Year(A.WorkEndDate) < 1900 OR A.WorkEndDate >= " & SQLDate(vBeginDate) & ") " & vbCrLf & _
                                    If(CInt(nWorkData.Field("ID")) = 0, If(vWPersonIDs = "", "", " AND A.ID In (" & vWPersonIDs & ")"), " AND A.ID = " & CStr(nWorkData.Field("ID"))), , , , SAFRecordSetType.SAFAddRow)
116:                            Do While Not nWorkDataQuery.EOF
117:                                SAFServFunctions.ParamsValue(vParams, "IDWRPerson") = nWorkDataQuery.Field("ID")

118:                                If CStr(.Field("QuantField")) Like "*Person*" Then
119:                                    SAFServFunctions.ParamsValue(vParams, "CountPersonWorkTime") = True
120:                                End If
121:                                nStatmAmounts.Execute("WorkdayCount", vParams)
122:                                If CStr(.Field("QuantField")) Like "*Hours" Then
123:                                    nWorkPeriod = mSAFConnect.Parent.InitObject( _
                                            "SELECT WorkDayHours " & vbCrLf & _
                                            "FROM WRPerson WHERE ID = " & CStr(nWorkDataQuery.Field("ID")), , , , SAFRecordSetType.SAFNoSQL)
124:                                    nAmountBase = nWorkPeriod.Field("WorkDayHours")
125:                                    nWorkPeriod = Nothing
126:                                    If nAmountBase = 0 Then
127:                                        nAmountBase = CInt(mSAFConnect.GetUserOption(0, "Wages", "WorkDayHours"))
128:                                    End If
129:                                    If nAmountBase = 0 Then
130:                                        nAmountBase = 8
131:                                    End If

132:                                    If CStr(.Field("QuantField")) Like "*Holiday*" Then
133:                                        nQuantity = nQuantity + CDec(SAFServFunctions.ParamsValue(vParams, "HoliDays")) * nAmountBase
134:                                    ElseIf CStr(.Field("QuantField")) Like "*Calendar*" Then
135:                                        nQuantity = nQuantity + CDec(SAFServFunctions.ParamsValue(vParams, "WorkDays")) * nAmountBase
136:                                    Else
137:                                        nQuantity = nQuantity + (CDec(SAFServFunctions.ParamsValue(vParams, "WorkDays")) * nAmountBase) - CDec(SAFServFunctions.ParamsValue(vParams, "HourCount"))
138:                                    End If
139:                                ElseIf CStr(.Field("QuantField")) Like "*HolidayDays" Then
140:                                    nQuantity = nQuantity + CDec(SAFServFunctions.ParamsValue(vParams, "HoliDays"))
141:                                Else
142:                                    nQuantity = nQuantity + CDec(SAFServFunctions.ParamsValue(vParams, "WorkDays"))
143:                                End If
144:                                nWorkDataQuery.NextRec()
145:                            Loop
146:                            nWorkDataQuery = Nothing
147:                            nAmountBase = nQuantity
148:                            nAmountRef = nQuantity


                            ' Counts persons employed in the period. PersonCountEnd requires
                            ' WorkEndDate on or after the end date; PersonCountFromWRPerson
                            ' requires it on or after the begin date. End dates before 1900 count
                            ' as open. Without WQStatmCondition rows the count is a direct query
                            ' on WRPerson. With such rows, SAFQuery builds the SQL using the
                            ' employment filter passed through FilterRenamed, and the select list
                            ' is then replaced by Count(DISTINCT alias.ID). The alias is taken as
                            ' the three characters at position 12 of the generated SQL. The count
                            ' fills all three amounts.
                            Case "PersonCountEnd", "PersonCountFromWRPerson"
149:                            nStatmAmounts = mSAFConnect.Parent.InitObject( _
                                    "SELECT TOP 1 ID " & vbCrLf & _
                                    "FROM WQStatmCondition " & vbCrLf & _
                                    "WHERE IDWQStatementRow = " & CStr(.Field("ID")), , , , SAFRecordSetType.SAFNoSQL)
150:                            If nStatmAmounts.EOF Then
151:                                nStatmAmounts = Nothing
152:                                nStatmAmounts = mSAFConnect.Parent.InitObject( _
                                        "SELECT Count(*) AS PersonCnt " & vbCrLf & _
                                        "FROM WRPerson A " & vbCrLf & _
                                        "WHERE A.WorkBeginDate <= " & SQLDate(vEndDate) & vbCrLf & _
                                        vbTab & "AND (Year(A.WorkEndDate) < 1900 OR A.WorkEndDate >= " & SQLDate(If(CStr(.Field("QuantField")) = "PersonCountEnd", vEndDate, vBeginDate)) & ") " & vbCrLf & _
                                        If(CInt(nWorkData.Field("ID")) = 0, If(vWPersonIDs = "", "", " AND A.ID In (" & vWPersonIDs & ")"), " AND A.ID = " & CStr(nWorkData.Field("ID"))), , , , SAFRecordSetType.SAFAddRow)
153:                            Else

154:                                nStatmAmounts = Nothing
155:                                SAFServFunctions.ParamsValue(vParams, "ID", "1") = .Field("IDWQList")
156:                                SAFServFunctions.ParamsValue(vParams, "IDWQStatementRow") = .Field("ID")
157:                                SAFServFunctions.ParamsValue(vParams, "PeriodType") = .Field("PeriodType")
158:                                SAFServFunctions.ParamsValue(vParams, "SwitchDB_CR") = False
159:                                SAFServFunctions.ParamsValue(vParams, "SQLOnly") = True
160:                                SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "Amount"
161:                                With vInfo
162:                                    .HeaderTable = "WRPersonWork"
163:                                    .RowTable = "WRPerson"
164:                                    .RowIDField = "ID"
165:                                    .OutputTable = "WQReportRow"
166:                                    .QueryTable = "WQStatement"
167:                                    .QueryRowTable = "WQListRow"
168:                                    .QueryIDField = "IDWQList"
169:                                    .StatmTable = "WQStatmCondition"
170:                                    .StatmIDField = "IDWQStatementRow"
171:                                    .SortTable = ""
172:                                    .SortIDField = ""
173:                                End With
174:                                vInfo.FilterRenamed = _
                                        "<ROW_ALIAS>.WorkBeginDate <= " & SQLDate(vEndDate) & _
                                        " AND (Year(<ROW_ALIAS>.WorkEndDate) < 1900 OR <ROW_ALIAS>.WorkEndDate >= " & SQLDate(If(CStr(.Field("QuantField")) = "PersonCountEnd", vEndDate, vBeginDate)) & ")" & vbCrLf & _
                                        If(CInt(nWorkData.Field("ID")) = 0, If(vWPersonIDs = "", "", " AND <ROW_ALIAS>.ID In (" & vWPersonIDs & ")"), " AND <ROW_ALIAS>.ID = " & CStr(nWorkData.Field("ID")))
175:                                SAFQuery.MakeQuery(mSAFConnect, vInfo, vParams)
176:                                vSQL = SAFServFunctions.ParamsValue(vParams, "SQL")
177:                                vSQL = "SELECT Count(DISTINCT " & Mid(vSQL, 12, 3) & ".ID) AS PersonCnt " & Mid(vSQL, InStr(vSQL, "FROM "))

178:                                nStatmAmounts = mSAFConnect.Parent.InitObject( _
                                        vSQL, , , , SAFRecordSetType.SAFNoSQLRowFilter)
179:                            End If
180:                            If Not nStatmAmounts Is Nothing Then
181:                                nQuantity = nStatmAmounts.Field("PersonCnt")
182:                            End If
                                'Leppimiseks
183:                            nAmountBase = nQuantity
184:                            nAmountRef = nQuantity

                            ' Has the WQList object produce SQL only for the row's query, then
                            ' counts distinct IDWRPerson values in it. A WHERE or AND condition is
                            ' added for the current person or for vWPersonIDs; whether "WHERE "
                            ' appears anywhere in the text decides which word joins it. The alias
                            ' again comes from position 12 of the SQL. Empty SQL gives 0.
                            Case "PersonCount"
185:                            SAFServFunctions.ParamsValue(vParams, "ID", "1") = .Field("IDWQList")
186:                            SAFServFunctions.ParamsValue(vParams, "IDWQStatementRow") = .Field("ID")
187:                            SAFServFunctions.ParamsValue(vParams, "PeriodType") = .Field("PeriodType")
188:                            SAFServFunctions.ParamsValue(vParams, "SwitchDB_CR") = False
189:                            SAFServFunctions.ParamsValue(vParams, "SQLOnly") = True
190:                            SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "Amount"
191:                            oQueryData.Execute("MakeQuery", vParams)
192:                            vSQL = Trim(SAFServFunctions.ParamsValue(vParams, "SQL"))

193:                            If Trim(vSQL) = "" Then
194:                                nQuantity = 0
195:                            Else
196:                                vSQL = "SELECT Count(DISTINCT " & Mid(vSQL, 12, 3) & ".IDWRPerson) AS PersonCnt " & Mid(vSQL, InStr(vSQL, "FROM ")) & _
                                        If(CInt(nWorkData.Field("ID")) <> 0, _
                                            If(InStr(vSQL, "WHERE ") > 0, " AND ", " WHERE ") & Mid(vSQL, 12, 3) & ".IDWRPerson = " & CStr(nWorkData.Field("ID")), _
                                            If(vWPersonIDs <> "", If(InStr(vSQL, "WHERE ") > 0, " AND ", " WHERE ") & Mid(vSQL, 12, 3) & ".IDWRPerson In (" & vWPersonIDs & ")", ""))
197:                                nStatmAmounts = mSAFConnect.Parent.InitObject( _
                                        vSQL, , , , SAFRecordSetType.SAFNoSQLRowFilter)
198:                                If Not nStatmAmounts Is Nothing Then
199:                                    nQuantity = nStatmAmounts.Field("PersonCnt")
200:                                End If
201:                            End If

                                'Leppimiseks
202:                            nAmountBase = nQuantity
203:                            nAmountRef = nQuantity

                            ' Sums fields through the WQList MakeQuery operation, limited to the
                            ' current person or to vWPersonIDs. An empty QuantField or "Amount"
                            ' requests Amount, AmountBase and AmountRef. "AmountBase" or
                            ' "AmountRef" puts that field first, and RptCurMode "REF" swaps the
                            ' two currency columns. For example, AmountBase with REF gives Amount
                            ' = sum of AmountRef, AmountBase = sum of AmountBase and AmountRef =
                            ' sum of AmountRef. Any other name requests that single field, whose
                            ' sum fills all three amounts.
                            Case Else
204:                            SAFServFunctions.ParamsValue(vParams, "ID", "1") = .Field("IDWQList")
205:                            SAFServFunctions.ParamsValue(vParams, "IDWQStatementRow") = .Field("ID")
206:                            SAFServFunctions.ParamsValue(vParams, "PeriodType") = .Field("PeriodType")
207:                            SAFServFunctions.ParamsValue(vParams, "SwitchDB_CR") = False

208:                            If CInt(nWorkData.Field("ID")) <> 0 Then
209:                                SAFServFunctions.ParamsValue(vParams, "WRPersonIDs") = CStr(nWorkData.Field("ID"))
210:                            ElseIf vWPersonIDs <> "" Then
211:                                SAFServFunctions.ParamsValue(vParams, "WRPersonIDs") = vWPersonIDs
212:                            End If

213:                            Select Case CStr(.Field("QuantField"))
                                    ' Three sum fields, so the count check after the query takes
                                    ' each value separately.
                                    Case "", "Amount"
214:                                    SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "Amount"
215:                                    SAFServFunctions.ParamsValue(vParams, "SumFields", "2", "Name") = "AmountBase"
216:                                    SAFServFunctions.ParamsValue(vParams, "SumFields", "3", "Name") = "AmountRef"
                                    Case "AmountBase"
217:                                    If CStr(SAFServFunctions.ParamsValue(pParams, "RptCurMode")) = "REF" Then ' Altern. K4itumisskeemi 3 valuutat
218:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "AmountRef"
219:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "2", "Name") = "AmountBase"
220:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "3", "Name") = "AmountRef"
221:                                    Else
222:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "AmountBase"
223:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "2", "Name") = "AmountBase"
224:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "3", "Name") = "AmountRef"
225:                                    End If
                                    Case "AmountRef"
226:                                    If CStr(SAFServFunctions.ParamsValue(pParams, "RptCurMode")) = "REF" Then
227:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "AmountBase"
228:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "2", "Name") = "AmountRef"
229:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "3", "Name") = "AmountBase"
230:                                    Else
231:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = "AmountRef"
232:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "2", "Name") = "AmountRef"
233:                                        SAFServFunctions.ParamsValue(vParams, "SumFields", "3", "Name") = "AmountBase"
234:                                    End If
                                    ' A single sum field, so its value is copied into all three
                                    ' amounts.
                                    Case Else
235:                                    SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Name") = .Field("QuantField")
236:                            End Select
237:                            oQueryData.Execute("MakeQuery", vParams)

238:                            If SAFServFunctions.ParamsCount(vParams, "SumFields") > 1 Then
239:                                nQuantity = SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Value")
240:                                nAmountBase = SAFServFunctions.ParamsValue(vParams, "SumFields", "2", "Value")
241:                                nAmountRef = SAFServFunctions.ParamsValue(vParams, "SumFields", "3", "Value")
242:                            Else
243:                                nQuantity = SAFServFunctions.ParamsValue(vParams, "SumFields", "1", "Value")
244:                                nAmountBase = nQuantity
245:                                nAmountRef = nQuantity
246:                            End If
247:                    End Select
                        'Insert statm amount into table
248:                    mSAFConnect.ExecuteSQL( _
                                "INSERT INTO WPStatmAmount (Name, Amount, AmountBase, AmountRef" & Chr(13) & Chr(10) & vbTab & _
                                ", Description, ReportData, BeginDate, EndDate, SortNo" & Chr(13) & Chr(10) & vbTab & _
                                ", IDWQStatement, IDWQStatementRow, IDSAFUser, IDWRPerson)" & Chr(13) & Chr(10) & _
                                "VALUES ('" & Replace(Trim(.Field("ReportVar")), "'", "''") & "', " & SQLDouble(nQuantity) & ", " & _
                                SQLDouble(nAmountBase) & ", " & SQLDouble(nAmountRef) & Chr(13) & Chr(10) & vbTab & _
                                ", '" & Replace(Trim(.Field("Description")), "'", "''") & "', 'Query', " & _
                                SQLDate(vBeginDate) & ", " & SQLDate(vEndDate) & ", " & _
                                CStr(.Field("SortNo")) & Chr(13) & Chr(10) & vbTab & _
                                ", " & CStr(nIDwqstatement) & _
                                ", " & CStr(.Field("ID")) & _
                                ", " & mSAFConnect.UserID & _
                                ", " & CStr(nWorkData.Field("ID")) & ")", SQLExecuteEnum.SAFSQLExecuteCommit)
249:                    vParams = Nothing
250:                    nStatmAmounts = Nothing
251:                End If
252:                nWorkData.NextRec()
253:            End While
254:            .NextRec()
255:        End While
256:    End With

        'Calculate formulas with script
257:    If vCalculateCount Then
258:        nWorkData.FirstRec()
259:        While Not nWorkData.EOF
260:            nStatmAmounts = mSAFConnect.Parent.InitObject( _
                        "SELECT * FROM WPStatmAmount " & vbCrLf & _
                        "WHERE IDSAFUser = " & mSAFConnect.UserID & " AND IDWQSTATEMENT = " & CStr(nIDwqstatement) & " AND IDWRPerson = " & CStr(nWorkData.Field("ID")), , , , SAFRecordSetType.SAFNoSQL)
261:            tScript = New BasicNoUIObj
262:            tScript.Secret = New Guid(SAXKey)
263:            tScript.Initialize()
264:            tScript.EventMode = True
265:            tScript.AddExtension("$Feature IgnoreOnErrorIntoWithError On")
266:            mScriptValues = New Dictionary
267:            tScript.AddExtension("-SV.", mScriptValues)

268:            If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
269:                If Not (nCallBack.Notify(LogMsgId:=1001, _
                        NotifyType:=enuSAFNotifies.notifyInitialise, _
                        NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingFormulas), _
                        LogData:=3)) Then
                        ' LogData is 3, the number of ComputeScripts calls that follow for this
                        ' work-data entry.
                        GoTo Err_Handler
                    End If
270:            End If

271:            If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
272:                If Not (nCallBack.Notify(LogMsgId:=1001, _
                        NotifyType:=enuSAFNotifies.notifyProgress, _
                        NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingFormulas), _
                        LogData:=0)) Then
                        ' A cancel here, or a False from ComputeScripts, jumps to the handler. The
                        ' handler releases the engine and the SV dictionary and returns Nothing
                        ' without raising, because ComputeScripts leaves no error pending.
                        GoTo Err_Handler
                    End If
273:            End If

274:            If Not ComputeScripts(nCallBack, tScript, nStatmAmounts, nStatmRows, nWorkData.Field("ID"), "Amount") Then
275:                GoTo Err_Handler
276:            End If

277:            If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
278:                If Not (nCallBack.Notify(LogMsgId:=1001, _
                        NotifyType:=enuSAFNotifies.notifyProgress, _
                        NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingFormulas))) Then
                        ' Each ComputeScripts call reuses the same engine and dictionary for
                        ' another amount column. ComputeScripts clears the dictionary first, so
                        ' values from the previous column cannot carry over.
                        GoTo Err_Handler
                    End If
279:            End If

280:            If Not ComputeScripts(nCallBack, tScript, nStatmAmounts, nStatmRows, nWorkData.Field("ID"), "AmountBase") Then
281:                GoTo Err_Handler
282:            End If

283:            If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
284:                If Not (nCallBack.Notify(LogMsgId:=1001, _
                        NotifyType:=enuSAFNotifies.notifyProgress, _
                        NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingFormulas))) Then
                        GoTo Err_Handler
                    End If
285:            End If

286:            If Not ComputeScripts(nCallBack, tScript, nStatmAmounts, nStatmRows, nWorkData.Field("ID"), "AmountRef") Then
287:                GoTo Err_Handler
288:            End If

289:            If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
290:                If Not (nCallBack.Notify(LogMsgId:=1001, _
                        NotifyType:=enuSAFNotifies.notifyProgress, _
                        NotifyText:=UIStrings.SStr(UIStrings.safStrings.str_BQS_ComputingFormulas))) Then
                        GoTo Err_Handler
                    End If
291:            End If

292:            tScript.Shutdown()
293:            tScript.Disconnect()
294:            tScript = Nothing
295:            nStatmAmounts = Nothing
296:            nWorkData.NextRec()
297:        End While
298:    End If

299:    If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "WPStatmAmount", pParams, _
            "IDSAFUser = " & mSAFConnect.UserID & " AND IDWQSTATEMENT = " & CStr(nIDwqstatement)) Then
300:        GoTo Err_Handler
301:    End If

302:    If Not nCallBack Is Nothing Then ' Show message in right-hand frame of the application
303:        If Not (nCallBack.Notify(LogMsgId:=1001, _
                NotifyType:=enuSAFNotifies.notifyProgress)) Then
                ' This last notification carries no text; a cancel here still skips setting the
                ' True result.
                GoTo Err_Handler
            End If
304:    End If

305:    MakeQuery = True

' Reached on errors, on cancellations and on normal completion alike. Erl gives the numeric label
' of the last labelled statement executed, and that label is added to the source
' "WQStatement.MakeReport:" when the error is raised again.
Err_Handler:
        nErrLine = Erl
        nErrNo = Err.Number
        sErrMsg = Err.Description

        ' From here on, errors during cleanup are ignored so they cannot replace the captured
        ' error.
        On Error Resume Next 'Don't take errors seriously anymore

306:    If Not tScript Is Nothing Then
307:        If Not mScriptValues Is Nothing Then
308:            mScriptValues.RemoveAll()
309:            mScriptValues = Nothing
310:        End If
311:        tScript.Shutdown()
312:        tScript.Disconnect()
313:        tScript = Nothing
314:    End If

315:    If nErrNo <> 0 Then
316:        Err.Raise(nErrNo, "WQStatement.MakeReport:" + CStr(nErrLine), sErrMsg)
317:    End If
    End Function

    ''' <summary>
    ''' Resolves a row's date range. A begin date from 1900 onwards means both given dates are used
    ''' unchanged. Otherwise, if the end date is also before 1900, the outputs keep their previous
    ''' values. If the row's period object is at EOF, the range runs from 30 Dec 1899 to the given
    ''' end. In the remaining case, CalcPeriod is called with the period ID and RefDate = end date,
    ''' and items 0 and 1 of the array it returns become begin and end. A result that is not an
    ''' array also leaves the outputs unchanged.
    ''' </summary>
    Private Sub GetDates(ByVal pPeriod As ISAFObject, ByVal pInBDate As Date, ByVal pInEDate As Date, _
                         ByRef pOutBDate As Date, ByRef pOutEDate As Date)
        Dim vRet As Object
        Dim vParams As ISAFParams

        ' Dates before 1900 are treated as not given, matching the Year < 1900 test that MakeQuery
        ' uses for open WorkEndDate values.
        If pInBDate < #1/1/1900# Then
            If pInEDate < #1/1/1900# Then
                Exit Sub
            End If
            If pPeriod.EOF Then
                ' This date lies before the 1900 cutoff, so the range is effectively open at the
                ' start.
                pOutBDate = #12/30/1899#
                pOutEDate = pInEDate
                Exit Sub
            End If

            vParams = mSAFConnect.Parent.NewISAFParams
            SAFServFunctions.ParamsValue(vParams, "ID", "1") = pPeriod.Field("ID")
            SAFServFunctions.ParamsValue(vParams, "RefDate") = pInEDate
            vRet = pPeriod.Execute("CalcPeriod", vParams)
            If Not IsArray(vRet) Then
                Exit Sub
            End If
            pOutBDate = CType(vRet, Object())(0)
            pOutEDate = CType(vRet, Object())(1)
            vParams = Nothing
        Else
            pOutBDate = pInBDate
            pOutEDate = pInEDate
        End If
    End Sub

    ''' <summary>
    ''' Turns a report variable name into a script function name: dots become underscores and blanks
    ''' at both ends are removed, so " Tax.Total " becomes "Tax_Total". ComputeScripts uses it both
    ''' when defining names and when looking them up, so the two always match.
    ''' </summary>
    Private Function TrimName(ByVal pName As String) As String
        TrimName = Trim(Replace(pName, ".", "_", , , CompareMethod.Text))
    End Function

    ''' <summary>
    ''' Keeps only digits, commas, spaces and minus signs from a user-supplied ID list before it is
    ''' placed inside an SQL In (...) clause. For example, "12, 15 abc" becomes "12, 15 ".
    ''' </summary>
    Private Function SQLIDList(ByVal pValue As String) As String
        Dim i As Integer
        Dim sChar As String
        SQLIDList = ""
        For i = 1 To Len(pValue)
            sChar = Mid(pValue, i, 1)
            If sChar Like "[0-9]" Or sChar = "," Or sChar = " " Or sChar = "-" Then
                SQLIDList = SQLIDList & sChar
            End If
        Next i
    End Function

    ''' <summary>
    ''' Evaluates the formula rows for one work-data entry and one amount column. It writes a script
    ''' with a function per Query row of pStatAmount whose Name passes IsKeyword, returning that
    ''' row's pAmountField value. It adds a function per formula row returning Round(formula, 2),
    ''' and a ComputeAll function that stores every formula result in the SV dictionary. After a
    ''' syntax check and one run of ComputeAll, a second pass writes each stored result into
    ''' pAmountField of the matching WPStatmAmount row. The result is True on success and False on
    ''' syntax or runtime errors.
    ''' </summary>
    Private Function ComputeScripts(ByVal pCallBack As ISAFCallback, ByVal pScript As BasicNoUIObj, _
                                    ByVal pStatAmount As ISAFObject, ByVal pStatRow As ISAFObject, ByVal pIDWRPerson As Integer, _
                                    ByVal pAmountField As String) As Boolean


        ' Any runtime error ends at Err_Handler with the result still False. MakeQuery then stops
        ' its formula pass without an error to raise again.
        On Error GoTo Err_Handler
        ' Pass 0 writes the formula functions and runs the script; pass 1 reads the results back.
        ' This order is required because SV is filled only by ComputeAll in pass 0. The dictionary
        ' is cleared first because the same one serves all three amount columns, and
        ' Dictionary.Add fails on an existing key, which ComputeAll's On Error Resume Next would
        ' skip.
        Dim nPass As Integer
        Dim vRet As String
        Dim vErrText As String
        Dim vError() As String
        ' Script source: Option Explicit followed by the functions, separated by CRLF. vCode is
        ' placed at the very start of the script, so an error line reported by the engine maps
        ' directly onto the split vCode.
        Dim vCode As String
        ' Body of ComputeAll. It runs under On Error Resume Next, so one failing formula does not
        ' stop the others from being stored, and it ends by returning "OK".
        Dim vCompAll As String
        ' Text of a value: first an amount from pStatAmount, later a result read from SV. A result
        ' that is empty or "Empty" becomes 0, and one trailing character that is not a digit is
        ' dropped, so "12." becomes "12".
        Dim vValue As String
        ' Function name for a formula row, built with TrimName. It is also the SV key, so pass 1
        ' finds each result through the same TrimName call.
        Dim vVarName As String
        ' Raw formula text placed unchanged inside Round(..., 2), so results are stored with two
        ' decimals; for example, 10/3 is written as 3.33.
        Dim vSVText As String
        ' Position of the first comma in the amount text, used to turn a comma decimal separator
        ' into a dot so the value is a valid script literal. For example, "1234,56" becomes
        ' "1234.56", and an empty amount becomes "0".
        Dim nPraam As Integer

1:      vCode = "Option Explicit" + vbCrLf
2:      vCompAll = "Public Function ComputeAll" + vbCrLf + vbTab + "On Error Resume Next" + vbCrLf

3:      mScriptValues.RemoveAll()
        'Write local functions
4:      With pStatAmount
5:          .FirstRec()
6:          Do While Not .EOF
7:              If Trim(.Field("ReportData")) = "Query" And IsKeyword(CStr(.Field("Name"))) Then
8:                  vValue = .Field(pAmountField)
9:                  nPraam = InStr(1, vValue, ",", CompareMethod.Binary)
10:                 If nPraam > 1 Then
11:                     vValue = Left(vValue, nPraam - 1) & "." & Mid(vValue, nPraam + 1)
12:                 End If
13:                 If Len(vValue) = 0 Then
14:                     vValue = "0"
15:                 End If
16:                 vCode = vCode & vbCrLf & "Public Function " & TrimName(CStr(.Field("Name"))) & vbCrLf & _
                    vbTab & TrimName(CStr(.Field("Name"))) & "=" & vValue & vbCrLf & "End Function"
17:             End If
18:             .NextRec()
19:         Loop
20:     End With

        'Write formula functions
21:     With pStatRow
22:         For nPass = 0 To 1 '1st functions, 2nd variable read
23:             .FirstRec()
24:             Do While Not .EOF
25:                 If CStr(.Field("Formula")) <> "" Then
26:                     If nPass = 0 Then
                            'Read values
27:                         vSVText = CStr(.Field("Formula"))
28:                         vVarName = TrimName(CStr(.Field("ReportVar")))
29:                         vCode = vCode + vbCrLf + "Public Function " + vVarName + vbCrLf + vbTab + _
                            vVarName + " = Round(" + vSVText + ", 2)" & vbCrLf & "End Function"
30:                         vCompAll = vCompAll + vbTab + "SV.Add " & CStr(Chr(34)) & vVarName & CStr(Chr(34)) & ", " & vVarName & "()" & vbCrLf
31:                     ElseIf mScriptValues.Exists(TrimName(CStr(.Field("ReportVar")))) Then
                            'Save values
32:                         vValue = mScriptValues.Item(TrimName(CStr(.Field("ReportVar"))))
33:                         If Len(vValue) = 0 Or vValue = "Empty" Then
34:                             vValue = "0"
35:                         End If
36:                         If Not IsNumeric(Right(vValue, 1)) Then
37:                             vValue = Left(vValue, Len(vValue) - 1)
38:                         End If
                            ' Update statm amount
39:                         mSAFConnect.ExecuteSQL("UPDATE WPStatmAmount " & vbCrLf & _
                                "SET " & pAmountField & " = " & SQLDouble(vValue) & vbCrLf & _
                                "WHERE IDWQStatementRow = " & CStr(.Field("ID")) & _
                                " AND IDWRPerson = " & pIDWRPerson & _
                                " AND IDSAFUser = " & mSAFConnect.UserID, SQLExecuteEnum.SAFSQLExecuteCommit)
40:                     End If
41:                 End If
42:                 .NextRec()
43:             Loop

44:             If nPass = 0 Then
45:                 vCompAll = vCompAll & vbCrLf & "ComputeAll = " & Chr(34) & "OK" & Chr(34) & vbCrLf & "End Function" & vbCrLf
46:                 pScript.Code = vCode & vbCrLf & vCompAll & "Sub Main" & vbCrLf & "End Sub" & vbCrLf

47:                 If Not pScript.SyntaxCheck() Then
48:                     If Not pCallBack Is Nothing Then
49:                         Select Case CType(mSAFConnect.Attributes(ISAFConnectAttributeEnum.Language), SAFLanguageEnum)
                                ' The message language follows the connection. When the engine
                                ' reports a line, the offending line of vCode is appended with its
                                ' tabs removed.
                                Case SAFLanguageEnum.Estonian
50:                                 vErrText = "Viga valemi kirjelduses"
                                Case Else
51:                                 vErrText = "Error in formula definiton"
52:                         End Select
53:                         If pScript.Error.Line > 0 Then
54:                             vError = Split(vCode, vbCrLf)
55:                             vErrText = vErrText & ": " & Replace(vError(pScript.Error.Line - 1), vbTab, "")
56:                         End If
57:                         pCallBack.MsgBox(1001, vErrText, SAFMsgBoxStyle.SAFMsgBoxExclamation + SAFMsgBoxStyle.SAFMsgBoxOK)
58:                     End If
59:                     Exit Function
60:                 End If

61:                 pScript.Run = True
62:                 vRet = pScript.Evaluate("ComputeAll")
63:             End If
64:         Next nPass
65:     End With
66:     pScript.Run = False
67:     ComputeScripts = True
' Reached after success as well as after an error; only the success path has set the result to
' True.
Err_Handler:
        Exit Function
    End Function

    ''' <summary>
    ''' Dispatches named operations. When no params are passed, a new set is created, carrying pID
    ''' as ID/1 when pID is not zero. Names are compared case-insensitively under Option Compare
    ''' Text, and unknown names go to the inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.NewISAFParams()
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case "AfterUpdate"
                ISAFObject_Execute = AfterUpdate(params)
            Case "MakeQuery"
                ISAFObject_Execute = MakeQuery(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Defines the stored structure on the inner object, replacing any existing fields. It sets up
    ''' ID as the clustered primary key, the system fields, the mandatory unique CODE, DXCODE and
    ''' NAME, and the IDDEFAULTREPORT foreign key, then linked datasets. Each linked field pairs a
    ''' LinkQuery with a LinkProperty whose Name is the field in the linked table and whose Value is
    ''' the field here, for example WQSTATEMENTROW.IDWQSTATEMENT = this ID. Finally the inner
    ''' object's base query is set.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            Dim newField As ISAFField

            .Clear()

            newField = .NewField
            With newField
                .Name = "ID"
                .FType = SAFDataType.SAFIntType
                .Attributes(ISAFFieldAttributeEnum.PrimaryKeyComponent) = True
                .Attributes(ISAFFieldAttributeEnum.SystemField) = True
                .IndexType = IndexTypeEnum.ClusteredIndex
            End With
            .Add(newField)

            'Leppimiseks (SYS_FLAGS) peab olema ükski muutuja külge seotud, vastasel juhul luuakse ta uuesti
            newField = .NewField
            With newField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLongRawType
                .Attributes(ISAFFieldAttributeEnum.SystemField) = True
            End With
            .Add(newField)

            ' CODE must be filled in and unique. IsValid checks that it is not empty, while the
            ' unique index here and the UniqueFields attribute describe the uniqueness rule.
            newField = .NewField
            With newField
                .Name = "CODE"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .IndexType = IndexTypeEnum.SecondaryIndexUnique
            End With
            .Add(newField)

            ' DXCODE is also mandatory and unique; Update fills it in before saving when it is
            ' empty.
            newField = .NewField
            With newField
                .Name = "DXCODE"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .IndexType = IndexTypeEnum.SecondaryIndexUnique
            End With
            .Add(newField)

            ' NAME is marked unique but, unlike CODE and DXCODE, gets no index and is not listed
            ' under UniqueFields.
            newField = .NewField
            With newField
                .Name = "NAME"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
            End With
            .Add(newField)

            newField = .NewField
            With newField
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SystemField) = True
            End With
            .Add(newField)

            ' Update sets TS to the current time before each save.
            newField = .NewField
            With newField
                .Name = "TS"
                .FType = SAFDataType.SAFDateTimeType
                .Attributes(ISAFFieldAttributeEnum.SystemField) = True
            End With
            .Add(newField)

            ' Holds the ID of the GRREPORT record that the DEFAULTREPORT link resolves.
            newField = .NewField
            With newField
                .Name = "IDDEFAULTREPORT"
                .FType = SAFDataType.SAFIntType
                .Attributes(ISAFFieldAttributeEnum.SystemField) = True
                .Attributes(ISAFFieldAttributeEnum.ForeignKeyComponent) = True
                .IndexType = IndexTypeEnum.SecondaryIndex
            End With
            .Add(newField)

            '---- Connected objects ----------------------------------------------------
            newField = .NewField
            ' Rows of the statement, flagged for on-demand loading and cascade, matched by
            ' WQSTATEMENTROW.IDWQSTATEMENT = ID. AfterUpdate and MakeQuery read the same rows
            ' directly through SQL.
            With newField
                'Name following with one string because of linkaliases
                .Name = "WQSTATEMENTROW"
                .FType = SAFDataType.SAFDSetType
                .LinkObject = "WQSTATEMENTROW"
                .LinkAttributes = LinkAttributeEnum.LinkDetailsIn + _
                                  LinkAttributeEnum.LinkOnDemand + LinkAttributeEnum.LinkCascade
                .LinkQuery = "IDWQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDWQSTATEMENT"
                    .Value = "ID"
                End With
            End With

            .Add(newField)

            newField = .NewField
            ' Statements linked to this definition as master and slave through IDWQSTATEMENT.
            With newField
                'Name following with one string because of linkaliases
                .Name = "WPSTATEMENT"
                .FType = SAFDataType.SAFDSetType
                .LinkObject = "WPSTATEMENT"
                .LinkAttributes = LinkAttributeEnum.LinkMasterSlave
                .LinkQuery = "IDWQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDWQSTATEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .NewField
            ' Reports whose IDWQSTATEMENT points to this definition.
            With newField
                'Name following with one string because of linkaliases
                .Name = "GRREPORT"
                .FType = SAFDataType.SAFDSetType
                .LinkObject = "GRREPORT"
                .LinkAttributes = LinkAttributeEnum.LinkDetailsOut
                .LinkQuery = "IDWQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDWQSTATEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .NewField
            ' Link in the opposite direction from the others: GRREPORT.ID = IDDEFAULTREPORT,
            ' flagged as a mandatory lookup.
            With newField
                'Name following with one string because of linkaliases
                .Name = "DEFAULTREPORT"
                .FType = SAFDataType.SAFDSetType
                .LinkObject = "GRREPORT"
                .LinkAttributes = LinkAttributeEnum.LinkLookupMandatory
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDEFAULTREPORT"
                End With
            End With
            .Add(newField)

            newField = .NewField
            ' The amounts MakeQuery produces, linked through IDWQSTATEMENT. MakeQuery itself
            ' writes them with SQL rather than through this link.
            With newField
                'Name following with one string because of linkaliases
                .Name = "WPSTATMAMOUNT"
                .FType = SAFDataType.SAFDSetType
                .LinkObject = "WPSTATMAMOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkDetailsOut
                .LinkQuery = "IDWQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDWQSTATEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            '---- Connected objects end ----------------------------------------------------
            'Leppimiseks
            mData.Query = "SELECT * FROM WQSTATEMENT"
        End With
    End Sub

    ''' <summary>
    ''' Type name this object reports to the framework.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WQStatement"
        End Get
    End Property

    ''' <summary>
    ''' This member and the record, navigation and structure members that follow pass straight
    ''' through to the inner object.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Also called by Update when the uniqueness check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal offset As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(offset, start)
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

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindInitial) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty()
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field property setter, so dotted names are handled the same way.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter passes straight through. In the setter, object references other than strings are
    ''' assigned by reference. A dotted name such as "DEFAULTREPORT.NAME" turns on DirectAccessField
    ''' on the inner object and then sets NAME on the linked object returned for DEFAULTREPORT.
    ''' Plain names use let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also True for strings, so strings are excluded explicitly and take
            ' the same path as other plain values.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.DirectAccessField, True)
                Dim lPos As Integer
                Dim objSAFObject As ISAFObject

                ' Only the first dot splits the name; the rest, including any further dots, is
                ' passed to the linked object.
                lPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                objSAFObject = mData.Field(Left(pIndex, lPos - 1))
                objSAFObject.Field(Mid(pIndex, lPos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order()
        End Get
        Set(ByVal pOrder As String)
            mData.Order() = pOrder
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter()
        End Get
        Set(ByVal pFilter As String)
            mData.Filter() = pFilter
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query()
        End Get
        Set(ByVal pQuery As String)
            mData.Query() = pQuery
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF()
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal pBookmark As Object)
            mData.Bookmark() = pBookmark
        End Set
    End Property

    ''' <summary>
    ''' Same routing as let_Field: the call goes through the Attributes property setter.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Some attributes are answered here instead of by the inner object. UniqueFields describes the
    ''' clustered and primary ID, the unique CODE and DXCODE indexes and the IDDEFAULTREPORT index.
    ''' Shortcuts returns a fixed array. ErrorText returns this object's last message, and
    ''' ShowErrors and IsOpen always return False. Every other attribute goes to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.UniqueFields
                    Dim oParams As ISAFParams
                    oParams = mSAFConnect.Parent.NewISAFParams()

                    SAFServFunctions.ParamsValue(oParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(oParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(oParams, "U_WQStatement_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(oParams, "U_WQStatement_CODE", "Field_1") = "CODE"

                    SAFServFunctions.ParamsValue(oParams, "U_WQStatement_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(oParams, "U_WQStatement_DXCODE", "Field_1") = "DXCODE"

                    SAFServFunctions.ParamsValue(oParams, "I_WQStatement_IDDEFAULTREPORT", "Field_1") = "IDDEFAULTREPORT"
                    ISAFObject_Attributes = oParams

                Case ISAFObjectAttributeEnum.Shortcuts
                    ' Dim (4,2) gives five rows and three columns: object name, linking field and
                    ' a flag. The flag is True for SAFShortcut and GRReport and False for the
                    ' other three.
                    Dim vShortcuts(4, 2) As Object

                    vShortcuts(0, 0) = "SAFShortcut"
                    vShortcuts(0, 1) = "IDWQSTATEMENT"
                    vShortcuts(0, 2) = True
                    vShortcuts(1, 0) = "WQStatementRow"
                    vShortcuts(1, 1) = "IDWQSTATEMENT"
                    vShortcuts(1, 2) = False
                    vShortcuts(2, 0) = "WPStatement"
                    vShortcuts(2, 1) = "IDWQSTATEMENT"
                    vShortcuts(2, 2) = False
                    vShortcuts(3, 0) = "GRReport"
                    vShortcuts(3, 1) = "IDWQSTATEMENT"
                    vShortcuts(3, 2) = True
                    vShortcuts(4, 0) = "WPStatmAmount"
                    vShortcuts(4, 1) = "IDWQSTATEMENT"
                    vShortcuts(4, 2) = False
                    ISAFObject_Attributes = vShortcuts

                ' Returns mErrorDescription rather than the inner text; IsValid copies the inner
                ' text into it when the inner check fails.
                Case ISAFObjectAttributeEnum.ErrorText
                    ISAFObject_Attributes = mErrorDescription

                Case ISAFObjectAttributeEnum.ShowErrors
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.IsOpen
                    ISAFObject_Attributes = False

                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal pValue As Object)
            ' Same split between references and plain values as in the Field setter.
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Attributes(index) = pValue
            Else
                mData.let_Attributes(index, pValue)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal pTag As Object)
            mData.Tag = pTag
        End Set
    End Property

    ''' <summary>
    ''' The first time the connection is set, the inner object is created from it. Its Parent is
    ''' pointed at this wrapper, its connection at the same one, and the fields are defined. This
    ''' must happen before any other member is used. Later assignments change only mSAFConnect, not
    ''' the inner object's connection.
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
    ''' Kept on this object, not forwarded to mData.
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
