' Wraps a generic SAF object implementation, held in mData and supplied by the connection, and
' exposes it to COM clients through ISAFObject, forwarding almost every member to it. Assigning
' SAFConnect must come first: on the first assignment it creates mData, makes this wrapper its
' parent, and defines the field list and query for the WPTAXRETURNL6T5 table. Execute sends
' "AfterUpdate" to a local handler that recalculates reference fields for one record ID and passes
' every other name to mData. Attributes answers a few attributes itself (default order, error
' description, edit and delete flags, icon) and forwards the rest. Option Compare Text makes
' string comparisons case-insensitive, including the Select Case in Execute and the InStr search
' in the Field setter.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None means no automatic class interface is generated, so COM clients created
''' through the ProgId reach this class only through ISAFObject, which is its default interface.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("WPTaxReturnL6T5_NET.WPTaxReturnL6T5")> _
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class WPTaxReturnL6T5
  Implements SAFTypeLibNET.ISAFObject

  ''' <summary>
  ''' Set through the SAFConnect property. It supplies the inner implementation and creates the
  ''' parameter objects used by Execute and Attributes.
  ''' </summary>
  Private mSAFConnect As SAFTypeLibNET.ISAFConnect
  ''' <summary>
  ''' Stays Nothing until SAFConnect is first assigned, so every forwarding member needs that
  ''' assignment to have happened first. Its Parent is this wrapper, not mParent.
  ''' </summary>
  Private mData As SAFTypeLibNET.ISAFObject
  Private mParent As SAFTypeLibNET.ISAFObject
  ''' <summary>
  ''' Written only by IsValid when inner validation fails and read through the caoErrorDescription
  ''' attribute. It keeps the last failure message until the next failure overwrites it.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' Acts only when pParams holds at least one "ID" entry. The first entry (index "1") becomes a
  ''' filter string, so ID 42 gives "ID=42", which is passed with this object's SAFType to
  ''' CalculateRefFields. The result is always Nothing.
  ''' </summary>
  Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
    Dim objResult As Object = Nothing

    If SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
      SAFServFunctions.CalculateRefFields(mSAFConnect, Me.ISAFObject_SAFType, "ID=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")))
    End If

    Return objResult
  End Function

#Region " ISAFObject "

  ''' <summary>
  ''' params is ByRef, so parameters created here are returned to the caller. pID defaults to
  ''' Nothing, which for an Integer is 0, so the ID entry is only written when pID is nonzero. For
  ''' example, Execute("AfterUpdate", , 7) builds params with ID=7 and recalculates record 7.
  ''' </summary>
  Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements SAFTypeLibNET.ISAFObject.Execute
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams()
      If pID <> Nothing Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
    End If

    ' Because of Option Compare Text, "afterupdate" in any letter case also reaches the local
    ' handler.
    Select Case name
      Case "AfterUpdate" : Return AfterUpdate(params)
      Case Else : Return mData.Execute(name, params)
    End Select
  End Function

  ''' <summary>
  ''' Called only from the SAFConnect setter, right after mData is created. The list is cleared
  ''' first, so a repeated call rebuilds the same fields instead of duplicating them.
  ''' </summary>
  Private Sub InitFields()


    Dim pField As SAFTypeLibNET.ISAFField
    Dim pFields As SAFTypeLibNET.ISAFFields = mData.Fields
    pFields.Clear()

    ' ID is the read-only autoincrement primary key. It is also the column named by
    ' caoDefaultOrder and used in the AfterUpdate filter.
    pField = pFields.newField()
    With pField
      .Name = "ID"
      .FType = SAFTypeLibNET.SAFDataType.ftAutoincrement
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ALLOW_EMPTY_VALUE) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IS_ONLY_READ) = True
      .IndexType = SAFTypeLibNET.IndexTypeEnum.itPrimaryKey
    End With
    pFields.Add(pField)
    
    pField = pFields.newField()
    With pField
      .Name = "SYS_FLAGS"
      .FType = SAFTypeLibNET.SAFDataType.ftNumeric
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IS_ONLY_READ) = True
    End With
    pFields.Add(pField)
  
    ' V1 through V3 are description fields limited to 127 characters that may be deleted. The
    ' later V fields are currency or large-integer values.
    pField = pFields.newField()
    With pField
      .Name = "V1"
      .FType = SAFTypeLibNET.SAFDataType.ftDescription
      .Size = 127
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CAN_BE_DELETED) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V2"
      .FType = SAFTypeLibNET.SAFDataType.ftDescription
      .Size = 127
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CAN_BE_DELETED) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V3"
      .FType = SAFTypeLibNET.SAFDataType.ftDescription
      .Size = 127
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CAN_BE_DELETED) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V4"
      .FType = SAFTypeLibNET.SAFDataType.ftCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V5"
      .FType = SAFTypeLibNET.SAFDataType.ftLargeInteger
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V6"
      .FType = SAFTypeLibNET.SAFDataType.ftCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    ' V6REF, V7REF and V9REF each follow their base field with the same currency type and
    ' attributes.
    pField = pFields.newField()
    With pField
      .Name = "V6REF"
      .FType = SAFTypeLibNET.SAFDataType.ftCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V7"
      .FType = SAFTypeLibNET.SAFDataType.ftCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V7REF"
      .FType = SAFTypeLibNET.SAFDataType.ftCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V8"
      .FType = SAFTypeLibNET.SAFDataType.ftLargeInteger
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V9"
      .FType = SAFTypeLibNET.SAFDataType.ftCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    pField = pFields.newField()
    With pField
      .Name = "V9REF"
      .FType = SAFTypeLibNET.SAFDataType.ftCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NIKED) = True
    End With
    pFields.Add(pField)

    ' The query is assigned only after the field list is built. It selects every column of the
    ' table.
    mData.Query = "SELECT * FROM WPTAXRETURNL6T5"
  End Sub

  ''' <summary>
  ''' This fixed type name is also the type that AfterUpdate passes to CalculateRefFields.
  ''' </summary>
  Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
    Get
      Return "WPTaxReturnL6T5"
    End Get
  End Property

  ''' <summary>
  ''' Init and the record and navigation members below return mData's results unchanged.
  ''' </summary>
  Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
    Return mData.Init()
  End Function

  Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
    Dim result As Boolean = mData.AddNew
    Return result
  End Function

  Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
    Dim result As Boolean = mData.Update
    Return result
  End Function

  Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
    Return mData.CancelUpdate()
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
    Return mData.PrevRec
  End Function

  Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
    Return mData.NextRec
  End Function

  Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property

  Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.sfdForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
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
  ''' Goes through the Field setter, so both entry points share the same handling for references and
  ''' dotted names.
  ''' </summary>
  Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
    ISAFObject_Field(pIndex) = pValue
  End Sub

  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      ' Non-string object references are stored by reference assignment. Plain values go through
      ' let_Field, unless the name contains a dot. For "REF.NAME", pos is 4, so Left gives "REF"
      ' and Mid gives "NAME": caoIgnoreSFDT is set on mData, and the value is written into field
      ' NAME of the object held in REF. The attribute is not reset afterwards.
      If IsReference(value) AndAlso (Not TypeOf value Is String) Then
        mData.Field(pIndex) = value
      Else
        Dim pos As Integer = InStr(1, pIndex, ".")
        If pos > 0 Then
          mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.caoIgnoreSFDT, True)
          Dim refObj As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, pos - 1))
          refObj.Field(Mid(pIndex, pos + 1)) = value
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
    Set(ByVal Value As String)
      mData.Order = Value
    End Set
  End Property

  Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property

  Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(ByVal Value As String)
      mData.Query = Value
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
  ''' On failure, the inner error text is copied into mErrorDescription, so a later
  ''' Attributes(caoErrorDescription) read returns it.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
    Get
      Dim result As Boolean = mData.IsValid

      If Not result Then
        mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.caoErrorDescription)
        Return False
      End If
      If mData.EOF Then Return True
      Return result
    End Get
  End Property

  Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
    Get
      Return mData.Bookmark()
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark() = Value
    End Set
  End Property

  Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
    ISAFObject_Attributes(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' caoDefaultOrder returns a fresh params object naming ID as both the clustered and the primary
  ''' order. caoCanEdit and caoCanDelete always return False, whatever mData holds. The icon index
  ''' is fixed. Any other attribute comes from mData.
  ''' </summary>
  Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
    Get
      Select Case index
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.caoDefaultOrder
          Dim params As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams()
          SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(params, "Primary") = "ID"
          Return params
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.caoErrorDescription
          Return mErrorDescription
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.caoCanEdit
          Return False
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.caoCanDelete
          Return False
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.caoIconIndex
          Return 3128
        Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal value As Object)
      ' Uses the same split as the Field setter: reference assignment for non-string objects,
      ' let_Attributes for plain values. Writes always reach mData, so setting caoCanEdit or
      ' caoCanDelete does not change what the getter reports.
      If IsReference(value) AndAlso (Not TypeOf value Is String) Then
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
    Set(ByVal Value As Object)
      mData.Tag = Value
    End Set
  End Property

  ''' <summary>
  ''' mData is created only when it is still Nothing. A later assignment replaces mSAFConnect, but
  ''' the existing mData keeps the connection it was given at creation. InitFields runs only after
  ''' mData has been given its parent and connection.
  ''' </summary>
  Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
      mSAFConnect = Value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' The parent is only stored here and returned by the getter. It is not passed to mData.
  ''' </summary>
  Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal Value As SAFTypeLibNET.ISAFObject)
      mParent = Value
    End Set
  End Property

#End Region
End Class
