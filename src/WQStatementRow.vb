' Wraps an inner ISAFObject record set as a COM-visible statement-row object, defines that set's
' field schema and query, and forwards most interface calls to it unchanged. The inner object
' exists only after SAFConnect is first assigned, so that setter must run before any other member.
' Init orders the rows by SortNo, and AddNew relies on that order to number new rows. Some
' attributes are answered locally: the index description, the child member list, the last error
' text, first/last moves and fixed flags. Dotted field names are written through to a linked
' object.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

'Server Buro classes
<ProgId("WQStatementRow_NET.WQStatementRow"), _
 ClassInterface(ClassInterfaceType.None), _
 ComDefaultInterface(GetType(ISAFObject)), _
 ComVisible(True)> _
Public Class WQStatementRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect property, which also creates the inner object
    ''' from it. Attributes and Execute use its Parent to create parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner record set that holds the rows, cursor and edit state. It stays Nothing until
    ''' SAFConnect is first set and is never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property; the inner object's own parent is this wrapper, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only when IsValid finds the inner object invalid, and returned through the
    ''' ERRORDESCRIPTION attribute. A later successful check does not clear it, so it keeps the last
    ''' failure text.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' The order is set before the inner Init so the set is sorted by SortNo from the start. Only
    ''' the inner Init result is returned; the LastRec and FirstRec results are ignored, and the
    ''' cursor ends on the first row.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        mData.Order = "SortNo"
        ISAFObject_Init = mData.Init()

        mData.LastRec()
        mData.FirstRec()
    End Function

    ''' <summary>
    ''' Computes the next SortNo before adding. With the Init order still in force, the last row has
    ''' the largest SortNo, so a last value of 7 gives the new row 8. If the read value is Nothing,
    ''' CInt gives 0 and the new row gets 1. A changed Order breaks this numbering.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim lSortNo As Integer

        With mData
            .LastRec()
            lSortNo = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew()
            ' Written after AddNew so the value lands on the newly added row, not on the last
            ' existing one.
            .Field("SortNo") = lSortNo
        End With
    End Function

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams

            Select Case index
                ' Describes the indexes. ID is both the clustered and the primary key, and the
                ' three named indexes each cover one of the indexed foreign-key fields declared in
                ' InitFields.
                Case ISAFObjectAttributeEnum.SAFOBJECT_PARAMSORDER
                    lParams = mSAFConnect.Parent.newISAFParams
                    With lParams
                        ParamsValue(lParams, "Clustered") = "ID"
                        ParamsValue(lParams, "Primary") = "ID"
                        ParamsValue(lParams, "I_WQStatementRow_IDWQSTATEMENT", "Field_1") = "IDWQSTATEMENT"
                        ParamsValue(lParams, "I_WQStatementRow_IDBRPERIOD", "Field_1") = "IDBRPERIOD"
                        ParamsValue(lParams, "I_WQStatementRow_IDWQLIST", "Field_1") = "IDWQLIST"
                    End With
                    ISAFObject_Attributes = lParams
                Case ISAFObjectAttributeEnum.SAFOBJECT_INNERMEMBERS
                    ' The bounds are upper indices, so this is a 3 by 3 array. Each row holds a
                    ' child member type, the child field that points back to this row's ID, and a
                    ' False flag. The three rows match the three child link fields in InitFields.
                    Dim lMembers(2, 2) As Object
                    lMembers(0, 0) = "WQStatmCondition"
                    lMembers(0, 1) = "IDWQSTATEMENTROW"
                    lMembers(0, 2) = False
                    lMembers(1, 0) = "WPStatementRow"
                    lMembers(1, 1) = "IDWQSTATEMENTROW"
                    lMembers(1, 2) = False
                    lMembers(2, 0) = "WPStatmAmount"
                    lMembers(2, 1) = "IDWQSTATEMENTROW"
                    lMembers(2, 2) = False
                    ISAFObject_Attributes = lMembers
                ' Empty string until IsValid has seen a failure.
                Case ISAFObjectAttributeEnum.SAFOBJECT_ERRORDESCRIPTION
                    ISAFObject_Attributes = mErrorDescription
                ' The inner object and the requested enum value are passed as "OB" and
                ' "Direction", the two entries MoveRow receives here.
                Case ISAFObjectAttributeEnum.SAFOBJECT_FIRST, ISAFObjectAttributeEnum.SAFOBJECT_LAST
                    Dim lMoveParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    With lMoveParams
                        ParamsValue(lMoveParams, "OB") = mData
                        ParamsValue(lMoveParams, "Direction") = index
                        ISAFObject_Attributes = MoveRow(lMoveParams)
                    End With

                ' These three answers are fixed here and never consult the inner object.
                Case ISAFObjectAttributeEnum.SAFOBJECT_FIELDATTRIBUTES
                        ISAFObject_Attributes = True

                Case ISAFObjectAttributeEnum.SAFOBJECT_ALLOWCOMMIT
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.SAFOBJECT_LOCKED
                    ISAFObject_Attributes = False

                ' Every other attribute comes straight from the inner object.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)

            End Select
        End Get


        Set(ByVal value As Object)

            ' Non-string reference values are assigned through the inner Attributes property.
            ' Strings and value types go through let_Attributes. Because this condition already
            ' requires IsReference, the nested test is True whenever it is reached.
            If IsReference(value) And Not TypeOf value Is String Then
                If IsReference(value) Then
                    mData.Attributes(index) = value
                Else
                    mData.let_Attributes(index, value)
                End If
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Hands the parameter set to the shared MoveRecord routine and returns its result. The set is
    ''' passed ByRef, and Execute also routes "MoveRow" here.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As ISAFParams) As Object
        MoveRow = SAFServFunctions.MoveRecord(pParams)
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        ' A missing parameter set is replaced by a new one. Since params is ByRef, a caller that
        ' passed a variable holding Nothing receives the new set.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The Integer is tested as a Boolean, so any nonzero pID, negative ones included, is
            ' stored under "ID" with key "1". Zero adds nothing. pID reaches the inner object only
            ' through this entry.
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Option Compare Text makes this match case-insensitive, so "moverow" also selects
        ' MoveRow. Every other name goes to the inner object's Execute.
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function


    ''' <summary>
    ''' Clears and rebuilds the inner object's schema; fields are added in the order shown. It runs
    ''' once, from the SAFConnect setter, before any Init.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField

        With mData.Fields
            .Clear()

            ' Auto-increment key with the primary index. The child links below join on this field,
            ' and PARAMSORDER names it as clustered and primary.
            lField = .newField
            With lField
                .Name = "ID"
                .FType = SAFDataType.SAFTYPE_LONG
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_AUTO_INCREMENT) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_PRIMARY_KEY) = True
                .IndexType = IndexTypeEnum.SAFINDEX_PRIMARY
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFTYPE_INTEGER
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_PRIMARY_KEY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "BOOKINGTYPE"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 2
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_IN_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "FORMULA"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_IN_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "PERIODTYPE"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "QUANTFIELD"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_IN_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "REPORTDATA"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_IN_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "REPORTVAR"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_IN_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFTYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_IN_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_PRIMARY_KEY) = True
            End With
            .Add(lField)

            ' The column Init sorts by and AddNew increments.
            lField = .newField
            With lField
                .Name = "SORTNO"
                .FType = SAFDataType.SAFTYPE_LONG
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_POPULATION_NOTIFY) = True
            End With
            .Add(lField)

            ' This and the next two Long fields carry the indexes named in PARAMSORDER. Each is
            ' also the local value of one of the parent lookups further down.
            lField = .newField
            With lField
                .Name = "IDWQSTATEMENT"
                .FType = SAFDataType.SAFTYPE_LONG
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_PRIMARY_KEY) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_INDEXED) = True
                .IndexType = IndexTypeEnum.SAFINDEX_INDEX
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDBRPERIOD"
                .FType = SAFDataType.SAFTYPE_LONG
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_PRIMARY_KEY) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_INDEXED) = True
                .IndexType = IndexTypeEnum.SAFINDEX_INDEX
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWQLIST"
                .FType = SAFDataType.SAFTYPE_LONG
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_PRIMARY_KEY) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELD_INDEXED) = True
                .IndexType = IndexTypeEnum.SAFINDEX_INDEX
            End With
            .Add(lField)

            ' Parent lookup: the linked WQSTATEMENT row is the one whose ID equals this row's
            ' IDWQSTATEMENT. LinkProperty Name is the field in the linked object, and Value is the
            ' local field supplying it.
            lField = .newField
            With lField
                .Name = "WQSTATEMENT"
                .FType = SAFDataType.SAFTYPE_OBJECT
                .LinkObject = "WQSTATEMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLINK_FULL_MANUALSEARCH Or LinkAttributeEnum.SAFLINK_FULLSTRUCTURE
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWQSTATEMENT"
                End With
            End With
            .Add(lField)

            ' Child link in the opposite direction: WQSTATMCONDITION rows whose IDWQSTATEMENTROW
            ' equals this row's ID. Only this child also carries SAFLINK_DEPENDENT; WPSTATEMENTROW
            ' and WPSTATMAMOUNT use NORMAL and LINK only.
            lField = .newField
            With lField
                .Name = "WQSTATMCONDITION"
                .FType = SAFDataType.SAFTYPE_OBJECT
                .LinkObject = "WQSTATMCONDITION"
                .LinkAttributes = LinkAttributeEnum.SAFLINK_NORMAL Or LinkAttributeEnum.SAFLINK_LINK Or LinkAttributeEnum.SAFLINK_DEPENDENT
                .LinkQuery = "IDWQSTATEMENTROW=<?>"
                With .LinkProperty
                    .Name = "IDWQSTATEMENTROW"
                    .Value = "ID"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "WPSTATEMENTROW"
                .FType = SAFDataType.SAFTYPE_OBJECT
                .LinkObject = "WPSTATEMENTROW"
                .LinkAttributes = LinkAttributeEnum.SAFLINK_NORMAL Or LinkAttributeEnum.SAFLINK_LINK
                .LinkQuery = "IDWQSTATEMENTROW=<?>"
                With .LinkProperty
                    .Name = "IDWQSTATEMENTROW"
                    .Value = "ID"
                End With
            End With
            .Add(lField)

            ' BRPERIOD and WQLIST below follow the same parent-lookup pattern as WQSTATEMENT,
            ' keyed by IDBRPERIOD and IDWQLIST.
            lField = .newField
            With lField
                .Name = "BRPERIOD"
                .FType = SAFDataType.SAFTYPE_OBJECT
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.SAFLINK_FULL_MANUALSEARCH Or LinkAttributeEnum.SAFLINK_FULLSTRUCTURE
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRPERIOD"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "WQLIST"
                .FType = SAFDataType.SAFTYPE_OBJECT
                .LinkObject = "WQLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLINK_FULL_MANUALSEARCH Or LinkAttributeEnum.SAFLINK_FULLSTRUCTURE
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWQLIST"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "WPSTATMAMOUNT"
                .FType = SAFDataType.SAFTYPE_OBJECT
                .LinkObject = "WPSTATMAMOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLINK_NORMAL Or LinkAttributeEnum.SAFLINK_LINK
                .LinkQuery = "IDWQSTATEMENTROW=<?>"
                With .LinkProperty
                    .Name = "IDWQSTATEMENTROW"
                    .Value = "ID"
                End With
            End With
            .Add(lField)

        End With

        ' Set after the schema is built, so the query applies to the fields just defined.
        mData.Query = "SELECT * FROM WQSTATEMENTROW"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name, independent of the inner object.
            ISAFObject_SAFType = "WQStatementRow"
        End Get
    End Property

    ''' <summary>
    ''' From here through GetRows, each member forwards its arguments and result unchanged to the
    ''' inner object, so cursor position, pending edits and validity all live there.
    ''' </summary>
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
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFDIRECTION_FORWARD) As Boolean Implements ISAFObject.Find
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
    ''' Routes through the Field setter below so dotted names and object values get the same
    ''' handling as direct assignments.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get

        Set(ByVal value As Object)
            ' Non-string reference values are assigned directly to the inner field. Other values
            ' go either to a linked object or through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name is split at its first dot. The prefix names an object field, and
                ' the rest is written on that linked object. For "WQSTATEMENT.DESCRIPTION" the dot
                ' is at 12, Left takes 11 characters ("WQSTATEMENT"), and Mid from 13 gives
                ' "DESCRIPTION".
                If InStr(1, pIndex, ".") > 0 Then
                    ' JOINUPDATE is switched on before writing into the linked object.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFOBJECT_JOINUPDATE, True)
                    Dim ln As Integer = InStr(1, pIndex, ".")
                    ' CType raises InvalidCastException if the prefix field does not hold an
                    ' ISAFObject. If the field holds Nothing, the member access fails.
                    CType(mData.Field(Left(pIndex, ln - 1)), ISAFObject).Field(Mid(pIndex, ln + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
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

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get

        Set(ByVal pValue As String)
            mData.Query = pValue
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
            ' On failure the inner error text is copied so the ERRORDESCRIPTION attribute can
            ' report it. When the inner object is valid, both branches below return True, whether
            ' or not it is at EOF.
            Dim lValid As Boolean = mData.IsValid
            If Not lValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFOBJECT_ERRORDESCRIPTION))
                ISAFObject_IsValid = False
            Else
                If mData.EOF Then
                    ISAFObject_IsValid = True
                Else
                    ISAFObject_IsValid = lValid
                End If
            End If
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
    ''' Routes through the Attributes setter so the reference and value split there also applies
    ''' here.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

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
            ' Every assignment replaces the stored connection. Only the first assignment creates
            ' the inner object, gives it this wrapper as parent and the connection, and builds its
            ' fields. Later assignments do not pass the new connection on to the inner object.
            mSAFConnect = pValue
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get

        Set(ByVal pValue As ISAFObject)
            ' Only stored and returned. It is not passed to the inner object.
            mParent = pValue
        End Set
    End Property
End Class
