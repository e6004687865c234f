' Wraps a record object obtained from the connection and exposes it to COM as an ISAFObject whose
' members mostly pass straight through to that inner object. Assigning SAFConnect must come first:
' the first assignment fetches the inner object, points its Parent back at this wrapper, gives it
' the connection and runs InitFields, which defines the columns, three link fields and the base
' query. Until then mData is Nothing and every forwarding member fails. The wrapper adds its own
' logic only in Execute's default params, dotted field assignment, IsValid's error capture and the
' Attributes getter.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET


''' <summary>
''' The fixed Guid and ProgId are how COM clients find this class; ClassInterfaceType.None exposes
''' only ISAFObject, so the Private members are reached solely through that interface.
''' </summary>
<Guid("CA5771D4-7880-4E3E-A03C-944FB6BB23B6")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("WPTSDL1B_15_NET.WPTSDL1B_15")> _
<ComVisible(True)> _
Public Class WPTSDL1B_15
    Implements ISAFObject

    ''' <summary>
    ''' Connection given by the caller; its Parent also creates the params objects used by Execute
    ''' and by the sdClusteredBy attribute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and does the actual work; it is created once, in the
    ''' SAFConnect setter.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; no other member of this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Error text copied from the inner object when IsValid fails and returned by the
    ''' sdObjectErrorDescription attribute; it starts empty and a later successful IsValid does not
    ''' clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' No command names are handled here, so every call reaches Case Else. When the caller passes
    ''' no params, a new set is built, and because params is ByRef the caller's variable receives
    ''' it.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' An Integer compared with Nothing is compared with 0, so the ID entry is written only
            ' for a non-zero pID: pID 42 stores 42 under ID, while pID 0 leaves the new params
            ' empty.
            If pID <> Nothing Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case Else
                ' The inner object gets 0 rather than pID, so any ID reaches it only inside
                ' params.
                Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Called once, from the SAFConnect setter after mData exists and has its connection. Each
    ''' field is created by newField, configured, and only then added to the collection.
    ''' </summary>
    Private Sub InitFields()
        Dim vFields As ISAFFields
        Dim vField As ISAFField

        With mData
            vFields = .Fields
            ' Clearing first means the list ends up holding exactly the fields added below,
            ' whatever the inner object had before.
            vFields.Clear()

            ' ID is the only key field and the only one with the primary index; being disabled, it
            ' cannot be edited.
            vField = vFields.newField()
            With vField
                .Name = "ID"
                .FType = SAFDataType.sdInteger
                .Attributes(ISAFFieldAttributeEnum.sdIsKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.sdIsDisabled) = True
                .IndexType = IndexTypeEnum.sdPrimaryIndex
            End With
            vFields.Add(vField)

            ' SYS_FLAGS is disabled but, unlike the data columns, not flagged read-only.
            vField = vFields.newField()
            With vField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdLong
                .Attributes(ISAFFieldAttributeEnum.sdIsDisabled) = True
            End With
            vFields.Add(vField)

            ' Every column from here to SORTNO is read-only; string columns set an explicit Size
            ' (20, 500, 50, 30 and 250), while currency, long and integer columns set none.
            vField = vFields.newField()
            With vField
                .Name = "C1300_KOOD"
                .FType = SAFDataType.sdString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1310_NIMI"
                .FType = SAFDataType.sdString
                .Size = 500
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1320_VALIKOOD"
                .FType = SAFDataType.sdString
                .Size = 50
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1330_SUMMA"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1340_AASTA"
                .FType = SAFDataType.sdLong
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1350_KUU"
                .FType = SAFDataType.sdLong
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1360_POHJUS"
                .FType = SAFDataType.sdString
                .Size = 30
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1370_SMVM"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1380_SMVMVAH"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1390_SMVMSUUR"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1400_SMVMSK"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1410_SM"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1420_KP"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1430_TKVM"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1440_TK"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1450_TTK"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                ' The four C1470_ fields differ only in their numeric suffix and are separate
                ' columns.
                .Name = "C1470_610"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1470_620"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1470_630"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1470_640"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "C1480_TM"
                .FType = SAFDataType.sdCurrency
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "POHJUSSELGITUS"
                .FType = SAFDataType.sdString
                .Size = 250
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "SORTNO"
                .FType = SAFDataType.sdInteger
                .Attributes(ISAFFieldAttributeEnum.sdIsReadOnly) = True
            End With
            vFields.Add(vField)

            ' The three ID columns that follow are disabled and invisible; the link fields below
            ' name them in their LinkProperty.
            vField = vFields.newField()
            With vField
                .Name = "IDWRINCOME"
                .FType = SAFDataType.sdInteger
                .Attributes(ISAFFieldAttributeEnum.sdIsDisabled) = True
                .Attributes(ISAFFieldAttributeEnum.sdIsInvisible) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "IDWRPERSON"
                .FType = SAFDataType.sdInteger
                .Attributes(ISAFFieldAttributeEnum.sdIsDisabled) = True
                .Attributes(ISAFFieldAttributeEnum.sdIsInvisible) = True
            End With
            vFields.Add(vField)

            vField = vFields.newField()
            With vField
                .Name = "IDWPTSD_15"
                .FType = SAFDataType.sdInteger
                .Attributes(ISAFFieldAttributeEnum.sdIsDisabled) = True
                .Attributes(ISAFFieldAttributeEnum.sdIsInvisible) = True
                ' A secondary index on IDWPTSD_15: a return holds many annex lines.
                .IndexType = IndexTypeEnum.sdSecondaryIndex
            End With
            vFields.Add(vField)

            ' A link field to a WRINCOME object: the <?> placeholder in LinkQuery is paired with
            ' LinkProperty, which names ID on the linked side and this record's IDWRINCOME column
            ' as its value. The link takes ownership, as do the other two links.
            vField = vFields.newField()
            With vField
                .Name = "WRINCOME"
                .FType = SAFDataType.sdLinkObject
                .LinkObject = "WRINCOME"
                .LinkAttributes = LinkAttributeEnum.sdLATakeOwnership
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRINCOME"
                End With
            End With
            vFields.Add(vField)

            ' Same pattern, pairing the linked WRPERSON's ID with this record's IDWRPERSON column.
            vField = vFields.newField()
            With vField
                .Name = "WRPERSON"
                .FType = SAFDataType.sdLinkObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.sdLATakeOwnership
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            vFields.Add(vField)

            ' Same pattern, pairing the linked WPTSD_15's ID with this record's IDWPTSD_15 column,
            ' the one carrying the secondary index.
            vField = vFields.newField()
            With vField
                .Name = "WPTSD_15"
                .FType = SAFDataType.sdLinkObject
                .LinkObject = "WPTSD_15"
                .LinkAttributes = LinkAttributeEnum.sdLATakeOwnership
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSD_15"
                End With
            End With
            vFields.Add(vField)

            ' Set after all fields exist; it reads every column of the WPTSDL1B_15 table.
            .Query = "SELECT * FROM WPTSDL1B_15"
        End With
    End Sub

    ''' <summary>
    ''' Fixed type name; it equals the table in the base query and the prefix of the index name
    ''' reported under sdClusteredBy.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPTSDL1B_15"
        End Get
    End Property

    ''' <summary>
    ''' Init and the editing and navigation members below return the inner object's result
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' AddNew and Update do not consult the sdObjectAllowInsert and sdObjectAllowEdit attributes,
    ''' which Attributes reports as False; they forward regardless.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim vReturn As Boolean
        vReturn = mData.AddNew()
        Return vReturn
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim vReturn As Boolean
        vReturn = mData.Update()
        Return vReturn
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' With no arguments the inner object receives memberQuery True, deep False and localQuery
    ''' False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' A direction left as Nothing becomes the enum's zero value, and that is what is passed on.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True; all four arguments are passed on
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
         Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
           Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so both assignment paths share the same three-way choice.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
         ISAFObject_Field(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter reads the inner object directly; the setter chooses between object assignment,
    ''' dotted linked-field assignment and plain value assignment.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
           Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are handed over by reference; strings and value types
            ' fall through to the branches below.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.sdUseLinkOrdinal, True)
                ' For "WRPERSON.ID" the first dot is at 9, so Left gives "WRPERSON", the link
                ' field to fetch, and Mid from 10 gives "ID", the field set on the linked object.
                Dim vPos As Integer = InStr(1, pIndex, ".")
                Dim vField As ISAFObject = mData.Field(Left(pIndex, vPos - 1))
                vField.Field(Mid(pIndex, vPos + 1)) = value
            Else
               ' Plain values with undotted names go through let_Field.
               mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Callers can replace the query; doing so overrides the one InitFields set.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
    ''' When the inner object reports invalid, its error text is copied into mErrorDescription
    ''' before returning False, so a later read of sdObjectErrorDescription returns it. When valid,
    ''' the result is True whether or not the inner object is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim vValid As Boolean = mData.IsValid
            If Not vValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.sdObjectErrorDescription))
                Return False
            Else
                If mData.EOF Then
                    Return True
                End If
            End If
            Return vValid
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

    ''' <summary>
    ''' Routes through the Attributes setter, like let_Field does for Field.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter answers four attributes itself and passes every other one on; the setter
    ''' overrides nothing.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new params object is built on each read, describing clustered and primary
                ' indexes on ID plus the index I_WPTSDL1B_15_IDWPTSD_15 whose Field_1 is
                ' IDWPTSD_15, in line with the index types InitFields gives those fields.
                Case ISAFObjectAttributeEnum.sdClusteredBy
                    Dim p As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ServFunctions.SAFServFunctions.ParamsValue(p, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(p, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(p, "I_WPTSDL1B_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
                    Return p
                Case ISAFObjectAttributeEnum.sdObjectErrorDescription
                    Return mErrorDescription
                ' Edit and insert are always reported as not allowed, whatever the inner object
                ' holds for them.
                Case ISAFObjectAttributeEnum.sdObjectAllowEdit
                    Return False
                Case ISAFObjectAttributeEnum.sdObjectAllowInsert
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same object-versus-value split as the Field setter; since nothing is intercepted
            ' here, setting sdObjectAllowEdit reaches the inner object, yet reading it back
            ' through this wrapper still gives False.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
               mData.Attributes(index) = value
            Else
               mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The inner object is created only on the first assignment. A later assignment replaces
    ''' mSAFConnect here but does not pass the new connection to the existing inner object.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object gets this wrapper as Parent before it receives the connection
                ' and its fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs last, since it needs mData created and connected.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
