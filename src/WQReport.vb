' Wraps a generic data object taken from the connection and forwards almost every ISAFObject
' member to it, adding a fixed field layout for the WQREPORT table, a few fixed attribute answers
' and two custom commands. Setting SAFConnect must happen first, since it creates that inner
' object, makes this wrapper its parent and defines the fields; until then the forwarding members
' have no target. MakeReport reads one saved report row, turns its columns into parameters for a
' new WQList object's MakeQuery, and on success switches current fields on the report's
' WQReportRow rows. Execute dispatches the two custom names and hands every other name to the
' inner object.
Option Compare Text
Option Explicit On


Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ProgId("WQReport_NET.WQReport")> Public Class WQReport : Implements ISAFObject

   ' *******************************************************************************************************
   ' *                                         SAF Wages WQ Report class                                   *
   ' * Used for forming live reports according to individual templates from 7.6 version                    *
   ' *******************************************************************************************************

#Region " Class variables "

''' <summary>
''' Connection assigned through SAFConnect; its Parent is used to run SQL, create objects and build
''' parameter sets.
''' </summary>
Dim mSAFConnect As ISAFConnect
''' <summary>
''' Inner record object that does the storage, navigation and validation; created once, on the first
''' SAFConnect assignment.
''' </summary>
Dim mData As ISAFObject
Dim mParent As ISAFObject		   ' Parent object
''' <summary>
''' Last validation message, copied from the inner object by IsValid and returned through the
''' SAFOAErrDescription attribute.
''' </summary>
Dim mErrorDescription As String = ""
#End Region

#Region " Class procedures "

''' <summary>
''' Returns Nothing when the ID is missing, no report row matches, or the callback declines at the
''' start; otherwise returns whatever MakeQuery returned, even if later steps stop early.
''' </summary>
Function MakeReport(ByRef pParams As ISAFParams) As Object
	Dim RepList As ISAFObject
	Dim Res As ISAFObject
	Dim ln_SQL As String
	Dim lp_Params As ISAFParams
	Dim lp_ParamsRep As ISAFParams
	Dim lCallBack As ISAFCallback

	MakeReport = Nothing
	lCallBack = Nothing
	lp_Params = pParams


	' Without at least one ID value there is no report to build.
	If ParamsCount(lp_Params, "ID") <= 0 Then
		Exit Function
	End If

	' Val then CLng turns the parameter into a whole number before it goes into the SQL, so
	' "12abc" becomes 12 and text with no leading digits becomes 0.
	ln_SQL = "SELECT * FROM WQReport WHERE ID = " & CLng(Val(ParamsValue(lp_Params, "ID", 1)))
	RepList = mSAFConnect.Parent.InitObject(ln_SQL)

	' No stored report with that ID, so nothing is run.
	If RepList.EOF Then
		RepList = Nothing
		Exit Function
	End If

       ' The callback is optional; pParams and lp_Params are the same object, so either can be
       ' checked.
       If pParams.Exists("CallBack") Then
           lCallBack = ParamsValue(lp_Params, "CallBack")
       End If
       If Not (lCallBack Is Nothing) Then
           ' A False answer from the callback stops the run before any WQList object is created.
           If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNtfCustomize, "", 2) Then Exit Function
       End If

	Res = mSAFConnect.Parent.NewObject("WQList")

	lp_ParamsRep = mSAFConnect.Parent.newISAFParams
	' Slot 1 of ID here carries the report's linked list ID, not the report ID; the report ID
	' travels separately as IDWQReport.
	ParamsValue(lp_ParamsRep, "ID", 1) = RepList("IDWQList")

	ParamsValue(lp_ParamsRep, "BeginDate") = RepList("BeginDate")
	' The Type entry marks the dates as date-time values for the receiving side.
	ParamsValue(lp_ParamsRep, "BeginDate", "Type") = SAFDataType.SAFDateTime
	ParamsValue(lp_ParamsRep, "EndDate") = RepList("EndDate")
	ParamsValue(lp_ParamsRep, "EndDate", "Type") = SAFDataType.SAFDateTime
	ParamsValue(lp_ParamsRep, "PeriodType") = RepList("PeriodType")

	' A blank or whitespace-only stored person list falls back to the current WRPerson filter from
	' GetTableFilter.
	If Trim(RepList("WRPERSONIDS")) = "" Then
		ParamsValue(lp_ParamsRep, "WRPersonIDs") = Trim(GetTableFilter(mSAFConnect, "WRPerson", True, ""))
	Else
		ParamsValue(lp_ParamsRep, "WRPersonIDs") = RepList("WRPERSONIDS")
	End If

	' Same fallback for categories, using the EREmployeeCat filter.
	If Trim(RepList("WRPersonCatIDs")) = "" Then
		ParamsValue(lp_ParamsRep, "WRPersonCatIDs") = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, ""))
	Else
		ParamsValue(lp_ParamsRep, "WRPersonCatIDs") = RepList("WRPersonCatIDs")
	End If

       ParamsValue(lp_ParamsRep, "IDWQReport") = RepList("ID")

	' Forwarded so MakeQuery can use the same callback; it may be Nothing.
	ParamsValue(lp_ParamsRep, "CallBack") = lCallBack

	MakeReport = Res.Execute("MakeQuery", lp_ParamsRep)

	Res = Nothing

	' CBool requires MakeQuery's result to be convertible to Boolean; only a True result switches
	' the rows and writes ReturnID.
	If CBool(MakeReport) Then
		' IDWQReport  get parametr
		If Not SwitchCurFields(mSAFConnect, "WQReportRow", pParams, "IDWQReport = " & CLng(Val(ParamsValue(lp_Params, "ID", 1)))) Then
			Exit Function
		End If

		If Not (lCallBack Is Nothing) Then
			' A False answer from this second notification also leaves ReturnID unset.
			If Not lCallBack.Notify(1001, enuSAFNotifies.SAFNtfWriting, "", Nothing) Then Exit Function
		End If

		' pParams is ByRef, so the caller sees ReturnID set to its own first ID value.
		ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", 1)
	End If

