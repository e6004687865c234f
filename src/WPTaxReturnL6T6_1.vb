' A COM-visible record object wraps an inner ISAFObject taken from the connection and passes
' nearly every ISAFObject member straight to it. Assigning SAFConnect must come first: on the
' first assignment it creates the inner object, makes this wrapper its parent, builds the field
' list and sets the query over table WPTAXRETURNL6T6_1. Until then every member that reaches mData
' fails, because mData is Nothing. Execute sends "AfterUpdate" to a local handler that
' recalculates reference fields for one ID and hands every other command to the inner object. The
' Field and Attributes setters route object values and plain values differently, and Attributes
' answers a few keys itself.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM clients create this class through its ProgId and see only ISAFObject, since
''' ClassInterfaceType.None generates no class interface of its own.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ProgId("WPTaxReturnL6T6_1_NET.WPTaxReturnL6T6_1"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> Public Class WPTaxReturnL6T6_1
    Implements ISAFObject
    ''' <summary>
    ''' Set only through the SAFConnect property, whose first assignment also creates mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that holds the fields, records, cursor and query; this class keeps no
    ''' record data of its own.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner validation fails and returned by
    ''' Attributes(saErrorDecription).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Does nothing unless the params carry at least one "ID" value. It then uses only the first
    ''' one to build a filter such as "ID=42" and recalculates reference fields for this object
    ''' type. There is no Return, so the result is Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        If SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
            SAFServFunctions.CalculateRefFields(mSAFConnect, SAFType, "ID=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")))
        End If
    End Function

    ''' <summary>
    ''' When no params are passed, a new set is built from the connection's parent and handed back
    ''' through ByRef. A nonzero pID becomes the first "ID" value, so Execute("AfterUpdate", , 7)
    ''' recalculates for ID=7; with pID 0 no ID is set and AfterUpdate does nothing.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this Select Case ignore case, so "afterupdate" also reaches
        ' the local handler.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clears the inner field list and rebuilds it, so the order of the Add calls below is the
    ''' field order. It runs once, from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()

            Dim field As ISAFField
            'ID
            field = .newField
            With field
                .Name = "ID"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.saAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.saInternal) = True
                .IndexType = IndexTypeEnum.Unique
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SYS_FLAGS"
                .FType = 3
                .Attributes(ISAFFieldAttributeEnum.saInternal) = True
            End With
            .Add(field)

            ' Among the display fields only V1, V3 and V4 are flagged for audit; V2 has the same
            ' type but a size of 3 and no audit flag.
            field = .newField
            With field
                .Name = "V1"
                .FType = 10
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saToAudit) = True
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V2"
                .FType = 10
                .Size = 3
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V3"
                .FType = 10
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saToAudit) = True
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V4"
                .FType = 10
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saToAudit) = True
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V5"
                .FType = 5
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V5REF"
                .FType = 5
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V6"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V7"
                .FType = 5
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V7REF"
                .FType = 5
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V8"
                .FType = 5
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "V8REF"
                .FType = 5
                .Attributes(ISAFFieldAttributeEnum.saDisplay) = True
            End With
            .Add(field)
        End With

        ' The query is set after the fields are defined, so a later Init or Requery on mData reads
        ' every column of this table.
        mData.Query = "SELECT * FROM WPTAXRETURNL6T6_1"
    End Sub
    ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPTaxReturnL6T6_1"
        End Get
    End Property

    ''' <summary>
    ''' Init through NextRec pass straight to mData and return its result unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function
    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function
    ''' <summary>
    ''' The offset and optional start are forwarded as given; their meaning is left to mData.
    ''' </summary>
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
    ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFind_First) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults, including rows = -1, are forwarded unchanged to mData.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routes through the Field setter so that dotted names and object values are handled the same
    ''' way here.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also True for strings, so strings are excluded here. Only real
            ' objects take the reference assignment; strings and plain values go through
            ' let_Field.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name sets a field on a child object. The text before the first dot
                ' names a field of mData whose value must be an ISAFObject, and the rest is
                ' assigned on that child. For "A.B", i = 2, so field "A" of mData gets "B" set;
                ' "A.B.C" passes "B.C" on to the child.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Marks mData with saFromIndexProperty before the child is changed. The flag
                    ' is not reset afterward.
                    mData.let_Attributes(ISAFObjectAttributeEnum.saFromIndexProperty, True)
                    Dim i As Integer = InStr(1, pIndex, ".")
                    Dim tmpObj As ISAFObject = mData.Field(Left(pIndex, i - 1))
                    tmpObj.Field(Mid(pIndex, i + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' A failed inner check copies the inner error text into mErrorDescription so that
            ' Attributes can return it. Otherwise the result is True whether or not the cursor is
            ' at EOF.
            Dim res As Boolean = mData.IsValid
            If Not res Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saErrorDecription))
                Return False
            ElseIf mData.EOF Then
                Return True
            Else
                Return res
            End If
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    ''' <summary>
    ''' Routes through the Attributes setter so object values and plain values get the same split.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter answers five keys locally and asks mData for the rest; the setter always writes
    ''' to mData. So writing saModified or saAncestorsAreKept reaches mData, but reading them here
    ''' still gives False.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.saDefaultSort
                    ' A new params set is built on every read, naming ID as both the clustered and
                    ' the primary key.
                    Dim res As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(res, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(res, "Primary") = "ID"
                    Return res
                Case ISAFObjectAttributeEnum.saErrorDecription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saModified
                    Return False
                Case ISAFObjectAttributeEnum.saAncestorsAreKept
                    Return False
                Case ISAFObjectAttributeEnum.saHelpFile
                    Return 3139
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string objects take the reference assignment,
            ' and everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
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

    ''' <summary>
    ''' Only the first assignment creates mData. Later ones replace mSAFConnect but leave mData tied
    ''' to the first connection.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and connection are given to mData before InitFields, which works on
                ' mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The stored parent stays in this wrapper and is not passed to mData, whose parent is this
    ''' object.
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
