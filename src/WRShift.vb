' A COM-visible business object for the WRShift table that wraps a generic ISAFObject obtained
' from the connection and forwards almost every interface member to it. Assigning SAFConnect
' creates that inner object the first time, links it back to this wrapper and builds its field
' list and base query, so SAFConnect must be set before any other member is used. The wrapper adds
' behaviour in a few places: validation of Code, the steps Update runs before saving, dotted field
' paths in the Field setter, and a set of attributes answered locally. Error text from validation
' or a failed update is kept in mErrorDescription and read back through the AttrErrorDescription
' attribute.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients reach the object
''' only through ISAFObject, and the ProgId lets them create it by name.
''' </summary>
<ProgId("WRShift_NET.WRShift"), ComVisible(True), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None)> Public Class WRShift
    Implements ISAFObject
    ''' <summary>
    ''' Connection supplied through the SAFConnect property; also used for Translate, newISAFParams
    ''' and user options.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records and does the real work; it stays Nothing until
    ''' SAFConnect is first assigned.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; it is not passed on to mData, whose own
    ''' Parent is this wrapper.
    ''' </summary>
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Written by IsValid and Update, and never cleared when a check passes, so it keeps the most
    ''' recent error text.
    ''' </summary>
    Dim mErrorDescription As String = "" 'validity error string

    ''' <summary>
    ''' Runs three checks in order and stops at the first that decides: the inner object's own
    ''' validity (its error text is copied here), then an empty position counts as valid, then the
    ''' current record's Code must be neither DBNull nor an empty string.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.AttrErrorDescription)
                ISAFObject_IsValid = False
                Exit Property
            End If
            ' At EOF there is no current record whose Code could be checked, so the object is
            ' reported valid.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message joins two translated strings with no separator between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                ISAFObject_IsValid = False
                Exit Property
            End If
            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Supplies params when the caller gives none; because params is ByRef, the caller gets the
    ''' newly created object back. No command names are handled here: the Select has only Case Else,
    ''' so every name goes to mData.Execute.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of 0 means no ID is stored, and when the caller passes its own params, pID is
            ' ignored entirely.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list and sets its base query. Each field is created with
    ''' newField, configured, then added. It is called from the SAFConnect setter right after mData
    ''' is created and linked.
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As ISAFFields
        Dim lField As ISAFField

        lFields = mData.Fields
        ' Clearing first means a repeated call starts from an empty list instead of adding a
        ' second copy of every field.
        lFields.Clear()

        ' CommonFields
        lField = lFields.newField
        ' ID is the key and primary index, and it is the value side of all three detail links
        ' below.
        With lField
            .Name = "ID"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.AttrKey) = True
            .Attributes(ISAFFieldAttributeEnum.AttrUnique) = True
            .IndexType = IndexTypeEnum.Primary
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.AttrUnique) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.Char
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "BEGINTIME"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)


        ' CODE is the field IsValid requires, and its unique index matches U_WRShift_CODE in the
        ' cluster definition.
        lField = lFields.newField
        With lField
            .Name = "CODE"
            .FType = SAFDataType.Char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.AttrNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
            .IndexType = IndexTypeEnum.Unique
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "COLOR"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "COUNTASHOLIDAY"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "COUNTEXTRAHOURS"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        ' DXCODE is filled by Update when empty and has its own unique index, U_WRShift_DXCODE.
        lField = lFields.newField
        With lField
            .Name = "DXCODE"
            .FType = SAFDataType.Char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.AttrNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
            .IndexType = IndexTypeEnum.Unique
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "ENDTIME"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "EXPECTEDTIME"
            .FType = SAFDataType.Time
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "EXPECTEDTIMEE"
            .FType = SAFDataType.Time
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "EXPECTEDTIMEN"
            .FType = SAFDataType.Time
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "LUNCHBREAK"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "NAME"
            .FType = SAFDataType.Char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.AttrNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "PLANNEDSHIFTHOURS"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SIGN"
            .FType = SAFDataType.Char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.AttrNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.AttrCore) = True
        End With
        lFields.Add(lField)
        'System fields
        lField = lFields.newField
        ' TS is overwritten with the current time on every Update.
        With lField
            .Name = "TS"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.AttrUnique) = True
        End With
        lFields.Add(lField)

        ' Foreign key read by the WRPAYACCOUNT master link at the end of this method.
        lField = lFields.newField
        With lField
            .Name = "IDWRPAYACCOUNT"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.AttrUnique) = True
            .Attributes(ISAFFieldAttributeEnum.AttrNotNull) = True
            .IndexType = IndexTypeEnum.Foreign
        End With
        lFields.Add(lField)



        'Detail
        lField = lFields.newField
        ' Each detail reference pairs the linked object's IDWRSHIFT column (LinkProperty Name)
        ' with this record's ID field (LinkProperty Value), which is what the IDWRSHIFT=<?> query
        ' filters on.
        With lField
            .Name = "WRSCHEDULEREC"
            .FType = SAFDataType.Reference
            .LinkObject = "WRSCHEDULEREC"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "IDWRSHIFT=<?>"
            With .LinkProperty
                .Name = "IDWRSHIFT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)


        lField = lFields.newField
        With lField
            .Name = "WRSHIFTROW"
            .FType = SAFDataType.Reference
            .LinkObject = "WRSHIFTROW"
            ' Only this detail link combines Cascade with ReadOnly; the flags are joined with a
            ' bitwise Or.
            .LinkAttributes = LinkAttributeEnum.Cascade Or LinkAttributeEnum.ReadOnly
            .LinkQuery = "IDWRSHIFT=<?>"
            With .LinkProperty
                .Name = "IDWRSHIFT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "WRSCHEDULEROW"
            .FType = SAFDataType.Reference
            .LinkObject = "WRSCHEDULEROW"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "IDWRSHIFT=<?>"
            With .LinkProperty
                .Name = "IDWRSHIFT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)


        'Master
        lField = lFields.newField
        ' The master link runs the other way: the linked object's ID is matched to this record's
        ' IDWRPAYACCOUNT, and it is marked NotLocking.
        With lField
            .Name = "WRPAYACCOUNT"
            .FType = SAFDataType.Reference
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = LinkAttributeEnum.NotLocking
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYACCOUNT"
            End With
        End With
        lFields.Add(lField)

        ' Base query over the whole table; it can be replaced later through the Query property.
        mData.Query = "SELECT * FROM WRSHIFT"

    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WRShift"
        End Get
    End Property
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function
    ''' <summary>
    ''' Steps run in a fixed order: fill or copy DXCode, stamp TS, clear one SYS_FLAGS bit, check
    ''' unique fields, and only then save through mData.Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode gets a generated value; if DXCode already has one and the
        ' GDocument/UpdateRegisterXML user option is on, it is overwritten with Code instead.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' x And (x Xor &H100) clears bit &H100 and leaves all other bits unchanged. For example,
        ' &H105 Xor &H100 = &H005, then &H105 And &H005 = &H005; with &H005 the result is again
        ' &H005. CInt expects SYS_FLAGS to hold a number.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100))
        Dim lError As String
        ' CheckUniqueFields returns an empty string when nothing clashes, and otherwise the error
        ' text.
        lError = SAFServFunctions.CheckUniqueFields(mData)
        If lError <> "" Then
            ' On a clash the pending edit is cancelled, which also drops the DXCode, TS and
            ' SYS_FLAGS changes above. The inner object is marked invalid with the same text, and
            ' False is returned without saving.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.AttrValid) = False
            mData.Attributes(ISAFObjectAttributeEnum.AttrErrorDescription) = lError
            mErrorDescription = lError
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
    ''' <summary>
    ''' Navigation and record methods from here on pass their arguments to mData unchanged and
    ''' return its result.
    ''' </summary>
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
    ''' <summary>
    ''' Nothing for an enum parameter is its zero value, so the default passed on is 0.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty()
        End Get
    End Property

    ''' <summary>
    ''' The -1 default for rows is forwarded as is; its meaning is decided by mData.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Goes through the Field setter so dotted names and object values get the same handling there.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter forwards directly. The setter chooses between three paths: object values, dotted
    ''' paths into a linked object, and plain values.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings use property assignment instead of let_Field.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Smart link support is switched on before the reference field is read.
                mData.let_Attributes(ISAFObjectAttributeEnum.AttrSmartLinkSupport, True)
                Dim lIndex As Integer
                lIndex = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim lObject As ISAFObject
                ' The part before the dot must name a Reference field whose value is an
                ' ISAFObject.
                lObject = mData.Field(Left(pIndex, lIndex - 1))
                lObject.Field(Mid(pIndex, lIndex + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order()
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
            ISAFObject_Query = mData.Query()
        End Get
        Set(ByVal Value As String)
            mData.Query() = Value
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
    ''' <summary>
    ''' Goes through the Attributes setter so object and plain values are split the same way as in
    ''' Field.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter answers six attribute indices itself and forwards every other index to mData. The
    ''' setter has no local cases, so everything it receives goes to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the indexes: a clustered and primary index on ID, unique indexes on
                ' CODE and DXCODE, and a non-unique index on IDWRPAYACCOUNT. This matches the
                ' IndexType settings in InitFields.
                Case ISAFObjectAttributeEnum.AttrClusterDefinition
                    Dim lParams As ISAFParams
                    lParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "U_WRShift_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(lParams, "U_WRShift_CODE", "Field_1") = "CODE"
                    SAFServFunctions.ParamsValue(lParams, "U_WRShift_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(lParams, "U_WRShift_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(lParams, "I_WRShift_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
                    ISAFObject_Attributes = lParams
                    Exit Property
                Case ISAFObjectAttributeEnum.AttrSmartLinkDefinition
                    ' Bounds (6, 2) give 7 rows of 3 columns: object name, column name and a flag.
                    ' The flag is False only for WRShiftRow, the same object whose reference field
                    ' is marked Cascade.
                    Dim lDefinition(6, 2) As Object
                    lDefinition(0, 0) = "WRScheduleRec"
                    lDefinition(0, 1) = "IDWRSHIFT"
                    lDefinition(0, 2) = True
                    lDefinition(1, 0) = "WRScheduleRec"
                    lDefinition(1, 1) = "IDPLANNEDSHIFT"
                    lDefinition(1, 2) = True
                    lDefinition(2, 0) = "WRShiftRow"
                    lDefinition(2, 1) = "IDWRSHIFT"
                    lDefinition(2, 2) = False
                    lDefinition(3, 0) = "WRScheduleRow"
                    lDefinition(3, 1) = "IDWRSHIFT"
                    lDefinition(3, 2) = True
                    lDefinition(4, 0) = "WRSchedule"
                    lDefinition(4, 1) = "IDPREHOLIDAYSHIFT"
                    lDefinition(4, 2) = True
                    lDefinition(5, 0) = "WRSchedule"
                    lDefinition(5, 1) = "IDWRSHIFT"
                    lDefinition(5, 2) = True
                    lDefinition(6, 0) = "WRPayAccount"
                    lDefinition(6, 1) = "IDWRSHIFT"
                    lDefinition(6, 2) = True

                    ISAFObject_Attributes = lDefinition
                    Exit Property
                ' Read from the local field and not from mData; IsValid copies the inner object's
                ' error text here when the inner check fails.
                Case ISAFObjectAttributeEnum.AttrErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                    Exit Property
                Case ISAFObjectAttributeEnum.AttrCrystalIgnoreData
                    ISAFObject_Attributes = False
                    Exit Property
                Case ISAFObjectAttributeEnum.AttrStaticRecords
                    ISAFObject_Attributes = False
                    Exit Property
                Case ISAFObjectAttributeEnum.AttrAppObjectID
                    ISAFObject_Attributes = 1060
                    Exit Property
            End Select
            ISAFObject_Attributes = mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings use property assignment; every other value goes
            ' through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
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


    ''' <summary>
    ''' The inner object is created only on the first assignment, when mData is still Nothing. Later
    ''' assignments replace mSAFConnect but keep the existing mData and fields. Parent and
    ''' SAFConnect are set on mData before InitFields, which works on mData.Fields.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept locally and not forwarded to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