End Function

''' <summary>
''' Runs only the WQReportRow field switch for the given report ID, without building a report; the
''' SwitchCurFields result is not passed back.
''' </summary>
Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
	Dim IDRep As Integer
	On Error Resume Next
	' With On Error Resume Next, a failed read or conversion leaves IDRep at 0, so the filter
	' becomes "IDWQReport = 0".
	IDRep = ParamsValue(pParams, "ID", 1)
	SwitchCurFields(mSAFConnect, "WQReportRow", pParams, "IDWQReport = " & IDRep)
End Function

#End Region
#Region "ISAFObject implementation"

''' <summary>
''' params is ByRef, so a set created here when none is passed is visible to the caller; pID fills
''' ID slot 1 only when it is nonzero.
''' </summary>
Private Function SAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
	If params Is Nothing Then
		params = mSAFConnect.Parent.newISAFParams()
		If pID <> 0 Then
			ParamsValue(params, "ID", 1) = pID
		End If
	End If
	' Option Compare Text makes these name matches case-insensitive, so "makereport" also reaches
	' MakeReport.
	Select Case name
		Case Is = "SwitchBaseRefFields"
			Return SwitchBaseRefFields(params)
		Case Is = "MakeReport"
			Return MakeReport(params)
		Case Else
			' Any other command name is handled entirely by the inner object.
			Return mData.Execute(name, params)
	End Select
End Function


#End Region

#Region "Initialization fields and query"

