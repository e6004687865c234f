' Wraps an inner record-set object with a WROECD-specific layer and exposes it to COM through the
' ISAFObject interface. Setting SAFConnect first creates that inner object and defines its fields,
' so SAFConnect must be assigned before any other member is used. After that, most calls pass
' straight through to the inner object. The class adds its own logic in a few places: the validity
' check on Code, preparing and checking unique fields in Update, the AggregateRecords command,
' dotted field paths, and fixed answers for several attributes. Option Compare Text makes every
' string comparison here case-insensitive, including the Select Case on command names.
Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),  _
System.Runtime.InteropServices.ProgId("WROECD_NET.WROECD"),  _
System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)),  _
System.Runtime.InteropServices.ComVisible(True)>  _
Public Class WROECD
	Implements ISAFObject

    ''' <summary>
    ''' Holds the connection. It supplies the inner object, translations, user options, audit
    ''' settings and the log, and nearly every method goes through it.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' The inner object that receives almost every call. It stays Nothing until SAFConnect is first
    ''' set, so earlier calls fail on a null reference.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned here; it is never passed on to mData, whose Parent is this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Holds the last message from IsValid or a failed Update, and is reported through the
    ''' Description attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's own check runs first; on failure its description is copied so
            ' that the Description attribute reports it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so an empty or fully scrolled set
            ' counts as valid.
            If mData.EOF Then Return True

            ' Null and empty string both fail. The message joins the translated field caption with
            ' the translated text for a required value.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageEnum_SAF, SAFLanguageEnum.SAFLanguageEnum_DataDic) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageEnum_SAF, SAFLanguageEnum.SAFLanguageEnum_DataDic)
                Return False
            End If

            Return True
        End Get
    End Property
    '---------------------------------------------------------------------------------------
Private Function AggregateRecords(ByRef params As ISAFParams) As Object
 ' Returns True if at least one AggrRec call succeeds. Otherwise it returns Nothing, not False,
 ' because result is never set to False.
 Dim targetFromID As Integer
 Dim clientTo As ISAFObject
 Dim idParams As ISAFParams
 Dim result As Object = Nothing
' Each ID entry in params is one source record, and zero IDs are skipped. When Execute received
' only pID 5, the single entry gives targetFromID = 5.
For Each idParams In SAFServFunctions.ParamsObject(params,"ID")
  targetFromID = SAFServFunctions.ParamsValue(idParams, "")
  If targetFromID <> 0 Then If SAFServFunctions.AggrRec(mData, targetFromID, params) Then result = True
 Next
 ' Logging happens only when the audit setting for this type returns 4, and it runs whether or not
 ' any record was aggregated.
 If mSAFConnect.GetAudit(0,"REGISTER",ISAFObject_SAFType,0,4) = 4 Then
  ' TargetID goes through Val and then CInt, so a missing or non-numeric value becomes 0 and
  ' normally matches no row, which skips the log.
  clientTo = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CInt(Val(SAFServFunctions.ParamsValue(params,"TargetID"))),"","","",SAFRecordSetType.SAFRecordSetType_ReadOnly)
  If Not clientTo.EOF Then mSAFConnect.WriteLog(LogActionEnum.LogActionEdit,ISAFObject_SAFType,SAFServFunctions.ParamsValue(params,"TargetID"),ISAFObject_SAFType & " Aggregated/Updated",clientTo.Field("Code"),0)
  clientTo = Nothing
 End If
Return result
End Function
'---------------------------------------------------------------------------------------
Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    ' params is ByRef, so a set created here goes back to the caller. A nonzero pID is stored as
    ' the single ID entry that AggregateRecords loops over.
    If params Is Nothing Then
        params = mSAFConnect.Parent.newISAFParams
        If pID<>0 Then SAFServFunctions.ParamsValue(params,"ID","1") = pID
    End If

    Select Case name
        Case "AggregateRecords"
            Return AggregateRecords(params)
    End Select

    ' Names not handled above are passed to the inner object with its own pID of 0, because the ID
    ' is already carried in params.
    Return mData.Execute(name, params, 0)
End Function
'---------------------------------------------------------------------------------------
 Private Sub InitFields()
 	 ' Clear runs first so that calling this again rebuilds the list instead of adding duplicate
 	 ' fields. Fields are added in a fixed order: ID, SYS_FLAGS, RECORD_STATE, CODE, DESCRIPTION,
 	 ' DXCODE, NAME, TS.
 	 Dim field As ISAFField
	With mData.Fields
      .Clear

	  field = .newField
	  With field
		.Name = "ID"
		.FType = SAFDataType.SAFDataType_Long
		.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePrimaryKey) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeMandatory) = True
		.IndexType=IndexTypeEnum.IndexTypePrimary
	  End With
	  .Add(field)

	  field = .newField
	  With field
		.Name = "SYS_FLAGS"
		.FType = SAFDataType.SAFDataType_Integer
		.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeMandatory) = True
	  End With
	  .Add(field)

	  field = .newField
	  With field
		.Name = "RECORD_STATE"
		.FType = SAFDataType.SAFDataType_Char
		.Size = 1
		.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeStatusFlag) = True
	  End With
	  .Add(field)

	  field = .newField
	  With field
		.Name = "CODE"
		.FType = SAFDataType.SAFDataType_Char
		.Size = 127
		.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeIsEmpty) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeStatusFlag) = True
		' This unique index on CODE matches the U_WROECD_CODE entry returned by the
		' ClusterWithParams attribute. The two must change together.
		.IndexType=IndexTypeEnum.IndexTypeUnique
	  End With
	  .Add(field)

	  field = .newField
	  With field
		.Name = "DESCRIPTION"
		.FType = SAFDataType.SAFDataType_Char
		.Size = 127
		.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeIsEmpty) = True
    .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeStatusFlag) = True
  End With
	  .Add(field)

	  field = .newField
	  With field
	    .Name = "DXCODE"
	    .FType = SAFDataType.SAFDataType_Char
	    .Size = 127
	    .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeIsEmpty) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeStatusFlag) = True
      ' This unique index on DXCODE matches the U_WROECD_DXCODE entry in the ClusterWithParams
      ' attribute.
      .IndexType=IndexTypeEnum.IndexTypeUnique
	  End With
	  .Add(field)

	  field = .newField
	  With field
	    .Name = "NAME"
	    .FType = SAFDataType.SAFDataType_Char
	    .Size = 127
	    .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeIsEmpty) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeStatusFlag) = True
	  End With
	  .Add(field)

	  field = .newField
	  With field
	    .Name = "TS"
	    .FType = SAFDataType.SAFDataType_Date
      .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeMandatory) = True
	  End With
	  .Add(field)
      
    ' Set after the fields are defined. The table name is the same string returned by SAFType.
    mData.Query = "SELECT * FROM WROECD"

End With
End Sub
'---------------------------------------------------------------------------------------
Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
        ' Used as the table name in the aggregation lookup and as the type passed to the audit and
        ' log calls.
        Return "WROECD"
    End Get
End Property
'---------------------------------------------------------------------------------------
Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    Return mData.Init()
End Function
'---------------------------------------------------------------------------------------
Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
 Dim result As Boolean = mData.AddNew

 Return result
End Function
'---------------------------------------------------------------------------------------
 Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
	' An empty DXCode is generated from the record. A filled one is overwritten with Code only
	' when the UpdateRegisterXML user option is on; otherwise it is kept.
	If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
        mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
    ElseIf CBool(mSAFConnect.GetUserOption(0,"GDocument","UpdateRegisterXML",0,False)) Then
        mData.Field("DXCode") = mData.Field("Code")
    End If

    ' Each save stamps TS with the current time. This also meets the Mandatory flag set on TS in
    ' InitFields.
    mData.Field("TS") = Now
    ' x And (x Xor 256) clears only the 256 bit and leaves the others alone. For example, 260
    ' gives 260 And 4 = 4, while 4 stays 4.
    mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

    ' Runs after DXCode is filled in, so the generated or copied value is included in the
    ' uniqueness check. A non-empty result is the clash message.
    Dim checkUniqueString As String = SAFServFunctions.CheckUniqueFields(mData)

    If checkUniqueString <> "" Then
        ' A clash cancels the pending edit and never reaches mData.Update. The message is written
        ' after the cancel, and is stored on the inner object and in mErrorDescription.
        ISAFObject_CancelUpdate()

        mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeIsDirty) = False
        mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeDescription) = checkUniqueString
        mErrorDescription = checkUniqueString

        Return False
    End If

    ' Reached only when no clash was found. Any error text comes from the inner object, not from
    ' mErrorDescription.
    Dim result As Boolean = mData.Update
	Return result
End Function
'---------------------------------------------------------------------------------------
Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ' Also called by Update to undo a pending edit when a unique field clashes.
    Return mData.CancelUpdate()
End Function
'---------------------------------------------------------------------------------------
Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete()
End Function
'---------------------------------------------------------------------------------------
Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    ' Record movement, count, query and bookmark members below pass straight to the inner object
    ' with no extra logic.
    Return mData.Move(off, start)
End Function
'---------------------------------------------------------------------------------------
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

'---------------------------------------------------------------------------------------
Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
    Get
        Return mData.Count
    End Get
End Property

'---------------------------------------------------------------------------------------
Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
End Function
'---------------------------------------------------------------------------------------
Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionForward) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
End Function
'---------------------------------------------------------------------------------------
Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
End Function
'---------------------------------------------------------------------------------------
 Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
	Get
      Return mData.LinkProperty
   End Get
End Property
'---------------------------------------------------------------------------------------
Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1,  _
                               Optional ByVal start As Object = Nothing,  _
                               Optional ByVal fields As Object = Nothing,  _
                               Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
End Function
'---------------------------------------------------------------------------------------
 Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
	Get
      Return mData.Fields
   End Get
End Property
'---------------------------------------------------------------------------------------
Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
    ' Both ways of assigning a field go through the setter below, so the dotted-path handling
    ' applies to each one.
    ISAFObject_Field(pIndex) = pValue
End Sub
Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
        Return mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
        ' Object values other than strings are assigned by reference through Field. Strings and
        ' plain values go through let_Field or the dotted-path branch.
        If IsReference(value) AndAlso Not TypeOf value Is String Then
            mData.Field(pIndex) = value
            Return
        End If

        ' Properties handling
        If InStr(1, pIndex, ".") > 0 Then
            ' Flags that a value is being written through a linked object before the linked field
            ' is changed.
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeLinkProperty, True)
            Dim dotPos As Integer = InStr(1, pIndex, ".")
            ' Splits at the first dot only. For "IDX.Name", the object held in field IDX gets Name
            ' set. For "A.B.C", the linked object receives "B.C".
            Dim objTo As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
            objTo.Field(Mid(pIndex, dotPos + 1)) = value
        Else
            mData.let_Field(pIndex, value)
        End If
    End Set
End Property
'---------------------------------------------------------------------------------------
Private Property ISAFObject_Order() As String Implements ISAFObject.Order
	Get
		Return mData.Order
	End Get
	Set (ByVal value As String)
		mData.Order = value
	End Set
End Property
'---------------------------------------------------------------------------------------
 Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
	Get
		Return mData.Filter
	End Get
    Set(ByVal value As String)
        mData.Filter = value
    End Set
 End Property
'---------------------------------------------------------------------------------------
Private Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
        Return mData.Query()
    End Get
    Set(ByVal value As String)
        mData.Query = value
    End Set
End Property
'---------------------------------------------------------------------------------------
Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
    Get
        Return mData.BOF
    End Get
End Property
'---------------------------------------------------------------------------------------
Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
    Get
        Return mData.EOF
    End Get
End Property
'---------------------------------------------------------------------------------------
Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
        Return mData.Bookmark()
    End Get
    Set(ByVal value As Object)
        mData.Bookmark() = value
    End Set
End Property
'---------------------------------------------------------------------------------------
Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
    ISAFObject_Attributes(pIndex) = pValue
End Sub
Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
        Select Case index
            Case ISAFObjectAttributeEnum.SAFObjectAttributeClusterWithParams
                ' Describes the physical indexes: clustered and primary on ID, plus unique indexes
                ' on CODE and DXCODE, matching InitFields.
                Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(params,"Clustered")="ID"
                SAFServFunctions.ParamsValue(params,"Primary")="ID"
                SAFServFunctions.ParamsValue(params,"U_WROECD_CODE","Unique") = True
                SAFServFunctions.ParamsValue(params,"U_WROECD_CODE","Field_1")="CODE"
                SAFServFunctions.ParamsValue(params,"U_WROECD_DXCODE","Unique") = True
                SAFServFunctions.ParamsValue(params,"U_WROECD_DXCODE","Field_1")="DXCODE"
                
				Return params
            Case ISAFObjectAttributeEnum.SAFObjectAttributeFieldsParams
                ' A 20 by 3 array, indices 0 to 19 and 0 to 2. Each row gives a table name, the
                ' column IDWROECD that refers to this type, and a Boolean flag. Adding a row means
                ' enlarging the bounds.
                Dim fields(,) As Object = New Object(19, 2) {}
                fields(0,0) = "WRPayAccount"
                fields(0,1) = "IDWROECD"
                fields(0,2) = True
                fields(1,0) = "WRPersonAccount"
                fields(1,1) = "IDWROECD"
                fields(1,2) = True
                fields(2,0) = "WQReportRow"
                fields(2,1) = "IDWROECD"
                fields(2,2) = False
                fields(3,0) = "WPStatementRow"
                fields(3,1) = "IDWROECD"
                fields(3,2) = False
                fields(4,0) = "WPPersonRows"
                fields(4,1) = "IDWROECD"
                fields(4,2) = False
                fields(5,0) = "WPTaxReturnRow"
                fields(5,1) = "IDWROECD"
                fields(5,2) = False
                fields(6,0) = "WPTaxRetL6T6_1_09"
                fields(6,1) = "IDWROECD"
                fields(6,2) = False
                fields(7,0) = "WPTaxRetL7T2_09"
                fields(7,1) = "IDWROECD"
                fields(7,2) = False
                fields(8,0) = "WPTaxRetINF11Row"
                fields(8,1) = "IDWROECD"
                fields(8,2) = False
                fields(9,0) = "WPTaxReturnL6T6_2"
                fields(9,1) = "IDWROECD"
                fields(9,2) = False
                fields(10,0) = "WPTaxReturnL3"
                fields(10,1) = "IDWROECD"
                fields(10,2) = False
                fields(11,0) = "WPTaxReturnL6T1"
                fields(11,1) = "IDWROECD"
                fields(11,2) = False
                fields(12,0) = "WPTaxReturnL8T1"
                fields(12,1) = "IDWROECD"
                fields(12,2) = False
                fields(13,0) = "WRTSDL7_100_15"
                fields(13,1) = "IDWROECD"
                fields(13,2) = True
                fields(14,0) = "WRTSDL7_200_15"
                fields(14,1) = "IDWROECD"
                fields(14,2) = True
                fields(15,0) = "WPTSDL2_15"
                fields(15,1) = "IDWROECD"
                fields(15,2) = False
                fields(16,0) = "WPTSDL7_100_15"
                fields(16,1) = "IDWROECD"
                fields(16,2) = False
                fields(17,0) = "WPTSDL7_200_15"
                fields(17,1) = "IDWROECD"
                fields(17,2) = False
                fields(18,0) = "WDocumentRow"
                fields(18,1) = "IDWROECD"
                fields(18,2) = True
                fields(19,0) = "WPTSDL2B_15"
                fields(19,1) = "IDWROECD"
                fields(19,2) = False

                Return fields
            Case ISAFObjectAttributeEnum.SAFObjectAttributeDescription
                ' Returns the wrapper's own message, not the inner object's. That is why IsValid
                ' and Update copy their messages into mErrorDescription.
                Return mErrorDescription
            Case ISAFObjectAttributeEnum.SAFObjectAttributeReadOnly
                Return False
            Case ISAFObjectAttributeEnum.SAFObjectAttributeMainTable
                Return False
            Case ISAFObjectAttributeEnum.SAFObjectAttributePermissions
                ' A fixed constant is returned and the inner object is not asked.
                Return 3175
            Case Else
                ' Every other attribute is answered by the inner object.
                Return mData.Attributes(index)
        End Select
    End Get
    Set(ByVal value As Object)
        ' Same rule as Field: non-string objects are set by reference, and everything else goes
        ' through let_Attributes.
        If IsReference(value) AndAlso Not TypeOf value Is String Then
            mData.Attributes(index) = value
        Else
            mData.let_Attributes(index, value)
        End If
    End Set
End Property
'---------------------------------------------------------------------------------------
Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get
        Return mData.Tag()
    End Get
    Set(ByVal value As Object)
        mData.Tag() = value
    End Set
End Property
'---------------------------------------------------------------------------------------
Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
        Return mSAFConnect
    End Get
    Set(ByVal value As ISAFConnect)
        mSAFConnect = value
        ' The inner object is created and its fields defined only on the first assignment. Later
        ' assignments replace only mSAFConnect, so mData keeps the connection it was first given.
        If mData Is Nothing Then
            mData = mSAFConnect.GetISAFObjectImpl
            ' Parent is set to this wrapper, so calls the inner object makes to its parent reach
            ' this class's overrides.
            mData.Parent = Me
            mData.SAFConnect = mSAFConnect

            'Initialize Fields
            InitFields()

        End If
    End Set
End Property
'---------------------------------------------------------------------------------------
Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
        Return mParent
    End Get
    Set(ByVal value As ISAFObject)
        mParent = value
    End Set
End Property
End Class
