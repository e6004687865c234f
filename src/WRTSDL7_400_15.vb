' Exposes the WRTSDL7_400_15 table to COM clients as an ISAFObject by forwarding nearly every
' member to an inner ISAFObject obtained from the connection. The SAFConnect setter must run
' first. It creates that inner object, makes this wrapper its parent and calls InitFields to
' declare the columns, the two link fields and the SELECT query. Until then, any member that
' touches mData or mSAFConnect throws a null reference error. The wrapper adds its own behaviour
' in only a few places: Execute's default parameters, dotted field assignment, capturing IsValid's
' error text and answering a few attributes itself.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' ClassInterfaceType.None stops .NET from generating a class interface, so COM clients that create
''' this class by its ProgId see only ISAFObject.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("WRTSDL7_400_15_NET.WRTSDL7_400_15"), ComDefaultInterface(GetType(ISAFObject))> Public Class WRTSDL7_400_15
  Implements ISAFObject
  Dim mSAFConnect As ISAFConnect 'private database object variable
  ''' <summary>
  ''' Inner implementation that does the real record work. It is created once, on the first
  ''' SAFConnect assignment, and is never replaced.
  ''' </summary>
  Dim mData As ISAFObject
  ''' <summary>
  ''' Only stored and returned by Parent. It is not passed to mData, whose parent is always this
  ''' wrapper.
  ''' </summary>
  Dim mParent As ISAFObject
  ''' <summary>
  ''' Set only when IsValid fails and returned by Attributes(saAttrInvalidMessages). A later
  ''' successful check does not clear it, so it keeps the last failure text.
  ''' </summary>
  Dim mErrorDescription As String = ""
  ''' <summary>
  ''' When params is omitted, a new set is built and, because params is ByRef, handed back to the
  ''' caller. A nonzero pID converts to True, so Execute("X", , 42) stores 42 as "ID" under "1".
  ''' With pID = 0 no ID is written. A caller-supplied params is passed on unchanged and pID is
  ''' ignored.
  ''' </summary>
  Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
    End If
    Return mData.Execute(name, params)
  End Function
  
  
  ''' <summary>
  ''' Clear runs first, so the list always holds exactly these fields in this order. ID is the
  ''' primary key, and the C74xx values are read-only. IDWRTSD_15 and IDGRCOMPANY carry the keys
  ''' that the two link fields at the end refer to.
  ''' </summary>
  Private Sub InitFields()
    Dim c As ISAFField
    With mData.Fields
      .Clear()
      c = .newField
      With c
        .Name = "ID"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.saAttrMustEnter) = True
        .Attributes(ISAFFieldAttributeEnum.saAttrMustRespond) = True
        .IndexType = IndexTypeEnum.itPrimary
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.dtShortInt
        .Attributes(ISAFFieldAttributeEnum.saAttrMustRespond) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7410_AYHSMYLEVM"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7420_PTKSMYLEVM"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7430_AYHVRTASUTUDTM"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7440_PTKVRTASUTUDTM"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7450_AYHVMT"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7460_PTKVMT"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7470_AASTA"
        .FType = SAFDataType.dtShortInt
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7471_DIV"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7472_SHMMDIV"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7480_MMDIV"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7490_KREDASEELMAASTAAVANS"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "C7491_KREDASSEEAASTAAVANS"
        .FType = SAFDataType.dtReal
        .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
      End With
      .Add(c)
      c = .newField
      With c
        ' This is the only field with a named index. Its name matches the Field_1 entry that
        ' Attributes reports for saAttrDBSuggestedJoin.
        .Name = "IDWRTSD_15"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.saAttrMustRespond) = True
        .Attributes(ISAFFieldAttributeEnum.saAttrNamedMustRespond) = True
        .IndexType = IndexTypeEnum.itNamed
      End With
      .Add(c)
      c = .newField
      With c
        .Name = "IDGRCOMPANY"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.saAttrMustRespond) = True
        .Attributes(ISAFFieldAttributeEnum.saAttrNamedMustRespond) = True
      End With
      .Add(c)
      ' The link property pairs the linked object's ID with the local IDWRTSD_15 column, so that
      ' column must exist in the list under exactly that name.
      c = .newField
      With c
        .Name = "WRTSD_15"
        .FType = SAFDataType.dtLinkTo
        .LinkObject = "WRTSD_15"
        .LinkAttributes = LinkAttributeEnum.laLinkedField
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRTSD_15"
        End With
      End With
      .Add(c)
      ' Built the same way as WRTSD_15, but paired with the local IDGRCOMPANY column.
      c = .newField
      With c
        .Name = "GRCOMPANY"
        .FType = SAFDataType.dtLinkTo
        .LinkObject = "GRCOMPANY"
        .LinkAttributes = LinkAttributeEnum.laLinkedField
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRCOMPANY"
        End With
      End With
      .Add(c)
    End With
    ' The query is set after the fields are declared and selects every column of the table.
    mData.Query = "SELECT * FROM WRTSDL7_400_15"
  End Sub
  ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
      ' A fixed type name, identical to the class name and the table named in the query.
      Return "WRTSDL7_400_15"
    End Get
  End Property
  ''' <summary>
  ''' This and the record-navigation, editing and query members below forward straight to mData and
  ''' return its result unchanged.
  ''' </summary>
  Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    Return mData.Init
  End Function
  Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    Dim ret As Boolean = mData.AddNew
    Return ret
  End Function
  Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    Dim ret As Boolean = mData.Update
    Return ret
  End Function
  Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate
  End Function
  Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete
  End Function
  Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, start)
  End Function
  Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec
  End Function
  Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec
  End Function
  Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec
  End Function
  Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec
  End Function
  ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property
  ''' <summary>
  ''' The defaults (member query on, deep off, local off) apply only when a caller omits the
  ''' arguments, and they are passed through as given.
  ''' </summary>
  Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function
  Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function
  Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function
  ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property
  ''' <summary>
  ''' rows = -1 is the default passed to mData when a caller names no row count.
  ''' </summary>
  Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function
  ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property
  ''' <summary>
  ''' Routes through the Field property setter so that both entry points share the same three-way
  ''' branching.
  ''' </summary>
  Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
    ISAFObject_Field(pIndex) = pValue
  End Sub
  Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      ' .NET treats String as a reference type, so strings are excluded explicitly. They then take
      ' a value-assignment branch instead of the object-assignment branch.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      ElseIf InStr(1, pIndex, ".") > 0 Then
        mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saAttrDBSAFVisible Or SAFTypeLibNET.ISAFObjectAttributeEnum.saAttrDBTargetStripVisible Or SAFTypeLibNET.ISAFObjectAttributeEnum.saAttrDBTargetVisible, True)
        Dim lPos As Integer = InStr(1, pIndex, ".")
        ' For "WRTSD_15.CODE", Left gives "WRTSD_15", whose field value is taken as an ISAFObject,
        ' and Mid gives "CODE", which is set on that object. Any further dots stay in the
        ' remainder for the linked object to handle.
        Dim lObj As ISAFObject = mData.Field(Left(pIndex, lPos - 1))
        lObj.Field(Mid(pIndex, lPos + 1)) = value
      Else
        ' Plain values with an undotted name go to mData unchanged.
        mData.let_Field(pIndex, value)
      End If
    End Set
  End Property
  Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(ByVal value As String)
      mData.Order = value
    End Set
  End Property
  Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal value As String)
      mData.Filter = value
    End Set
  End Property
  Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(ByVal value As String)
      mData.Query = value
    End Set
  End Property
  ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF()
    End Get
  End Property
  ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF()
    End Get
  End Property
  ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ' On failure the inner object's messages are copied into mErrorDescription, so
      ' Attributes(saAttrInvalidMessages) returns them from this wrapper.
      Dim ret As Boolean = mData.IsValid
      If Not ret Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saAttrInvalidMessages)
        Return False
      End If
      If mData.EOF Then Return True
      Return ret
    End Get
  End Property
  Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal value As Object)
      mData.Bookmark = value
    End Set
  End Property
  Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
    ISAFObject_Attributes(pIndex) = pValue
  End Sub
  Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Dim lParams As ISAFParams
      ' Four attributes are answered here. The rest, and every attribute write, go to mData.
      Select Case index
        ' Describes the table's indexes. ID is both the clustered and the primary index, and
        ' I_WRTSDL7_400_15_IDWRTSD_15 lists IDWRTSD_15 as its first field. A new params object is
        ' built on every read.
        Case ISAFObjectAttributeEnum.saAttrDBSuggestedJoin
          lParams = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(lParams, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(lParams, "Primary") = "ID"
          SAFServFunctions.ParamsValue(lParams, "I_WRTSDL7_400_15_IDWRTSD_15", "Field_1") = "IDWRTSD_15"
          Return lParams
        ' Returns the text captured by IsValid, not mData's own attribute.
        Case ISAFObjectAttributeEnum.saAttrInvalidMessages
          Return mErrorDescription
        ' Both validation-error attributes always read False here, whatever mData holds.
        Case ISAFObjectAttributeEnum.saAttrValidationErrorInd
          Return False
        Case ISAFObjectAttributeEnum.saAttrValidationAllErrors
          Return False
      End Select
      Return mData.Attributes(index)
    End Get
    Set(ByVal value As Object)
      ' Uses the same split as the Field setter: non-string objects use object assignment, and all
      ' other values use let_Attributes.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Attributes(index) = value
      Else
        mData.let_Attributes(index, value)
      End If
    End Set
  End Property
  Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(ByVal value As Object)
      mData.Tag = value
    End Set
  End Property
  Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal value As ISAFConnect)
      ' mSAFConnect is replaced on every assignment, which affects Execute and Attributes. mData
      ' is built and given a connection only on the first assignment.
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        ' The inner object is wired to this wrapper and the connection before InitFields builds
        ' its field list.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property
  Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal value As ISAFObject)
      ' Kept only in this wrapper's field for the Parent getter.
      mParent = value
    End Set
  End Property
End Class
