' Exposes the WPTAXRETURNL6T6_2 table as a COM-visible ISAFObject. It wraps an inner ISAFObject
' taken from the connection and forwards almost every interface member to it. Assigning SAFConnect
' must come first: the first assignment creates the inner object, sets its Parent to this wrapper
' and builds the field list and query through InitFields, and every other member depends on that
' object. Execute handles AfterUpdate itself, recalculating reference fields for the record whose
' ID the parameters carry, and sends every other command name to the inner object. The Field and
' Attributes setters choose between reference assignment and let_ calls by the value's type, and a
' few attributes are answered here instead of by the inner object.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as default interface, COM clients created through
''' this ProgId see only ISAFObject members, so the public AfterUpdate is reached through Execute.
''' </summary>
<System.Runtime.InteropServices.ProgId("WPTaxReturnL6T6_2_NET.WPTaxReturnL6T6_2"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> _
Public Class WPTaxReturnL6T6_2
	Implements ISAFObject
	
	''' <summary>
	''' Set by the SAFConnect property; its Parent also supplies the newISAFParams factory used by
	''' Execute and the clustered-index attribute.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Holds the records and does the real work; it is Nothing until SAFConnect is first assigned,
	''' so delegating members must not be called before that.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property; the inner object's own Parent is this
	''' wrapper.
	''' </summary>
	Private mParent As ISAFObject
	
	''' <summary>
	''' Written only when IsValid finds the inner object invalid, and read back through the
	''' SAFInvalidDescription attribute.
	''' </summary>
	Private mErrorDescription As String = ""
	
	
	
	''' <summary>
	''' Acts only when pParams has at least one ID entry: the first ID value builds a filter such as
	''' "ID=42", and CalculateRefFields recomputes reference fields of this object type for that
	''' record. The result is Nothing whether or not anything ran.
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
		Dim AfterUpdate_1 As Object = Nothing
		If ParamsCount(pParams, "ID") >= 1 Then
			CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" & ParamsValue(pParams, "ID", "1"))
		End If
		Return AfterUpdate_1
	End Function
	
	
	''' <summary>
	''' Without params, a fresh set is made and a nonzero pID is stored as its first ID, so
	''' Execute("AfterUpdate", , 42) recalculates for ID=42; with pID 0 the set has no ID and
	''' AfterUpdate does nothing. Because params is ByRef, the caller receives the created set.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID Then ParamsValue(params, "ID", "1") = pID
		End If
		
		' Option Compare Text makes this match case-insensitive, so "afterupdate" also reaches the
		' local handler.
		Select Case name
			Case "AfterUpdate"
				ISAFObject_Execute = AfterUpdate(params)
			Case Else
				ISAFObject_Execute = mData.Execute(name, params)
		End Select
	End Function
	
	''' <summary>
	''' Clears the inner field list and rebuilds it in the order of the Add calls, then sets the
	''' base query; it runs once, from the first SAFConnect assignment.
	''' </summary>
	Private Sub InitFields()
		
		
		Dim currentField As ISAFField
		With mData.Fields
			.Clear()
			
			' Autoincrement primary key; the SAFClusteredIndex attribute below also names ID as
			' both clustered and primary.
			currentField = .newField
			With currentField
				.Name = "ID"
				.FType = SAFDataType.SAFLong
				.Attributes(ISAFFieldAttributeEnum.SAFAutoincrement) = True
				.Attributes(ISAFFieldAttributeEnum.SAFKey) = True
				.IndexType = IndexTypeEnum.SAFPrimary
			End With
			.Add(currentField)
			
			'--- Campo SYS_FLAGS
			currentField = .newField()
			With currentField
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAFFlags
				.Attributes(ISAFFieldAttributeEnum.SAFKey) = True
				
			End With
			.Add(currentField)
			
			' V1, V3 and V4 are the only fields marked visible; the other V fields are updatable
			' but not visible, and ID, SYS_FLAGS and IDWROECD carry no update attribute.
			currentField = .newField
			With currentField
				.Name = "V1"
				.FType = SAFDataType.SAFText
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFVisible) = True
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V10"
				.FType = SAFDataType.SAFNumeric
				
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V10REF"
				.FType = SAFDataType.SAFNumeric
				
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V2"
				.FType = SAFDataType.SAFText
				.Size = 3
				
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V3"
				.FType = SAFDataType.SAFText
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFVisible) = True
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V4"
				.FType = SAFDataType.SAFText
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFVisible) = True
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V7"
				.FType = SAFDataType.SAFDate
				
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V8"
				.FType = SAFDataType.SAFNumeric
				
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V8REF"
				.FType = SAFDataType.SAFNumeric
				
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				.Name = "V9"
				.FType = SAFDataType.SAFDate
				
				.Attributes(ISAFFieldAttributeEnum.SAFUpdate) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				' Key and unique column that the WROECD object field below is tied to through its
				' link property.
				.Name = "IDWROECD"
				.FType = SAFDataType.SAFLong
				.Attributes(ISAFFieldAttributeEnum.SAFKey) = True
				.Attributes(ISAFFieldAttributeEnum.SAFUnique) = True
			End With
			.Add(currentField)
			
			currentField = .newField
			With currentField
				' Object-valued field linked permanently to WROECD; the link property pairs the
				' name ID with this record's IDWROECD column, alongside the "ID=<?>" link query.
				.Name = "WROECD"
				.FType = SAFDataType.SAFObject
				.LinkObject = "WROECD"
				.LinkAttributes = LinkAttributeEnum.Permanent
				.LinkQuery = "ID=<?>"
				Dim prop As ISAFProperty = .LinkProperty
				prop.Name = "ID" : prop.Value = "IDWROECD"
			End With
			.Add(currentField)
			
			' Setting the Query property later replaces this SELECT; Filter and Order are kept
			' separately.
			mData.Query = "SELECT * FROM WPTAXRETURNL6T6_2"
		End With
	End Sub
	
	
	
	ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			' This type name also goes to CalculateRefFields in AfterUpdate.
			ISAFObject_SAFType = "WPTaxReturnL6T6_2"
		End Get
	End Property
	
	Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		' This and the record, navigation and query members below pass straight to the inner
		' object and return its result unchanged.
		ISAFObject_Init = mData.Init
	End Function
	
	'#ObjInsertEnd
	Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew
	End Function
	
	Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		ISAFObject_Update = mData.Update
	End Function
	
	Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function
	
	Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		ISAFObject_Delete = mData.Delete
	End Function
	
	Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function
	
	Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec
	End Function
	
	Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec
	End Function
	
	Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec
	End Function
	
	Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec
	End Function
	
	
	ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
	End Property
	
	Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function
	
	Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	
	ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property
	
	'#ObjInsert
	Function ISAFObject_GetRows(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		ISAFObject_GetRows = _
		mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	
	
	ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property
	
	Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		' Goes through the Field setter, so COM let-style calls get the same dispatch as property
		' assignment.
		ISAFObject_Field(pIndex) = pValue
	End Sub
	
	'#ObjInsertEnd
	Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' A non-string object is always assigned by reference, even if the name has a dot. A
			' name such as "WROECD.X" is split at its first dot (DotPos 7), the inner object is
			' enabled, and "X" is set on the object held in field "WROECD". Any other value goes
			' through let_Field.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				'Campos complex
				mData.let_Attributes(ISAFObjectAttributeEnum.SAFEnabled, True)
				Dim DotPos As Integer
				DotPos = InStr(1, pIndex, ".", CompareMethod.Binary)
				' The field before the dot must hold an ISAFObject, or CType throws
				' InvalidCastException.
				CType(mData.Field(Left(pIndex, DotPos - 1)), ISAFObject).Field(Mid(pIndex, DotPos + 1)) = Value
			Else
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property
	
	Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			' Replaces the base SELECT set in InitFields.
			mData.Query = Value
		End Set
	End Property
	
	ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property
	
	ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property
	
	ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim vResult As Boolean
			' An invalid inner object takes priority: its description is copied so that the
			' SAFInvalidDescription attribute can return it.
			vResult = mData.IsValid
			If Not vResult Then
				mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFInvalidDescription)
				ISAFObject_IsValid = False
				Exit Property
			End If
			' Past the first check vResult is True, so both remaining paths return True, at EOF or
			' not.
			If mData.EOF Then
				ISAFObject_IsValid = True
				Exit Property
			End If
			ISAFObject_IsValid = vResult
		End Get
	End Property
	
	Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		' Goes through the Attributes setter, so the reference/let split below also applies here.
		ISAFObject_Attributes(pIndex) = pValue
	End Sub
	
	Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim TempParams As ISAFParams
			' Five attributes are answered locally: clustered index returns a new params set
			' naming ID as Clustered and Primary, invalid description returns the stored text,
			' persistent and cached are always False, and SAFFounds returns the fixed 3128.
			' Everything else comes from the inner object.
			Select Case index
				Case ISAFObjectAttributeEnum.SAFClusteredIndex
					TempParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(TempParams, "Clustered") = "ID"
					ParamsValue(TempParams, "Primary") = "ID"
					ISAFObject_Attributes = TempParams
				Case ISAFObjectAttributeEnum.SAFInvalidDescription
					ISAFObject_Attributes = mErrorDescription
				Case ISAFObjectAttributeEnum.SAFPersistent
					ISAFObject_Attributes = False
				Case ISAFObjectAttributeEnum.SAFCached
					ISAFObject_Attributes = False
				Case ISAFObjectAttributeEnum.SAFFounds
					ISAFObject_Attributes = 3128
				Case Else
					ISAFObject_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Every value goes to the inner object, so setting one of the locally answered
			' attributes does not change what the getter above reports.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property
	
	Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	
	Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			' Only the first assignment creates the inner object. Later assignments replace
			' mSAFConnect but leave the inner object with the connection it received here.
			' InitFields runs after the inner object has its parent and connection.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			' Kept only here; it is not passed to the inner object.
			mParent = Value
		End Set
	End Property
	
End Class