''' <summary>
''' Clearing first means a repeat call rebuilds the layout rather than appending duplicate fields.
''' </summary>
Private Sub InitFields()
	Dim field As ISAFField
	With mData.Fields
		.Clear()
		field = .newField
		With field
			.Name = "ID"
			.FType = SAFDataType.SAFLong
			' ID is both clustered and primary, the same column the SAFOADefaultParams attribute
			' reports.
			.Attributes(ISAFFieldAttributeEnum.SAFFAClustered) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFAPrimary) = True
			.IndexType = IndexTypeEnum.SAFTIFull
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFInt
			.Attributes(ISAFFieldAttributeEnum.SAFFAPrimary) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "BEGINDATE"
			.FType = SAFDataType.SAFDateTime
			.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "ENDDATE"
			.FType = SAFDataType.SAFDateTime
			.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "NAME"
			.FType = SAFDataType.SAFText
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFAReadOnly) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "PERIODTYPE"
			.FType = SAFDataType.SAFText
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "WRPERSONCATIDS"
               ' Both ID lists are stored as long binary; MakeReport tests them with Trim to
               ' choose between the stored list and a table filter.
               .FType = SAFDataType.SAFLongBinary
			.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
		End With
		.Add(field)

		field = .newField
		With field
               .Name = "WRPERSONIDS"
               .FType = SAFDataType.SAFLongBinary
			.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "IDSAFUSER"
			.FType = SAFDataType.SAFLong
			.Attributes(ISAFFieldAttributeEnum.SAFFAPrimary) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFARequired) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "IDWQLIST"
			.FType = SAFDataType.SAFLong
			.Attributes(ISAFFieldAttributeEnum.SAFFAPrimary) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFARequired) = True
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "IDSAFShortCut"
			.FType = SAFDataType.SAFLong
			.Attributes(ISAFFieldAttributeEnum.SAFFAPrimary) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFARequired) = True
			.IndexType = IndexTypeEnum.SAFTINotNull
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "IDSAFForms"
			.FType = SAFDataType.SAFLong
			.Attributes(ISAFFieldAttributeEnum.SAFFAPrimary) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFARequired) = True
			.IndexType = IndexTypeEnum.SAFTINotNull
		End With
		.Add(field)

		field = .newField
		With field
			.Name = "CurrencyMode"
			.FType = SAFDataType.SAFText
			.Size = 10
			.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
		End With
		.Add(field)

		field = .newField
		With field
			' One-to-many child collection: the LinkProperty pairs the child column IDWQREPORT
			' with this record's ID, matching the IDWQREPORT=<?> query.
			.Name = "WQREPORTROW"
			.FType = SAFDataType.SAFChapter
			.LinkObject = "WQREPORTROW"
			.LinkAttributes = LinkAttributeEnum.SAFLADefLink + LinkAttributeEnum.SAFLAOneToMany
			.LinkQuery = "IDWQREPORT=<?>"
			With .LinkProperty
				.Name = "IDWQREPORT"
				.Value = "ID"
			End With
		End With
		.Add(field)

		' One-to-one lookup of the user row whose ID equals this record's IDSAFUSER.
		field = .newField
		With field
			.Name = "SAFUSER"
			.FType = SAFDataType.SAFChapter
			.LinkObject = "SAFUSER"
			.LinkAttributes = LinkAttributeEnum.SAFLAOneToOne
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDSAFUSER"
		End With
		.Add(field)

		' One-to-one lookup of the list row whose ID equals IDWQLIST, the same value MakeReport
		' passes to MakeQuery.
		field = .newField
		With field
			.Name = "WQLIST"
			.FType = SAFDataType.SAFChapter
			.LinkObject = "WQLIST"
			.LinkAttributes = LinkAttributeEnum.SAFLAOneToOne
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDWQLIST"
		End With
		.Add(field)

	End With

	' Base query loads every report row; Filter and Order are applied through the forwarded
	' properties.
	mData.Query = "SELECT * FROM WQREPORT"
End Sub

#End Region

#Region "Control class events"

Private ReadOnly Property SAFObject_SAFType() As String Implements ISAFObject.SAFType
	Get
		SAFObject_SAFType = "WQReport"
	End Get
End Property

Private Function SAFObject_Init() As Boolean Implements ISAFObject.Init
	SAFObject_Init = mData.Init()
End Function

Private Function SAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
	SAFObject_AddNew = mData.AddNew()
End Function

Private Function SAFObject_Update() As Boolean Implements ISAFObject.Update
	' ID fields on the inner object are checked before the save is attempted.
	CheckIDFields(mData)
	SAFObject_Update = mData.Update()
End Function

Private Function SAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
	SAFObject_CancelUpdate = mData.CancelUpdate()
End Function

Private Function SAFObject_Delete() As Boolean Implements ISAFObject.Delete
	SAFObject_Delete = mData.Delete()
End Function

Private Function SAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
	SAFObject_Move = mData.Move(off, start)
End Function

Private Function SAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
	SAFObject_FirstRec = mData.FirstRec()
End Function

Private Function SAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
	SAFObject_LastRec = mData.LastRec()
End Function

Private Function SAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
	SAFObject_PrevRec = mData.PrevRec()
End Function

Private Function SAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
	SAFObject_NextRec = mData.NextRec()
End Function

Private ReadOnly Property SAFObject_Count() As Integer Implements ISAFObject.Count
	Get
		SAFObject_Count = mData.Count
	End Get
End Property

Private Function SAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
	SAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
End Function

Private Function SAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = CType(SAFFindDirectionEnum.SAFFDNext, SAFFindDirectionEnum)) As Boolean Implements ISAFObject.Find
	SAFObject_Find = mData.Find(vFind, direction)
End Function

Private Function SAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
	SAFObject_ChangeStructure = mData.ChangeStructure(newFields)
End Function

Private ReadOnly Property SAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
	Get
		SAFObject_LinkProperty = mData.LinkProperty
	End Get
End Property

Private Function SAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
	SAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
End Function

Private ReadOnly Property SAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
	Get
		SAFObject_Fields = mData.Fields
	End Get
End Property

''' <summary>
''' Routes the let-style call through the interface setter, so it follows the same dispatch as a
''' direct assignment.
''' </summary>
Private Sub SAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
	CType(Me, ISAFObject).Field(pIndex) = pValue
End Sub

Private Property SAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
	Get
		SAFObject_Field = mData.Field(pIndex)
	End Get
	Set(ByVal Value As Object)
		Dim ln_PointPos As Integer
		' Non-string object values are assigned by reference; dotted names such as "SAFUSER.NAME"
		' are passed to the linked object.
		If IsReference(Value) AndAlso Not TypeOf Value Is String Then
			mData.Field(pIndex) = Value
		ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
			' The SAFOAField attribute is turned on for the inner object before the linked field
			' is written.
			mData.let_Attributes(ISAFObjectAttributeEnum.SAFOAField, True)
			ln_PointPos = InStr(1, pIndex, ".", CompareMethod.Binary)
			' Only the first dot splits the name, so "A.B.C" sets "B.C" on field A, and that
			' object's own Field handles the remainder.
			With CType(mData.Field(Left(pIndex, ln_PointPos - 1)), ISAFObject)
				.Field(Mid(pIndex, ln_PointPos + 1)) = Value
			End With
		Else
			mData.let_Field(pIndex, Value)
		End If
	End Set
End Property

Private Property SAFObject_Order() As String Implements ISAFObject.Order
	Get
		SAFObject_Order = mData.Order
	End Get
	Set(ByVal Value As String)
		mData.Order = Value
	End Set
End Property

Private Property SAFObject_Filter() As String Implements ISAFObject.Filter
	Get
		SAFObject_Filter = mData.Filter
	End Get
	Set(ByVal Value As String)
		mData.Filter = Value
	End Set
End Property

Private Property SAFObject_Query() As String Implements ISAFObject.Query
	Get
		SAFObject_Query = mData.Query
	End Get
	Set(ByVal Value As String)
		mData.Query = Value
	End Set
End Property

Private ReadOnly Property SAFObject_BOF() As Boolean Implements ISAFObject.BOF
	Get
		SAFObject_BOF = mData.BOF
	End Get
End Property

Private ReadOnly Property SAFObject_EOF() As Boolean Implements ISAFObject.EOF
	Get
		SAFObject_EOF = mData.EOF
	End Get
End Property

''' <summary>
''' On failure the inner object's error text is saved so that the SAFOAErrDescription attribute can
''' report it.
''' </summary>
Private ReadOnly Property SAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
	Get
		SAFObject_IsValid = mData.IsValid
		If Not SAFObject_IsValid Then
			mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFOAErrDescription)
			SAFObject_IsValid = False
		ElseIf mData.EOF Then
			SAFObject_IsValid = True
		End If
	End Get
End Property

Private Property SAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
	Get
		SAFObject_Bookmark = mData.Bookmark
	End Get
	Set(ByVal Value As Object)
		mData.Bookmark = Value
	End Set
End Property

Private Sub SAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
	CType(Me, ISAFObject).Attributes(pIndex) = pValue
End Sub

Private Property SAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
	Get
		Dim lObj_Params As ISAFParams
		Dim lAr_Params(,) As Object
		' A few attributes have fixed answers here; all others come from the inner object.
		Select Case index
			Case ISAFObjectAttributeEnum.SAFOADefaultParams
				lObj_Params = mSAFConnect.Parent.newISAFParams()
				ParamsValue(lObj_Params, "Clustered") = "ID"
				ParamsValue(lObj_Params, "Primary") = "ID"
				Return lObj_Params
			Case ISAFObjectAttributeEnum.SAFOALinkBackObject

				' A one-row array that names the child object, its column pointing back to this
				' table, and False.
				ReDim lAr_Params(0, 2)
				lAr_Params(0, 0) = "WQReportRow"
				lAr_Params(0, 1) = "IDWQREPORT"
				lAr_Params(0, 2) = False
				Return lAr_Params
			Case ISAFObjectAttributeEnum.SAFOAErrDescription
				Return mErrorDescription
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFOADocument
				Return False
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFOAHidden
				Return False
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFOASafType
				' Fixed type number for this object kind.
				Return 3150
			Case Else
				Return mData.Attributes(index)
		End Select
	End Get
	Set(ByVal Value As Object)
		' Same split as the Field setter: non-string objects go by reference, everything else by
		' the let-style call.
		If IsReference(Value) AndAlso Not TypeOf Value Is String Then
			mData.Attributes(index) = Value
		Else
			mData.let_Attributes(index, Value)
		End If
	End Set
End Property

Private Property SAFObject_Tag() As Object Implements ISAFObject.Tag
	Get
		SAFObject_Tag = mData.Tag
	End Get
	Set(ByVal Value As Object)
		mData.Tag = Value
	End Set
End Property

Private Property SAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
	Get
		SAFObject_SAFConnect = mSAFConnect
	End Get
	Set(ByVal Value As ISAFConnect)
		' Only the first assignment creates and sets up the inner object; later ones replace
		' mSAFConnect here, while the inner object keeps the connection it was given.
		mSAFConnect = Value
		If mData Is Nothing Then
			mData = mSAFConnect.GetISAFObjectImpl()
			mData.Parent = Me
			mData.SAFConnect = mSAFConnect
			InitFields()
		End If
	End Set
End Property


Private Property SAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
	Get
		' Stored only here; the inner object's Parent is this wrapper, not this value.
		Return mParent
	End Get
	Set(ByVal Value As SAFTypeLibNET.ISAFObject)
		mParent = Value
	End Set
End Property


#End Region


End Class
