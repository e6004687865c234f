' A COM-visible business object for the WPTSDL6_200_15 table that passes nearly every ISAFObject
' call through to a generic data object, mData, obtained from the connection. Assigning SAFConnect
' creates mData, makes this wrapper its parent, and builds the field schema and base query, so it
' must happen before any other member is used. The Field and Attributes setters pass object
' references one way and strings or plain values another. Dotted field names write into linked
' child objects. The Attributes getter supplies this table's key and index description and
' overrides a few flags.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None), ComVisible(True), _
ProgId("WPTSDL6_200_15_NET.WPTSDL6_200_15"), _
ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPTSDL6_200_15
    Implements ISAFObject
#Region "Implementation of ISAFObject"
    ''' <summary>
    ''' Type name reported through SAFType.
    ''' </summary>
    Const mSAFType As String = "WPTSDL6_200_15"
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Stays Nothing until SAFConnect is first assigned, so every forwarding member throws a null
    ''' reference before then.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when validation fails and handed out through
    ''' Attributes(saAttrErrorDescription). It starts empty and is never cleared.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Rebuilds the schema from an empty list, so a repeated call does not duplicate fields. Each
    ''' field is created by newField, configured, then added, and the order of the Add calls is the
    ''' field order. The base query is set last, after the fields exist.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField
        With mData.Fields
            .Clear()
            field = .newField
            With field
                ' Primary key: read-only and indexed. Attributes reports it as both the clustered
                ' and primary key.
                .Name = "ID"
                .FType = SAFDataType.ft_long
                .Attributes(ISAFFieldAttributeEnum.saAttrIsKey) = True
                .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
                .IndexType = IndexTypeEnum.saIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.ft_integer
                .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "C6230_MSUMMA"
                .FType = SAFDataType.ft_money
                .Attributes(ISAFFieldAttributeEnum.saAttrTableFieldVistible) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "C6240_VALIKOOD"
                .FType = SAFDataType.ft_string
                ' Optional currency code of up to 127 characters.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saAttrAdvNullable) = True
                .Attributes(ISAFFieldAttributeEnum.saAttrTableFieldVistible) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SORTNO"
                .FType = SAFDataType.ft_long
                .Attributes(ISAFFieldAttributeEnum.saAttrTableFieldVistible) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' Hidden foreign key to WPTSDL6_15, given a compound index. Attributes describes
                ' that index as I_WPTSDL6_200_15_IDWPTSDL6_15, with this column as Field_1.
                .Name = "IDWPTSDL6_15"
                .FType = SAFDataType.ft_long
                .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.saAttrHidden) = True
                .IndexType = IndexTypeEnum.saCompoundIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.ft_long
                .Attributes(ISAFFieldAttributeEnum.saAttrReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.saAttrHidden) = True
            End With
            .Add(field)

            ' Object-valued field for the parent WPTSDL6_15 record. Its link property pairs the
            ' linked object's ID with this row's IDWPTSDL6_15 column, and the query leaves a
            ' placeholder for that value.
            field = .newField
            With field
                .Name = "WPTSDL6_15"
                .FType = SAFDataType.ft_object
                .LinkObject = "WPTSDL6_15"
                .LinkAttributes = LinkAttributeEnum.saLinkDirect Or LinkAttributeEnum.saLinkFilter
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSDL6_15"
                End With
            End With
            .Add(field)

            ' Same linking pattern as WPTSDL6_15, resolving the company through the hidden
            ' IDGRCOMPANY column.
            field = .newField
            With field
                .Name = "GRCOMPANY"
                .FType = SAFDataType.ft_object
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.saLinkDirect Or LinkAttributeEnum.saLinkFilter
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(field)
        End With

        mData.Query = "SELECT * FROM WPTSDL6_200_15"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return mSAFType
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        ' The result comes straight from the generic object; nothing is pre-filled here.
        Dim result = mData.AddNew()
        Return result
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim result = mData.Update()
        Return result
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' The offset and optional start bookmark are passed through unchanged.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Default flag values are passed through as given; this wrapper adds no requery logic of its
    ''' own.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFind) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter so that the object, dotted-path and plain-value routes below
    ''' also apply to let_Field callers.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also True for strings, so strings are excluded here to send them down
            ' the value route. Only real object references are assigned through the reference
            ' setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name is split at its first dot. For "GRCOMPANY.NAME" the dot is at
                ' position 10: Left(…, 9) gives "GRCOMPANY" and Mid(…, 11) gives "NAME". Anything
                ' after the first dot goes to the child unsplit. This record is flagged modified
                ' first, because the write itself lands on the child object.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.saAttrModified, True)
                    Dim n As Integer = InStr(1, pIndex, ".")
                    Dim objProperty As ISAFObject = mData.Field(Left(pIndex, n - 1))
                    objProperty.Field(Mid(pIndex, n + 1)) = Value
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
    ''' Returns the generic object's validity. On failure it also copies the error text into
    ''' mErrorDescription, so it can be read later through Attributes.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim result = mData.IsValid
            If Not result Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saAttrErrorDescription))
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return result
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

    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The link parameters are built fresh from the parent connection's factory on every read. They
    ''' describe ID as the clustered and primary key, plus the IDWPTSDL6_15 index. AfterDelete and
    ''' AfterUpdate always report False. The error description comes from the local field, and any
    ''' other attribute is delegated.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim result As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.saAttrLinkParams
                    result = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(result, New String() {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(result, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(result, New String() {"I_WPTSDL6_200_15_IDWPTSDL6_15", "Field_1"}) = "IDWPTSDL6_15"
                Case ISAFObjectAttributeEnum.saAttrErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saAttrAfterDelete
                    Return False
                Case ISAFObjectAttributeEnum.saAttrAfterUpdate
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
            ' Reached only for saAttrLinkParams; every other branch has already returned.
            Return result
        End Get
        Set(ByVal Value As Object)
            ' Same dispatch as the Field setter: non-string references go to the reference setter,
            ' everything else to let_Attributes.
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
    ''' params is ByRef, so a parameter set created here is handed back to the caller. When none is
    ''' passed, a nonzero pID is stored under the path ID/1; pID = 0 leaves the new set empty.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, _
        Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        ' With only Case Else, every command name is forwarded unchanged to the generic object.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Only the first assignment creates mData and builds the schema. Later assignments just
    ''' replace mSAFConnect, while mData keeps the connection it was first given.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and connection are set on mData before InitFields runs, because
                ' InitFields calls into mData.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Kept on this wrapper only and not forwarded, since mData's parent is this object.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
#End Region
End Class
