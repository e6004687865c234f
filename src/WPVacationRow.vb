' Exposes one vacation-calculation row type to COM callers as an ISAFObject by wrapping an inner
' generic ISAFObject, held in mData, that the connection supplies. Nearly every member forwards to
' that inner object. Assigning SAFConnect for the first time creates the inner object and builds
' its schema and base query, so it must happen before any other member is used, because until then
' mData is Nothing. The Field and Attributes setters send non-string objects and plain values down
' different paths. The Attributes getter answers a few keys itself, and IsValid copies the inner
' error text into a field that Attributes later reports.
Option Infer On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
'###################################################################
'#                    SAFWages SAF Project                         #
'###################################################################

<System.Runtime.InteropServices.ProgId("WPVacationRow_NET.WPVacationRow")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WPVacationRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect property; it supplies the inner object and the
    ''' factory for parameter sets, and stays Nothing until that property is assigned.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real data work; it is created once, on the first SAFConnect
    ''' assignment, and is never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; no other member of this class reads it.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Last error text copied from the inner object when IsValid finds it invalid;
    ''' Attributes(objErrorDescription) returns it, and it is not cleared when a later check passes.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' When the caller passes no params, a fresh parameter set is built from the connection's
    ''' parent; if pID is nonzero it is stored under "ID"/"1", so Execute("X", , 42) sends ID=42.
    ''' Because params is ByRef, the caller's variable receives the new set. The inner call always
    ''' gets 0 as its ID, so the ID reaches it only inside params. With no params and pID = 0, an
    ''' empty set is sent.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Dim lname As String
        lname = name

        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Clears the inner field collection and rebuilds the whole schema in a fixed order, then sets
    ''' the base query; calling it again discards any earlier definitions. SAFConnect calls it only
    ''' once, when the inner object is created.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField
        Dim fields As ISAFFields
        fields = mData.Fields
        fields.Clear()

        ' Primary key with a single-column index; it is also marked as allowing nulls.
        field = fields.newField
        With field
            .Name = "ID"
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
            .IndexType = IndexTypeEnum.indexSingle
        End With
        fields.Add(field)

        ' The only scalar column besides the key that is writable; every column from ACCOUNTAMOUNT
        ' through YEARNUM is marked read-only.
        field = fields.newField
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.dtShort
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
        End With
        fields.Add(field)

        ' Amount columns come in three currency variants (plain, BASE and REF), and the same
        ' pattern repeats for the day and vacation amounts below.
        field = fields.newField
        With field
            .Name = "ACCOUNTAMOUNT"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ACCOUNTAMOUNTBASE"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ACCOUNTAMOUNTREF"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "BEGINDATE"
            .FType = SAFDataType.dtDate
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DAYAMOUNT"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DAYAMOUNTBASE"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DAYAMOUNTREF"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DAYCOUNT"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DISABILITYDATE"
            .FType = SAFDataType.dtDate
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ENDDATE"
            .FType = SAFDataType.dtDate
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "EXPIREDDAYS"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "HOLIDAYCOUNT"
            .FType = SAFDataType.dtShort
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        ' Text of up to 127 characters, flagged both write-once and read-only.
        field = fields.newField
        With field
            .Name = "METHOD"
            .FType = SAFDataType.dtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.attrWriteOnlyOnce) = True
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "MISSED"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "REWARDEDDAYS"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "REWARDEDPERCENT"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SICKFUNDREWDAYS"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TARIFFVACATION"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TARIFFVACATIONB"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "UNREWARDEDDAYS"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "USEDVACATION"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONAMOUNT"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONAMOUNTBASE"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONAMOUNTREF"
            .FType = SAFDataType.dtCurrency
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONBALANCE"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONDAYS"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONEXCEPTION"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONRESERVE"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        ' Single-character text column.
        field = fields.newField
        With field
            .Name = "VACATIONTYPE"
            .FType = SAFDataType.dtVarChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WORKDAYS"
            .FType = SAFDataType.dtReal
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "YEARNUM"
            .FType = SAFDataType.dtShort
            .Attributes(ISAFFieldAttributeEnum.attrReadOnly) = True
        End With
        fields.Add(field)

        ' Foreign-key columns are nullable and marked as not replicated. Most get a multi-value
        ' index, and each of those matches an I_WPVacationRow_ index that
        ' Attributes(objOptimizedMemberLoadingString) reports.
        field = fields.newField
        With field
            .Name = "IDWPVACATION"
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
            .Attributes(ISAFFieldAttributeEnum.attrNotReplicate) = True
            .IndexType = IndexTypeEnum.indexMulti
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDWRPERSONDISABILITY"
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
            .Attributes(ISAFFieldAttributeEnum.attrNotReplicate) = True
            .IndexType = IndexTypeEnum.indexMulti
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDWRPERSONVACATION"
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
            .Attributes(ISAFFieldAttributeEnum.attrNotReplicate) = True
            .IndexType = IndexTypeEnum.indexMulti
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDWRPAYACCOUNT"
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
            .Attributes(ISAFFieldAttributeEnum.attrNotReplicate) = True
            .IndexType = IndexTypeEnum.indexMulti
        End With
        fields.Add(field)

        ' The one foreign-key column with no IndexType set, and it also has no entry in the index
        ' list that Attributes reports.
        field = fields.newField
        With field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
            .Attributes(ISAFFieldAttributeEnum.attrNotReplicate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDWRPERSON"
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.attrAllowNulls) = True
            .Attributes(ISAFFieldAttributeEnum.attrNotReplicate) = True
            .IndexType = IndexTypeEnum.indexMulti
        End With
        fields.Add(field)

        ' A master reference: the LinkProperty pairs the linked object's ID with this row's
        ' IDWPVACATION column, which feeds the ID=<?> query. For example, IDWPVACATION = 15 points
        ' at the WPVACATION record whose ID is 15. The other lnkMaster fields below follow the
        ' same pattern with their own ID columns.
        field = fields.newField
        With field
            .Name = "WPVACATION"
            .FType = SAFDataType.dtReference
            .LinkObject = "WPVACATION"
            .LinkAttributes = LinkAttributeEnum.lnkMaster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPVACATION"
            End With
        End With
        fields.Add(field)

        ' A detail collection in the opposite direction: the linked object's IDWPVACATIONROW is
        ' matched to this row's ID. The same object and column appear in the objMemberLinks array
        ' that Attributes returns.
        field = fields.newField
        With field
            .Name = "WPVACATIONAMOUNT"
            .FType = SAFDataType.dtReference
            .LinkObject = "WPVACATIONAMOUNT"
            .LinkAttributes = LinkAttributeEnum.lnkAutoMasterDetail
            .LinkQuery = "IDWPVACATIONROW=<?>"
            With .LinkProperty
                .Name = "IDWPVACATIONROW"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WPVACATIONMONTH"
            .FType = SAFDataType.dtReference
            .LinkObject = "WPVACATIONMONTH"
            .LinkAttributes = LinkAttributeEnum.lnkAutoMasterDetail
            .LinkQuery = "IDWPVACATIONROW=<?>"
            With .LinkProperty
                .Name = "IDWPVACATIONROW"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WRPERSONDISABILITY"
            .FType = SAFDataType.dtReference
            .LinkObject = "WRPERSONDISABILITY"
            .LinkAttributes = LinkAttributeEnum.lnkMaster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSONDISABILITY"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WRPERSONVACATION"
            .FType = SAFDataType.dtReference
            .LinkObject = "WRPERSONVACATION"
            .LinkAttributes = LinkAttributeEnum.lnkMaster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSONVACATION"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WRPAYACCOUNT"
            .FType = SAFDataType.dtReference
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = LinkAttributeEnum.lnkMaster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYACCOUNT"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SAFUSER"
            .FType = SAFDataType.dtReference
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.lnkMaster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WRPERSON"
            .FType = SAFDataType.dtReference
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.lnkMaster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        fields.Add(field)

        ' Base query is set only after the schema is complete; replacing it through the Query
        ' property replaces this statement.
        mData.Query = "SELECT * FROM WPVACATIONROW"
    End Sub

    ''' <summary>
    ''' Fixed type name that identifies this wrapper to the framework.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "WPVacationRow"
        End Get
    End Property

    ''' <summary>
    ''' Init and the edit and navigation members that follow return the inner object's result
    ''' unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Offset and optional start bookmark are passed through as given.
    ''' </summary>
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

    ''' <summary>
    ''' Defaults (member query on, not deep, not local) are applied here when the caller omits them,
    ''' then passed to the inner object.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.savFindForward) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The default of -1 rows and the null start and fields are handed on unchanged; their meaning
    ''' is decided by the inner object.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter, so the same three-way dispatch applies to both entry
    ''' points.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reading returns whatever the inner object holds; for a reference field that is an object,
    ''' which the dotted-path branch of the setter relies on.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned through the inner Field property. This branch is
            ' checked first, so an object value with a dotted name also comes here and does not
            ' follow the path branch.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The flag is set on the inner object before the reference field is read, and it
                ' is not reset here afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.objForceInstance, True)
                Dim lIndex As Integer
                lIndex = InStr(1, pIndex, ".")
                Dim lObject As ISAFObject
                lObject = mData.Field(Left(pIndex, lIndex - 1))
                lObject.Field(Mid(pIndex, lIndex + 1)) = value
            Else
                ' Plain values and strings without a dot go straight to the inner let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are pure pass-throughs; nothing is cached in this class.
    ''' </summary>
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
    ''' Asks the inner object first. On failure it stores the inner error text so
    ''' Attributes(objErrorDescription) can return it, then reports False. Once past that check
    ''' lValid is True, so both remaining exits return True, the EOF one included.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim lValid As Boolean

            lValid = mData.IsValid
            If Not lValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.objErrorDescription)
                IsValid = False
                Exit Property
            End If

            If mData.EOF Then
                IsValid = True
                Exit Property
            End If

            IsValid = lValid
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter, so both entry points share the same
    ''' object-versus-value split.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' A few keys are answered here and not by the inner object; all others are forwarded.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new parameter set on each read, naming ID as the clustered and primary
                ' key and listing one single-field index (Field_1) for each indexed foreign-key
                ' column, using the I_WPVacationRow_<column> naming.
                Case ISAFObjectAttributeEnum.objOptimizedMemberLoadingString
                    Dim lParams As ISAFParams
                    lParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "Clustered") = "ID"
                    ParamsValue(lParams, "Primary") = "ID"
                    ParamsValue(lParams, "I_WPVacationRow_IDWPVACATION", "Field_1") = "IDWPVACATION"
                    ParamsValue(lParams, "I_WPVacationRow_IDWRPERSONDISABILITY", "Field_1") = "IDWRPERSONDISABILITY"
                    ParamsValue(lParams, "I_WPVacationRow_IDWRPERSONVACATION", "Field_1") = "IDWRPERSONVACATION"
                    ParamsValue(lParams, "I_WPVacationRow_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
                    ParamsValue(lParams, "I_WPVacationRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Attributes = lParams
                Case ISAFObjectAttributeEnum.objMemberLinks
                    ' ReDim params(1, 2) gives a 2 x 3 array: each of the two rows holds a detail
                    ' object name, its column that points back at this row, and False.
                    Dim params(,) As Object
                    ReDim params(1, 2)
                    params(0, 0) = "WPVacationAmount"
                    params(0, 1) = "IDWPVACATIONROW"
                    params(0, 2) = False
                    params(1, 0) = "WPVacationMonth"
                    params(1, 1) = "IDWPVACATIONROW"
                    params(1, 2) = False
                    Attributes = params
                Case ISAFObjectAttributeEnum.objErrorDescription
                    Attributes = mErrorDescription
                ' The dirty and new flags are always reported as False, whatever state the inner
                ' object is in.
                Case ISAFObjectAttributeEnum.objDirtyFlag
                    Attributes = False
                Case ISAFObjectAttributeEnum.objNewFlag
                    Attributes = False
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter. Keys the getter answers locally are still forwarded
            ' on set, so setting objErrorDescription here does not change what the getter returns.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passed straight through to the inner object; this class keeps no copy.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates the inner object, points its Parent at this wrapper, hands it
    ''' the connection and only then builds the schema. Later assignments replace only mSAFConnect,
    ''' and the inner object keeps the connection it was given first.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given and returned unchanged; it is separate from the inner object's Parent, which
    ''' always points at this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
