' Defines one record type, its columns, two links to other objects and its table query, and
' exposes it to COM through ISAFObject by handing nearly every call to a delegate object obtained
' from the connection. The first assignment of SAFConnect creates that delegate, makes this
' wrapper its parent and builds its field list, so SAFConnect must be set before the members that
' read mData or mSAFConnect are used. The Field and Attributes setters send non-string object
' references by plain assignment and other values through the let_ methods. A dotted field name
' writes into a linked object. Some attributes are answered here without asking the delegate.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients reach this
''' class only through ISAFObject under this ProgId.
''' </summary>
<ProgId("WRTSDL7_500_15_NET.WRTSDL7_500_15")> _
<ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> _
Public Class WRTSDL7_500_15
	Implements ISAFObject
	
	'Local variable to hold reference to our directly connected object
	Private mSAFConnect As ISAFConnect
	
	'Local variable to hold our delegated object
	Private mData As ISAFObject
	
	'Local variable to hold Parent object
	Private mParent As ISAFObject

	''' <summary>
	''' Holds the delegate's error text, copied only when IsValid fails and returned for
	''' SAF_ERRORDESCRIPTION. It starts empty and is not cleared by a later successful check.
	''' </summary>
	Private mErrorDescription As String
	
	'Constructor
	Public Sub new ()
		MyBase.new()
		mErrorDescription = ""
	End Sub

	''' <summary>
	''' When no params are passed, a new set is made from the connection's parent, and pID is stored
	''' under "ID" only if it is non-zero. Because params is ByRef, the caller gets that new set
	''' back. For example, Execute("x", Nothing, 5) forwards a fresh set holding ID = 5.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID <> 0 Then
				SAFServFunctions.ParamsValue(params, "ID", "1") = pID
			End If
		End If
		Dim tmp As String = name
		' The only branch is Case Else, so every command name goes to the delegate unchanged.
		Select Case tmp
			Case Else
				Return mData.Execute(name, params)
		End Select
	End Function

	''' <summary>
	''' Clears the delegate's field list and rebuilds it in a fixed order: key, flags, twelve data
	''' columns, two link IDs, then two object links. It is called once, from the first SAFConnect
	''' assignment.
	''' </summary>
	Private Sub InitFields()
		Dim fields As ISAFFields = mData.Fields
		fields.Clear()
		Dim pField As ISAFField

		' The auto-increment key carries the unique index, and the SAF_TEMPLATE attribute also
		' names it as the primary and clustered key.
		pField = fields.newField()
		With pField
			.Name = "ID"
			.FType = SAFDataType.SAF_ID
			.Attributes(ISAFFieldAttributeEnum.SAF_AUTOINCREMENT) = CObj(True)
			.Attributes(ISAFFieldAttributeEnum.SAF_NULLABLE) = CObj(True)
			.IndexType = IndexTypeEnum.SAF_UNIQUE_INDEX
		End With
		fields.Add(pField)

		' SYS_FLAGS is nullable and, unlike the data columns below, is not marked updatable.
		pField = fields.NewField()
		With pField
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAF_INTEGER
			.Attributes(ISAFFieldAttributeEnum.SAF_NULLABLE) = CObj(True)
		End With
		fields.Add(pField)

		' Each data column is a float marked updatable, except C7570_AASTA, which is an integer.
		pField = fields.newField()
		With pField
			.Name = "C7510_AYHSM"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7520_PTKSM"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7530_AYHVRTASUTUDTM"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7540_PTKVRTASUTUDTM"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7550_AYHVMT"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7560_PTKVMT"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.NewField()
		With pField
			.Name = "C7570_AASTA"
			.FType = SAFDataType.SAF_INTEGER
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7571_DIV"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7572_SHMMDIV"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7580_MMDIV"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7590_KREDASEELMAASTAAVANS"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		pField = fields.newField()
		With pField
			.Name = "C7591_KREDASSEEAASTAAVANS"
			.FType = SAFDataType.SAF_FLOAT
			.Attributes(ISAFFieldAttributeEnum.SAF_UPDATABLE) = CObj(True)
		End With
		fields.Add(pField)

		'Lingid ankeediga
		pField = fields.newField()
		' IDWRTSD_15 is mandatory and gets a non-unique index, so many rows can share one value.
		' The same index is listed as I_WRTSDL7_500_15_IDWRTSD_15 in the SAF_TEMPLATE attribute.
		With pField
			.Name = "IDWRTSD_15"
			.FType = SAFDataType.SAF_ID
			.Attributes(ISAFFieldAttributeEnum.SAF_NULLABLE) = CObj(True)
			.Attributes(ISAFFieldAttributeEnum.SAF_MANDATORY) = CObj(True)
			.IndexType = IndexTypeEnum.SAF_NONUNIQUE_INDEX
		End With
		fields.Add(pField)

		'Lingid kolhinguga
		pField = fields.newField()
		' IDGRCOMPANY is mandatory like IDWRTSD_15 but has no index.
		With pField
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.SAF_ID
			.Attributes(ISAFFieldAttributeEnum.SAF_NULLABLE) = CObj(True)
			.Attributes(ISAFFieldAttributeEnum.SAF_MANDATORY) = CObj(True)
		End With
		fields.Add(pField)


		' OBJECT LINK TO ANKEET
		pField = fields.NewField()
		' This object field links down to WRTSD_15. Its LinkProperty pairs the linked object's ID
		' with this record's IDWRTSD_15 column, and the query ID=<?> selects on that ID.
		With pField
			.Name = "WRTSD_15"
			.FType = SAFDataType.SAF_OBJECT
			.LinkObject = "WRTSD_15"
			.LinkAttributes = LinkAttributeEnum.SAF_LINK_DOWN
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRTSD_15"
			End With
		End With
		Fields.Add(pField)

		' OBJECT LINK TO KOLHING
		pField = fields.NewField()
		' This field is built the same way as the WRTSD_15 link, but it pairs GRCOMPANY's ID with
		' this record's IDGRCOMPANY column.
		With pField
			.Name = "GRCOMPANY"
			.FType = SAFDataType.SAF_OBJECT
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = LinkAttributeEnum.SAF_LINK_DOWN
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			End With
		End With
		Fields.Add(pField)

		' OBJECT QUERY
		mData.Query = "SELECT * FROM WRTSDL7_500_15"
	End Sub

	'object interface
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			' Matches the class part of the ProgId and the table named in the query set by
			' InitFields.
			Return "WRTSDL7_500_15"
		End Get
	End Property

	''' <summary>
	''' This and the following record, navigation and property members return the delegate's result
	''' unchanged.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew()
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		ISAFObject_Update = mData.Update()
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate()
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		ISAFObject_Delete = mData.Delete()
	End Function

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
			Return mData.Count
		End Get
	End Property

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAF_FIND_ALL) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal NewFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(NewFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal Fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, Fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	''' <summary>
	''' Routes through the Field setter so both write paths share one dispatch.
	''' </summary>
	Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		ISAFObject_Field(pIndex) = pValue
	End Sub

	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' For a string or value type, the name is split at its first dot. For "WRTSD_15.NAME",
			' lPos is 9, so Left gives the object field "WRTSD_15" and Mid gives "NAME".
			' SAF_EXPAND is switched on before the linked object is read, and a dotted name with
			' an object value is not split.
			Dim lPos As Integer
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				lPos = InStr(1, pIndex, ".")
				If lPos > 0 Then
					mData.let_Attributes(ISAFObjectAttributeEnum.SAF_EXPAND, CObj(True))
					Dim lObject As ISAFObject = CType(mData.Field(Left(pIndex, lPos - 1)), ISAFObject)
					lObject.Field(Mid(pIndex, lPos + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
		Get
			Return mData.Order
		End Get
	End Property

	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
		Get
			Return mData.Filter
		End Get
	End Property

	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
		Get
			Return mData.Query
		End Get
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

	''' <summary>
	''' A delegate failure copies its error text into mErrorDescription and returns False. Otherwise
	''' the result is True whether or not the delegate is at EOF.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim lValid As Boolean = mData.IsValid
			If Not lValid Then
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAF_ERRORDESCRIPTION))
				Return False
			End If
			If mData.EOF Then Return True
			Return lValid
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
		Get
			Return mData.Bookmark
		End Get
	End Property

	Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		ISAFObject_Attributes(pIndex) = pValue
	End Sub

	''' <summary>
	''' SAF_TEMPLATE builds a new params set on each call, listing ID as the clustered and primary
	''' key and IDWRTSD_15 as Field_1 of the secondary index. SAF_CURSOR_LOCK_MODE and SAF_EMPTY
	''' always return False. Every other attribute comes from the delegate.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				Case ISAFObjectAttributeEnum.SAF_TEMPLATE
					Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()
					SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(params, "Primary") = "ID"
					SAFServFunctions.ParamsValue(params, "I_WRTSDL7_500_15_IDWRTSD_15", "Field_1") = "IDWRTSD_15"
					Return params
				Case ISAFObjectAttributeEnum.SAF_ERRORDESCRIPTION
					Return mErrorDescription
				Case ISAFObjectAttributeEnum.SAF_CURSOR_LOCK_MODE
					Return CObj(False)
				Case ISAFObjectAttributeEnum.SAF_EMPTY
					Return CObj(False)
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Uses the same split as the Field setter. Setting SAF_ERRORDESCRIPTION reaches only
			' the delegate, while the getter keeps returning the local mErrorDescription.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
		Get
			Return mData.Tag
		End Get
	End Property

	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			' Every assignment replaces the stored connection, but only the first one, while mData
			' is still Nothing, creates the delegate. Later assignments neither pass the new
			' connection to the delegate nor rebuild its fields.
			mSAFConnect = Value
			If mData Is Nothing Then
				'Init Connected object
				mData = mSAFConnect.GetISAFObjectImpl()
				' The delegate's parent is this wrapper, and it is set before the delegate
				' receives the connection.
				mData.Parent = Me

				mData.SAFConnect = mSAFConnect

				Call InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Set(ByVal value As ISAFObject)
			' The parent is only stored here and is never passed to the delegate.
			mParent = value
		End Set
		Get
			Return mParent
		End Get
	End Property
End Class
