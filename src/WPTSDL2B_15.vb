' A COM-visible record-set class that implements ISAFObject by wrapping an inner ISAFObject from
' the connection and forwarding nearly every member to it. Setting SAFConnect is the required
' first call: the first time, it obtains the inner object, makes this instance its parent and
' builds the field list and query in InitFields. Until then mData is Nothing, so any forwarding
' member throws a NullReferenceException. Execute, the Field setter, IsValid and the Attributes
' getter and setter add their own handling. Execute fills in default params. The Field setter
' resolves dotted paths. IsValid records error text. Attributes returns fixed answers for some
' indexes.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients created
''' through this ProgId reach the class only through ISAFObject members.
''' </summary>
<System.Runtime.InteropServices.ProgId("WPTSDL2B_15_NET.WPTSDL2B_15")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class WPTSDL2B_15
	Implements ISAFObject

	''' <summary>
	''' Assigned only through the SAFConnect setter. Execute and Attributes use its Parent to create
	''' new parameter sets.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' The inner object that does the actual storage and navigation. It is created once, on the
	''' first SAFConnect assignment, and is never replaced.
	''' </summary>
	Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned here. The inner object's Parent is set to this instance, not to
    ''' this value.
    ''' </summary>
    Private mParent As ISAFObject
	''' <summary>
	''' Filled by IsValid when the inner object reports invalid and returned through
	''' Attributes(AF_OA_ERRORDESCRIPTION). It keeps the last failure text until another failure
	''' overwrites it.
	''' </summary>
	Private mErrorDescription As String = ""

    ''' <summary>
    ''' pID defaults to Nothing, which is 0 for Integer, so 0 means no id. When the caller passes no
    ''' params, a new set is created and, for example, pID 42 stores 42 under "ID"/"1". Because
    ''' params is ByRef, the caller gets the created set back.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The Select has only Case Else, so every command name, known or not, goes to the inner
        ' object's Execute with the possibly filled params.
        Select Case name
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

	''' <summary>
	''' Rebuilds the schema from scratch: Clear drops any earlier definitions, and each field is
	''' created with newField, configured, then added, so the Add order sets the column order.
	''' </summary>
	Private Sub InitFields()
        Dim xField As ISAFField
        With mData.Fields
            .Clear()
            ' ID is the required, hidden key with a unique index. The Clustered and Primary link
            ' params in Attributes also name this column.
            xField = .newField
            With xField
                .Name = "ID"
                .FType = AF_SDT_NUMERIC
                .Attributes(AF_REQUIRED) = True
                .Attributes(AF_INVISIBLE_FIELD) = True
                .IndexType = indexUnique
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "SYS_FLAGS"
                .FType = AF_SDT_MEMO
                .Attributes(AF_INVISIBLE_FIELD) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                ' Text columns take an explicit Size. Money, memo and numeric columns below set
                ' none.
                .Name = "C2300_KOOD"
                .FType = AF_SDT_TEXT
                .Size = 20
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2310_NIMI"
                .FType = AF_SDT_TEXT
                .Size = 500
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)

            xField = .newField
            With xField
                .Name = "C2320_VALIKOOD"
                .FType = AF_SDT_TEXT
                .Size = 50
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)

            xField = .newField
            With xField
                .Name = "C2330_SUMMA"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)

            ' C2340_AASTA and C2350_KUU are declared as memo, not text, so they also carry no
            ' Size.
            xField = .newField
            With xField
                .Name = "C2340_AASTA"
                .FType = AF_SDT_MEMO
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)

            xField = .newField
            With xField
                .Name = "C2350_KUU"
                .FType = AF_SDT_MEMO
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2360_POHJUS"
                .FType = AF_SDT_TEXT
                .Size = 30
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2370_SMVM"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2380_SMVMVAH"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2390_SMVMSUUR"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2400_SMVMSK"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2410_SM"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2420_TKVM"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2430_TK"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2440_TTK"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2450_TMVM"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2460_TMMAAR"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "C2470_TM"
                .FType = AF_SDT_MONEY
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)

            xField = .newField
            With xField
                .Name = "POHJUSSELGITUS"
                .FType = AF_SDT_TEXT
                .Size = 250
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)


            xField = .newField
            With xField
                .Name = "SORTNO"
                .FType = AF_SDT_NUMERIC
                .Attributes(AF_ANALYZED) = True
            End With
            .Add(xField)

            ' The three id columns are hidden and auto-incremented. Each exterior field at the end
            ' of this method names one of them in its LinkProperty.
            xField = .newField
            With xField
                .Name = "IDWROECD"
                .FType = AF_SDT_NUMERIC
                .Attributes(AF_INVISIBLE_FIELD) = True
                .Attributes(AF_AUTOINC) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDWRPERSON"
                .FType = AF_SDT_NUMERIC
                .Attributes(AF_INVISIBLE_FIELD) = True
                .Attributes(AF_AUTOINC) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDWPTSD_15"
                .FType = AF_SDT_NUMERIC
                .Attributes(AF_INVISIBLE_FIELD) = True
                .Attributes(AF_AUTOINC) = True
                ' This ascending index matches the I_WPTSDL2B_15_IDWPTSD_15 entry that Attributes
                ' reports for AF_OA_LINK_PARAMS on the same column.
                .IndexType = indexAsc
            End With
            .Add(xField)
            xField = .newField
            With xField
                ' Exterior field linking to a container object. LinkProperty pairs the linked
                ' side's ID with the local IDWROECD column, for use with the ID=<?> LinkQuery.
                ' WRPERSON and WPTSD_15 below follow the same pattern with their own id columns.
                .Name = "WROECD"
                .FType = AF_SDT_EXTERIOR
                .LinkObject = "WROECD"
                .LinkAttributes = AF_O_CONTAINER
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWROECD"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "WRPERSON"
                .FType = AF_SDT_EXTERIOR
                .LinkObject = "WRPERSON"
                .LinkAttributes = AF_O_CONTAINER
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "WPTSD_15"
                .FType = AF_SDT_EXTERIOR
                .LinkObject = "WPTSD_15"
                .LinkAttributes = AF_O_CONTAINER
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSD_15"
                End With
            End With
            .Add(xField)
        End With
        ' Set after the fields exist. The query reads every column of the WPTSDL2B_15 table.
        mData.Query = "SELECT * FROM WPTSDL2B_15"

    End Sub
	''' <summary>
	''' Fixed type name, the same text as the table in the query and the class in the ProgId.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "WPTSDL2B_15"
		End Get
	End Property
	''' <summary>
	''' Init and the record-level members below pass straight through to mData without checks, so
	''' they rely on SAFConnect having been set first.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init
	End Function
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Dim xValue As Boolean = mData.AddNew
		ISAFObject_AddNew = xValue
	End Function
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim xValue As Boolean = mData.Update
		ISAFObject_Update = xValue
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
	''' <summary>
	''' When no direction is given, the search runs with afPrev.
	''' </summary>
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = afPrev) As Boolean Implements ISAFObject.Find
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
	''' Routes through the Field property setter, so the object, dotted-path and plain-value cases
	''' there also apply to let_Field calls.
	''' </summary>
	Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		ISAFObject_Field(pIndex) = pValue
	End Sub
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Objects other than strings are assigned as references to the inner field. Strings
			' and value types take the path branch.
			Dim xPos As Integer
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				' InStr returns the 1-based position of the first dot, or 0 when there is none.
				' For "WROECD.ID", xPos is 7, Left gives "WROECD" and Mid from 8 gives "ID".
				xPos = InStr(1, pIndex, ".")
				If xPos > 0 Then
					' Write-through is switched on before the sub-object's field is changed and
					' stays on for mData afterwards.
					mData.let_Attributes(AF_OA_WRITE_THROUGH, True)
					' The part before the first dot must name a field whose value is an
					' ISAFObject, or the CType cast fails. The remainder, which may contain more
					' dots, goes to that object's Field setter.
					With CType((mData.Field(Left(pIndex, xPos - 1))), ISAFObject)
						.Field(Mid(pIndex, xPos + 1)) = Value
					End With
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property
	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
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
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
            ' A failure copies the inner object's error text into mErrorDescription so Attributes
            ' can return it.
            Dim xValue As Boolean = mData.IsValid
            If Not xValue Then
                mErrorDescription = CStr(mData.Attributes(AF_OA_ERRORDESCRIPTION))
                Return False
            End If
            ' Once the first check passes, xValue is True, so the result is True whether or not
            ' mData is at EOF.
            If mData.EOF Then
                Return True
            End If
            Return xValue
		End Get
	End Property
	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		ISAFObject_Attributes(pIndex) = pValue
	End Sub
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				' A new params set is built on every read. Clustered and Primary both point at ID,
				' and one named index lists IDWPTSD_15 as its Field_1.
				Case AF_OA_LINK_PARAMS
					Dim xParams As ISAFParams
					xParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(xParams, "Clustered") = "ID"
					ParamsValue(xParams, "Primary") = "ID"
					ParamsValue(xParams, "I_WPTSDL2B_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
					ISAFObject_Attributes = xParams
				Case AF_OA_ERRORDESCRIPTION
					ISAFObject_Attributes = mErrorDescription
				' IS_CLOSED and IS_NEW always read False here, whatever state the inner object
				' holds.
				Case AF_OA_IS_CLOSED
					ISAFObject_Attributes = False
				Case AF_OA_IS_NEW
					ISAFObject_Attributes = False
				Case Else
					ISAFObject_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Same split as the Field setter: non-string objects use property assignment, while
			' strings and value types go through let_Attributes.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property
	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			' The connection field is replaced on every assignment, but the inner object and its
			' schema are built only on the first one. Later connections never reach mData.
			mSAFConnect = Value
			If mData Is Nothing Then
				' Parent and SAFConnect are set on the new inner object before InitFields, which
				' then fills mData.Fields. A first assignment of Nothing throws here.
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As ISAFObject)
            mParent = Value
		End Set
	End Property
End Class
