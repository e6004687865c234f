' A COM-visible ISAFObject wrapper whose data lives in an inner object obtained from the
' connection, to which nearly every member forwards. Setting SAFConnect must come first: it
' creates that inner object, makes this wrapper its parent and runs InitFields, which defines the
' fields (ID, flags, month, year, currency values, and a link to WPTaxRetINF11Row detail records)
' and the base query. Execute handles "AfterUpdate" locally, recalculating reference fields for
' this record and its detail rows. Attributes reports its own clustered/primary key, detail link
' and a fixed not-deletable, not-updatable state, and forwards every other attribute.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("WPTaxRetINF11_NET.WPTaxRetINF11")>
Public Class WPTaxRetINF11
    Implements ISAFObject
    ''' <summary>
    ''' Connection supplied through SAFConnect; used to create parameter sets, to obtain the inner
    ''' object and for the reference-field recalculation in AfterUpdate.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object holding the records; Nothing until SAFConnect is first set, so any forwarding
    ''' member called before that fails.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Outer parent, only stored and returned by Parent; the inner object's own parent is this
    ''' wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned as the SAFErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' Reports valid whatever state the inner object is in.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Runs only when the parameters hold at least one ID and uses just the first one. With ID 42
    ''' it recalculates reference fields for this type filtered by "ID=42", then for the detail type
    ''' filtered by "IDWPTaxRetINF11=42". Always returns Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        AfterUpdate = Nothing
        If SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
            SAFServFunctions.CalculateRefFields(mSAFConnect, Me.SAFType, "ID=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")))
            SAFServFunctions.CalculateRefFields(mSAFConnect, "WPTaxRetINF11Row", "IDWPTaxRetINF11=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")))
        End If
    End Function

    ''' <summary>
    ''' pID defaults to Nothing, which for an Integer is 0, so an ID of 0 is never copied into the
    ''' new parameters. A pID passed together with existing params is ignored. Because params is
    ''' ByRef, a caller that passed none receives the set created here.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing,
                       Optional ByVal pID As Integer = Nothing) Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> Nothing Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes this match case-insensitive, so "afterupdate" is also handled
        ' locally.
        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
        End Select
        ' Every other command, and AfterUpdate's result too, goes on to the inner object with the
        ' possibly new parameters.
        Return mData.Execute(name, params)
    End Function
    ' inserts the FieldDefs for the dynamic object - Fields Collection
    Private Sub InitFields()
        ' Called once, when SAFConnect first creates the inner object.
        Dim oFields As ISAFFields
        Dim oField As ISAFField
        oFields = mData.Fields
        ' Clearing first means the definitions below replace any fields the inner object already
        ' had instead of being appended.
        oFields.Clear()
        ' ID FIELD
        oField = oFields.newField
        With oField
            .Name = "ID"
            .FType = SAFDataType.SAFLongNumeric
            ' ID is unique and required; the Attributes getter also reports it as both clustered
            ' and primary key.
            .Attributes(ISAFFieldAttributeEnum.SAFUniqueField) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullField) = True
            .IndexType = 2
        End With
        oFields.Add(oField)
        ' SYS_FLAGS FIELD
        oField = oFields.newField
        With oField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullField) = True
        End With
        oFields.Add(oField)
        ' MONTHNUM FIELD
        oField = oFields.newField
        With oField
            .Name = "MONTHNUM"
            .FType = SAFDataType.SAFNumeric
            ' This and the currency, year and reference fields below are marked as system fields
            ' and have no other attributes set.
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' T2V2 FIELD
        oField = oFields.newField
        With oField
            .Name = "T2V2"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' T2V2_1 FIELD
        oField = oFields.newField
        With oField
            .Name = "T2V2_1"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' T2V2_1REF FIELD
        oField = oFields.newField
        With oField
            .Name = "T2V2_1REF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' T2V2REF FIELD
        oField = oFields.newField
        With oField
            .Name = "T2V2REF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' T2V3 FIELD
        oField = oFields.newField
        With oField
            .Name = "T2V3"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' T2V3REF FIELD
        oField = oFields.newField
        With oField
            .Name = "T2V3REF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' YEARNUM FIELD
        oField = oFields.newField
        With oField
            .Name = "YEARNUM"
            .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFSystemField) = True
        End With
        oFields.Add(oField)
        ' WPTAXRETINF11ROW LINK
        oField = oFields.newField
        With oField
            ' Link field to the detail rows, paired on the detail's IDWPTAXRETINF11 column and
            ' this record's ID field. AfterUpdate and the SAFDetailLinkParams attribute use the
            ' same column.
            .Name = "WPTAXRETINF11ROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "WPTAXRETINF11ROW"
            .LinkAttributes = LinkAttributeEnum.SAFNoUpdate + _
                              LinkAttributeEnum.SAFDeleteCascade + _
                              LinkAttributeEnum.SAFReadOnlyNavigation
            .LinkQuery = "IDWPTAXRETINF11=<?>"
            With .LinkProperty
                .Name = "IDWPTAXRETINF11"
                .Value = "ID"
            End With
        End With
        oFields.Add(oField)
        ' Initialize Query
        mData.Query = "SELECT * FROM WPTAXRETINF11"
    End Sub
    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            ' Type name passed to the reference-field recalculation in AfterUpdate.
            SAFType = "WPTaxRetINF11"
        End Get
    End Property

    ''' <summary>
    ''' This and the record-set members down to GetRows return whatever the inner object returns,
    ''' with arguments passed through unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter so the same object, dotted-path and plain-value routing
    ''' applies.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal pValue As Object)
            ' Non-string reference values are stored by property assignment. Plain values go
            ' through let_Field.
            If IsReference(pValue) And Not TypeOf pValue Is String Then
                mData.Field(pIndex) = pValue
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Before a dotted path is followed, the inner object gets the no-events and
                ' no-validate attributes set to True.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFNoEvents + ISAFObjectAttributeEnum.SAFNoValidate, True)
                ' Only the first dot splits the path. For "WPTAXRETINF11ROW.T" the dot is at 17,
                ' Left takes the 16-character field name and Mid from 18 gives "T". Any further
                ' dots stay in the part handed to the nested object.
                Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The field before the dot must hold an ISAFObject, or DirectCast throws.
                With DirectCast(mData.Field(Left(pIndex, dotPos - 1)), ISAFObject)
                    .Field(Mid(pIndex, dotPos + 1)) = pValue
                End With
            Else
                mData.let_Field(pIndex, pValue)
            End If
        End Set
    End Property

    Private Property Order As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal pValue As String)
            mData.Order = pValue
        End Set
    End Property

    Private Property Filter As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal pValue As String)
            mData.Filter = pValue
        End Set
    End Property

    Private Property Query As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal pValue As String)
            mData.Query = pValue
        End Set
    End Property

    Private ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal pValue As Object)
            mData.Bookmark = pValue
        End Set
    End Property

    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Dim vFieldsValues(,) As Object
            Select Case index
                ' Parameter set naming ID as both the clustered and the primary field.
                Case ISAFObjectAttributeEnum.SAFClusterUniqueFieldName : params = mSAFConnect.Parent.newISAFParams() : SAFServFunctions.ParamsValue(params, "Clustered") = "ID" : SAFServFunctions.ParamsValue(params, "Primary") = "ID" : Return params
                ' One detail link as a 1x3 array: detail type, its link column, and False.
                Case ISAFObjectAttributeEnum.SAFDetailLinkParams : ReDim vFieldsValues(0, 2) : vFieldsValues(0, 0) = "WPTaxRetINF11Row" : vFieldsValues(0, 1) = "IDWPTAXRETINF11" : vFieldsValues(0, 2) = False : Return vFieldsValues
                Case ISAFObjectAttributeEnum.SAFErrorDescription : Return mErrorDescription
                ' Deletable and updatable are reported as False here whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.SAFDeletable : Return False
                Case ISAFObjectAttributeEnum.SAFUpdatable : Return False
                ' Any other attribute, including ones set through the setter below, is read from
                ' the inner object.
                Case Else : Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal pValue As Object)
            ' Same split as the Field setter: non-string references by property assignment, plain
            ' values through let_Attributes.
            If IsReference(pValue) And Not TypeOf pValue Is String Then
                mData.Attributes(index) = pValue
            Else
                mData.let_Attributes(index, pValue)
            End If
        End Set
    End Property

    Private Property Tag As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal pValue As Object)
            mData.Tag = pValue
        End Set
    End Property

    Private Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal pValue As ISAFConnect)
            ' Only the first assignment creates the inner object. Later ones replace this field,
            ' but the inner object keeps the connection it was given first.
            mSAFConnect = pValue
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The parent and connection are set on the inner object before InitFields defines
                ' its fields and query.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Separate from the inner object's Parent, which is always this wrapper.
    ''' </summary>
    Private Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal pValue As ISAFObject)
            mParent = pValue
        End Set
    End Property
End Class
