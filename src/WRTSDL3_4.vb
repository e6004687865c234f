' Wraps an inner ISAFObject that the connection supplies, giving it a fixed field layout and a
' base query for WRTSDL3_4 and passing nearly every ISAFObject call straight to it. The SAFConnect
' setter must run first: on its first use it creates the inner object, makes this wrapper its
' parent and builds the fields, and every other member reads mData. The Field setter sends dotted
' names on to a linked child object. The Attributes getter answers four attributes itself and
' forwards the rest. Option Compare Text makes the string tests here ignore case, including Select
' Case on names and InStr on field names.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.ServFunctions.SAFConstants
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<System.Runtime.InteropServices.ProgId("WRTSDL3_4_NET.WRTSDL3_4")> Public Class WRTSDL3_4
    Implements ISAFObject
    ''' <summary>
    ''' Set only through the SAFConnect property; Execute and the where-clause attribute use its
    ''' Parent to create new parameter sets.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work; it stays Nothing until SAFConnect is first set, so any
    ''' earlier call fails on a null reference.
    ''' </summary>
    Dim mData As ISAFObject
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Filled only when IsValid finds the inner object invalid, and never cleared afterwards, so it
    ''' keeps the text of the last failure.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' Because params is ByRef, a parameter set created here is handed back to the caller as well
    ''' as passed on.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' The Integer is converted to Boolean, so any nonzero ID is stored and the default 0
            ' is skipped.
            If pID Then
                ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        Select Case name
            ' Case Else is the only branch, so every name goes to the inner object; named cases
            ' would have to sit above it.
            Case Else
                ISAFObject_Execute = mData.execute(name, params)
        End Select
    End Function

    'Structure and Init functions of object
    Private Sub InitFields()
        Dim fields As ISAFFields, f As ISAFField
        fields = mData.Fields
        ' Setting field structure
        fields.Clear()

        ' ID is the primary key with the primary index, matching the "ID" key that the
        ' where-clause attribute reports.
        f = fields.newField()
        With f
            .Name = "ID"
            .FType = SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(SafColExp) = True
            .IndexType = SAFPrimaryIndex
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "SYS_FLAGS"
            .FType = SafLong
            .Attributes(SafColExp) = True
        End With
        fields.Add(f)

        ' A required text field limited to 127 characters; TYPE below uses the same settings.
        f = fields.newField()
        With f
            .Name = "C30XX_KOOD"
            .FType = SAFText
            .Size= 127
            .Attributes(SafRequired) = True
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X10_VARA"
            .FType = SAFCurrency
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X30_TMM"
            .FType = SAFCurrency
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X50_MVTULUV"
            .FType = SAFCurrency
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X71_AASTA"
            .FType = SafLong
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X72_DIV"
            .FType = SAFCurrency
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X73_SHMMDIV"
            .FType = SAFCurrency
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X90_KREDASEELMAASTAAVANS"
            .FType = SAFCurrency
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "C3X91_KREDASSEEAASTAAVANS"
            .FType = SAFCurrency
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)
        f = fields.newField()
        With f
            .Name = "TYPE"
            .FType = SAFText
            .Size= 127
            .Attributes(SafRequired) = True
            .Attributes(SafDisExp) = True
        End With
        fields.Add(f)

        ' Integer foreign key that holds the ID of the linked WRTSD_15 record; the WRTSD_15 object
        ' field reads its value.
        f = fields.newField()
        With f
            .Name = "IDWRTSD_15"
            .FType = SAFInteger
            .Attributes(SafColExp) = True
            .Attributes(ISAFFieldAttributeEnum.SafForeignKey) = True
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "IDGRCOMPANY"
            .FType = SAFInteger
            .Attributes(SafColExp) = True
            .Attributes(ISAFFieldAttributeEnum.SafForeignKey) = True
        End With
        fields.Add(f)

        ' Object-typed field that loads the linked record: LinkQuery tests ID, and LinkProperty
        ' pairs ID on the linked object with this object's IDWRTSD_15 value. The GRCOMPANY field
        ' below does the same through IDGRCOMPANY.
        f = fields.newField()
        With f
            .Name = "WRTSD_15"
            .FType = SAFObject
            .LinkObject = "WRTSD_15"
            .LinkAttributes = SAFClusteredLink
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRTSD_15"
            End With
        End With
        fields.Add(f)

        f = fields.newField()
        With f
            .Name = "GRCOMPANY"
            .FType = SAFObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFClusteredLink
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        fields.Add(f)

        ' Setting of query
        mData.Query = "SELECT * FROM WRTSDL3_4"

    End Sub
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WRTSDL3_4"
        End Get
    End Property
    ''' <summary>
    ''' Init through Find, and the read-only properties that follow, pass their arguments straight
    ''' to the inner object and return its result unchanged.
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
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As  Object = Nothing) As Boolean Implements ISAFObject.Move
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
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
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
    ''' <summary>
    ''' The defaults, including rows = -1, are passed on as they are, so their meaning is whatever
    ''' the inner object gives them.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Goes through the Field setter so that the dotted-name handling applies to both ways of
    ''' assigning.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal pValue As Object)
            ' Strings are reference types in .NET, so they have to be excluded here. Only real
            ' objects are assigned by reference, while strings and plain values take the let path.
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Field(pIndex) = pValue
            Else
                ' A dot means the value belongs to a field of a linked child. For "WRTSD_15.X" the
                ' dot is at position 9, so the child field is Left(pIndex, 8) = "WRTSD_15" and the
                ' child receives "X". Only the first dot is split here, and any later dots stay in
                ' the name passed to the child.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Turned on before the child is read and never turned off, so it stays set on
                    ' the inner object afterwards.
                    mData.let_Attributes(SAFIncludeChildValues, True)
                    Dim P As Integer
                    Dim O As ISAFObject
                    P = InStr(1, pIndex, ".")
                    ' The named field must hold an object, as WRTSD_15 and GRCOMPANY do; any other
                    ' value fails the conversion to ISAFObject.
                    O = mData.Field(Left(pIndex, P - 1))
                    O.Field(Mid(pIndex, P + 1)) = pValue
                Else
                    mData.let_Field(pIndex, pValue)
                End If
            End If
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal pValue As String)
            mData.Query = pValue
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal pValue As String)
            mData.Order = pValue
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal pValue As String)
            mData.Filter = pValue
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
    ''' <summary>
    ''' Returns the inner object's validity. On failure it first copies the inner error text, so a
    ''' later read of the SafErrorDescr attribute still returns it; the EOF branch also returns
    ''' True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim res As Boolean
            res = mData.IsValid
            If Not res Then
                mErrorDescription = mData.Attributes(SafErrorDescr)
                Return False
            ElseIf mData.EOF Then
                Return True
            End If
            Return res
        End Get
    End Property
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal pValue As Object)
            mData.Bookmark = pValue
        End Set
    End Property
    ''' <summary>
    ''' Goes through the Attributes setter so both assignment styles take the same object-or-value
    ''' path.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' SafErrorDescr, SafReadOnly and SafResultCache are answered here and never read from
            ' the inner object, so setting them through the setter below does not change what this
            ' getter returns.
            Select Case index
                ' Builds a new parameter set on each read, naming ID as both the clustered and the
                ' primary key.
                Case SAFWhereClause
                    Dim whereParams As ISAFParams
                    whereParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(whereParams, New String() {"Clustered"}) = "ID"
                    ParamsValue(whereParams, New String() {"Primary"}) = "ID"
                    ISAFObject_Attributes = whereParams
                Case SafErrorDescr
                    ISAFObject_Attributes = mErrorDescription
                Case SafReadOnly
                    ISAFObject_Attributes = False
                Case SafResultCache
                    ISAFObject_Attributes = False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal pValue As Object)
            ' Same object-or-value split as the Field setter, with strings sent down the let path.
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Attributes(index) = pValue
            Else
                mData.let_Attributes(index, pValue)
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal pValue As Object)
            mData.Tag = pValue
        End Set
    End Property
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal pValue As ISAFConnect)
            mSAFConnect = pValue
            ' Only the first assignment creates and sets up the inner object. A later assignment
            ' replaces only mSAFConnect and leaves mData bound to the connection it was given
            ' first.
            If mData Is Nothing Then
                mData = mSAFConnect.getISAFObjectImpl()
                ' The inner object gets this wrapper as its parent, not mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Has to run after mData is set, because InitFields writes the field list and
                ' query into it.
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Kept only on the wrapper and not passed on, since the inner object's Parent is always this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal pValue As ISAFObject)
            mParent = pValue
        End Set
    End Property

End Class
