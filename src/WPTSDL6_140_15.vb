' Exposes one record type to COM through the ISAFObject interface by passing almost every member
' through to an inner ISAFObject that the connection creates. Assigning SAFConnect must come
' first: the first assignment creates that inner object and builds its field list and base query,
' and until then mData is Nothing. Only a few members add behaviour of their own. Execute builds
' default parameters, the Field setter routes dotted names into a linked object, the Attributes
' getter answers link, error and lock queries locally, and IsValid records the inner object's
' error text.
Imports SAFServF = Mellaria.SAF.ServFunctions.SAFServFunctions

<Global.System.Runtime.InteropServices.ProgId("WPTSDL6_140_15_NET.WPTSDL6_140_15")>
<Global.System.Runtime.InteropServices.ClassInterface(Global.System.Runtime.InteropServices.ClassInterfaceType.None)>
<Global.System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
<Global.System.Runtime.InteropServices.ComVisible(True)>
Public Class WPTSDL6_140_15
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Assigned only through the SAFConnect setter; its Parent supplies the fresh parameter sets
    ''' used by Execute and by the link-params attribute.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Holds the actual records and field definitions; navigation, editing, filtering and querying
    ''' are all delegated here.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Stored and returned only; it is not passed on to mData, whose Parent is this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Filled only when IsValid finds mData invalid, and returned for the SAFErrorDescription
    ''' attribute instead of mData's own value.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' When no params are given, a new set is created and, because params is ByRef, handed back to
    ''' the caller. A nonzero pID is stored as "ID" at index 1, so Execute("x", Nothing, 42) sends
    ''' params with ID = 42. When params are supplied, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If (params Is Nothing) Then
            params = (mSAFConnect.Parent.newISAFParams)
            If (pID <> 0) Then
                SAFServF.ParamsValue(params, "ID", 1) = pID
            End If
        End If
        Dim ret As Object
        ' The only branch is Case Else, so every command name goes to mData; adding a Case here
        ' would take a command over locally.
        Select Case name

            Case Else
                ret = mData.Execute(name, params)
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Clears mData's field list and rebuilds seven fields in a fixed order, then sets the base
    ''' query; it runs only from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As SAFTypeLibNET.ISAFFields
        Dim field As SAFTypeLibNET.ISAFField
        fields = mData.Fields
        fields.Clear()

        ' ID is the clustered key, which matches the "Clustered" and "Primary" entries returned
        ' for SAFObjectLinkParams.
        field = fields.newField()
        With (field)
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVirtual) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSystem) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.IdxClust
        End With
        fields.Add(field)

        field = fields.newField()
        With (field)
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSystem) = True
        End With
        fields.Add(field)

        ' C6141_KUU, C6142_AASTA and C6143_SUMMA are the member fields; the others are system
        ' fields or link fields.
        field = fields.newField()
        With (field)
            .Name = "C6141_KUU"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFMember) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With (field)
            .Name = "C6142_AASTA"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFMember) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With (field)
            .Name = "C6143_SUMMA"
            .FType = SAFTypeLibNET.SAFDataType.SAFDouble
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFMember) = True
        End With
        fields.Add(field)

        ' This nullable key allows duplicates, and Attributes describes its index as
        ' I_WPTSDL6_140_15_IDWPTSDL6_15 with this field as Field_1.
        field = fields.newField()
        With (field)
            .Name = "IDWPTSDL6_15"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAllowNull) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.IdxDupl
        End With
        fields.Add(field)

        ' This object-typed field refers to a WPTSDL6_15 object; its link property pairs the name
        ' "ID" with this record's IDWPTSDL6_15 field for the "ID=<?>" link query.
        field = fields.newField()
        With (field)
            .Name = "WPTSDL6_15"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "WPTSDL6_15"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFReferenceMember
            .LinkQuery = "ID=<?>"
            With (.LinkProperty())
                .Name = "ID"
                .Value = "IDWPTSDL6_15"
            End With
        End With
        fields.Add(field)

        ' The table name matches the value returned by SAFType.
        mData.Query = "SELECT * FROM WPTSDL6_140_15"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "WPTSDL6_140_15"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' AddNew and Update return mData's result unchanged, with no checks added by this wrapper.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim retVal As Boolean = mData.AddNew
        Return retVal
    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Dim retVal As Boolean = mData.Update
        Return retVal
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The options go straight through, so the defaults here (memberQuery True, deep and localQuery
    ''' False) apply whenever a caller omits them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routing through the Field property keeps both assignment paths on the same
    ''' reference/dotted/plain logic.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter reads mData directly, including dotted names, while the setter splits them
    ''' itself.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            Dim vPos As Integer
            ' IsReference is true for strings, so they are excluded explicitly and take the value
            ' routes below.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the name: for "A.B.C", vPos is 2, so the linked field
                ' "A" receives Field("B.C") = value and may split again in turn.
                vPos = InStr(1, pIndex, ".")
                If (vPos > 0) Then
                    ' SAFRecursive is switched on before the linked object is reached and is not
                    ' reset afterwards in this code.
                    mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFRecursive, True)
                    ' The left part must name an object-typed field such as WPTSDL6_15, because
                    ' its value is cast to ISAFObject.
                    With (CType(mData.Field(Left(pIndex, (vPos - 1))), SAFTypeLibNET.ISAFObject))
                        .Field(Mid(pIndex, (vPos + 1))) = value
                    End With
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' An invalid result copies mData's error description into mErrorDescription before returning
    ''' False; otherwise the getter returns True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim retVal As Boolean = mData.IsValid
            If Not retVal Then
                mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If
            If (mData.EOF()) Then
                Return True
            End If
            Return retVal
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    ''' <summary>
    ''' Forwarding to the Attributes property keeps let_Attributes on the same reference/value split
    ''' as the setter.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' Four indexes are answered here without consulting mData; every other index is read from
    ''' mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectLinkParams
                    Dim link As SAFParamsTypeLib.ISAFParams
                    ' A new parameter set is built on every read, so changes a caller makes to one
                    ' result do not carry into the next.
                    link = mSAFConnect.Parent.newISAFParams
                    SAFServF.ParamsValue(link, "Clustered") = "ID"
                    SAFServF.ParamsValue(link, "Primary") = "ID"
                    SAFServF.ParamsValue(link, "I_WPTSDL6_140_15_IDWPTSDL6_15", "Field_1") = "IDWPTSDL6_15"
                    Return link
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Both lock queries report False regardless of mData's state.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFLock
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFLockRecord
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' As in the Field setter, non-string references are assigned to the property, while
            ' strings and values go through let_Attributes.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns whatever connection was last assigned, including Nothing before the first
    ''' assignment.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            ' Only the first assignment builds mData; later assignments replace mSAFConnect but
            ' leave mData with the connection it received first. mData's Parent and SAFConnect are
            ' set before InitFields runs.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            ' Setting Parent has no other effect; it does not change mData's Parent, which remains
            ' this wrapper.
            mParent = value
        End Set
    End Property

End Class
