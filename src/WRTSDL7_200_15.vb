' Defines one COM-visible record type by wrapping a generic ISAFObject implementation in mData and
' forwarding almost every ISAFObject member to it. mData is created only when SAFConnect is first
' assigned; that setter makes this wrapper the inner object's parent and then InitFields lays out
' the columns and the base query. SAFConnect must therefore be set before any other member is
' used, because until then mData and mSAFConnect are Nothing. Execute, Field, IsValid and
' Attributes add their own handling; the rest pass through unchanged.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("WRTSDL7_200_15_NET.WRTSDL7_200_15")>
<ClassInterface(ClassInterfaceType.None)>
Public Class WRTSDL7_200_15 : Implements ISAFObject
    ''' <summary>
    ''' Connection supplied by the host; its Parent is what creates new parameter sets in Execute
    ''' and Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the fields, query and record cursor; it exists only after SAFConnect
    ''' has been set once.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Kept only here and returned by Parent; it is not passed to mData, whose own Parent is this
    ''' wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation message captured by IsValid and returned by Attributes(cntLastError).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Because params is ByRef, a parameter set created here is handed back to the caller.
    ''' </summary>
    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' An Integer condition is true for any non-zero value, so pID = 0 adds no ID entry and
            ' any other value is stored under "ID" with the extra argument "1".
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If

        ' No name is handled locally, so every call falls through to mData.
        Select Case name

        End Select
        Return mData.Execute(name, params)
    End Function


    ''' <summary>
    ''' Runs once per inner object, from the SAFConnect setter, and must finish before the record
    ''' set is opened so that the query and field list agree.
    ''' </summary>
    Private Sub InitFields()
        Dim Field As ISAFField
        With mData.Fields
            ' Clearing first means a repeated call replaces the column list instead of appending
            ' duplicates.
            .Clear()

            ' Auto-increment primary key with a clustered index; Attributes(cntClusteredFields)
            ' reports the same layout.
            Field = .newField()
            With Field
                .Name = "ID"
                .FType = SAFDataType.cntAutoInc
                .Attributes(ISAFFieldAttributeEnum.IsPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.IsObligate) = True
                .IndexType = IndexTypeEnum.cntClustered
            End With
            .Add(Field)

            ' Required but, unlike the data columns below, not marked persistent.
            Field = .newField()
            With Field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.cntInteger
                .Attributes(ISAFFieldAttributeEnum.IsObligate) = True
            End With
            .Add(Field)

            ' The columns from here to C7270 are all persistent, typed as money, integer or
            ' date-time, and carry no required flag.
            Field = .newField()
            With Field
                .Name = "C7211_TAGASTATUDLAEN"
                .FType = SAFDataType.cntMoney
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7212_LAENUSUMMA"
                .FType = SAFDataType.cntMoney
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7213_LAENUKUU"
                .FType = SAFDataType.cntInteger
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7214_LAENUAASTA"
                .FType = SAFDataType.cntInteger
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7215_TAGCFC"
                .FType = SAFDataType.cntMoney
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7216_TAGLAHKUMISMAKS"
                .FType = SAFDataType.cntMoney
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7220_KPV"
                .FType = SAFDataType.cntDateTime
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7230_OSALUSDIV"
                .FType = SAFDataType.cntInteger
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7240_OSALUSOMAKAP"
                .FType = SAFDataType.cntInteger
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7250_SUMMA"
                .FType = SAFDataType.cntMoney
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7260_VRTASUTUDTM"
                .FType = SAFDataType.cntMoney
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "C7270_VRMAKSUSTKASUM"
                .FType = SAFDataType.cntMoney
                .Attributes(ISAFFieldAttributeEnum.IsPersistent) = True
            End With
            .Add(Field)

            ' Of the three foreign keys, only this one gets a B-tree index; its name appears as
            ' I_WRTSDL7_200_15_IDWRTSD_15 in Attributes.
            Field = .newField()
            With Field
                .Name = "IDWRTSD_15"
                .FType = SAFDataType.cntIDRef
                .Attributes(ISAFFieldAttributeEnum.IsObligate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
                .IndexType = IndexTypeEnum.cntBtree
            End With
            .Add(Field)

            ' Required foreign key, like IDWRTSD_15, but with no index.
            Field = .newField()
            With Field
                .Name = "IDWROECD"
                .FType = SAFDataType.cntIDRef
                .Attributes(ISAFFieldAttributeEnum.IsObligate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.cntIDRef
                .Attributes(ISAFFieldAttributeEnum.IsObligate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            End With
            .Add(Field)

            ' Each of the three object fields links to the type named in LinkObject; LinkProperty
            ' pairs that object's ID with the matching ID reference column of this record, and
            ' LinkQuery holds the ID=<?> pattern.
            Field = .newField()
            With Field
                .Name = "WRTSD_15"
                .FType = SAFDataType.cntObjectBLOB
                .LinkObject = "WRTSD_15"
                .LinkAttributes = LinkAttributeEnum.cntLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRTSD_15"
                End With
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "WROECD"
                .FType = SAFDataType.cntObjectBLOB
                .LinkObject = "WROECD"
                .LinkAttributes = LinkAttributeEnum.cntLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWROECD"
                End With
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "GRCOMPANY"
                .FType = SAFDataType.cntObjectBLOB
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.cntLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(Field)
        End With
        
        ' The query is set after the fields so that it is in place before Init is called.
        mData.Query = "SELECT * FROM WRTSDL7_200_15"
    End Sub

    ''' <summary>
    ''' Fixed type name, matching the table in the query and the ProgId.
    ''' </summary>
    ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WRTSDL7_200_15"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record operations that follow forward to mData and return its result; called
    ''' before SAFConnect is set, they fail with a null reference.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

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
    ''' The three flags are passed straight through, so their defaults here decide behaviour for
    ''' callers that omit them.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.cntForward) As Boolean Implements ISAFObject.Find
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
    ''' Routed through the Field setter so that both assignment paths share the same branching.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object values are assigned through the property, while strings and other plain
            ' values go through let_Field, matching COM's separate Set and Let assignments.
            ' Objects never reach the dotted-path branch.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Modification of linked objects is enabled on mData before the linked object is
                ' written to.
                mData.let_Attributes(ISAFObjectAttributeEnum.cntAllowModifyLink, True)
                ' InStr is 1-based, so for "WROECD.NAME" the dot is at 7, Left gives "WROECD" (the
                ' link field) and Mid from 8 gives "NAME". Only the first dot splits the path, so
                ' any further dots stay in the inner field name.
                Dim fName As Integer = InStr(1, pIndex, ".")
                Dim LinkFld As ISAFObject = mData.Field(Left(pIndex, fName - 1))
                LinkFld.Field(Mid(pIndex, fName + 1)) = value
            Else
                ' A plain field name with a non-object value.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
    ''' The result comes from mData; this wrapper only adds error capture.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = mData.IsValid
            ' Only a false result replaces mErrorDescription, so the previous message remains
            ' until the next failure.
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.cntLastError)
            ElseIf mData.EOF Then
                IsValid = True
            End If
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routed through the default Attributes setter so that both paths share the same branching.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    Default Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new parameter set is built on each call, describing ID as both the clustered
                ' and the primary key and IDWRTSD_15 as the first field of the named index, as
                ' InitFields sets them.
                Case ISAFObjectAttributeEnum.cntClusteredFields : Dim p As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(p, "Clustered") = "ID"
                    ParamsValue(p, "Primary") = "ID"
                    ParamsValue(p, "I_WRTSDL7_200_15_IDWRTSD_15", "Field_1") = "IDWRTSD_15"
                    Return p
                ' Comes from the message captured by IsValid, not from mData, so a value assigned
                ' to cntLastError through the setter below is not what this getter returns.
                Case ISAFObjectAttributeEnum.cntLastError : Return mErrorDescription
                ' The type always reports that it has neither a main record nor detail records.
                Case ISAFObjectAttributeEnum.cntHasMainRecord : Return False
                Case ISAFObjectAttributeEnum.cntHasDetailRecords : Return False
                ' Every other attribute is read from mData.
                Case Else : Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: object values are assigned through the
            ' property, while strings and plain values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' The inner object is built only on the first assignment. Later assignments change
            ' mSAFConnect, but mData keeps the connection it was given at creation.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Makes this wrapper, not the generic implementation, the object that mData
                ' reports as its parent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Must follow the connection assignment, since the field layout is built inside
                ' mData.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored locally only; nothing in this class reads it.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
