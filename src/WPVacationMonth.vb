''' <summary>
''' Wraps the WPVACATIONMONTH table as a COM-visible ISAFObject and passes nearly every call to an
''' inner ISAFObject that the connection supplies. Setting SAFConnect must come first, because that
''' setter creates the inner object, makes this wrapper its parent and defines the field schema and
''' default query. Until then, any member that reaches mData throws a NullReferenceException. The
''' Field and Attributes setters choose between reference assignment and let_ calls depending on the
''' value's kind. The Attributes getter answers four attributes itself and forwards the rest, and
''' IsValid saves the inner error text for the ErrorDescription attribute.
''' </summary>
<System.Runtime.InteropServices.ProgId("WPVacationMonth_NET.WPVacationMonth"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> Public Class WPVacationMonth
Implements SAFTypeLibNET.ISAFObject

''' <summary>
''' Set through the SAFConnect property. Execute and the IDWSFilterValues attribute also use its
''' Parent to create new parameter collections.
''' </summary>
Private mSAFConnect As SAFTypeLibNET.ISAFConnect
''' <summary>
''' Inner implementation that does the real record work. It is created only on the first SAFConnect
''' assignment and is never replaced afterward.
''' </summary>
Private mData As SAFTypeLibNET.ISAFObject
''' <summary>
''' Only stored and returned. Nothing in this class reads it, and the inner object's Parent is this
''' wrapper rather than this value.
''' </summary>
Private mParent As SAFTypeLibNET.ISAFObject
''' <summary>
''' Filled by IsValid when validation fails and returned by the ErrorDescription attribute. It
''' starts empty and is not cleared when a later check succeeds.
''' </summary>
Private mErrorDescription As String = ""

''' <summary>
''' Forwards a named command to the inner object. With no params given, a new collection is built,
''' and a nonzero pID is stored under the path ID/1. For example, Execute("X", , 42) sends ID/1 =
''' 42, while pID 0 adds no entry. Params are ByRef, so the caller receives the created collection.
''' </summary>
Private Function ISAFObject_Execute(name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
	If params Is Nothing Then
		params = mSAFConnect.Parent.newISAFParams
		If pID <> 0 Then
			ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
		End If
	End If
	With mData
		' Only Case Else exists, so every name reaches the inner object unchanged. A case added
		' here runs before the delegation below unless it returns.
		Select Case name
			Case Else
		End Select
		Return .Execute(name, params)
	End With
End Function

''' <summary>
''' Rebuilds the inner object's schema: an ID key, a flags byte, read-only-query dates and amounts,
''' four ID link fields, and four object fields that resolve those IDs to linked records.
''' </summary>
Private Sub InitFields()
    Dim x As SAFTypeLibNET.ISAFField
    With mData.Fields
        ' Clearing first means a repeated call replaces the fields instead of appending
        ' duplicates.
        .Clear()
        x = .newField
        With x
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTAutoIncrement
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_Required) = True
            ' Hash index on the primary key, while the link ID fields below use B-tree indexes.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexTypeHash
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTByte
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_Required) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "BEGINDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTDateTime
            ' The dates, amounts and day count all carry the PSP read-only-query attribute, unlike
            ' the key, flags and link fields.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "DAYAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "DAYAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "DAYAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "ENDDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "VACATIONAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "VACATIONAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "VACATIONAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "VACATIONDAYS"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTNumber
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_PSP_ReadOnlyQuery) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "IDWPVACATIONROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTAutoIncrement
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_Required) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_LinkIDField) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexTypeBTree
        End With
        .Add(x)
        x = .newField
        With x
            ' Unlike the other three link ID fields, IDSAFUSER gets no IndexType, and it also has
            ' no index entry in the IDWSFilterValues attribute.
            .Name = "IDSAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTAutoIncrement
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_Required) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_LinkIDField) = True
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "IDWRPERSON"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTAutoIncrement
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_Required) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_LinkIDField) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexTypeBTree
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "IDWPVACATION"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTAutoIncrement
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_Required) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FLD_LinkIDField) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexTypeBTree
        End With
        .Add(x)
        ' Each object field names the linked object, the query ID=<?> and a LinkProperty pairing
        ' the linked ID with this record's ID field of the same suffix, here IDWPVACATIONROW.
        x = .newField
        With x
            .Name = "WPVACATIONROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTObject
            .LinkObject = "WPVACATIONROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAF_LINK_PrefetchOneToMany
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPVACATIONROW"
            End With
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "SAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAF_LINK_PrefetchOneToMany
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "WRPERSON"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTObject
            .LinkObject = "WRPERSON"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAF_LINK_PrefetchOneToMany
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        .Add(x)
        x = .newField
        With x
            .Name = "WPVACATION"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTObject
            .LinkObject = "WPVACATION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAF_LINK_PrefetchOneToMany
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPVACATION"
            End With
        End With
        .Add(x)
    End With
    
	' Default query reading every row of the table. The Query setter can later replace it.
	mData.Query = "SELECT * FROM WPVACATIONMONTH"	'do not localize

