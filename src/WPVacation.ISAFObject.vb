' Wraps a data object held in mData so that the WPVacation class can serve as an ISAFObject.
' InitFields clears and rebuilds mData's field list, then sets the base query. That list covers
' plain columns, child links keyed by IDWPVACATION and lookup links to other objects, and it has
' to exist before the record members work against that layout. Execute sends five named commands
' to this class's own routines and every other name to mData. Most navigation, editing and
' property members forward straight to mData, while Update and the Field setter add steps of their
' own; Option Compare Text makes the command match in Execute ignore case.
Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Partial Public Class WPVacation
    Implements ISAFObject
    ''' <summary>
    ''' Reads the record ID from the parameters and calls SAFServFunctions.SwitchCurFields on four
    ''' child tables: WPVacationRow, WPVacationAmount, WPVacationMonth and WPVacationYear. Each call
    ''' is filtered by IDWPVacation equal to that ID, matching the four child links declared in
    ''' InitFields. The function never sets a return value, so a caller going through Execute
    ''' receives Nothing.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams) As Object
        ' With Resume Next a failing step is skipped and the later calls still run; if CInt cannot
        ' convert the ID, lID keeps its default 0 and every filter becomes IDWPVacation=0.
        On Error Resume Next
        Dim lParam As ISAFParams
        Dim lID As Integer
1:      lParam = pParams
        ' Uses the same key and third argument that Execute uses when it stores pID, so an ID
        ' handed to Execute as pID arrives here; an ID of 42 gives the filter text
        ' IDWPVacation=42.
        lID = CInt(SAFServFunctions.ParamsValue(lParam, "ID", "1"))
