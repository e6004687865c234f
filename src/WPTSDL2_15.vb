' A COM-visible record object that wraps an inner ISAFObject obtained from the connection and
' passes nearly every interface member on to it. Setting SAFConnect must come first: it creates
' the inner object, makes this wrapper its parent and calls InitFields, which declares the column
' layout and the SELECT over WPTSDL2_15. The wrapper adds its own behaviour in only a few places:
' default params in Execute, dotted-path writes in Field, error capture in IsValid, and fixed
' answers for some attributes. The inner object and the last error text are the state these
' members share.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface means COM clients created through the ProgId
''' see only ISAFObject. Every member is Private, so it can be reached only through that interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> <ComVisible(True)> <ProgId("WPTSDL2_15_NET.WPTSDL2_15")> <ComDefaultInterface(GetType(ISAFObject))> Public Class WPTSDL2_15
    Implements ISAFObject

	''' <summary>
	''' Set by the host. Its Parent creates params objects, so it must be assigned before Execute
	''' runs without params or before SAFOALinkProperties is read.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Nothing until SAFConnect is first assigned, so calling any forwarding member before then
	''' fails with a null reference.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Filled only when IsValid finds the inner object invalid, and never cleared by a later valid
	''' check, so it can hold an old message.
	''' </summary>
	Private mErrorDescription As String = ""

    ''' <summary>
    ''' When no params are given, a new set is built, and pID is stored under "ID" with "1" only if
    ''' it is nonzero. Because params is ByRef, the caller gets that new set back. When the caller
    ''' does pass params, pID is ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The only branch is Case Else, so every command name, known or not, goes to the inner
        ' object.
        Select Case name
            Case Else
                Execute = mData.Execute(name, params)
        End Select
    End Function

	''' <summary>
	''' Rebuilds the inner object's field list, in Add order, and then sets its query. ID is the
	''' read-only enumerated key, and IDWPTSD_15 is a hidden duplicated key. The three hidden
	''' integer IDs back the three object-typed link fields at the end. Most data columns are
	''' flagged DefaultFromLast.
	''' </summary>
	Private Sub InitFields()
		Dim f As ISAFField
		With mData.Fields
			' Clearing first means a second call replaces the list rather than appending duplicate
			' fields.
			.Clear()
			f = .newField()
			With f
				.Name = "ID"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFFAReadOnly) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFAMandatory) = True
				' This key matches the "Clustered" and "Primary" entries that Attributes reports
				' for SAFOALinkProperties.
				.IndexType = IndexTypeEnum.FNEnumeratedKey
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFFAMandatory) = True
			End With
			.Add(f)

			f = .newField()
			With f
				.Name = "C2000"
				.FType = SAFDataType.SAFString
				.Size = 20
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2010"
				.FType = SAFDataType.SAFString
				.Size = 500
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2020"
				.FType = SAFDataType.SAFString
				.Size = 2
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2030"
				.FType = SAFDataType.SAFString
				.Size = 50
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2040_SUMMA"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2050"
				.FType = SAFDataType.SAFDate
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2060"
				.FType = SAFDataType.SAFString
				.Size = 2
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2070_SMVM"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2080_TVPVAH"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2090_KUUMVAH"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2100_KUUMSUUR"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2110_SM"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2120_TKVM"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2130_TK"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2140_TTK"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2150_TMVM"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2160_TMMAAR"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "C2170_TM"
				.FType = SAFDataType.SAFNumeric
				.Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
			End With
			.Add(f)
			f = .newField()
			With f
                .Name = "SORTNO"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFADefaultFromLast) = True
            End With
			.Add(f)
			f = .newField()
			With f
				.Name = "IDWPTSD_15"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFFAMandatory) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
				' This index is the one reported as I_WPTSDL2_15_IDWPTSD_15, with Field_1 set to
				' this field.
				.IndexType = IndexTypeEnum.FNDuplicatedKey
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "IDWRPERSON"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFFAMandatory) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "IDWROECD"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFFAMandatory) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFAHidden) = True
			End With
			.Add(f)
			' Each link field pairs the linked object's ID property, through LinkProperty, with
			' the integer field named in Value, here IDWPTSD_15. The LinkQuery "ID=<?>" selects
			' the linked record by that ID. The same pattern repeats for WRPERSON and WROECD.
			f = .newField()
			With f
				.Name = "WPTSD_15"
				.FType = SAFDataType.SAFObject
				.LinkObject = "WPTSD_15"
				.LinkAttributes = LinkAttributeEnum.LALinkIdentProp
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWPTSD_15"
				End With
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "WRPERSON"
				.FType = SAFDataType.SAFObject
				.LinkObject = "WRPERSON"
				.LinkAttributes = LinkAttributeEnum.LALinkIdentProp
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWRPERSON"
				End With
			End With
			.Add(f)
			f = .newField()
			With f
				.Name = "WROECD"
				.FType = SAFDataType.SAFObject
				.LinkObject = "WROECD"
				.LinkAttributes = LinkAttributeEnum.LALinkIdentProp
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWROECD"
				End With
			End With
			.Add(f)
		End With
		' Set after the fields are defined. Init and Requery on the inner object work from this
		' query.
		mData.Query = "SELECT * FROM WPTSDL2_15"
	End Sub

	''' <summary>
	''' A fixed type name, equal to the table named in the query.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "WPTSDL2_15"
		End Get
	End Property

	''' <summary>
	''' Only valid after SAFConnect has been set, because it delegates to the inner object.
	''' </summary>
	Private Function Init() As Boolean Implements ISAFObject.Init
		Init = mData.Init
	End Function

	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew()
	End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
		Update = mData.Update()
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate()
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Delete = mData.Delete()
	End Function

	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Move = mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		FirstRec = mData.FirstRec
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		LastRec = mData.LastRec
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		PrevRec = mData.PrevRec
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		NextRec = mData.NextRec
	End Function

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Count = mData.Count
		End Get
	End Property

	''' <summary>
	''' The three defaults are passed on unchanged, so omitted arguments mean member query on, deep
	''' off and local off.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0&) As Boolean Implements ISAFObject.Find
		Find = mData.Find(vFind, direction)
	End Function

	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty
		End Get
	End Property

	''' <summary>
	''' The default of -1 rows is passed through as-is to the inner GetRows.
	''' </summary>
	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' Routes through the Field setter, so let-style calls get the same reference and dotted-path
	''' handling.
	''' </summary>
	Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		Field(pIndex) = pValue
	End Sub

	Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Field = mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			' Strings are reference types in .NET, so they are excluded explicitly. Only true
			' object references are assigned with Set semantics; strings and value types take the
			' let_Field path below.
			If IsReference(value) AndAlso TypeOf value IsNot String Then
				mData.Field(pIndex) = value
			Else
				' Only the first dot splits the path. For "WRPERSON.X", i is 9, Left gives
				' "WRPERSON" and Mid from 10 gives "X". Any later dots stay in the remainder,
				' which is handed to the linked object.
				If InStr(1, pIndex, ".") > 0 Then
					' Fast read and write are switched on for the inner object before the linked
					' field is read, and they are not switched off afterwards.
					mData.let_Attributes(ISAFObjectAttributeEnum.SAFOAFastRead Or ISAFObjectAttributeEnum.SAFOAFastWrite, True)
					Dim i As Integer = InStr(1, pIndex, ".")
					Dim obj As ISAFObject = mData.Field(Left(pIndex, i - 1))
					obj.Field(Mid(pIndex, i + 1)) = value
				Else
					mData.let_Field(pIndex, value)
				End If
			End If
		End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' An invalid inner object copies its error text into mErrorDescription and yields False. Past
    ''' that check the result is True whether or not the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = mData.IsValid
            If Not IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFOAErrorDescription))
                Return False
            End If
            If mData.EOF Then Return True
            Return IsValid
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Four attribute indexes are answered by the wrapper itself, and every other index goes to the
    ''' inner object. SAFOALinkProperties builds a new params object on each read to describe the
    ''' indexes. SAFOAErrorDescription returns the wrapper's captured text, not the inner object's.
    ''' </summary>
    Private Property Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case pIndex

                Case ISAFObjectAttributeEnum.SAFOALinkProperties
                    Dim ret As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(ret, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(ret, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(ret, "I_WPTSDL2_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
                    Return ret
                Case ISAFObjectAttributeEnum.SAFOAErrorDescription
                    Attributes = mErrorDescription
                ' IsGet and IsPut are reported False regardless of anything the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.SAFOAIsGet
                    Attributes = False
                Case ISAFObjectAttributeEnum.SAFOAIsPut
                    Attributes = False
                Case Else
                    Attributes = mData.Attributes(pIndex)
            End Select
        End Get
        Set(ByVal value As Object)
            ' The same split as in the Field setter: only non-string object references are
            ' assigned by reference, and everything else goes through let_Attributes.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Attributes(pIndex) = value
            Else
                mData.let_Attributes(pIndex, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates and initialises the inner object. Later assignments change
    ''' mSAFConnect alone, and the inner object keeps the connection it was given.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                ' Parent and SAFConnect are set on the inner object before InitFields, so the
                ' field definitions are built on an object that is already connected.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only on the wrapper. The inner object's Parent is always this wrapper, not this
    ''' value.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
