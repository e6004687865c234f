' Presents a WRSCHEDULE record set through ISAFObject by wrapping an inner generic object, mData,
' that the connection supplies. Setting SAFConnect must come first: it creates mData, makes this
' wrapper its parent and builds the field schema, and almost every other member dereferences
' mData. Most navigation, query and edit calls pass straight through. Update adds its own steps
' before writing: it defaults DXCode, stamps TS, clears one SYS_FLAGS bit and checks unique
' fields. Attributes answers schema metadata (unique indexes, child tables, error text) locally.
' The Field setter resolves dotted names into linked objects.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Math
Imports Mellaria.SAF.ServFunctions
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("WRSchedule_NET.WRSchedule")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class WRSchedule
    Implements ISAFObject
    ''' <summary>
    ''' Supplies the translator and parameter factory through its Parent, and user options, besides
    ''' creating mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created only once, in the SAFConnect setter, so any member that reads it fails with a null
    ''' reference if SAFConnect has not been set.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last message set by IsValid or a failed Update; the sfoErrorDescription attribute
    ''' returns this rather than the inner object's text.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' The inner object's own check runs first and its message is copied. At EOF there is no
    ''' current record, so it counts as valid. Otherwise Code must be neither DBNull nor empty, and
    ''' the message joins the translated field name with the translated "Err_MustHaveAValue" text.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sfoErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            If IsDBNull(mData.Field("Code")) OrElse (CStr(mData.Field("Code")) = "") Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.sfoDefault, SAFLanguageEnum.sfoEnglish) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.sfoDefault, SAFLanguageEnum.sfoEnglish)
                Return False
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' When the caller passes no params, a fresh set is created and handed back through the ByRef
    ''' argument. A nonzero pID is stored as "ID" under "1" (the Integer converts to True when
    ''' nonzero). Every name then goes to the inner object with 0, because any ID now travels inside
    ''' params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function
    ''' <summary>
    ''' Rebuilds the schema from scratch, since Clear drops any existing fields. It is called only
    ''' from the SAFConnect setter, right after mData is created, and finally sets the base query.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields
        Dim Field As ISAFField
        Fields = mData.Fields
        Fields.Clear()
        With Fields
            Field = Fields.newField
            With Field
                .Name = "ID"
                .FType = SAFDataType.sfNumeric
                ' ID is marked as the identifier and clustered, matching the "Clustered" and
                ' "Primary" entries returned for sfoExtraSearch.
                .Attributes(ISAFFieldAttributeEnum.sfID) = True
                .Attributes(ISAFFieldAttributeEnum.sfCluster) = True
                .IndexType = IndexTypeEnum.SAF_sfIndexTypeIndexed
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sfLong
                .Attributes(ISAFFieldAttributeEnum.sfCluster) = True
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sfChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.sfHistory) = True
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                .Name = "CODE"
                .FType = SAFDataType.sfChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sfHistory) = True
                ' The unique index here pairs with U_WRSchedule_CODE in the sfoExtraSearch
                ' attributes, which CheckUniqueFields in Update may rely on.
                .IndexType = IndexTypeEnum.SAF_sfIndexTypeUnique
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                ' Required and unique like CODE; Update fills it from GetDXCode when it is empty,
                ' so callers need not set it.
                .Name = "DXCODE"
                .FType = SAFDataType.sfChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sfHistory) = True
                .IndexType = IndexTypeEnum.SAF_sfIndexTypeUnique
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                .Name = "NAME"
                .FType = SAFDataType.sfChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sfHistory) = True
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                ' Update overwrites TS with Now on every save, so values written here by callers
                ' do not persist.
                .Name = "TS"
                .FType = SAFDataType.sfTime
                .Attributes(ISAFFieldAttributeEnum.sfCluster) = True
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                ' IDPREHOLIDAYSHIFT and IDWRSHIFT are the keys that the PREHOLIDAYSHIFT and
                ' WRSHIFT link fields below read from.
                .Name = "IDPREHOLIDAYSHIFT"
                .FType = SAFDataType.sfNumeric
                .Attributes(ISAFFieldAttributeEnum.sfCluster) = True
                .Attributes(ISAFFieldAttributeEnum.sfForeignKey) = True
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                .Name = "IDWRSHIFT"
                .FType = SAFDataType.sfNumeric
                .Attributes(ISAFFieldAttributeEnum.sfCluster) = True
                .Attributes(ISAFFieldAttributeEnum.sfForeignKey) = True
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                ' A table-typed field exposing the WRSCHEDULEROW rows whose IDWRSCHEDULE matches
                ' this record; the LinkProperty pairs the child column IDWRSCHEDULE with this
                ' record's ID field to fill the query placeholder.
                .Name = "WRSCHEDULEROW"
                .FType = SAFDataType.sfTable
                .LinkObject = "WRSCHEDULEROW"
                .LinkAttributes = LinkAttributeEnum.sfDependent + LinkAttributeEnum.sfOneToMany + LinkAttributeEnum.sfCanUnLink
                .LinkQuery = "IDWRSCHEDULE=<?>"
                With .LinkProperty
                    .Name = "IDWRSCHEDULE"
                    .Value = "ID"
                End With
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                ' Both this field and WRSHIFT below link to WRSHIFT rows as references. They
                ' differ only in which foreign key feeds the ID compared in the query.
                .Name = "PREHOLIDAYSHIFT"
                .FType = SAFDataType.sfTable
                .LinkObject = "WRSHIFT"
                .LinkAttributes = LinkAttributeEnum.sfReference
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPREHOLIDAYSHIFT"
                End With
            End With
            Fields.Add(Field)
            Field = Fields.newField
            With Field
                .Name = "WRSHIFT"
                .FType = SAFDataType.sfTable
                .LinkObject = "WRSHIFT"
                .LinkAttributes = LinkAttributeEnum.sfReference
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRSHIFT"
                End With
            End With
            Fields.Add(Field)
        End With
        mData.Query = "SELECT * FROM WRSCHEDULE"
    End Sub
    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            SAFType = "WRSchedule"
        End Get
    End Property
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function
    ''' <summary>
    ''' The order matters: DXCode and TS are filled and the flag is cleared before CheckUniqueFields
    ''' runs, so the check sees the final values. On a conflict nothing is written, edit mode is
    ''' turned off, and the message is stored both on mData and locally.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim r_str As String
        ' An empty DXCode gets a generated value. A non-empty one is replaced by Code only when
        ' the user option UpdateRegisterXML is on.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        Else
            If mSAFConnect.GetUserOption(SAFOptionFormEnum.sfoOptionFormUser, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps every other bit: 257 gives 257 And 1 = 1,
        ' while 5 gives 5 And 261 = 5.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' An empty result means no unique field clashes; any other string is the message reported
        ' to the caller.
        r_str = CheckUniqueFields(mData)
        If r_str <> "" Then
            ' Discards the pending edit, including the DXCode, TS and SYS_FLAGS changes made just
            ' above.
            CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.sfoEditMode) = False
            mData.Attributes(ISAFObjectAttributeEnum.sfoErrorDescription) = r_str
            mErrorDescription = r_str
            Return False
        End If
        Update = mData.Update
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfDown) As Boolean Implements ISAFObject.Find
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
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routes through the Field setter, so dotted names and object values get the same handling as
    ''' direct assignment.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned through the property setter.
            ' Strings and value types go through let_Field, or into a linked object when the name
            ' contains a dot.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' For "WRSHIFT.NAME", pos is 8: Left takes "WRSHIFT" to fetch the linked object,
                ' and Mid from 9 passes "NAME". Only the first dot is split here, and the getter
                ' never splits at all. Temporary navigables are switched on before the linked
                ' object is fetched.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.sfoTemporaryNavigables, True)
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    Dim aux As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    aux.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property
    Private Property [Order]() As String Implements ISAFObject.Order
        Get
            [Order] = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter answers the cases below itself and delegates the rest. The setter always
    ''' delegates, so setting sfoErrorDescription here does not change what the getter returns.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim Params As ISAFParams
            Select Case index
                ' Describes the indexes: ID is clustered and primary, and CODE and DXCODE each
                ' have a one-field unique index, matching InitFields.
                Case ISAFObjectAttributeEnum.sfoExtraSearch
                    Params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(Params, "Clustered") = "ID"
                    ParamsValue(Params, "Primary") = "ID"
                    ParamsValue(Params, "U_WRSchedule_CODE", "Unique") = True
                    ParamsValue(Params, "U_WRSchedule_CODE", "Field_1") = "CODE"
                    ParamsValue(Params, "U_WRSchedule_DXCODE", "Unique") = True
                    ParamsValue(Params, "U_WRSchedule_DXCODE", "Field_1") = "DXCODE"
                    Attributes = Params
                Case ISAFObjectAttributeEnum.sfoChilds
                    ' Bounds are inclusive, so this is a 3-by-3 array. Each row holds a child
                    ' object type, the child column holding this record's ID, and a flag that is
                    ' True for the two person tables and False for WRScheduleRow.
                    Dim aux(2, 2)
                    aux(0, 0) = "WRPerson"
                    aux(0, 1) = "IDWRSCHEDULE"
                    aux(0, 2) = True
                    aux(1, 0) = "WRSchedulePerson"
                    aux(1, 1) = "IDWRSCHEDULE"
                    aux(1, 2) = True
                    aux(2, 0) = "WRScheduleRow"
                    aux(2, 1) = "IDWRSCHEDULE"
                    aux(2, 2) = False
                    Attributes = aux
                Case ISAFObjectAttributeEnum.sfoErrorDescription
                    Attributes = mErrorDescription
                ' sfoSysFlags and sfoProposedAction always report False without consulting mData.
                Case ISAFObjectAttributeEnum.sfoSysFlags
                    Attributes = False
                Case ISAFObjectAttributeEnum.sfoProposedAction
                    Attributes = False
                Case ISAFObjectAttributeEnum.sfoObjectTypeID
                    Attributes = 1061
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string object references are assigned,
            ' and all other values go through let_Attributes.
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
    ''' <summary>
    ''' Only the first assignment creates mData, makes this wrapper its parent and builds the
    ''' schema. Later assignments replace mSAFConnect alone, and mData keeps the connection it was
    ''' given first.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored only here; it is not passed to mData, whose parent is this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
