' Exposes tax return row records to COM clients as an ISAFObject whose members almost all forward
' to an inner ISAFObject (mData) supplied by the connection. The class adds its own field schema
' and query, a fixed help map, error capture on validation, and assignment through dotted field
' names. Assigning SAFConnect must come first: the first assignment creates mData, makes this
' object its parent and runs InitFields. Until then every forwarding member dereferences Nothing.
' Option Compare Text makes the file's default string comparisons case-insensitive, but the dot
' search in the Field setter asks for binary comparison explicitly.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only ISAFObject,
''' and every implementing member is Private, so callers reach them only through that interface.
''' </summary>
<ProgId("WPTaxReturnRow_NET.WPTaxReturnRow")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
Public Class WPTaxReturnRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through SAFConnect; besides creating mData, it supplies the fresh
    ''' ISAFParams built by the help map attribute and by Execute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the actual record work; Nothing until the first SAFConnect assignment
    ''' and never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent; nothing else in the class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only by IsValid when the inner object reports invalid, and returned by
    ''' Attributes(SAFObjectErrorDescription) in place of the inner object's own value.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name, independent of the inner object.
            Return "WPTaxReturnRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim val As Boolean
        val = mData.AddNew
        Return val
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim val As Boolean
        val = mData.Update
        Return val
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Navigation, counting and querying members from here on pass their arguments unchanged to
    ''' mData and return its result.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routes through the Field setter so that both entry points share the object, scalar and
    ''' dotted-name handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Item(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' String is a reference type in .NET, so it is excluded here and written with
            ' let_Field like other scalar values; other objects go through the property
            ' assignment.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name targets a field of a linked object, e.g. "WRPERSON.X": the dot is
                ' at 9, Left gives "WRPERSON" and Mid from 10 gives "X". Only the first dot
                ' splits; the rest, with any further dots, is passed to the linked object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Sets SAFObjectInFullText on the inner object before writing through the
                    ' link; nothing here resets it afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectInFullText, True)
                    Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim WSAFObject As ISAFObject
                    ' The part before the dot must name a field holding an ISAFObject, such as the
                    ' SAFExternal link fields built in InitFields; otherwise the conversion fails
                    ' or the next line dereferences Nothing.
                    WSAFObject = mData.Field(Left(pIndex, p - 1))
                    WSAFObject.Field(Mid(pIndex, p + 1)) = value
                Else
                    ' Plain names and scalar values go through let_Field.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property


    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property


    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property


    ''' <summary>
    ''' InitFields sets a default query, so assigning here replaces it for the inner object.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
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
    ''' When the inner object is invalid, its error description is copied so that Attributes can
    ''' return it later. CStr turns a Nothing value into an empty string. A later successful check
    ''' leaves the previous description in place.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim val As Boolean
            val = mData.IsValid
            If Not val Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectErrorDescription))
                Return False
            Else
                ' Both branches return True here, because val is already True, so the result
                ' always equals the inner IsValid.
                If mData.EOF Then
                    Return True
                Else
                    Return val
                End If
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' Four attributes are answered locally and any other index is forwarded to mData; the setter
    ''' always forwards, so writing SAFObjectErrorDescription does not change what the getter
    ''' returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds new params on every read, declaring ID as the clustered and primary index
                ' and one single-field index on each of IDWRPERSON, IDWPTAXRETURN and IDWPTSM.
                ' These are exactly the fields given IndexTypeForeignKey in InitFields, so a
                ' schema change there should be mirrored here.
                Case ISAFObjectAttributeEnum.SAFObjectHelpMap
                    Dim wParams As ISAFParams
                    wParams = mSAFConnect.Parent.NewISAFParams
                    ParamsValue(wParams, "Clustered") = "ID"
                    ParamsValue(wParams, "Primary") = "ID"
                    ParamsValue(wParams, "I_WPTaxReturnRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    ParamsValue(wParams, "I_WPTaxReturnRow_IDWPTAXRETURN", "Field_1") = "IDWPTAXRETURN"
                    ParamsValue(wParams, "I_WPTaxReturnRow_IDWPTSM", "Field_1") = "IDWPTSM"
                    Return wParams
                Case ISAFObjectAttributeEnum.SAFObjectErrorDescription
                    Return mErrorDescription
                ' Logging and the activities object are reported as False whatever the inner
                ' object holds.
                Case ISAFObjectAttributeEnum.SAFObjectLog
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectActivitiesObject
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string objects by property assignment, scalars
            ' and strings through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' params is ByRef, so when the caller passes none, the params created here are also returned
    ''' through the caller's variable. A nonzero pID counts as True and is stored under "ID","1";
    ''' Execute("X", Nothing, 42) sends params with ID/1 = 42, while pID 0 sends empty params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.NewISAFParams
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If
        ' With only Case Else, every name reaches mData.Execute unchanged.
        Select Case name

            Case Else
        End Select
        Return mData.Execute(name, params)
    End Function
    ''' <summary>
    ''' Rebuilds the inner schema from scratch: Clear drops any existing fields, then each field is
    ''' created with NewField, configured and added, and the default query is set last. Called only
    ''' from the SAFConnect setter, right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim WSAFFields As ISAFFields
        Dim WSAFField As ISAFField
        WSAFFields = mData.Fields
        WSAFFields.Clear()

        ' Auto-incrementing primary key; its name must match "ID" in the help map's Clustered and
        ' Primary entries.
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAutoIncrementing) = True
            .IndexType = IndexTypeEnum.IndexTypePrimary
        End With
        WSAFFields.Add(WSAFField)

        ' Auto-incrementing byte with no searchable flag, unlike the data columns that follow.
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFByte
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAutoIncrementing) = True
        End With
        WSAFFields.Add(WSAFField)

        ' Data columns from here to UNIONTAX are all searchable; all are Double except L1V3
        ' (String) and L2V11 (Byte).
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V10"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V3"
            .FType = SAFDataType.SAFString
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V3_1"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)


        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V3_2"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)
       
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V4"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V5"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V6"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V7"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V8"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L1V9"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L2V10"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        ' One of only two Byte columns in the schema, the other being SYS_FLAGS.
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L2V11"
            .FType = SAFDataType.SAFByte
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L2V13"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L2V14"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L2V7"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)


        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L2V8"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "L2V9"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "UNIONTAX"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSearchable) = True
        End With
        WSAFFields.Add(WSAFField)

        ' Five Long ID fields follow, each marked as a key component and auto-incrementing. Only
        ' IDWRPERSON, IDWPTAXRETURN and IDWPTSM get a foreign key index type, and only those three
        ' appear in the help map.
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "IDWRPERSON"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAutoIncrementing) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsKeyComponent) = True
            .IndexType = IndexTypeEnum.IndexTypeForeignKey
        End With
        WSAFFields.Add(WSAFField)

        ' No IndexType is set here, so this field has no entry in the help map.
        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "IDWRINCOME"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAutoIncrementing) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsKeyComponent) = True
            'il campo IDWRINCOME è stato introdotto per consentire la creazione e la cancellaziobnbe dei dati se viene eliminata la riga del quadro C da cui dipende 
            'il record
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "IDWROECD"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAutoIncrementing) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsKeyComponent) = True
            'il campo IDWROECD è stato introdotto per consentire la creazione e la cancellaziobnbe dei dati se viene eliminata la riga del quadro C da cui dipende 
            'il record
        End With
        WSAFFields.Add(WSAFField)


        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "IDWPTAXRETURN"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAutoIncrementing) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsKeyComponent) = True
            .IndexType = IndexTypeEnum.IndexTypeForeignKey
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "IDWPTSM"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAutoIncrementing) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsKeyComponent) = True
            .IndexType = IndexTypeEnum.IndexTypeForeignKey
        End With
        WSAFFields.Add(WSAFField)

        'qui ci sono i link
        WSAFField = WSAFFields.NewField
        ' Each of the five SAFExternal fields has a name equal to its LinkObject, the link query
        ' "ID=<?>" and a LinkProperty pairing ID with one of the Long ID fields above. Renaming
        ' either side breaks the pairing. These are the fields the dotted-name setter reaches,
        ' e.g. "WRPERSON.X".
        With WSAFField
            .Name = "WRPERSON"
            .FType = SAFDataType.SAFExternal
            .LinkObject = "WRPERSON"
            ' Every link field uses the same attribute combination, LinkIntoFieldsMap with
            ' LinkLoadImmediate.
            .LinkAttributes = LinkAttributeEnum.LinkIntoFieldsMap Or LinkAttributeEnum.LinkLoadImmediate

            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "WRINCOME"
            .FType = SAFDataType.SAFExternal
            .LinkObject = "WRINCOME"
            .LinkAttributes = LinkAttributeEnum.LinkIntoFieldsMap Or LinkAttributeEnum.LinkLoadImmediate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRINCOME"
            End With
        End With
        WSAFFields.Add(WSAFField)


        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "WROECD"
            .FType = SAFDataType.SAFExternal
            .LinkObject = "WROECD"
            .LinkAttributes = LinkAttributeEnum.LinkIntoFieldsMap Or LinkAttributeEnum.LinkLoadImmediate

            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWROECD"
            End With
        End With
        WSAFFields.Add(WSAFField)


        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "WPTAXRETURN"
            .FType = SAFDataType.SAFExternal
            .LinkObject = "WPTAXRETURN"
            .LinkAttributes = LinkAttributeEnum.LinkIntoFieldsMap Or LinkAttributeEnum.LinkLoadImmediate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPTAXRETURN"
            End With
        End With
        WSAFFields.Add(WSAFField)

        WSAFField = WSAFFields.NewField
        With WSAFField
            .Name = "WPTSM"
            .FType = SAFDataType.SAFExternal
            .LinkObject = "WPTSM"
            .LinkAttributes = LinkAttributeEnum.LinkIntoFieldsMap Or LinkAttributeEnum.LinkLoadImmediate

            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPTSM"
            End With
        End With
        WSAFFields.Add(WSAFField)

        ' Default query for the inner object, set after the field list; the Query setter overrides
        ' it.
        mData.Query = "SELECT * FROM WPTAXRETURNROW"
    End Sub


    ''' <summary>
    ''' Tag is stored on the inner object, not in a field of this class.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection is stored on every assignment, but mData is built only once. A later
    ''' assignment changes the connection used for NewISAFParams while mData keeps the first one. A
    ''' first assignment of Nothing fails at GetISAFObjectImpl.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value

            If mData Is Nothing Then

                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on mData before InitFields runs, so the inner
                ' object already knows its wrapper and connection when its fields are rebuilt.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stored only; unlike SAFConnect, setting it does not reach mData, whose Parent stays this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
