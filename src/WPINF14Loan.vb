''' <summary>
''' Defines a loan table as a record-set object by wrapping a generic SAF object implementation
''' taken from the connection, and forwards most ISAFObject members to it. Assigning SAFConnect must
''' come first: the first assignment creates the inner object, points its Parent back at this
''' wrapper, and runs InitFields to declare the columns and the SELECT query. Until then, the
''' forwarding members would dereference a null mData. Only Execute, the Field setter, IsValid and
''' Attributes add their own logic: they build default params, route dotted field paths into linked
''' objects, keep validation error text, and answer index and status queries locally.
''' </summary>
<System.Runtime.InteropServices.ProgId("WPINF14Loan_NET.WPINF14Loan")> Public Class WPINF14Loan
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection given through SAFConnect; besides feeding the inner object, its Parent is the
    ''' factory for the params built in Execute and in Attributes(Indexes).
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner implementation that does the real record work; it is created once, on the first
    ''' SAFConnect assignment, and is never replaced afterwards.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; the inner object's Parent is this wrapper,
    ''' not this value.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Filled by IsValid when validation fails and returned by Attributes(Errors); it is not
    ''' cleared when a later validation passes, so old text can remain.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so params created here are handed back to the caller; the inner call always
    ''' receives 0 as its own ID argument, whatever pID is.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is an Integer, so Nothing means 0 here: Execute("X", , 5) stores 5 under
            ' "ID"/"1" in the new params, while an ID of 0 is never written.
            If pID <> Nothing Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The only branch is Case Else, so every command name, known or not, goes to the inner
        ' object with the (possibly newly built) params.
        Select Case name
            Case Else
                Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    Private Sub InitFields()
        Dim mFields As SAFTypeLibNET.ISAFFields
        Dim newField As SAFTypeLibNET.ISAFField

        mFields = mData.Fields
        ' Clearing first lets the list be rebuilt without duplicate entries if InitFields runs on
        ' fields that already exist.
        mFields.Clear()

        ' ID is the auto-numbered key, used as both the clustered and the primary index, matching
        ' what Attributes(Indexes) reports.
        newField = mFields.newField
        With newField
            .name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AutoNumber) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ClustersIndex) = True
            .indexType = SAFTypeLibNET.IndexTypeEnum.WidxPrimary
        End With
        mFields.Add(newField)

        ' SYS_FLAGS is a Long marked as bit fields and is also part of the clustered index.
        newField = mFields.newField
        With newField
            .name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ClustersIndex) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFBitFields) = True
        End With
        mFields.Add(newField)

        ' Each of the three 127-character string columns has both AnonymousCreate and
        ' AnonymousUpdate; the money columns and SORTNO below have only AnonymousUpdate.
        newField = mFields.newField
        With newField
            .name = "C22300_LAENU_SAAJA_REGKOOD"
            .FType = SAFTypeLibNET.SAFDataType.SAFString
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousCreate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousUpdate) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .name = "C22310_LAENU_SAAJA_NIMI"
            .FType = SAFTypeLibNET.SAFDataType.SAFString
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousCreate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousUpdate) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .name = "C22320_LAENU_LIIK"
            .FType = SAFTypeLibNET.SAFDataType.SAFString
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousCreate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousUpdate) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .name = "C22330_LAENU_SUMMA"
            .FType = SAFTypeLibNET.SAFDataType.SAFMoney
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousUpdate) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .name = "C22340_TAGASTATUD_SUMMA"
            .FType = SAFTypeLibNET.SAFDataType.SAFMoney
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousUpdate) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .name = "C22350_INTRESS"
            .FType = SAFTypeLibNET.SAFDataType.SAFMoney
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousUpdate) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .name = "SORTNO"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.AnonymousUpdate) = True
        End With
        mFields.Add(newField)

        ' IDWPINF14 carries the key of the parent record and has a secondary index;
        ' Attributes(Indexes) lists it as I_WPINF14Loan_IDWPINF14.
        newField = mFields.newField
        With newField
            .name = "IDWPINF14"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ClustersIndex) = True
            .indexType = SAFTypeLibNET.IndexTypeEnum.WidxSecondary
        End With
        mFields.Add(newField)

        ' Object-typed field with no stored column of its own: it links to WPINF14 one-to-many
        ' through the query ID=<?>, where LinkProperty names ID as the linked key and IDWPINF14 as
        ' the field supplying its value.
        newField = mFields.newField
        With newField
            .name = "WPINF14"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "WPINF14"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.srOneTOm
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWPINF14"
            End With
        End With
        mFields.Add(newField)

        ' The query is set after all fields are added, so the inner object has the full column
        ' list when it later runs it.
        mData.Query = "SELECT * FROM WPINF14LOAN"
    End Sub

    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "WPINF14Loan"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    ''' <summary>
    ''' AddNew through NextRec return the inner object's Boolean unchanged; no position or state is
    ''' tracked in this wrapper.
    ''' </summary>
    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Defaults pass through as given: member query on, deep and local off, unless the caller
    ''' overrides them.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' When omitted, direction is Nothing, which is the enum's 0 value, and that is what the inner
    ''' Find receives.
    ''' </summary>
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1 and is forwarded unchanged, together with the start, field list and
    ''' bookmark flag.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter so that reference, dotted-path and plain values get the same
    ''' handling as a direct assignment.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            Dim fieldSeparator As Integer
            ' Object references other than strings are assigned as references; strings and other
            ' values take the let_Field path further down.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' AnonymousUpdate is switched on for the inner object before a linked field is
                ' written, and it stays on afterwards.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.AnonymousUpdate, True)
                fieldSeparator = InStr(1, pIndex, ".")
                Dim o As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, fieldSeparator - 1))
                o.Field(Mid(pIndex, fieldSeparator + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' The result always matches the inner IsValid, since the EOF branch is reached only when it is
    ''' already True; on failure the inner Errors text is copied so Attributes(Errors) can return
    ''' it.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim result As Boolean
            result = mData.IsValid
            If Not result Then
                mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.Errors))
                Return False
            ElseIf mData.EOF Then
                Return True
            End If
            Return result
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' Indexes is rebuilt from new params on each read; clustered and primary point to ID,
            ' and the named secondary index has Field_1 set to IDWPINF14, as InitFields declares.
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.Indexes
                    Dim params As SAFParamsTypeLib.ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_WPINF14Loan_IDWPINF14", "Field_1") = "IDWPINF14"
                    Return params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.Errors
                    Return mErrorDescription
                ' IsDeleted and IsNew always read False from this wrapper, whatever state the
                ' inner object holds; all unlisted attributes are forwarded.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.IsDeleted
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.IsNew
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string references are assigned directly, and all
            ' other values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get

        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            ' Later assignments only replace the stored connection; the inner object keeps the
            ' connection it was given when it was created.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on the inner object before InitFields, so the
                ' fields are built on an object that is already wired to this wrapper and its
                ' connection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

End Class