End Sub

Private ReadOnly Property ISAFObject_SAFType As String Implements SAFTypeLibNET.ISAFObject.SAFType
	Get
		' Fixed type name, independent of the ProgId.
		Return "WPVacationMonth"	'Do not localize
	End Get
End Property

''' <summary>
''' Needs SAFConnect to have been set, since mData is created there.
''' </summary>
Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
	Return mData.Init()
End Function

Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
	With mData
		' The result is returned by assigning to the function name, giving the inner AddNew result
		' unchanged.
		ISAFObject_AddNew = .AddNew
	End With
End Function

Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
    With mData
        ISAFObject_Update = .Update
    End With
End Function

Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
	Return mData.CancelUpdate()
End Function

Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
	Return mData.Delete
End Function

Private Function ISAFObject_Move(off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
	Return mData.Move(off, start)
End Function

Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
	Return mData.FirstRec
End Function

Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
	Return mData.LastRec
End Function

Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
	Return mData.PrevRec
End Function

Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
	Return mData.NextRec
End Function

Private ReadOnly Property ISAFObject_Count As Integer Implements SAFTypeLibNET.ISAFObject.Count
	Get
		Return mData.Count
	End Get
End Property

Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
	' Defaults pass straight through: member query on, deep and local off.
	Return mData.Requery(memberQuery, deep, localQuery)
End Function

Private Function ISAFObject_Find(vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
	Return mData.Find(vFind, direction)
End Function

Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
	Return mData.ChangeStructure(newFields)

End Function

Private ReadOnly Property ISAFObject_LinkProperty As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
	Get
		Return mData.LinkProperty
	End Get
End Property

Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
	' rows -1 and a Nothing start are forwarded as is, so their meaning is the inner object's.
	Return mData.GetRows(rows, start, fields, includeBookmarks)
End Function

Private ReadOnly Property ISAFObject_Fields As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
	Get
		Return mData.Fields
	End Get
End Property

Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
	' Routes through the Field setter so let_ calls get the same dotted-name handling.
	ISAFObject_Field(pIndex) = pValue
End Sub

Private Property ISAFObject_Field(ByVal Index As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
	Get
		Return mData.Field(Index)
	End Get
	Set(value As Object)
		' Non-string objects go through reference assignment. Strings and value types take the
		' let_ path below.
		If IsReference(value) AndAlso Not TypeOf value Is String Then
			mData.Field(Index) = value
		Else
			' A dotted name writes through a linked object. For "WPVACATION.NAME", j is 11, so
			' Left gives "WPVACATION" and Mid gives "NAME". Only the first dot splits the name, so
			' "A.B.C" sends "B.C" to field A.
			If InStr(1, Index, ".") > 0 Then
				' Link auto-refresh is switched on before the write and left on afterward.
				mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_OBJ_LinkAutoRefresh, True)
				Dim j As Integer = InStr(1, Index, ".")
				Dim obj As SAFTypeLibNET.ISAFObject = mData.Field(Left(Index, j - 1))
				obj.Field(Mid(Index, j + 1)) = value
			Else
				mData.let_Field(Index, value)
			End If
		End If
	End Set
End Property

Private Property ISAFObject_Order As String Implements SAFTypeLibNET.ISAFObject.Order
	Get
		Return mData.Order
	End Get
	Set(value As String)
		' Order, Filter and Query are plain pass-throughs with no local copy.
		mData.Order = value
	End Set
End Property

Private Property ISAFObject_Filter As String Implements SAFTypeLibNET.ISAFObject.Filter
	Get
		Return mData.Filter
	End Get
	Set(value As String)
		mData.Filter = value
	End Set
End Property

Private Property ISAFObject_Query As String Implements SAFTypeLibNET.ISAFObject.Query
	Get
		Return mData.Query
	End Get
	Set(value As String)
		mData.Query = value
	End Set
End Property

Private ReadOnly Property ISAFObject_BOF As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
	Get
		Return mData.BOF
	End Get
End Property

Private ReadOnly Property ISAFObject_EOF As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
	Get
		Return mData.EOF
	End Get
End Property

Private ReadOnly Property ISAFObject_IsValid As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
	Get
		' Returns the inner result. On failure it copies the inner error text into
		' mErrorDescription for the ErrorDescription attribute.
		ISAFObject_IsValid = mData.IsValid
		If Not ISAFObject_IsValid Then
			mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_OBJ_ErrorDescription)
	  Else
			' On success the result is already True, so an EOF cursor does not change it.
			If mData.EOF Then Return True
	  End If
	End Get
End Property

Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
	Get
		Return mData.Bookmark
	End Get
	Set(value As Object)
		' Bookmark values are opaque here and are passed straight to the inner object.
		mData.Bookmark = value
	End Set
End Property

Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
	' Routes through the Attributes setter so both entry points share one dispatch.
	ISAFObject_Attributes(pIndex) = pValue
End Sub

Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
	Get
		Select Case index
			' Returns a fresh collection describing indexes: clustered and primary on ID, plus one
			' single-field index for each B-tree field defined in InitFields.
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeIDWSFilterValues
				Dim params As SAFParamsTypeLib.ISAFParams
				params = mSAFConnect.Parent.newISAFParams
				ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"Clustered"}) = "ID"
				ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"Primary"}) = "ID"
				ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"I_WPVacationMonth_IDWPVACATIONROW", "Field_1"}) = "IDWPVACATIONROW"
				ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"I_WPVacationMonth_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
				ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"I_WPVacationMonth_IDWPVACATION", "Field_1"}) = "IDWPVACATION"
				Return params
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_OBJ_ErrorDescription
				Return mErrorDescription
			' State and ReadOnly are always reported False here, whatever the inner object holds.
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_OBJ_State
				Return False
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_OBJ_ReadOnly
				Return False
		End Select
		' Any attribute not handled above, including SAF_OBJ_ErrorDescription on the inner object,
		' is read from mData.
		Return mData.Attributes(index)
	End Get
	Set(value As Object)
		' Same split as the Field setter: non-string objects by reference, everything else through
		' let_Attributes.
		If IsReference(value) AndAlso Not TypeOf value Is String Then
			mData.Attributes(index) = value
		Else
			mData.let_Attributes(index, value)
		End If
	End Set
End Property

Private Property ISAFObject_Tag As Object Implements SAFTypeLibNET.ISAFObject.Tag
	Get
		Return mData.Tag
	End Get
	Set(value As Object)
		' Tag is kept only on the inner object.
		mData.Tag = value
	End Set
End Property

Private Property ISAFObject_SAFConnect As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
	Get
		Return mSAFConnect
	End Get
	Set(value As SAFTypeLibNET.ISAFConnect)
		' Every assignment replaces mSAFConnect, but only the first also reaches the inner object.
		' Later connections are not copied to mData.SAFConnect.
		mSAFConnect = value
		If mData Is Nothing Then
			mData = mSAFConnect.GetISAFObjectImpl
			' The parent is set before the connection and schema, so the inner object's parent is
			' this wrapper from its first use.
			mData.Parent = Me
			mData.SAFConnect = mSAFConnect
            ' Runs after the inner object has its connection. It never runs again for later
            ' SAFConnect assignments.
            InitFields()
        End If
	End Set
End Property

Private Property ISAFObject_Parent As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
	Get
		Return mParent
	End Get
	Set(value As SAFTypeLibNET.ISAFObject)
		' Stored only and never passed to mData.
		mParent = value
	End Set
End Property

End Class
