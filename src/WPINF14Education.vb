' Defines a record type for its table by wrapping an inner ISAFObject, obtained from the
' connection, and forwarding nearly every member to it. Assigning SAFConnect is the required first
' call: it creates the inner object, points the inner object's Parent back at this wrapper and
' builds the field list and base query. The Field setter splits dotted names so that values reach
' embedded linked records. The Attributes getter answers a few attributes itself, including the
' error text that IsValid captures, and passes the rest to the inner object.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<ProgId("WPINF14Education_NET.WPINF14Education")> Public Class WPINF14Education
	Implements ISAFObject
	''' <summary>
	''' Connection that supplies new parameter sets and the inner object implementation.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object holding the actual rows and fields. It stays Nothing until SAFConnect is first
	''' assigned, so every forwarding member depends on that assignment having happened.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Holds the inner object's error text from the last failed IsValid check. A later successful
	''' check does not clear it.
	''' </summary>
	Private mErrorDescription As String = ""
	''' <summary>
	''' When the caller passes no parameters, a fresh set is created; if pID is nonzero it is stored
	''' under "ID" with "1". Because params is ByRef, the caller's variable receives that new set.
	''' The inner Execute is always called with 0 as its ID.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Int32 = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
		End If
		Dim _name As String = name
		Return mData.Execute(name, params, 0)
	End Function

	''' <summary>
	''' Clears the inner field list before adding fields, so a repeated call does not duplicate
	''' fields. It adds key columns, data columns, three Int32 foreign keys and three embedded links
	''' resolved through those keys, then sets the base query.
	''' </summary>
	Private Sub InitFields()
		Dim fld As ISAFField
		Dim FF As ISAFFields = mData.Fields
		FF.Clear()
		fld = FF.newField
		With fld
			.Name = "ID"
			.FType = SAFDataType.Int32
			' ID is the clustered, primary, uniquely indexed key.
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Clustered) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Primary) = True
			.IndexType = IndexTypeEnum.SAFIndexType_Unique
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.Byte
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Primary) = True
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			.Name = "AMOUNT"
			.FType = SAFDataType.Currency
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Visible) = True
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			.Name = "DESCRIPTION"
			.FType = SAFDataType.Varchar
			' &H7F gives a maximum length of 127 characters.
			.Size = &H7F
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Required) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Visible) = True
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			.Name = "SORTNO"
			.FType = SAFDataType.Int32
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Visible) = True
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			.Name = "IDWPINF14"
			.FType = SAFDataType.Int32
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Primary) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Index) = True
			' Several rows may share the same IDWPINF14. IDWRPERSON and IDGRCOMPANY below are
			' marked as indexed but get no IndexType here.
			.IndexType = IndexTypeEnum.SAFIndexType_DupAllow
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			.Name = "IDWRPERSON"
			.FType = SAFDataType.Int32
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Primary) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Index) = True
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.Int32
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Primary) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Index) = True
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			' LinkProperty pairs the linked object's ID with this row's IDWPINF14 column, and the
			' link query ID=<?> matches on that pairing, so the embedded WPINF14 record follows
			' the foreign key.
			.Name = "WPINF14"
			.FType = SAFDataType.Embeded
			.LinkObject = "WPINF14"
			.LinkAttributes = LinkAttributeEnum.SAFLinkAttributes_JoinOnForce
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWPINF14"
			End With
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			' Same pattern as WPINF14, keyed on IDWRPERSON.
			.Name = "WRPERSON"
			.FType = SAFDataType.Embeded
			.LinkObject = "WRPERSON"
			.LinkAttributes = LinkAttributeEnum.SAFLinkAttributes_JoinOnForce
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPERSON"
			End With
		End With
		FF.Add(fld)

		fld = FF.newField
		With fld
			' Same pattern again, keyed on IDGRCOMPANY.
			.Name = "GRCOMPANY"
			.FType = SAFDataType.Embeded
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = LinkAttributeEnum.SAFLinkAttributes_JoinOnForce
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			End With
		End With
		FF.Add(fld)

		mData.Query = "SELECT * FROM WPINF14EDUCATION"

	End Sub

	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			Return "WPINF14Education"
		End Get
	End Property

	''' <summary>
	''' This and the record-set members down to GetRows pass straight through, returning the inner
	''' object's result unchanged.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Dim res As Boolean
		res = mData.AddNew
		Return res
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim res As Boolean
		res = mData.Update
		Return res
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function

	Private Function ISAFObject_Move(ByVal off As Int32, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function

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

	Private ReadOnly Property ISAFObject_Count() As Int32 Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirection_First) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Int32 = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	''' <summary>
	''' Routes through the Field setter so that the reference and dotted-name handling below apply
	''' here too.
	''' </summary>
	Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		ISAFObject_Field(pIndex) = pValue
	End Sub

	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal pValue As Object)
			' Object references other than strings are assigned with a reference set on the inner
			' field, and a dotted name is not split in that case. Strings and value types go
			' through the branches below.
			If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
				mData.Field(pIndex) = pValue
			Else
				' Only the first dot splits the name. For "WRPERSON.NAME", _pos is 9, so Left
				' gives "WRPERSON" and Mid from 10 gives "NAME". The value is then set on that
				' embedded object's field. Any further dots stay in the text passed to the
				' embedded object.
				If InStr(1, pIndex, ".") > 0 Then
					' UseRequired is switched on for the inner object before writing through a
					' link, and this code never switches it back off.
					mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_UseRequired, True)
					Dim _pos As Int32 = InStr(1, pIndex, ".")
					CType(mData.Field(Left(pIndex, _pos - 1)), ISAFObject).Field(Mid(pIndex, _pos + 1)) = pValue
				Else
					mData.let_Field(pIndex, pValue)
				End If
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			Return mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			Return mData.EOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			' On failure, the inner object's error description is copied into mErrorDescription so
			' that the ErrorDescription attribute can report it. On success the result is True
			' whether or not the inner object is at EOF.
			Dim _valid As Boolean = mData.IsValid
			If _valid = False Then
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_ErrorDescription))
				Return False
			Else
				If mData.EOF Then Return True
				Return _valid
			End If
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		ISAFObject_Attributes(pIndex) = pValue
	End Sub

	Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index

				' Built fresh on each request. Clustered and Primary both name ID, and the named
				' index lists IDWPINF14 as its first field, matching the DupAllow index defined in
				' InitFields.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttribute_ClusteredIndexParms
					Dim _params As SAFParamsTypeLib.ISAFParams
					_params = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(_params, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(_params, "Primary") = "ID"
					SAFServFunctions.ParamsValue(_params, "I_WPINF14Education_IDWPINF14", "Field_1") = "IDWPINF14"
					Return _params

				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttribute_ErrorDescription

					' Returns the text captured by IsValid rather than asking the inner object.
					Return Me.mErrorDescription
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttribute_HasForms
					' This type reports no forms and no reports. Every other attribute comes from
					' the inner object.
					Return False

				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttribute_HasReports
					Return False

				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal pValue As Object)
			' Uses the same reference-versus-value split as the Field setter.
			If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
				mData.Attributes(index) = pValue
			Else
				mData.let_Attributes(index, pValue)
			End If
		End Set
	End Property

	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal pValue As SAFTypeLibNET.ISAFConnect)
			' Only the first assignment creates and configures the inner object. Later assignments
			' replace mSAFConnect, but the inner object keeps the connection it was given first.
			mSAFConnect = pValue
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' The inner object's parent is this wrapper, so calls the inner object makes on
				' its parent come back through the ISAFObject members here.
				mData.Parent = CType(Me, ISAFObject)
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			' Stored only on the wrapper; it is not passed down to the inner object.
			mParent = Value
		End Set
	End Property

End Class
