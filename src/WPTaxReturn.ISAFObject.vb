' Implements the generic ISAFObject contract for WPTaxReturn records by wrapping an implementation
' object, mData, that the connection supplies. Setting SAFConnect creates mData once and builds
' the field list and base query through InitFields. Nearly every other member forwards to mData,
' so SAFConnect must be set before anything else is used. Execute sends a few named operations to
' this class's own methods and passes every other name on to mData. The only local logic is in the
' Field and Attributes accessors: dotted field paths are routed into linked sub-objects, and
' several attributes are answered here without asking mData.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ParserTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.ww10.ww10
Imports System.Runtime.InteropServices

Partial Public Class WPTaxReturn
    Implements ISAFObject


#Region "Execute"

    ''' <summary>
    ''' params is ByRef, so a caller that passes Nothing gets the newly created parameter set back.
    ''' pID never reaches mData directly, because mData.Execute always receives 0. A non-zero pID
    ''' survives only as the "ID" entry written into a freshly created parameter set, so pID is
    ''' ignored whenever the caller supplies params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            ' Creating the parameter set goes through mSAFConnect, so this path needs SAFConnect
            ' to have been set already.
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes these matches case-insensitive, so "makereport" selects
        ' MakeReport. Any name not listed here falls through to mData.Execute with the same
        ' params.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CountTaxReturnExtras"
                Return CountTaxReturnExtras(params)
            Case "CountTaxReturnExtras_09"
                Return CountTaxReturnExtras_09(params)
            Case "CountTaxReturnExtras_11"
                Return CountTaxReturnExtras_11(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case "MakeReport"
                Return MakeReport(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

#End Region

#Region "Fields Init"
    ''' <summary>
    ''' Clears the field collection and rebuilds the whole schema on it. Every block follows one
    ''' pattern: take a blank field from newField, configure it inside With, then Add it. String
    ''' columns are sized 127, except CurrencyMode at 10. Blob and boolean columns are marked
    ''' filterable but not sortable.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim fld As ISAFField

        fields = mData.Fields
        fields.Clear()

        ' ID is the record key: it has a unique index, forbids nulls and is read-only. The three
        ' child links below match their IDWPTAXRETURN against it, and the DefaultSort attribute
        ' names it as both clustered and primary.
        fld = fields.newField
        With fld
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldForbidNulls) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
            .IndexType = IndexTypeEnum.SAFUnique
        End With
        fields.Add(fld)

        ' SYS_FLAGS is read-only but carries no index and no sort or filter attributes.
        fld = fields.newField
        With fld
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "AGENT"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "AGENTDOCUMENT"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "AGENTE_MAIL"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "AGENTID"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "AGENTPHONE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "CHIEF"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        ' DOCDATE is the only data column given an index here. It is non-unique, and it
        ' corresponds to the I_WPTaxReturn_DOCDATE entry reported under DefaultSort.
        fld = fields.newField
        With fld
            .Name = "DOCDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
            .IndexType = IndexTypeEnum.SAFNonunique
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "E_MAIL"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "EMPORDER"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        ' The blob columns (this one and WRPERSONIDS) take the filter attribute only and have no
        ' Size.
        fld = fields.newField
        With fld
            .Name = "EREMPLOYEECATIDS"
            .FType = SAFDataType.SAFBlob
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "EREMPLOYEECTGR"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        ' L1DATA through L8DATA are eight boolean columns with identical settings.
        fld = fields.newField
        With fld
            .Name = "L1DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "L2DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "L3DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "L4DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "L5DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "L6DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "L7DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "L8DATA"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "PHONE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "WORKER"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeSorted) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "WRPERSONIDS"
            .FType = SAFDataType.SAFBlob
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        ' These three Long columns are read-only and hidden. IDSAFUSER is the value the SAFUSER
        ' link reads, and the other two carry non-unique indexes.
        fld = fields.newField
        With fld
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "IDSAFShortCut"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
            .IndexType = IndexTypeEnum.SAFNonunique
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "IDSAFForms"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
            .IndexType = IndexTypeEnum.SAFNonunique
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "CurrencyMode"
            .FType = SAFDataType.SAFString
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCanBeFiltered) = True
        End With
        fields.Add(fld)

        ' SAFUSER is a linked object, not a stored value. LinkProperty pairs the linked object's
        ' ID with this record's IDSAFUSER, in line with the ID=<?> link query. The LinkAttributes
        ' number is passed on as given.
        fld = fields.newField
        With fld
            .Name = "SAFUSER"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(fld)

        ' The three child links point the other way: the child's IDWPTAXRETURN is paired with this
        ' record's ID. These are the same three objects and key field listed by the Links
        ' attribute, and they use a LinkAttributes value different from SAFUSER's.
        fld = fields.newField
        With fld
            .Name = "WPTAXRETURNROW"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WPTAXRETURNROW"
            .LinkAttributes = 8193
            .LinkQuery = "IDWPTAXRETURN=<?>"
            With .LinkProperty
                .Name = "IDWPTAXRETURN"
                .Value = "ID"
            End With
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "WPTAXRETURNEXTRAS2"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WPTAXRETURNEXTRAS2"
            .LinkAttributes = 8193
            .LinkQuery = "IDWPTAXRETURN=<?>"
            With .LinkProperty
                .Name = "IDWPTAXRETURN"
                .Value = "ID"
            End With
        End With
        fields.Add(fld)

        fld = fields.newField
        With fld
            .Name = "WPTAXRETEXTRAS2_09"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WPTAXRETEXTRAS2_09"
            .LinkAttributes = 8193
            .LinkQuery = "IDWPTAXRETURN=<?>"
            With .LinkProperty
                .Name = "IDWPTAXRETURN"
                .Value = "ID"
            End With
        End With
        fields.Add(fld)

        ' The base query is set only after the schema exists, so every load reads the whole
        ' WPTAXRETURN table before any Filter or Order set later.
        mData.Query = "SELECT * FROM WPTAXRETURN"
    End Sub