2:      SAFServFunctions.SwitchCurFields(mSAFConnect, "WPVacationRow", pParams, "IDWPVacation=" & CStr(lID))
3:      SAFServFunctions.SwitchCurFields(mSAFConnect, "WPVacationAmount", pParams, "IDWPVacation=" & CStr(lID))
4:      SAFServFunctions.SwitchCurFields(mSAFConnect, "WPVacationMonth", pParams, "IDWPVacation=" & CStr(lID))
5:      SAFServFunctions.SwitchCurFields(mSAFConnect, "WPVacationYear", pParams, "IDWPVacation=" & CStr(lID))
    End Function
    ' implements interface ISAFObject
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so when the caller passes none, the parameter object created here is
        ' handed back to the caller as well. An ID is stored only for a non-zero pID; with pID 0
        ' nothing is written under the ID key here.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        ' Under Option Compare Text a name such as afterupdate selects the same case as
        ' AfterUpdate. Any name not listed falls through to mData.Execute with the same params
        ' object.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CreateWDHoldback"
                Return CreateWDHoldback(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case "MakeReport"
                Return MakeReport(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function
    ''' <summary>
    ''' Clears mData.Fields and appends the fields one by one: newField creates a field, the With
    ''' block sets its name, type and attributes, and Add appends it. Plain columns come first, then
    ''' the SAFChild link fields, then the base query. Each call rebuilds the whole list from empty
    ''' rather than merging with an earlier layout.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim lF As ISAFField

            ' ID is the auto-increment primary key; the child link fields below draw on its value
            ' through LinkProperty.Value = ID.
            lF = .newField()
            With lF
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFAutoIncrement, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .IndexType = (IndexTypeEnum.SAFPrimary)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFInteger
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "ACCOUNTBEGDATE"
                .FType = SAFDataType.SAFDate
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "ACCOUNTENDDATE"
                .FType = SAFDataType.SAFDate
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "BEGINDATEFROM"
                .FType = SAFDataType.SAFDate
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "BEGINDATETO"
                .FType = SAFDataType.SAFDate
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "CALCULATEBALANCE"
                .FType = SAFDataType.SAFBoolean
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            ' The fields whose names end in IDS are required SAFCollection fields, unlike the
            ' hidden single-value ID columns further down.
            lF = .newField()
            With lF
                .Name = "EREMPLOYEECATIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "EXTRAPACCOUNTIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "HOLIDAYSNOTTAKEN"
                .FType = SAFDataType.SAFBoolean
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            ' MISSEDCODES and PAIDLEAVEWITHWAGES are 127-character strings that are marked
            ' SAFNoEncrypt as well as required.
            lF = .newField()
            With lF
                .Name = "MISSEDCODES"
                .FType = SAFDataType.SAFString
                .Size = 127
                .set_Attributes(ISAFFieldAttributeEnum.SAFNoEncrypt, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "MISSEDPACCOUNTIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "PAIDLEAVEWITHWAGES"
                .FType = SAFDataType.SAFString
                .Size = 127
                .set_Attributes(ISAFFieldAttributeEnum.SAFNoEncrypt, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "PERSONDISABILITYIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "PERSONVACATIONIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "SOCIALPACCOUNTIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            ' TYPE is limited to a single character.
            lF = .newField()
            With lF
                .Name = "TYPE"
                .FType = SAFDataType.SAFString
                .Size = 1
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "VACATIONBALANCEBEGIN"
                .FType = SAFDataType.SAFDate
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "VACATIONPACCOUNTIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "WRPAYACCOUNTIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "WRPERSONIDS"
                .FType = SAFDataType.SAFCollection
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)

            ' The hidden, non-copied columns from IDSAFUSER through IDVACATIONPACAT hold the keys
            ' that the SAFCSLink fields further down name in their LinkProperty values.
            lF = .newField()
            With lF
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "IDWRPAYACCOUNTCAT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "IDMISSEDPACCOUNTCAT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "IDSOCIALPACAT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "IDEXTRAPACAT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "IDVACATIONPACAT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
            End With
            .Add(lF)

            ' IDSAFShortCut and IDSAFForms carry secondary indexes, the only indexes in this list
            ' apart from the primary key on ID.
            lF = .newField()
            With lF
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
                .IndexType = (IndexTypeEnum.SAFSecondary)
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFHidden, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFNotCopy, True)
                .IndexType = (IndexTypeEnum.SAFSecondary)
            End With
            .Add(lF)

            ' CurrencyMode is a required string of at most 10 characters.
            lF = .newField()
            With lF
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFString
                .Size = 10
                .set_Attributes(ISAFFieldAttributeEnum.SAFRequired, True)
            End With
            .Add(lF)


            ' The query IDWPVACATION=<?> names the child column, and the LinkProperty pairs that
            ' column (Name) with this record's ID field (Value). Rows and years carry SAFCascade
            ' as well as SAFNotCopy, while the month and amount links below carry only SAFNotCopy.
            lF = .newField()
            With lF
                .Name = "WPVACATIONROW"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WPVACATIONROW"
                .LinkAttributes = (LinkAttributeEnum.SAFNotCopy + LinkAttributeEnum.SAFCascade)
                .LinkQuery = "IDWPVACATION=<?>"
                With .LinkProperty
                    .Name = "IDWPVACATION"
                    .Value = "ID"
                End With
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "WPVACATIONYEAR"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WPVACATIONYEAR"
                .LinkAttributes = (LinkAttributeEnum.SAFNotCopy + LinkAttributeEnum.SAFCascade)
                .LinkQuery = "IDWPVACATION=<?>"
                With .LinkProperty
                    .Name = "IDWPVACATION"
                    .Value = "ID"
                End With
            End With
            .Add(lF)

            ' The link runs the other way here: the SAFUSER row is matched on its own ID against
            ' this record's IDSAFUSER column, and the link uses SAFCSLink instead of NotCopy or
            ' Cascade.
            lF = .newField()
            With lF
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFChild
                .LinkObject = "SAFUSER"
                .LinkAttributes = (LinkAttributeEnum.SAFCSLink)
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(lF)


            ' Unlike the row and year links, this link has no SAFCascade flag.
            lF = .newField()
            With lF
                .Name = "WPVACATIONMONTH"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WPVACATIONMONTH"
                .LinkAttributes = (LinkAttributeEnum.SAFNotCopy)
                .LinkQuery = "IDWPVACATION=<?>"
                With .LinkProperty
                    .Name = "IDWPVACATION"
                    .Value = "ID"
                End With
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "WPVACATIONAMOUNT"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WPVACATIONAMOUNT"
                .LinkAttributes = (LinkAttributeEnum.SAFNotCopy)
                .LinkQuery = "IDWPVACATION=<?>"
                With .LinkProperty
                    .Name = "IDWPVACATION"
                    .Value = "ID"
                End With
            End With
            .Add(lF)

            ' All five category links point at the same WRPAYACCOUNTCAT object. They differ only
            ' in which hidden ID column supplies the key; for example, MISSEDPACCOUNTCAT uses
            ' IDMISSEDPACCOUNTCAT.
            lF = .newField()
            With lF
                .Name = "WRPAYACCOUNTCAT"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WRPAYACCOUNTCAT"
                .LinkAttributes = LinkAttributeEnum.SAFCSLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYACCOUNTCAT"
                End With
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "MISSEDPACCOUNTCAT"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WRPAYACCOUNTCAT"
                .LinkAttributes = LinkAttributeEnum.SAFCSLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMISSEDPACCOUNTCAT"
                End With
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "SOCIALPACAT"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WRPAYACCOUNTCAT"
                .LinkAttributes = LinkAttributeEnum.SAFCSLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSOCIALPACAT"
                End With
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "EXTRAPACAT"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WRPAYACCOUNTCAT"
                .LinkAttributes = LinkAttributeEnum.SAFCSLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEXTRAPACAT"
                End With
            End With
            .Add(lF)

            lF = .newField()
            With lF
                .Name = "VACATIONPACAT"
                .FType = SAFDataType.SAFChild
                .LinkObject = "WRPAYACCOUNTCAT"
                .LinkAttributes = LinkAttributeEnum.SAFCSLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVACATIONPACAT"
                End With
            End With
            .Add(lF)
        End With
        ' Selects every column of WPVACATION; the Query property below can replace this text
        ' later.
        mData.Query = "SELECT * FROM WPVACATION"

    End Sub

    ''' <summary>
    ''' Returns a fixed type name that does not depend on the current record.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPVacation"
        End Get
    End Property

    ''' <summary>
    ''' Init, AddNew, CancelUpdate, Delete and the navigation members below forward to mData and
    ''' return its Boolean result unchanged.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' CheckIDFields receives mData before mData.Update runs, so whatever it does to the current
    ''' row happens ahead of the save; the value returned is that of mData.Update alone.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Call SAFServFunctions.CheckIDFields(mData)
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' off and start are passed through as given, with start defaulting to Nothing.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    ''' <summary>
    ''' The defaults (member query on, not deep, not local) apply only when the caller omits them,
    ''' and they reach mData.Requery as they stand.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    ''' <summary>
    ''' An omitted direction reaches mData.Find as 0.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True; all four arguments go to mData.GetRows
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Assigns through the Field property, so this entry point follows the same routing as a direct
    ''' Field set.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned straight to mData.Field. Strings and plain values
            ' take the branch below, and the String test is needed because IsReference returns
            ' True for strings.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted index addresses a field of a child object. For SAFUSER.NAME, pos is 8,
                ' Left gives SAFUSER (the field holding the child) and Mid gives NAME (the field
                ' set on the child). Only the first dot splits the text, so later dots stay in the
                ' part passed on. Before the child is reached, mData gets SAFNoEvents, SAFNoBrowse
                ' and SAFNoSubForm set to True.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFNoEvents Or ISAFObjectAttributeEnum.SAFNoBrowse Or ISAFObjectAttributeEnum.SAFNoSubForm, True)
                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim childObj As ISAFObject = CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                    childObj.Field(Mid(pIndex, pos + 1)) = value
                Else
                    ' An index without a dot sets the field on mData through let_Field.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Order, Filter and Query read and write mData's properties directly, passing the text through
    ''' unchanged.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' The bookmark is passed as an Object in both directions, so only mData interprets it.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    ''' <summary>
    ''' Routes the attribute to this class's Attributes property rather than straight to
    ''' mData.let_Attributes.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
End Class
