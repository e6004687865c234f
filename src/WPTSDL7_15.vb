' Defines a record schema and passes nearly every ISAFObject member through to an inner
' implementation object, mData. Assigning SAFConnect must come first: it creates mData from the
' connection, makes this object mData's parent and builds the field list and base query, so before
' that the forwarding members have no object to call. The schema has an ID primary key, a system
' flags byte, a run of nullable Double columns, a foreign key IDWPTSD_15 with a parent link to
' WPTSD_15, and two array links to child objects keyed by IDWPTSDL7_15. Only Execute, the Field
' and Attributes setters, the Attributes getter and IsValid do more than forward. Option Compare
' Text makes the InStr calls below compare without regard to case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM registration: ClassInterfaceType.None with ISAFObject as default interface means COM clients
''' reach the Private members below only through their ISAFObject implementations.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("WPTSDL7_15_NET.WPTSDL7_15")>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Public Class WPTSDL7_15
	Implements ISAFObject

	' Variables Local to the Object

	' Store the contents of the SAFConnect property
	Private mSAFConnect As ISAFConnect

	''' <summary>
	''' Inner object that holds the data and receives almost every call; it is created once, in the
	''' SAFConnect setter, and is Nothing until then.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Stored and returned by Parent only; no other member here reads it.
	''' </summary>
	Private mParent As ISAFObject

	''' <summary>
	''' Filled by IsValid when mData reports invalid, and returned by
	''' Attributes(attrErrorDescription); it stays empty until a failed validation.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' When the caller passes no params, a fresh set is created from the connection's parent, and
	''' because params is ByRef the caller gets that new set back; a nonzero pID is written into it
	''' through ParamsValue with the keys "ID" and "1". A pID of 0 adds nothing, so an ID of zero
	''' can't be sent this way.
	''' </summary>
	Private Function ExecuteMethod(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID <> 0 Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If
		' Only Case Else exists, so every command name is forwarded unchanged to mData.Execute
		' with the prepared params.
		Select Case name
			Case Else
				Return mData.Execute(name, params)
		End Select
	End Function

	''' <summary>
	''' Builds the schema on mData's field collection; called once from the SAFConnect setter right
	''' after mData is created. Fields are added in the order written here.
	''' </summary>
	Private Sub InitFields()
		Dim newField As ISAFField

		' Initialize the mData sub-object
		With mData.Fields
			' Clearing first means the collection holds exactly the fields defined below, whatever
			' mData started with.
			.Clear()
			' Each field follows the same pattern: take a blank field from .newField, set its
			' properties in the With block, then Add it.
			newField = .newField
			With newField
				.Name = "ID"
				.FType = SAFDataType.dtInteger
				' ID is both primary key and system field with a unique index; the attrQueryForm
				' attribute names it as the Clustered and Primary key too.
				.Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
				.Attributes(ISAFFieldAttributeEnum.attrSystem) = True
				.IndexType = IndexTypeEnum.indexUnique
			End With
			.Add(newField)


			newField = .newField
			With newField
				' System byte field; it carries no nullable attribute, unlike the data columns
				' that follow.
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.dtByte
				.Attributes(ISAFFieldAttributeEnum.attrSystem) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				' From here through C7660_EELMAASTATMVAHENDUS every field is a nullable Double, so
				' each column can be empty as well as zero.
				.Name = "C7008_DIVKOKKU"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7009_DIVMADAL"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7010_VMMAKSUST"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7012_VMKESUMMA"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7014_LAHKUMISMAKS"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7016_CFC"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7020_OMAKAPSMENNE2015"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7030_OMAKAPSM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7040_OMAKAPSMKOKKU"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7050_OMAKAPSMKORRIG"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7060_OMAKAPVM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7070_OMAKAPVALJAMAKSMATA"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7080_VMYLESMMAKSUST"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7160_VRTASUTUDTM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7170_VRTASUTUDTMKORRIG"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7180_VRVAHENDUS"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7190_VRVMTMKASUTAMATA"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7200_TASUTAVTM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7217_DIVOMAKAPTM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7218_TMVRVAHENDUS"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7219_TMKREDASVAHENDUS"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7290_MVVM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7300_MVVMKORRIG"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7301_MVMMDIVALGUS"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7302_MVMMDIVYA"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7310_MVVMDIV"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7311_MVVMMMDIV"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7320_MVVMOMAKAP"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7330_MVVMKASUTAMATA"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7331_MVMMDIVKASUTAMATA"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7600_KASUM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7610_TULU"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7620_KAHJUM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7630_AVANSTMKASUM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7640_AVANSTM"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				.Name = "C7660_EELMAASTATMVAHENDUS"
				.FType = SAFDataType.dtDouble
				.Attributes(ISAFFieldAttributeEnum.attrIsNullable) = True
			End With
			.Add(newField)


			newField = .newField
			With newField
				' Foreign key to the parent record with a non-unique index, since many rows may
				' share one parent; attrQueryForm describes the same index as
				' I_WPTSDL7_15_IDWPTSD_15.
				.Name = "IDWPTSD_15"
				.FType = SAFDataType.dtInteger
				.Attributes(ISAFFieldAttributeEnum.attrSystem) = True
				.Attributes(ISAFFieldAttributeEnum.attrForeignKey) = True
				.IndexType = IndexTypeEnum.indexMultiple
			End With
			.Add(newField)


			' Parent link: LinkProperty pairs the linked object's ID with this record's
			' IDWPTSD_15, and LinkQuery has the form "ID=<?>", so a record whose IDWPTSD_15 is 42
			' pairs with the WPTSD_15 row whose ID is 42.
			newField = .newField
			With newField
				.Name = "WPTSD_15"
				.FType = SAFDataType.dtObjectRef
				.LinkObject = "WPTSD_15"
				.LinkAttributes = LinkAttributeEnum.attrParentLink
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWPTSD_15"
				End With
			End With
			.Add(newField)


			' Array link in the other direction: child rows whose IDWPTSDL7_15 equals this
			' record's ID, with attrParallelQuery set; attrObjectCollection lists the same child
			' and key.
			newField = .newField
			With newField
				.Name = "WPTSDL7_100_15"
				.FType = SAFDataType.dtObjectRef
				.LinkObject = "WPTSDL7_100_15"
				.LinkAttributes = LinkAttributeEnum.attrArrayLink Or LinkAttributeEnum.attrParallelQuery
				.LinkQuery = "IDWPTSDL7_15=<?>"
				With .LinkProperty
					.Name = "IDWPTSDL7_15"
					.Value = "ID"
				End With
			End With
			.Add(newField)


			' Second array link, built the same way as the one above but to WPTSDL7_200_15.
			newField = .newField
			With newField
				.Name = "WPTSDL7_200_15"
				.FType = SAFDataType.dtObjectRef
				.LinkObject = "WPTSDL7_200_15"
				.LinkAttributes = LinkAttributeEnum.attrArrayLink Or LinkAttributeEnum.attrParallelQuery
				.LinkQuery = "IDWPTSDL7_15=<?>"
				With .LinkProperty
					.Name = "IDWPTSDL7_15"
					.Value = "ID"
				End With
			End With
			.Add(newField)

		End With
		' Base query, set after the fields; the Query setter can later replace it.
		mData.Query = "SELECT * FROM WPTSDL7_15"

	End Sub

	''' <summary>
	''' Fixed type name, the same string used in the ProgId and in the base query's table name.
	''' </summary>
	Private ReadOnly Property ObjectType() As String Implements ISAFObject.SAFType
		Get
			Return "WPTSDL7_15"
		End Get
	End Property

	'**************** Methods ****************
	Private Function Init() As Boolean Implements ISAFObject.Init
		' From Init through NextRec, each member returns mData's own result unchanged, so each one
		' depends on SAFConnect having been set.
		Return mData.Init
	End Function

	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		Return mData.AddNew
	End Function

	Private Function Update() As Boolean Implements ISAFObject.Update
		Return mData.Update()
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function

	''' <summary>
	''' The offset and optional start position are passed straight through; a start of Nothing is
	''' forwarded as Nothing.
	''' </summary>
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec
	End Function

	'**************** Collection Methods ****************
	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			' Count reports mData's record count.
			Return mData.Count
		End Get
	End Property

	''' <summary>
	''' The defaults here (memberQuery True, deep False, localQuery False) apply whenever the caller
	''' omits them.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	''' <summary>
	''' A direction of 0 is the default value of the find-direction enum.
	''' </summary>
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function

	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function

	'**************** Link Methods ****************
	Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	'**************** Field Properties ****************
	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		' A rows value of -1 is the default; mData's result is passed back through a local
		' variable.
		Dim o As Object
		o = mData.GetRows(rows, start, fields, includeBookmarks)
		GetRows = o
	End Function
	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	'The following code definitions prevent the LetField, GetField defaults
	Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		' Goes through the Field setter so that plain and dotted names get the same routing.
		Field(pIndex) = pValue
	End Sub

	Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			' Every name falls through to mData.Field, including dotted names, so reads are not
			' split the way writes are.
			Select Case pIndex
				Case Else

					Return mData.Field(pIndex)
			End Select
		End Get
		Set(ByVal value As Object)
			Dim lIndex As Integer
			Select Case pIndex
				Case Else
					' Object values are assigned as references to mData.Field. Strings are
					' excluded because IsReference is also True for String, and strings must take
					' the value path below.
					If (Not (VarType(value) = VariantType.String)) AndAlso IsReference(value) Then
						mData.Field(pIndex) = value
					Else
						' A dotted name is split at its first dot. For "AB.CD", lIndex is 3, Left
						' gives "AB" and Mid gives "CD"; any further dots stay in the part passed
						' on to the child object.
						If InStr(1, pIndex, ".") > 0 Then
							' Any dotted write sets attrQueryUseChildren to True on mData, and
							' nothing here resets it.
							mData.let_Attributes(ISAFObjectAttributeEnum.attrQueryUseChildren, True)
							lIndex = InStr(1, pIndex, ".")
							' The field named before the dot is cast to ISAFObject, so it has to
							' hold such an object, as the dtObjectRef link fields do.
							With CType(mData.Field(Left(pIndex, lIndex - 1)), ISAFObject)
								.Field(Mid(pIndex, lIndex + 1)) = value
							End With
						Else
							' Plain names and non-object values go through mData.let_Field.
							mData.let_Field(pIndex, value)
						End If
					End If
			End Select
		End Set
	End Property


	'**************** Field Properties ****************

	' Specifies sort order of data
	Private Property Order() As String Implements ISAFObject.Order
		Get
			' Order, Filter and Query read and write mData directly; setting Query replaces the
			' base query from InitFields.
			Return mData.Order
		End Get
		Set(ByVal value As String)
			mData.Order = value
		End Set
	End Property
	Private Property Filter() As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(ByVal value As String)
			mData.Filter = value
		End Set
	End Property
	Private Property Query() As String Implements ISAFObject.Query
		Get
			Return mData.Query
		End Get
		Set(ByVal value As String)
			mData.Query = value
		End Set
	End Property
	Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property

	Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
		Get
			Return mData.EOF
		End Get
	End Property
	''' <summary>
	''' The result starts as mData.IsValid. When that is True, neither branch changes it, so a valid
	''' object returns True whether or not it is at EOF.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			IsValid = mData.IsValid
			If Not IsValid Then
				' Copies mData's error text here so that Attributes(attrErrorDescription) on this
				' object reports the failure.
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.attrErrorDescription)
				Return False
			ElseIf mData.EOF Then
				Return True
			End If
		End Get
	End Property

	Private Property Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal value As Object)
			mData.Bookmark = value
		End Set
	End Property

	''' <summary>
	''' Goes through the Attributes setter so the reference and value paths are chosen in one place.
	''' </summary>
	Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		Attributes(pIndex) = pValue
	End Sub

	Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				' Builds a new params set on every read, describing the indexes: ID as clustered
				' and primary key, and index I_WPTSDL7_15_IDWPTSD_15 whose Field_1 is IDWPTSD_15.
				Case ISAFObjectAttributeEnum.attrQueryForm
					Dim params As ISAFParams

					params = mSAFConnect.Parent.newISAFParams()
					ParamsValue(params, "Clustered") = "ID"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_WPTSDL7_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"

					Attributes = params

				Case ISAFObjectAttributeEnum.attrObjectCollection
					' A 2-by-3 array with one row per child collection; the columns hold the child
					' object name, the linking field in the child and a Boolean that is False for
					' both rows.
					Dim collColl(1, 2) As Object

					collColl(0, 0) = "WPTSDL7_100_15"
					collColl(0, 1) = "IDWPTSDL7_15"
					collColl(0, 2) = False

					collColl(1, 0) = "WPTSDL7_200_15"
					collColl(1, 1) = "IDWPTSDL7_15"
					collColl(1, 2) = False

					Attributes = collColl

				Case ISAFObjectAttributeEnum.attrErrorDescription
					' Answered locally, so it returns the text saved by IsValid rather than asking
					' mData.
					Attributes = Me.mErrorDescription
				Case ISAFObjectAttributeEnum.attrIsPartialObject
					' Partial and read-only are fixed to False whatever mData would report.
					Attributes = False
				Case ISAFObjectAttributeEnum.attrIsReadOnly
					Attributes = False

				Case Else
					' Every other attribute is read from mData.
					Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal value As Object)
			Select Case index
				Case Else
					' Uses the same rule as the Field setter: non-string object references are
					' assigned, and everything else goes through let_Attributes.
					If (Not (VarType(value) = VariantType.String)) AndAlso IsReference(value) Then
						mData.Attributes(index) = value
					Else
						mData.let_Attributes(index, value)
					End If
			End Select
		End Set
	End Property

	Private Property Tag() As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)

			' The connection is stored on every assignment, but mData is created only the first
			' time; a later assignment does not pass the new connection on to mData.
			mSAFConnect = Value

			If mData Is Nothing Then
				' mData gets this object as its Parent and shares the connection before InitFields
				' runs, so the schema is built on a fully attached object.
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect

				' Initialize the mData sub-object
				InitFields()
			End If
		End Set
	End Property
	''' <summary>
	''' Plain storage for the parent object; the value is only returned, never used by this class.
	''' </summary>
	Private Property Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property


End Class