#End Region

#Region "ISAFObject Interface"

#Region "SAFType"
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' This constant type name is returned as is and never read from mData.
            Return "WPTaxReturn"
        End Get
    End Property
#End Region

#Region "Init"
    ''' <summary>
    ''' Init and most members below are thin pass-throughs. Each returns whatever mData returns, and
    ''' each hits a null mData if SAFConnect has not been set.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
#End Region

#Region "AddNew"
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim ret As Boolean = mData.AddNew
        Return ret
    End Function
#End Region

#Region "Update"
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields works on mData before the write, so any change it makes to the record is
        ' part of what Update saves. Calling it after Update would leave that change unsaved.
        CheckIDFields(mData)
        Dim ret As Boolean = mData.Update()
        Return ret
    End Function
#End Region

#Region "CancelUpdate"
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
#End Region

#Region "Delete"
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
#End Region

#Region "Move"
    ''' <summary>
    ''' off and start are forwarded unchanged; start defaults to Nothing.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
#End Region

#Region "FirstRec"
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
#End Region

#Region "LastRec"
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function
#End Region

#Region "PrevRec"
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
#End Region

#Region "NextRec"
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function
#End Region

#Region "Count"
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
#End Region

#Region "Requery"
    ''' <summary>
    ''' The defaults (member query on, deep and local off) apply when the caller omits them, and
    ''' mData receives the resolved values.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
#End Region

#Region "Find"
    ''' <summary>
    ''' Without a direction argument, the search uses SAFFirstEntry.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFirstEntry) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
#End Region

#Region "ChangeStructure"
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
#End Region

#Region "LinkProperty"
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property
#End Region

#Region "GetRows"
    ''' <summary>
    ''' The defaults, including rows = -1 and bookmarks included, are handed to mData as they are.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

#End Region

#Region "Fields"
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
#End Region

