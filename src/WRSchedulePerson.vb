' Wraps an inner data object held in mData to expose schedule-person records as a COM-visible
' ISAFObject, forwarding nearly every member to it unchanged. Assigning SAFConnect must come
' first: on the first assignment it gets the inner object from the connection, makes this wrapper
' its parent and runs InitFields to declare the field layout and base query. After that,
' navigation, editing and querying pass straight through. The Field and Attributes setters route
' values by kind, dotted field names write into a linked object, and a few attributes are answered
' here. Only SAFType and Parent work before mData exists.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterface None plus ComDefaultInterface means COM clients reach this class only through
''' ISAFObject members, not through any class interface of its own.
''' </summary>
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<ComVisible(True)> _
<ProgId("WRSchedulePerson_NET.WRSchedulePerson")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class WRSchedulePerson
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection set through the SAFConnect setter; Execute and the SAFCreateParams attribute also
    ''' use its Parent to create new parameter collections.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object created once in the SAFConnect setter; every data member of this class forwards
    ''' to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled when IsValid finds the record invalid and returned by the SAFErrorDescription
    ''' attribute; it keeps the last failure text until the next failing check.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' With no params supplied, builds a fresh collection and, for a nonzero pID, stores it under
    ''' the path ID/1; for example Execute("X", , 42) passes params holding ID.1 = 42. A pID of 0
    ''' leaves the new collection empty.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        ' No command name is handled locally, so every call falls through to the inner object's
        ' Execute.
        Select Case name
        End Select
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears the inner field list before adding, so any earlier definitions are discarded; it runs
    ''' only from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField
        Dim lFields As ISAFFields = mData.Fields
        lFields.Clear()
        field = lFields.newField()
        With field
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            ' Auto-increment, hidden and uniquely indexed; SAFCreateParams also names ID as the
            ' clustered and primary key.
            .Attributes(ISAFFieldAttributeEnum.SAFAutoIncrement) = True
            .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            .IndexType = IndexTypeEnum.SAFUnique
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "BEGINDATE"
            .FType = SAFDataType.SAFDate
            ' Readable but marked not editable, unlike the hidden key columns below.
            .Attributes(ISAFFieldAttributeEnum.SAFNotEditable) = True
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            ' The foreign-key columns are hidden system data; this one, IDWRSCHEDULE and
            ' IDWRPERSON get duplicate-allowing indexes that match the three index entries in
            ' SAFCreateParams, while IDWDOCUMENT gets no index.
            .Name = "IDWRSCHEDULEDOC"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFSystemData) = True
            .IndexType = IndexTypeEnum.SAFAllowDuplicates
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "IDWDOCUMENT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFSystemData) = True
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "IDWRSCHEDULE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFSystemData) = True
            .IndexType = IndexTypeEnum.SAFAllowDuplicates
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "IDWRPERSON"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFSystemData) = True
            .IndexType = IndexTypeEnum.SAFAllowDuplicates
        End With
        lFields.Add(field)
        field = lFields.newField()
        ' For item references, LinkQuery holds a placeholder and LinkProperty pairs a column of
        ' the linked object (Name) with a local field (Value); here the linked WRSCHEDULEDOC ID is
        ' paired with this row's IDWRSCHEDULEDOC.
        With field
            .Name = "WRSCHEDULEDOC"
            .FType = SAFDataType.SAFItemReference
            .LinkObject = "WRSCHEDULEDOC"
            ' Link flags are combined by addition, so each flag may appear only once in the sum.
            .LinkAttributes = LinkAttributeEnum.SAFOneToOne + LinkAttributeEnum.SAFAllowNull
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRSCHEDULEDOC"
            End With
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            ' The pairing is reversed here: the linked WRSCHEDULEREC rows carry IDWRSCHEDULEPERSON
            ' pointing at this row's ID, one-to-many and flagged for cascade delete; the same
            ' child and key appear in SAFChildActions.
            .Name = "WRSCHEDULEREC"
            .FType = SAFDataType.SAFItemReference
            .LinkObject = "WRSCHEDULEREC"
            .LinkAttributes = LinkAttributeEnum.SAFOneToMany + LinkAttributeEnum.SAFCascadeDelete + LinkAttributeEnum.SAFLocalQuery
            .LinkQuery = "IDWRSCHEDULEPERSON=<?>"
            With .LinkProperty
                .Name = "IDWRSCHEDULEPERSON"
                .Value = "ID"
            End With
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "WDOCUMENT"
            .FType = SAFDataType.SAFItemReference
            ' Unlike the other one-to-one links, this one matches on the linked object's IDREF
            ' column rather than its ID.
            .LinkObject = "WDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.SAFOneToOne + LinkAttributeEnum.SAFAllowNull
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDWDOCUMENT"
            End With
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "WRSCHEDULE"
            .FType = SAFDataType.SAFItemReference
            .LinkObject = "WRSCHEDULE"
            .LinkAttributes = LinkAttributeEnum.SAFOneToOne + LinkAttributeEnum.SAFAllowNull
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRSCHEDULE"
            End With
        End With
        lFields.Add(field)
        field = lFields.newField()
        With field
            .Name = "WRPERSON"
            .FType = SAFDataType.SAFItemReference
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.SAFOneToOne + LinkAttributeEnum.SAFAllowNull
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        lFields.Add(field)
        ' Base query over the whole table; Filter, Order and Requery act on the inner object that
        ' holds it.
        mData.Query = "SELECT * FROM WRSCHEDULEPERSON"
    End Sub
    ''' <summary>
    ''' Returns a constant and does not touch mData, so it can be read before SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WRSchedulePerson"
        End Get
    End Property
    ''' <summary>
    ''' Init and the members that follow up to GetRows return the inner object's result unchanged,
    ''' with no local checks.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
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
        ISAFObject_LastRec = mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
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
    ''' <summary>
    ''' Arguments pass through as given; rows defaults to -1 and bookmarks are included by default.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Goes through the Field property setter, so both write paths get the same routing by value
    ''' kind and dotted name.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings take reference assignment, even when the name
            ' contains a dot. Strings and values with a dotted name are split at the first dot:
            ' for "WRPERSON.NAME", p = 9, Left gives "WRPERSON" and Mid from 10 gives "NAME".
            ' "A.B.C" would pass "B.C" on to A's Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Set before the dependent write and never cleared here, so it stays on for later
                ' writes through mData.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFWriteDirectDependent, True)
                Dim p As Integer = InStr(1, pIndex, ".")
                ' The prefix must name a field whose value casts to ISAFObject, such as an
                ' item-reference field; otherwise the CType conversion throws.
                Dim df As ISAFObject = CType(mData.Field(Microsoft.VisualBasic.Left(pIndex, p - 1)), ISAFObject)
                df.Field(Microsoft.VisualBasic.Mid(pIndex, p + 1)) = value
            Else
                mData.let_Field(pIndex, value)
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
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' On failure, copies the inner error text into mErrorDescription so callers can read
            ' it later through the SAFErrorDescription attribute.
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = CType(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription), String)
                ISAFObject_IsValid = False
                Exit Property
            End If
            If mData.EOF Then Exit Property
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
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' A few indexes are answered here; SAFErrorDescription returns this wrapper's stored
            ' text rather than the inner object's, and every other index is forwarded.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFCreateParams
                    ' Builds a new collection on each read: ID as clustered and primary key, and
                    ' three named indexes, each with a single field under Field_1.
                    Dim prms As ISAFParams
                    prms = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(prms, New String() {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(prms, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(prms, New String() {"I_WRSchedulePerson_IDWRSCHEDULEDOC", "Field_1"}) = "IDWRSCHEDULEDOC"
                    SAFServFunctions.ParamsValue(prms, New String() {"I_WRSchedulePerson_IDWRSCHEDULE", "Field_1"}) = "IDWRSCHEDULE"
                    SAFServFunctions.ParamsValue(prms, New String() {"I_WRSchedulePerson_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
                    Return prms
                Case ISAFObjectAttributeEnum.SAFChildActions
                    ' A 1×3 array holding one child entry: the object name, its linking field and
                    ' False.
                    Dim ret(0, 2) As Object
                    ret(0, 0) = "WRScheduleRec"
                    ret(0, 1) = "IDWRSCHEDULEPERSON"
                    ret(0, 2) = False
                    Return ret
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' SAFSearchCriteria and SAFFoundCount both return False here and never reach the
                ' inner object.
                Case ISAFObjectAttributeEnum.SAFSearchCriteria
                    Return False
                Case ISAFObjectAttributeEnum.SAFFoundCount
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same routing by value kind as the Field setter, but with no dotted-name
            ' handling.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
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
    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' The connection field is replaced on every assignment. The inner object is created
            ' only on the first, so later connections are not passed to mData. Its Parent and
            ' SAFConnect are set before InitFields runs.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
