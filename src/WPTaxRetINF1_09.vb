' Presents a tax return record type to COM callers as an ISAFObject. It does this by wrapping a
' generic object implementation obtained from the connection and forwarding nearly every member to
' it. Setting SAFConnect builds that inner object, so that property must be assigned before any
' other member is used. Execute sends "AfterUpdate" to a local method, which recalculates
' reference fields on the linked row objects, and passes every other name to the inner object.
' Attributes answers a few indices itself. Option Compare Text makes the Select Case on names and
' the InStr searches case-insensitive.
Option Compare Text
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' The class is exposed to COM under the given ProgId with no generated class interface, so COM
''' clients reach it through ISAFObject as the default interface.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("WPTaxRetINF1_09_NET.WPTaxRetINF1_09")> _
Public Class WPTaxRetINF1_09
Implements ISAFObject

    ''' <summary>
    ''' Assigned only through the SAFConnect setter, and used here to create parameter collections.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that does the real work. It stays Nothing until SAFConnect is first
    ''' assigned, so members that dereference it fail before then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Held only here and returned by Parent; it is not passed on to the inner object.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned as-is for the saffoErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""
    'Implement IsValid property
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' No validation is done; the property reports True in every state.
            IsValid = True
        End Get
    End Property

    'Implement AfterUpdate function
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        ' The function returns Nothing on every path, so callers get no status from it.
        AfterUpdate = Nothing
        ' With no "ID" item in the parameters there is no parent key to filter rows by, so nothing
        ' is recalculated.
        If SAFServFunctions.ParamsCount(pParams, "ID") < 1 Then Exit Function
        ' The first "ID" value is concatenated into a criterion on the child rows, for example ID
        ' 42 gives "IDWPTaxRetINF1_09=42", matching the link column used by the object field
        ' below.
        SAFServFunctions.CalculateRefFields(mSAFConnect, "WPTaxRetINF1Row_09", "IDWPTaxRetINF1_09=" & SAFServFunctions.ParamsValue(pParams, "ID", "1"))
    End Function

    'Implement Execute function
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A caller that passes no parameters gets a fresh collection. Because params is ByRef,
        ' that collection is what gets forwarded.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is stored as the first "ID" item only when it is non-zero, and only when no
            ' collection was passed in; otherwise it is ignored.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            ' Any other name is forwarded with pID 0, because any ID has already been placed in
            ' params.
            Case Else : Return mData.Execute(name, params, 0)
        End Select
    End Function

    'Initialize object fields
    Private Sub InitFields()
        Dim tmpField As ISAFField
        With mData.Fields
            ' Clearing first keeps the layout from holding duplicate fields. This method runs only
            ' from the SAFConnect setter, the first time the inner object is created.
            .Clear()
            tmpField = .newField
            With tmpField
                ' The autoincrement key, which is also the single-column index. Attributes reports
                ' it as both the clustered and the primary key.
                .Name = "ID"
                .FType = SAFDataType.saftAutoincrement
                .Attributes(ISAFFieldAttributeEnum.saffaPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saffaReserved) = True
                .IndexType = IndexTypeEnum.itSingle
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' A reserved integer column kept alongside the key.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.saffaReserved) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' The data columns follow; each carries the saffaGrusp11 attribute.
                .Name = "C13075_KPTMKOKKU"
                .FType = SAFDataType.saftVariant
                .Attributes(ISAFFieldAttributeEnum.saffaGrusp11) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "MONTHNUM"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.saffaGrusp11) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "YEARNUM"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.saffaGrusp11) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' An object-valued field that holds the child rows. The "<?>" in LinkQuery is
                ' filled through LinkProperty, which pairs the child column IDWPTAXRETINF1_09 with
                ' this record's ID.
                .Name = "WPTAXRETINF1ROW_09"
                .FType = SAFDataType.saftObject
                .LinkObject = "WPTAXRETINF1ROW_09"
                .LinkAttributes = 8195
                .LinkQuery = "IDWPTAXRETINF1_09=<?>"
                With .LinkProperty
                    .Name = "IDWPTAXRETINF1_09" : .Value = "ID"
                End With
            End With
            .Add(tmpField)
        End With
        ' The base query loads every row of the table; Filter, Order and Find then work on that
        ' set through the inner object.
        mData.Query = "SELECT * FROM WPTAXRETINF1_09"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The fixed type name reported for this object.
            SAFType = "WPTaxRetINF1_09"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        ' Initialization is left entirely to the inner object, which already has the field layout
        ' from InitFields.
        Init = mData.Init()
    End Function

    '
    ' AddNew Method
    '
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        ' Record editing and navigation below go straight to the inner object, so their results
        ' and cursor state are its own.
        AddNew = mData.AddNew()
    End Function

    '
    ' Update Method
    '
    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function
    '
    ' CancelUpdate Method
    '
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    '
    ' Delete Method
    '
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    '
    ' Move Method
    '
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' The offset and optional start position are passed through unchanged; start is Nothing
        ' when omitted.
        Move = mData.Move(off, start)
    End Function

    '
    ' FirstRec Method
    '
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    '
    ' LastRec Method
    '
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    '
    ' PrevRec Method
    '
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    '
    ' NextRec Method
    '
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    '
    ' Count ReadOnly Property
    '
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count()
        End Get
    End Property

    '
    ' Requery Method
    '
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The defaults (member query on, not deep, not local) are passed through as given.
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    '
    ' Find Method
    '
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saffdFirst) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    '
    ' ChangeStructure
    '
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    '
    ' LinkProperty ReadOnly Property
    '
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    '
    ' GetRows Method
    '
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default rows value of -1 is forwarded unchanged for the inner object to interpret.
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    '
    ' Fields ReadOnly Property
    '
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes to the Field setter so that let-style assignment takes the same dispatch as a
    ''' property set.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned with property-set semantics;
            ' strings and value types fall through to the dotted-path or let-style branches.
            If IsReference(value) AndAlso (Not TypeOf value Is String) Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Dot notation is switched on in the inner object before the nested lookup.
                mData.let_Attributes(ISAFObjectAttributeEnum.saffoSupportDotNotation, True)
                Dim lPos As Integer
                lPos = InStr(1, pIndex, ".")
                Dim tmpField As ISAFObject
                ' The part before the dot must name a field that holds an ISAFObject, otherwise
                ' this cast throws.
                tmpField = CType(mData.Field(Microsoft.VisualBasic.Left(pIndex, lPos - 1)), ISAFObject)
                tmpField.Field(Mid(pIndex, lPos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    '
    ' Order Property
    '
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    '
    ' Filter Property
    '
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    '
    ' Query Property
    '
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    '
    ' BOF ReadOnly Property
    '
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    '
    ' EOF ReadOnly Property
    '
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    '
    ' Bookmark Property
    '
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Mirrors let_Field, so both assignment styles reach the same setter logic.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
    '
    ' Attributes Property
    '
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The listed indices are answered here without consulting the inner object; every
            ' other index is forwarded.
            If index = ISAFObjectAttributeEnum.saffoAttributeList Then
                Dim tmpParams As ISAFParams
                tmpParams = mSAFConnect.Parent.newISAFParams()
                ' ID is reported as both the clustered and the primary key, matching its index in
                ' InitFields.
                ParamsValue(tmpParams, "Clustered") = "ID"
                ParamsValue(tmpParams, "Primary") = "ID"
                Attributes = tmpParams
            ElseIf index = ISAFObjectAttributeEnum.saffoLinkObjectList Then
                ' A one-row table of linked objects: object name, link column and a False flag,
                ' matching the object field defined in InitFields.
                Dim tmp(0, 2) As Object
                tmp(0, 0) = "WPTaxRetINF1Row_09"
                tmp(0, 1) = "IDWPTAXRETINF1_09"
                tmp(0, 2) = False
                Attributes = tmp
            ElseIf index = ISAFObjectAttributeEnum.saffoErrorDescription Then
                Attributes = mErrorDescription
            ElseIf index = ISAFObjectAttributeEnum.saffoShowFieldNamesInQuery Then
                ' Both attributes here are reported as False regardless of the inner object's
                ' settings.
                Attributes = False
            ElseIf index = ISAFObjectAttributeEnum.saffoDeleteMemberObjects Then
                Attributes = False
            ElseIf index = ISAFObjectAttributeEnum.saffoIDTable Then
                Attributes = CInt(3128)
            Else
                ' Reading an attribute that is answered locally never reaches the inner object,
                ' even if it was set there.
                Attributes = mData.Attributes(index)
            End If
        End Get
        Set(ByVal value As Object)
            ' As in the Field setter, non-string references are assigned with property-set
            ' semantics and everything else with let_Attributes.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    '
    ' Tag Property
    '
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    '
    ' SAFConnect Property
    '
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The connection is replaced on every assignment, but the inner object is built only
            ' once. Later assignments leave it tied to the first connection and keep its fields
            ' intact.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object is pointed back at this wrapper before InitFields defines its
                ' layout.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    '
    ' Parent Property
    '
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Storing the parent does not affect the inner object, whose Parent stays this
            ' wrapper.
            mParent = value
        End Set
    End Property

End Class
