''' <summary>
''' Exposes a record type to COM by wrapping an inner ISAFObject, held in mData, and forwarding
''' almost every ISAFObject member to it. Assigning SAFConnect is the required first call: the first
''' assignment asks the connection for the inner object, makes this wrapper its parent and runs
''' InitFields to define the columns, links and base query. Until then mData is Nothing, so any
''' forwarded member fails with a null reference. The class answers a few attributes itself
''' (indexes, outgoing links, error text) and stores the inner error text when IsValid fails. The
''' Field setter splits dotted names so that a write can reach a field of a linked object.
''' </summary>
<System.Runtime.InteropServices.ComDefaultInterfaceAttribute(GetType(SAFTypeLibNET.ISAFObject)), _
System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None), _
System.Runtime.InteropServices.ComVisibleAttribute(True), System.Runtime.InteropServices.ProgId("WPTSDL3_15_NET.WPTSDL3_15")> _
Public Class WPTSDL3_15
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect setter. It supplies the inner object and every new
    ''' ISAFParams built in Execute and in Attributes(SAFObjectIndexes).
    ''' </summary>
    Dim mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work. It is created once, on the first SAFConnect
    ''' assignment, and stays the same for the life of this wrapper.
    ''' </summary>
    Dim mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. It is never passed on, because the inner
    ''' object's Parent is always this wrapper.
    ''' </summary>
    Dim mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Text of the last failed IsValid check, returned by Attributes(SAFErrorDescription). It
    ''' starts empty, and a later successful IsValid leaves the earlier text in place.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' Because params is ByRef, a caller that passes Nothing gets back the params object created
    ''' here. The id is carried inside params, so the inner Execute always receives 0 as its own
    ''' pID.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal Name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is used only when no params were supplied. For example, Execute("X", Nothing,
            ' 42) builds new params with ID set to 42 and then calls mData.Execute("X", params,
            ' 0). Execute("X", p, 42) drops the 42 and passes p unchanged.
            If pID <> 0 Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case Name
            Case Else
                ' The Select has only a Case Else, so every command name goes to the inner object.
                ' Commands specific to this type would be added as Case branches above it.
                Return mData.Execute(Name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Builds the inner object's schema from scratch. Clear runs first, so a repeated call replaces
    ''' the field list instead of appending duplicates. Each field is created with newField,
    ''' configured inside a With block, and then added. The Query is set last, after the whole field
    ''' list exists.
    ''' </summary>
    Private Sub InitFields()

        Dim pField As SAFTypeLibNET.ISAFField

        With mData.Fields
            .Clear()

            ' ID is the autoincrement primary key and is hidden from display. The child links
            ' below and the index list in Attributes(SAFObjectIndexes) all refer to this field by
            ' the name "ID".
            pField = .newField
            With pField
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFAutoincrement
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldInvisible) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldDIOnly) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(pField)

            ' SYS_FLAGS is an integer marked DIOnly, like ID. Unlike the amount fields that
            ' follow, it is not required.
            pField = .newField
            With pField
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldDIOnly) = True
            End With
            .Add(pField)

            ' From here to C3965 every field is required, and all of them are currency amounts
            ' except C3020_RIIKKOOD. A new amount field follows the same three settings.
            pField = .newField
            With pField
                .Name = "C3000_VKASUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3010_MV"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            ' C3020_RIIKKOOD is the only text column among the data fields. Its Size of 2 limits
            ' it to two characters.
            pField = .newField
            With pField
                .Name = "C3020_RIIKKOOD"
                .FType = SAFTypeLibNET.SAFDataType.SAFString
                .Size = 2
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3200_VKOKKU"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3210_MKOKKU"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3220_VALGJAAK"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3230_VABAV"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3240_MALGJAAK"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3250_VABAM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3260_MVKASUMV"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3270_MKASUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3272_KASUMMADAL"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3273_KASUMTAVA"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3280_TM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3290_MATMM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3300_TMEJ"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3310_VJAAK"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3320_MJAAK"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3333_TOODUDVARA"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3350_TM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3405_YVKOKKU"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3505_YMKOKKU"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3605_YVMKOKKU"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3810_ANTUDLAEN"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3815_AYTULU"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3820_TMKE"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3900_KASUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3910_MVKASUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3920_KAHJUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3930_AVANSTMKASUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3940_AVANSTM"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "C3965_EELMAASTATMVAHENDUS"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
            End With
            .Add(pField)

            ' connectivity link to WPTSD_15
            pField = .newField
            ' IDWPTSD_15 holds the ID of the master WPTSD_15 record. It is DIOnly and NoInsert,
            ' and its secondary index matches the I_WPTSDL3_15_IDWPTSD_15 entry reported by
            ' Attributes(SAFObjectIndexes).
            With pField
                .Name = "IDWPTSD_15"
                .FType = SAFTypeLibNET.SAFDataType.SAFAutoincrement
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldDIOnly) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldNoInsert) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(pField)

            ' Master-detail link to WPTSD_15. Its LinkProperty pairs the linked object's ID with
            ' this object's IDWPTSD_15 field, which fills the placeholder in "ID=<?>". The
            ' direction is the reverse of the two child links below.
            pField = .newField
            With pField
                .Name = "WPTSD_15"
                .FType = SAFTypeLibNET.SAFDataType.SAFObject
                .LinkObject = "WPTSD_15"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkMasterDetail
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSD_15"
                End With
            End With
            .Add(pField)

            ' WPTSDL3_2_15 records are found by their IDWPTSDL3_15 field, matched against this
            ' object's ID. This link must stay in step with row 0 of the SAFObjectLinksOut matrix
            ' in Attributes.
            pField = .newField
            With pField
                .Name = "WPTSDL3_2_15"
                .FType = SAFTypeLibNET.SAFDataType.SAFObject
                .LinkObject = "WPTSDL3_2_15"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkMasterDisassociate
                .LinkQuery = "IDWPTSDL3_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSDL3_15"
                    .Value = "ID"
                End With
            End With
            .Add(pField)

            ' Same pattern as WPTSDL3_2_15, for WPTSDL3_3_15. It corresponds to row 1 of the
            ' SAFObjectLinksOut matrix.
            pField = .newField
            With pField
                .Name = "WPTSDL3_3_15"
                .FType = SAFTypeLibNET.SAFDataType.SAFObject
                .LinkObject = "WPTSDL3_3_15"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkMasterDisassociate
                .LinkQuery = "IDWPTSDL3_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSDL3_15"
                    .Value = "ID"
                End With
            End With
            .Add(pField)

        End With
        ' Base query over the whole table, whose name matches SAFType. Assigning the Query
        ' property later replaces this text, while Filter and Order are kept separately on the
        ' inner object.
        mData.Query = "SELECT * FROM WPTSDL3_15"

    End Sub

    ''' <summary>
    ''' Fixed type name. It is the same string used as the table name in the base query and as the
    ''' class part of the ProgId.
    ''' </summary>
    ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "WPTSDL3_15"
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the inner object. SAFConnect must already be set, or mData is Nothing and the
    ''' call throws.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' Assigning to the function name returns the inner result, just as Return does in the
    ''' neighbouring members.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Offset and optional start position are passed through unchanged. The inner object decides
    ''' how far it moves and what happens at the ends.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    ''' <summary>
    ''' FirstRec, LastRec, PrevRec and NextRec each return the inner object's result directly. No
    ''' extra state is kept here.
    ''' </summary>
    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The three flags are passed as received, so the defaults seen by the inner object are
    ''' memberQuery True, deep False and localQuery False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindNoDirection) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' All defaults pass through unchanged, including rows = -1 and includeBookmarks = True. The
    ''' shape of the returned object is decided by the inner object.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The value-style setter goes through the Field property, so both ways of writing a field
    ''' share the same reference, value and dotted-name dispatch.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub


    ''' <summary>
    ''' Reads go straight to the inner object, without the dotted-name handling the setter does.
    ''' </summary>
    Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also true for strings, so strings are excluded here and treated as
            ' plain values. Any other object reference is assigned through the inner object's
            ' property setter.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Before the nested write, this sets the combined SAFClustered and SAFPrimary
                ' attribute to True on the inner object.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFClustered Or SAFTypeLibNET.ISAFObjectAttributeEnum.SAFPrimary, True)
                Dim i As Integer = InStr(1, pIndex, ".")
                ' The part before the dot must name an object-typed field such as WPTSD_15. If it
                ' does not, the conversion to ISAFObject or the next line's member access fails at
                ' run time.
                Dim pObj As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, i - 1))
                pObj.Field(Mid(pIndex, i + 1)) = value
            Else
                ' This is the path for simple values and undotted names. An object value with a
                ' dotted name never reaches here, because the first branch catches it whole.
                mData.let_Field(pIndex, value)
            End If

        End Set
    End Property


    Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            ' Order is stored only on the inner object. This wrapper keeps no copy.
            mData.Order = value
        End Set
    End Property

    Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            ' Replacing the query discards the "SELECT * FROM WPTSDL3_15" text that InitFields
            ' set.
            mData.Query = value
        End Set
    End Property

    ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Only a failed check differs from a plain forward: it copies the inner SAFErrorDescription
    ''' into mErrorDescription before returning False. After a successful check the result is True,
    ''' whether or not the cursor is at EOF.
    ''' </summary>
    ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim IsValid As Boolean = mData.IsValid()
            If IsValid = False Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            Else
                Return IsValid
            End If
        End Get
    End Property

    Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ' A bookmark read here can be assigned back through the setter to return to the same
            ' position in the inner object.
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark() = value
        End Set
    End Property


    ''' <summary>
    ''' Routes through the Attributes setter, so the reference and value split there also applies to
    ''' this entry point.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub


    ''' <summary>
    ''' Five attribute indexes are answered here rather than by the inner object. Every other index
    ''' is read from mData.
    ''' </summary>
    Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectIndexes
                    ' A fresh params object is built on every read. It names ID as both the
                    ' clustered and the primary index, and describes index I_WPTSDL3_15_IDWPTSD_15
                    ' with IDWPTSD_15 as its Field_1.
                    Dim pParams As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ServFunctions.SAFServFunctions.ParamsValue(pParams, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(pParams, "I_WPTSDL3_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
                    Return pParams
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectLinksOut
                    ' VB array bounds are inclusive, so (1, 2) makes two rows of three columns.
                    ' Each row holds one outgoing link: the linked type, its field that stores
                    ' this object's ID, and False. The rows mirror the two child links in
                    ' InitFields.
                    Dim pMatrix(1, 2) As Object
                    pMatrix(0, 0) = "WPTSDL3_2_15"
                    pMatrix(0, 1) = "IDWPTSDL3_15"
                    pMatrix(0, 2) = False
                    pMatrix(1, 0) = "WPTSDL3_3_15"
                    pMatrix(1, 1) = "IDWPTSDL3_15"
                    pMatrix(1, 2) = False
                    Return pMatrix
                ' This returns the text stored by IsValid, not the inner object's own error
                ' attribute.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' SAFUpdateObjects and SAFAllFieldAttributes are always reported as False,
                ' whatever the inner object holds.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFUpdateObjects
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAllFieldAttributes
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' Every write goes to the inner object, including writes to the indexes the getter
            ' answers locally. For example, setting SAFErrorDescription changes mData, but reading
            ' it back still returns mErrorDescription.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If

        End Set
    End Property

    Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ' Tag lives on the inner object, so both accessors read and write the same stored
            ' value.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment builds mData. Later assignments replace mSAFConnect but do
            ' not update mData.SAFConnect, so the inner object keeps the first connection.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on the inner object before InitFields runs,
                ' because InitFields works through mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            ' This affects only what the Parent getter returns. The inner object's parent stays
            ' this wrapper.
            mParent = value
        End Set
    End Property
End Class
