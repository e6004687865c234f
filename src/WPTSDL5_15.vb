' Exposes one record set, with a fixed list of fields, to COM callers as an ISAFObject that
' forwards nearly every call to an inner ISAFObject kept in mData. The inner object is created the
' first time SAFConnect is assigned. That step makes this wrapper its parent, hands it the
' connection, and runs InitFields to define the fields, including a link to the related WPTSD_15
' object, and the base query. Attributes replaces a few values, and Field and Attributes choose
' between reference assignment and let_ calls depending on the value's type. SAFConnect must be
' set before any other member, because the rest dereference mData or mSAFConnect.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only the
''' ISAFObject members, which is why every member can be Private and still be callable through the
''' interface.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("WPTSDL5_15_NET.WPTSDL5_15")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WPTSDL5_15
    Implements ISAFObject

    ''' <summary>
    ''' Stays Nothing until SAFConnect is assigned; Execute and Attributes read its Parent to create
    ''' parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work; created once, on the first SAFConnect assignment, and
    ''' never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent; the inner object's Parent is this wrapper, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid when the inner object reports invalid, so it holds the message from
    ''' the last failed check until another check fails.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Every name reaches the Case Else branch, so the call always goes to the inner object, with
    ''' parameters created here when the caller supplied none.
    ''' </summary>
    Private Overloads Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a parameter object created here is also handed back to the caller.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The Integer is used as a condition, so any nonzero pID sets the "ID" value and 0
            ' leaves the new params empty; a pID passed together with existing params is ignored.
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Dim which As String = name
        ' Under Option Compare Text any Case label added here would match names
        ' case-insensitively.
        Select Case which
            Case Else
                Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Defines the inner object's fields and base query; called only from the SAFConnect setter,
    ''' right after the inner object is created.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields = mData.Fields
        Dim Field As ISAFField
        ' Clearing first means a repeat call rebuilds the list instead of appending duplicate
        ' fields.
        Fields.Clear()
        Field = Fields.newField
        With Field
            .Name = "ID"
            .FType = 4
            ' ID is both the primary key and required, and IndexSAFIndexPrimary gives it the
            ' primary index that Attributes reports under SAFClusterParams.
            .Attributes(SAFFieldAttributePrimaryKey) = True
            .Attributes(SAFFieldAttributeRequired) = True
            .IndexType = SAFIndexPrimary
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' SYS_FLAGS is required but has no index, unlike ID.
            .Name = "SYS_FLAGS"
            .FType = 3
            .Attributes(SAFFieldAttributeRequired) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' This and each following C-prefixed field share one pattern: FType 5 with
            ' SAFTextUnbounded set and no required flag.
            .Name = "C5000_KI"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5010_IKIKUU"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5020_IKIAASTA"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5030_IISMV"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5040_IKASSUMMA"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5050_10PROTS"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5060_IMS"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5070_ITM"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5080_ITASTM"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5090_ITAGTM"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5100_KYKULUKUU"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5110_KYKULUAASTA"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5120_KYISMV"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5130_KYTM"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5140_KYTASTM"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5150_KYTAGTM"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5160_TASTMEJ"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5170_TAGTMEJ"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5180_MAKI"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "C5190_TMEJ"
            .FType = 5
            .Attributes(SAFTextUnbounded) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' Required, with unique values and a unique index, so each WPTSD_15 record can be
            ' referenced by at most one row here; Attributes describes the same index as
            ' I_WPTSDL5_15_IDWPTSD_15.
            .Name = "IDWPTSD_15"
            .FType = 4
            .Attributes(SAFFieldAttributeRequired) = True
            .Attributes(SAFFieldAttributeUniqueValues) = True
            .IndexType = SAFIndexUnique
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' FType 1000 with LinkObject makes this a link to the WPTSD_15 object rather than a
            ' stored column, with the outer link attribute set.
            .Name = "WPTSD_15"
            .FType = 1000
            .LinkObject = "WPTSD_15"
            .LinkAttributes = SAFFieldLinkAttributeOuter
            .LinkQuery = "ID=<?>"
            ' The link property pairs the target's "ID" with this row's "IDWPTSD_15" column,
            ' matching the "ID=<?>" link query just above.
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPTSD_15"
            End With
        End With
        Fields.Add(Field)
        ' Set after the fields so the inner object holds both the structure and its source query
        ' when Init or Requery is later called.
        mData.Query = "SELECT * FROM WPTSDL5_15"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Same name as the ProgId class name and as the table in the base query.
            SAFType = "WPTSDL5_15"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        ' Needs mData, so SAFConnect must already be assigned; otherwise this throws a
        ' NullReferenceException.
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim result As Boolean
        result = mData.AddNew
        AddNew = result
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim result As Boolean
        result = mData.Update
        Update = result
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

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

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get

    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, _
                             Optional ByVal deep As Boolean = False, _
                             Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionFirst) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, _
                             Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns the inner object's collection itself, so changes made through it alter the structure
    ''' InitFields built.
    ''' </summary>
    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so let-style calls get the same reference, dotted-path and
    ''' plain value handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter reads the name as given, so any dotted-path handling on reads is left to the
    ''' inner object; only the setter splits paths itself.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object values other than strings get a reference assignment; strings and value types
            ' fall through to let-style calls, keeping the two kinds of assignment apart.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Navigation is switched on before reading the linked field, which the following
                ' CType needs to return an ISAFObject.
                mData.let_Attributes(SAFObjectAttributes.SAFFieldIsNavigation, True)
                ' For "WPTSD_15.ID", p = 9, Left(…, 8) gives "WPTSD_15" and Mid(…, 10) gives "ID";
                ' with more dots, the rest after the first one goes to the linked object
                ' unchanged.
                Dim p As Integer = InStr(1, pIndex, ".")
                Dim o As ISAFObject = CType(mData.Field(Left(pIndex, p - 1)), ISAFObject)
                o.Field(Mid(pIndex, p + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' The result is always the inner object's IsValid; the extra work here only records the error
    ''' text for later retrieval.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = mData.IsValid
            If Not IsValid Then
                ' Copied into mErrorDescription because the SAFErrorDescription case in Attributes
                ' answers from that field, not from the inner object.
                mErrorDescription = mData.Attributes(SAFObjectAttributes.SAFErrorDescription)
                Exit Property
            End If
            If mData.EOF = True Then
                Exit Property
            End If
            Return IsValid
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Sends let-style attribute calls through the Attributes setter so they use the same
    ''' reference-or-value dispatch.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers four attributes itself and forwards the rest; the setter always forwards,
    ''' so writing a value that is handled here does not change what is read back.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get

            Select Case index
                ' A new parameter object is built on each read, naming ID as clustered and primary
                ' and describing the unique index on IDWPTSD_15 that InitFields declared.
                Case SAFObjectAttributes.SAFClusterParams
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_WPTSDL5_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
                    Attributes = params
                ' Returns the text saved by the last failed IsValid, not the inner object's
                ' current error text.
                Case SAFObjectAttributes.SAFErrorDescription
                    Attributes = mErrorDescription
                ' Both updatable and persistent are reported False whatever the inner object would
                ' say.
                Case SAFObjectAttributes.SAFIsUpdatable
                    Attributes = False
                Case SAFObjectAttributes.SAFIsPersistent
                    Attributes = False
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as in the Field setter: non-string objects are assigned by reference,
            ' everything else goes through let_Attributes.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this is the required first step; the first assignment creates and configures the
    ''' inner object.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal vNewValue As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = vNewValue
            ' Later assignments only replace mSAFConnect, so the inner object keeps the connection
            ' it was given on creation.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The parent link is set before the connection and fields, so the inner object
                ' already knows this wrapper while InitFields runs.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain storage; assigning it has no effect on the inner object.
    ''' </summary>
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal vNewValue As SAFTypeLibNET.ISAFObject)
            mParent = vNewValue
        End Set
    End Property

End Class
