' Serves one WPSTATMAMOUNT record set as a COM object by forwarding the ISAFObject contract to an
' inner implementation object obtained from the connection. Setting SAFConnect must come first: it
' creates that inner object once, points the inner object's Parent at this wrapper, and builds the
' field schema and base query through InitFields. Until then mData is Nothing, and any forwarding
' member would fail on it. Most members pass straight through. Execute, the Field setter, IsValid
' and Attributes add local behaviour: default params, dotted-path writes, capture of error text,
' and fixed index and link metadata.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class under its ProgId only through ISAFObject, because every implementation below is Private.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ProgId("WPStatmAmount_NET.WPStatmAmount"), ComVisible(True), ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPStatmAmount
  Implements ISAFObject

  ''' <summary>
  ''' Assigned through the SAFConnect setter. Execute and the LinkParams attribute use it to create
  ''' params objects.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Created once, on the first SAFConnect assignment. It holds the fields, the records, the query
  ''' and the cursor for this object.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Stored and returned by the Parent property only. The inner object's Parent is this wrapper,
  ''' not this value.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Holds the last error text copied by IsValid and is returned by Attributes(ErrorDescription).
  ''' It keeps its old text until a later failing IsValid overwrites it.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' No command name is handled locally, so every name goes to mData. Because params is ByRef,
  ''' params created here are handed back to the caller.
  ''' </summary>
  Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      ' For example, Execute("X", Nothing, 42) sends a new params object whose ID entry is 42.
      ' With pID 0 the params stay empty. When the caller supplies params, pID is ignored.
      If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
    End If
    Select Case name
      Case Else
        ' Passes 0 because any ID has already been placed in params.
        ISAFObject_Execute = mData.Execute(name, params, 0)
    End Select
  End Function

  ''' <summary>
  ''' Clears the inner field list and rebuilds it in a fixed order, then sets the base query. It
  ''' runs only from the SAFConnect setter, once per instance.
  ''' </summary>
  Private Sub InitFields()
    Dim Field As ISAFField
    With mData.Fields
      .Clear()

      ' ID is the hidden key with the primary index. LinkParams names it as Primary and Clustered,
      ' and the WPSTATEMENTROW link matches child rows on it.
      Field = .newField
      With Field
        .Name = "ID"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Key) = True
        .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        .IndexType = IndexTypeEnum.Primary
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.dtBoolean
        .Attributes(ISAFFieldAttributeEnum.Hidden) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "AMOUNT"
        .FType = SAFDataType.dtDecimal
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "AMOUNTBASE"
        .FType = SAFDataType.dtDecimal
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "AMOUNTREF"
        .FType = SAFDataType.dtDecimal
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "BEGINDATE"
        .FType = SAFDataType.dtDateTime
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "DAYCOUNT"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      ' DESCRIPTION, NAME and REPORTDATA are the three mandatory text fields, each sized 127.
      Field = .newField
      With Field
        .Name = "DESCRIPTION"
        .FType = SAFDataType.dtChar
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "ENDDATE"
        .FType = SAFDataType.dtDateTime
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "HOURCOUNT"
        .FType = SAFDataType.dtDOUBLE
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "NAME"
        .FType = SAFDataType.dtChar
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "REPORTDATA"
        .FType = SAFDataType.dtChar
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "SORTNO"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Editable) = True
      End With
      .Add(Field)

      ' Each foreign-key field marked Secondary_N here has a matching named index in LinkParams.
      ' IDSAFUSER has no index and no LinkParams entry, so the two lists must be edited together.
      Field = .newField
      With Field
        .Name = "IDWPSTATEMENT"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        .Attributes(ISAFFieldAttributeEnum.NotNull) = True
        .IndexType = IndexTypeEnum.Secondary_N
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "IDWQSTATEMENTROW"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        .Attributes(ISAFFieldAttributeEnum.NotNull) = True
        .IndexType = IndexTypeEnum.Secondary_N
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "IDWQSTATEMENT"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        .Attributes(ISAFFieldAttributeEnum.NotNull) = True
        .IndexType = IndexTypeEnum.Secondary_N
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "IDSAFUSER"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        .Attributes(ISAFFieldAttributeEnum.NotNull) = True
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "IDWRPERSON"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        .Attributes(ISAFFieldAttributeEnum.NotNull) = True
        .IndexType = IndexTypeEnum.Secondary_N
      End With
      .Add(Field)

      ' In each value-list link, LinkProperty maps the target object's field (Name) to the local
      ' field whose value selects it (Value). Here WPSTATEMENT.ID is matched to this record's
      ' IDWPSTATEMENT.
      Field = .newField
      With Field
        .Name = "WPSTATEMENT"
        .FType = SAFDataType.dtObject
        .LinkObject = "WPSTATEMENT"
        .LinkAttributes = LinkAttributeEnum.SAFObject_ValueList
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWPSTATEMENT"
        End With
      End With
      .Add(Field)

      ' This link runs the other way from the value-list links: it selects WPSTATEMENTROW records
      ' whose IDWPSTATMAMOUNT equals this record's ID. It also uses Deep and Events_Forward, and
      ' it matches the single MemberLinks entry.
      Field = .newField
      With Field
        .Name = "WPSTATEMENTROW"
        .FType = SAFDataType.dtObject
        .LinkObject = "WPSTATEMENTROW"
        .LinkAttributes = LinkAttributeEnum.SAFObject_Deep + LinkAttributeEnum.Events_Forward
        .LinkQuery = "IDWPSTATMAMOUNT=<?>"
        With .LinkProperty
          .Name = "IDWPSTATMAMOUNT"
          .Value = "ID"
        End With
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "WQSTATEMENTROW"
        .FType = SAFDataType.dtObject
        .LinkObject = "WQSTATEMENTROW"
        .LinkAttributes = LinkAttributeEnum.SAFObject_ValueList
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWQSTATEMENTROW"
        End With
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "WQSTATEMENT"
        .FType = SAFDataType.dtObject
        .LinkObject = "WQSTATEMENT"
        .LinkAttributes = LinkAttributeEnum.SAFObject_ValueList
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWQSTATEMENT"
        End With
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "SAFUSER"
        .FType = SAFDataType.dtObject
        .LinkObject = "SAFUSER"
        .LinkAttributes = LinkAttributeEnum.SAFObject_ValueList
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFUSER"
        End With
      End With
      .Add(Field)

      Field = .newField
      With Field
        .Name = "WRPERSON"
        .FType = SAFDataType.dtObject
        .LinkObject = "WRPERSON"
        .LinkAttributes = LinkAttributeEnum.SAFObject_ValueList
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRPERSON"
        End With
      End With
      .Add(Field)

      ' Sets the default query only after every field is added. The Query property can replace it
      ' later.
      mData.Query = "SELECT * FROM WPSTATMAMOUNT"
    End With
  End Sub

  Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
      ' A fixed type name, independent of the ProgId.
      ISAFObject_SAFType = "WPStatmAmount"
    End Get
  End Property

  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    ISAFObject_Init = mData.Init
  End Function

  ''' <summary>
  ''' AddNew through GetRows forward their arguments unchanged, so results and failures come from
  ''' the inner object.
  ''' </summary>
  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    ISAFObject_AddNew = mData.AddNew
  End Function

  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    ISAFObject_Update = mData.Update
  End Function


  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ISAFObject_CancelUpdate = mData.CancelUpdate
  End Function

  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    ISAFObject_Delete = mData.Delete
  End Function

  Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    ISAFObject_Move = mData.Move(off, start)
  End Function

  Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    ISAFObject_FirstRec = mData.FirstRec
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

  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.All) As Boolean Implements ISAFObject.Find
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

  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      ISAFObject_Fields = mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Routes late-bound assignments through the Field setter, so they follow the same three-way
  ''' branching.
  ''' </summary>
  Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
    ISAFObject_Field(pIndex) = pValue
  End Sub

  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      ISAFObject_Field = mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      ' The first branch handles object references; String is excluded because it is a reference
      ' type in .NET but must be written as a value. Dotted names go to the second branch, and all
      ' other values to let_Field.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      ElseIf InStr(1, pIndex, ".") > 0 Then
        ' The All attribute is switched on for the inner object before the linked object is read,
        ' and it is left on afterwards.
        mData.let_Attributes(ISAFObjectAttributeEnum.All, True)
        ' Splits at the first dot only. For "WPSTATEMENT.NAME" the linked WPSTATEMENT object
        ' receives NAME. For "A.B.C", field A receives "B.C".
        Dim vI As Integer : vI = InStr(1, pIndex, ".")
        ' The part before the dot must name a field whose value can be cast to ISAFObject, such as
        ' the dtObject link fields defined in InitFields.
        Dim obj As ISAFObject : obj = mData.Field(Left(pIndex, vI - 1))
        obj.Field(Mid(pIndex, vI + 1)) = value
      Else
        mData.let_Field(pIndex, value)
      End If
    End Set
  End Property

  Private Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
      ISAFObject_Order = mData.Order
    End Get
    Set(ByVal value As String)
      mData.Order = value
    End Set
  End Property

  Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      ISAFObject_Filter = mData.Filter
    End Get
    Set(ByVal value As String)
      mData.Filter = value
    End Set
  End Property

  Private Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
      ISAFObject_Query = mData.Query
    End Get
    Set(ByVal value As String)
      mData.Query = value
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

  ''' <summary>
  ''' The validity result comes from mData. On failure, the inner error text is copied so that
  ''' Attributes(ErrorDescription) on this wrapper reports it.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ISAFObject_IsValid = mData.IsValid
      ' A successful check leaves mErrorDescription unchanged, so stale text can remain after a
      ' later success.
      If Not ISAFObject_IsValid Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription) : Exit Property
      If mData.EOF Then Exit Property
    End Get
  End Property

  Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      ISAFObject_Bookmark = mData.Bookmark
    End Get
    Set(ByVal value As Object)
      mData.Bookmark = value
    End Set
  End Property

  Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
    ISAFObject_Attributes(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' The getter answers five indices locally and forwards every other index to mData.
  ''' </summary>
  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        Case ISAFObjectAttributeEnum.LinkParams
          ' Builds a new params object on every call. It describes the clustered and primary index
          ' on ID and one named single-column index per indexed foreign key. Field_1 holds that
          ' index's first column.
          Dim params As ISAFParams : params = mSAFConnect.Parent.newISAFParams
          ParamsValue(params, "Clustered") = "ID"
          ParamsValue(params, "Primary") = "ID"
          ParamsValue(params, "I_WPStatmAmount_IDWPSTATEMENT", "Field_1") = "IDWPSTATEMENT"
          ParamsValue(params, "I_WPStatmAmount_IDWQSTATEMENTROW", "Field_1") = "IDWQSTATEMENTROW"
          ParamsValue(params, "I_WPStatmAmount_IDWQSTATEMENT", "Field_1") = "IDWQSTATEMENT"
          ParamsValue(params, "I_WPStatmAmount_IDWRPERSON", "Field_1") = "IDWRPERSON"
          Return params
        Case ISAFObjectAttributeEnum.MemberLinks
          ' A 1x3 array: member object name, linking field, and a False flag. Adding a second
          ' member means widening the first dimension to 0 To 1.
          Dim vValues(0 To 0, 0 To 2)
          vValues(0, 0) = "WPStatementRow"
          vValues(0, 1) = "IDWPSTATMAMOUNT"
          vValues(0, 2) = False
          Return vValues
        Case ISAFObjectAttributeEnum.ErrorDescription
          ' Answered locally, not from mData, so only IsValid affects this value.
          Return mErrorDescription
        ' Both of these flags are fixed at False for this object.
        Case ISAFObjectAttributeEnum.IsNavigationObject
          Return False
        Case ISAFObjectAttributeEnum.IsPreselected
          Return False
        Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal value As Object)
      ' The setter applies the same reference/value split as the Field setter. It stores nothing
      ' locally, so setting ErrorDescription reaches mData but does not change what the getter
      ' returns.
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
    Set(ByVal value As Object)
      mData.Tag = value
    End Set
  End Property

  Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      ISAFObject_SAFConnect = mSAFConnect
    End Get
    Set(ByVal value As ISAFConnect)
      ' A later reassignment changes the connection that Execute and LinkParams use. mData keeps
      ' the connection it was created with, and the fields are not rebuilt.
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        ' The inner object's Parent is this wrapper, set before its connection and fields are
        ' assigned.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      ISAFObject_Parent = mParent
    End Get
    Set(ByVal value As ISAFObject)
      ' Stored only. It is never passed on to mData.
      mParent = value
    End Set
  End Property

End Class
