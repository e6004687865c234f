' A COM-visible record object that wraps an inner ISAFObject (mData) and forwards nearly every
' interface member to it. Assigning SAFConnect creates that inner object once, links it back to
' this wrapper, defines its field schema and sets its base SELECT query. SAFConnect must therefore
' be assigned before any other member, since the forwarding members all dereference mData. Execute
' handles the "AfterUpdate" command itself, which recalculates reference fields for one record ID,
' and passes every other command on. The Field setter sends dotted names into linked sub-objects,
' and the Attributes getter answers a few indices locally.
Option Compare Text

''' <summary>
''' With ClassInterfaceType.None, COM clients see only the ISAFObject interface named as the
''' default, under this ProgId.
''' </summary>
<System.Runtime.InteropServices.ProgId("WPTaxReturnL8T1_NET.WPTaxReturnL8T1")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class WPTaxReturnL8T1
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection assigned through SAFConnect; it supplies the inner object and the factory for new
    ''' parameter sets.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work; it stays Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Held and returned only by Parent; the inner object gets Me as its parent, not this value.
    ''' </summary>
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject

    'errors aici
    Private mErrorDescription As String = ""

    'metorda aici

    Public Function AfterUpdate(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object

        ' Nothing is assigned to this later, so AfterUpdate always returns Nothing.
        Dim lvResult As Object = Nothing

        ' Runs only if the params hold at least one ID, and uses the first one: ID 42 becomes the
        ' criterion "ID=42", passed with this object's SAFType. With no ID, nothing happens.
        If SAF.ServFunctions.SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
            ServFunctions.SAFServFunctions.CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" & CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", 1)))
        End If
        AfterUpdate = lvResult
    End Function

    ''' <summary>
    ''' If params is omitted, a fresh set is built from the connection's parent. A nonzero pID is
    ''' then stored as ID index 1, so Execute("AfterUpdate", , 42) recalculates "ID=42". When params
    ''' is supplied, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A pID of 0 means no ID is stored, and AfterUpdate then does nothing.
            If pID <> 0 Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If
        ' Option Compare Text makes this match case-insensitive, so "afterupdate" also reaches
        ' AfterUpdate.
        Select Case name
            Case "AfterUpdate"
                ISAFObject_Execute = AfterUpdate(params)
            Case Else
                ' All other command names go to the inner object with the same params.
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's schema from nothing; the Clear call keeps a repeat run from
    ''' adding duplicate fields. It is called only from the SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
        Dim lvField As Mellaria.SAF.SAFTypeLibNET.ISAFField
        Dim lvFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields = mData.Fields
        'Clear fields
        lvFields.Clear()

        'ID get
        lvField = lvFields.newField
        With lvField
            .Name = "ID"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftNumber
            ' ID is the key and is stored on the database; attribute 55 also reports ID as both
            ' clustered and primary.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaExistOnDB) = True
            .IndexType = 2
        End With
        lvFields.Add(lvField)
        'Common fields
        lvField = lvFields.newField
        With lvField
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS is binary and stored on the database, but it has neither user-update
            ' attribute.
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftBinary
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaExistOnDB) = True
        End With
        lvFields.Add(lvField)
        'A fields
        'V1
        lvField = lvFields.newField
        With lvField
            .Name = "V1"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftString
            .Size = 127
            ' V1, V3 and V4 are 127-character strings that accept user updates, including updates
            ' to null. V2 is a 3-character string without the nulls attribute.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserNullsUpdate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V10
        lvField = lvFields.newField
        With lvField
            .Name = "V10"
            ' V10 and V10REF, like V8 and V8REF, are long pairs that users can update.
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V10REF
        lvField = lvFields.newField
        With lvField
            .Name = "V10REF"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V2
        lvField = lvFields.newField
        With lvField
            .Name = "V2"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftString
            .Size = 3
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V3
        lvField = lvFields.newField
        With lvField
            .Name = "V3"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftString
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserNullsUpdate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V4
        lvField = lvFields.newField
        With lvField
            .Name = "V4"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftString
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserNullsUpdate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)


        'V7
        lvField = lvFields.newField
        With lvField
            .Name = "V7"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftDate
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V8
        lvField = lvFields.newField
        With lvField
            .Name = "V8"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V8REF
        lvField = lvFields.newField
        With lvField
            .Name = "V8REF"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'V9
        lvField = lvFields.newField
        With lvField
            .Name = "V9"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftDouble
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaUserUpdate) = True
        End With
        lvFields.Add(lvField)
        'IDWROECD
        lvField = lvFields.newField
        With lvField
            .Name = "IDWROECD"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftNumber
            ' IDWROECD is stored on the database and mandatory; the WROECD link below takes its ID
            ' from this field.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaExistOnDB) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saffaMandatory) = True
        End With
        lvFields.Add(lvField)
        'WROECD
        lvField = lvFields.newField
        With lvField
            .Name = "WROECD"
            ' An object-typed field with no database attribute. It is linked to a WROECD object
            ' through the query "ID=<?>", and its LinkProperty pairs the name ID with the field
            ' IDWROECD.
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saftObject

            .LinkObject = "WROECD"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.saflUserSetQuery
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWROECD"
            End With
        End With
        lvFields.Add(lvField)
        ' Base query, set after the fields are defined; the Query setter can replace it later.
        mData.Query = "SELECT * FROM WPTAXRETURNL8T1"
    End Sub

    ''' <summary>
    ''' A constant type name, which AfterUpdate also passes to CalculateRefFields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WPTaxReturnL8T1"
        End Get
    End Property


    ''' <summary>
    ''' This and the members that follow are plain delegations: arguments go to mData unchanged and
    ''' its result is returned as is.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function
    ''' <summary>
    ''' The offset and the optional start bookmark go straight through to the inner object.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal Off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(Off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Defaults, such as rows = -1, are passed on unchanged, so the inner object decides what they
    ''' mean.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter so both entry points use the same dispatch.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As System.Object)
            ' IsReference is also True for String, so strings are excluded here. Only true objects
            ' are assigned by reference; strings fall through to the value paths.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saffAutoCreateObj, True)
                Dim lvPos As Integer = InStr(1, pIndex, ".")
                Dim lvObj As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                lvObj = mData.Field(Left(pIndex, lvPos - 1))
                lvObj.Field(Mid(pIndex, lvPos + 1)) = value
            Else
                ' Plain values without a dot are stored through let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            ' Order, Filter and Query write straight to the inner object. Setting Query replaces
            ' the SELECT set in InitFields.
            mData.Order = value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' mData.IsValid is called once. When it is False, the inner error text is copied for attribute
    ''' 37 and False is returned; both remaining branches return True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim IsValid As Boolean
            IsValid = mData.IsValid()
            If Not IsValid Then
                mErrorDescription = mData.Attributes(SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saffaErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            Else
                Return IsValid
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    ''' <summary>
    ''' Goes through the Attributes setter so both entry points share its dispatch.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Attributes(ByVal index As SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim lvParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
            ' Indices 55, 37, saffaIsLocked, 6 and 28 are answered here without asking mData. Case
            ' 55 builds new params on every read, with Clustered and Primary both set to "ID".
            ' Case 37 returns the text saved by IsValid. Locked and 6 always give False, and 28
            ' gives the constant 3146. Every other index is forwarded.
            Select Case index
                Case 55
                    lvParams = mSAFConnect.Parent.newISAFParams()
                    ServFunctions.SAFServFunctions.ParamsValue(lvParams, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(lvParams, "Primary") = "ID"
                    Return lvParams
                Case 37 'error description
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saffaIsLocked
                    Return False
                Case 6 'new object
                    Return False
                Case 28
                    Return 3134 + 12
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As System.Object)
            ' Values take the same reference/value split as in the Field setter. Writing index 37
            ' goes to mData, so the getter, which reads mErrorDescription, does not reflect it.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ' Tag is stored only on the inner object.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' The inner object is created only while mData is Nothing. A later connection replaces
            ' mSAFConnect but leaves the existing inner object with its old connection and schema.
            ' Parent and SAFConnect are set on it before InitFields, which reads mData.Fields.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ' Kept only in this wrapper and never passed to mData.
            Return mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