#Region "Field"
    ''' <summary>
    ''' Routes through the property setter, so both entry points share the same string, object and
    ''' dotted-path handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reads always come straight from mData.Field. A dotted index is not split on reads; only the
    ''' setter handles dotted paths.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types too, so they are excluded here and take the let path
            ' along with numbers, dates and booleans. Only genuine objects are assigned through
            ' the Field property, and for them a dotted index is passed through unsplit.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted index such as "SAFUSER.NAME" targets a field on a linked object. InStr
                ' finds the dot at position 8, Left gives "SAFUSER", and Mid gives "NAME". Only
                ' the first dot is split here, so "A.B.C" hands "B.C" to the sub-object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The behaviour attribute is switched on before the sub-object is reached, and
                    ' nothing here switches it back off.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeBehaviour, True)
                    Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The field's value is converted to ISAFObject at run time, so a dotted path
                    ' whose first part is not a linked object field fails at this assignment.
                    Dim soObj As ISAFObject = mData.Field(Left(pIndex, p - 1))
                    soObj.Field(Mid(pIndex, p + 1)) = value
                Else
                    ' Plain values without a dot use mData's let form, which takes the value
                    ' directly.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property
#End Region

#Region "Order"
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
#End Region

#Region "Filter"
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
#End Region

#Region "Query"
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
#End Region

#Region "BOF"
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property
#End Region

#Region "EOF"
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
#End Region

#Region "Bookmark"
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Routes through the property setter, so both entry points share the same reference and value
    ''' split.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The attributes listed here are answered locally; every other index falls through to
            ' mData.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultSort
                    ' Returns a new parameter set on each call, describing the ID key as clustered
                    ' and primary and the DOCDATE index as field 1 of I_WPTaxReturn_DOCDATE.
                    Dim soPar As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(soPar, "Clustered") = "ID"
                    ParamsValue(soPar, "Primary") = "ID"
                    ParamsValue(soPar, "I_WPTaxReturn_DOCDATE", "Field_1") = "DOCDATE"
                    Return soPar

                Case ISAFObjectAttributeEnum.SAFObjectAttributeLinks
                    ' arr(2, 2) spans indices 0 to 2 in both dimensions, giving 3 rows of 3
                    ' columns. Each row holds a child object name, its key field and False, and
                    ' the rows mirror the three child link fields set up in InitFields.
                    Dim arr(2, 2) As Object
                    arr(0, 0) = "WPTaxReturnRow"
                    arr(0, 1) = "IDWPTAXRETURN"
                    arr(0, 2) = False
                    arr(1, 0) = "WPTaxReturnExtras2"
                    arr(1, 1) = "IDWPTAXRETURN"
                    arr(1, 2) = False
                    arr(2, 0) = "WPTaxRetExtras2_09"
                    arr(2, 1) = "IDWPTAXRETURN"
                    arr(2, 2) = False
                    Return arr

                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' mErrorDescription is held by this class, not by mData, so errors mData
                    ' records are not reported through this attribute.
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAutofill
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeRelatedID
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIDType
                    ' The ID type is returned as a fixed number and is not derived from the ID
                    ' field definition.
                    Return 3132
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' The setter intercepts none of the attributes the getter answers locally. Setting
            ' ErrorDescription, for example, goes to mData, while reading it still returns
            ' mErrorDescription. Objects go through Attributes and other values through the let
            ' form, as in the Field setter.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
#End Region

#Region "Tag"
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
#End Region

#Region "SAFConnect"
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal soConnect As SAFTypeLibNET.ISAFConnect)
            ' The connection is stored on every assignment.
            mSAFConnect = soConnect

            ' mData is created only on the first assignment. A later SAFConnect value replaces
            ' mSAFConnect, but mData keeps the connection it was given here.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' mData's Parent and connection are set before InitFields runs, so the schema is
                ' built on a fully attached implementation object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                Call InitFields()
            End If
        End Set
    End Property
#End Region

#Region "Parent"
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            ' mParent is only stored and returned here. It is never passed to mData, whose Parent
            ' is this wrapper itself.
            Return mParent
        End Get
        Set(ByVal parent As SAFTypeLibNET.ISAFObject)
            mParent = parent
        End Set
    End Property
#End Region

#End Region

End Class
