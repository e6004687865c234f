' Defines the WRIncome register object as a COM-visible ISAFObject that wraps an inner ISAFObject
' (mData), which the connection supplies and which does the storage, navigation and querying.
' Setting SAFConnect must come first: it creates mData, links it back to this wrapper and builds
' the WRINCOME field list and query through InitFields. Until then every forwarding member would
' act on a Nothing mData. On top of plain delegation the wrapper adds its own rules: IsValid
' requires a Code, Update fills DXCode, stamps TS and clears a flag bit before a unique-field
' check, and Attributes answers index, child-table and class metadata itself. Error text from
' IsValid and Update is kept in mErrorDescription and read back through Attributes.
Option Compare Text
Option Strict Off
''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients reach the
''' object only through ISAFObject, created by the ProgId shown. That is why every member can be
''' Private yet still callable.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ProgId("WRIncome_NET.WRIncome")> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> <System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> Public Class WRIncome
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property; it supplies translations, new params
    ''' objects, ad hoc queries, audit settings, user options and logging.
    ''' </summary>
    Dim mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that nearly every member forwards to; it is created once, in the SAFConnect
    ''' setter, and is Nothing before that.
    ''' </summary>
    Dim mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in the class reads it.
    ''' </summary>
    Dim mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Overwritten only by IsValid failures and by a failed unique check in Update; a later success
    ''' does not clear it, so Attributes can still return an earlier message.
    ''' </summary>
    Dim mErrorDescription As String = ""

#Region "Common Methods"

    ''' <summary>
    ''' Checks run in a fixed order: the inner object's own validity first (its error text is copied
    ''' here), then an empty set passes, then the current record's Code must be neither DBNull nor
    ''' empty. Only the current record is checked, not the whole set.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If mData.IsValid = False Then
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            ElseIf mData.EOF = True Then
                'empty set is valid
                Return True
            ElseIf IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is two translated strings joined with no separator, e.g. the
                ' translation of "Code" followed directly by that of "Err_MustHaveAValue".
                mErrorDescription = mSAFConnect.Parent.Translate("Code", 2, 1) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", 2, 1)
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each "ID" entry in params names a target record; entries whose value converts to 0 are
    ''' skipped, and AggrRec is called for the rest against mData. The result becomes True if any
    ''' call returns True; if none does, vFuncResult stays unassigned and Nothing is returned.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) 'aggregate current record with table with
        Dim vTargetID As Integer
        Dim vFuncResult
        Dim vLogObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        For Each vParam In Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsObject(params, "ID")
            ' Under Option Strict Off the entry's value is converted implicitly to Integer, so a
            ' value of Nothing becomes 0 and is skipped by the next test.
            vTargetID = Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(vParam, "")
            If vTargetID <> 0 Then
                If Mellaria.SAF.ServFunctions.SAFServFunctions.AggrRec(mData, vTargetID, params) Then
                    vFuncResult = True
                End If
            End If
        Next
        ' A log entry is written only when the REGISTER audit option for this type is AuditAlways.
        ' The record it names comes from the "TargetID" parameter, not from the ID entries looped
        ' over above.
        If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType) = Mellaria.SAF.SAFTypeLibNET.SAFAuditOptionsEnum.AuditAlways Then
            ' Val keeps the concatenated SQL numeric: a TargetID of "12abc" gives WHERE ID=12, and
            ' a non-numeric value gives WHERE ID=0.
            vLogObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & Val(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID")))
            ' Nothing is logged when the target row is not found; otherwise its Code goes into the
            ' log entry.
            If Not vLogObject.EOF Then mSAFConnect.WriteLog(Mellaria.SAF.SAFTypeLibNET.LogActionEnum.LogAggregate, Me.SAFType, Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID"), Me.SAFType & " Aggregated/Updated", vLogObject.Field("Code"))
            vLogObject = Nothing
        End If
        Return vFuncResult
    End Function

    ''' <summary>
    ''' When params is Nothing a fresh params object is created and handed back through ByRef; pID
    ''' is used only in that case. The name match is case-insensitive because of Option Compare
    ''' Text, so "aggregaterecords" also reaches the local handler. Every other name goes to mData.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' Stores pID under "ID" with sub-key "1", the shape AggregateRecords loops over.
            ' Example: Execute("AggregateRecords", Nothing, 42) yields one ID entry of 42, and
            ' AggrRec targets record 42.
            If pID <> 0 Then Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds the nine-field table layout in column order and finally sets the query. The
    ''' SAFConnect setter calls it once, right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As Mellaria.SAF.SAFTypeLibNET.ISAFField
        With mData.Fields
            ' Clearing first means a repeated call rebuilds the list instead of appending
            ' duplicate fields.
            .Clear()

            vField = .newField
            With vField
                .Name = "ID"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFInteger
                ' ID is the key and may not be null, matching the "Primary" and "Clustered"
                ' entries that Attributes reports under Predefined.
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsKey) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsNotNull) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.SAFCAIndex
            End With
            .Add(vField)

            vField = .newField
            With vField
                ' Not null; Update clears one bit of this value on every save.
                .Name = "SYS_FLAGS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsNotNull) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "RECORD_STATE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                .Size = 1
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsEncrypted) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                ' IsValid refuses a record whose Code is empty, and Attributes lists
                ' U_WRIncome_CODE as a unique index on this column.
                .Name = "CODE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsUnique) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsEncrypted) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.SAFNCIndex
            End With
            .Add(vField)

            vField = .newField
            With vField
                ' DESCRIPTION, NAME and SAFINDEX are marked unique and encrypted like CODE, but
                ' they get no IndexType and no entry in the Predefined index list.
                .Name = "DESCRIPTION"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsUnique) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsEncrypted) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                ' Update fills this when it is empty, or copies Code into it when the
                ' UpdateRegisterXML user option is on; U_WRIncome_DXCODE covers it.
                .Name = "DXCODE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsUnique) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsEncrypted) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.SAFNCIndex
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "NAME"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsUnique) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsEncrypted) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "SAFINDEX"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsUnique) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsEncrypted) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                ' Update overwrites TS with Now on every save, so callers need not set it.
                .Name = "TS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsNotNull) = True
            End With
            .Add(vField)
        End With
        ' The query is set after the fields so that mData reads the WRINCOME table with the layout
        ' just defined.
        mData.Query = "SELECT * FROM WRINCOME"
    End Sub

    Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Used as the audit key, as the table name in AggregateRecords' log query, and as the
            ' object type in log entries.
            SAFType = "WRIncome"
        End Get
    End Property

    Private Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' DXCode is settled before the unique check so that a generated value is checked too. An empty
    ''' DXCode is generated by GetDXCode; an existing one is replaced by Code only when the user
    ''' option is on, and otherwise kept.
    ''' </summary>
    Private Function Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = Mellaria.SAF.ServFunctions.SAFServFunctions.GetDXCode(mData)
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0) = True Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' Clears only the &H100 bit and keeps all others: for example, flags &H105 become &H005,
        ' and flags without that bit are unchanged.
        mData.Field("SYS_FLAGS") = mData.Field("SYS_FLAGS") And Not &H100

        ' An empty string means no conflict; any other text is the message to report.
        Dim vUniqueCheckMSG As String = Mellaria.SAF.ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        If vUniqueCheckMSG <> "" Then
            ' On a conflict, pending edits in mData are dropped, including the DXCode, TS and flag
            ' changes above. ErrorDetected is set False, and the message is stored both on mData
            ' and in mErrorDescription. mData.Update is never called.
            ISAFObject_CancelUpdate()
            mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDetected) = False
            mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = vUniqueCheckMSG
            mErrorDescription = vUniqueCheckMSG
            Return False
        End If

        Return mData.Update
    End Function

    ''' <summary>
    ''' Update also calls this to drop pending edits when the unique check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    ''' <summary>
    ''' FirstRec, LastRec, PrevRec and NextRec pass straight to mData with no extra logic.
    ''' </summary>
    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Arguments pass through unchanged, so the defaults declared here apply when a COM caller
    ''' omits them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.SAFNext) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The by-value let form goes through the Field setter so that it gets the same dotted-path
    ''' handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter forwards the name as given, while the setter also resolves "member.field" paths.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value)
            Dim vIndex As Integer
            Dim vSAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject
            ' IsReference is also true for String, so the TypeName test sends strings down the
            ' value path; only genuine objects are assigned directly.
            If IsReference(Value) AndAlso TypeName(Value) <> "String" Then
                mData.Field(pIndex) = Value
            Else
                ' Splits at the first dot. Example: "A.B.C" gives vIndex 2, so the value of field
                ' "A" is taken as a member object and "B.C" is passed to its Field unchanged.
                vIndex = InStr(1, pIndex, ".")
                If vIndex > 0 Then
                    ' ForceMemberChanges is set on mData before the member field is written.
                    mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeForceMemberChanges, True)
                    vSAFObject = mData.Field(Left(pIndex, vIndex - 1))
                    vSAFObject.Field(Mid(pIndex, vIndex + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The by-value let form goes through the Attributes setter so that it gets the same
    ''' object-or-value split.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Several attribute indices are answered here and never reach mData; every other index is
    ''' forwarded.
    ''' </summary>
    Private Property Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes

        Get
            Select Case index
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributePredefined
                    ' A new params object is built on each read. It names ID as clustered and
                    ' primary, and declares the unique indexes U_WRIncome_CODE and
                    ' U_WRIncome_DXCODE, each on a single field.
                    Dim vInnerParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ServFunctions.SAFServFunctions.ParamsValue(vInnerParams, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(vInnerParams, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(vInnerParams, "U_WRIncome_CODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(vInnerParams, "U_WRIncome_CODE", "Field_1") = "CODE"
                    ServFunctions.SAFServFunctions.ParamsValue(vInnerParams, "U_WRIncome_DXCODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(vInnerParams, "U_WRIncome_DXCODE", "Field_1") = "DXCODE"
                    Return vInnerParams
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' Fourteen rows of three columns each: child object type, the linking column
                    ' IDWRINCOME, and a Boolean flag, which is True for five rows.
                    Dim vArr(13, 2)
                    vArr(0, 0) = "WRPayAccount"
                    vArr(0, 1) = "IDWRINCOME"
                    vArr(0, 2) = True
                    vArr(1, 0) = "WRPayHoldback"
                    vArr(1, 1) = "IDWRINCOME"
                    vArr(1, 2) = True
                    vArr(2, 0) = "WRPersonAccount"
                    vArr(2, 1) = "IDWRINCOME"
                    vArr(2, 2) = True
                    vArr(3, 0) = "WDocumentRow"
                    vArr(3, 1) = "IDWRINCOME"
                    vArr(3, 2) = True
                    vArr(4, 0) = "WQReportRow"
                    vArr(4, 1) = "IDWRINCOME"
                    vArr(4, 2) = False
                    vArr(5, 0) = "WPStatementRow"
                    vArr(5, 1) = "IDWRINCOME"
                    vArr(5, 2) = False
                    vArr(6, 0) = "WPPersonRows"
                    vArr(6, 1) = "IDWRINCOME"
                    vArr(6, 2) = False
                    vArr(7, 0) = "WPTaxReturnRow"
                    vArr(7, 1) = "IDWRINCOME"
                    vArr(7, 2) = False
                    vArr(8, 0) = "WPReportRow"
                    vArr(8, 1) = "IDWRINCOME"
                    vArr(8, 2) = False
                    vArr(9, 0) = "WRTSDL3_2_15"
                    vArr(9, 1) = "IDWRINCOME"
                    vArr(9, 2) = True
                    vArr(10, 0) = "WPTSDL1_15"
                    vArr(10, 1) = "IDWRINCOME"
                    vArr(10, 2) = False
                    vArr(11, 0) = "WPTSDL3_2_15"
                    vArr(11, 1) = "IDWRINCOME"
                    vArr(11, 2) = False
                    vArr(12, 0) = "WPPayrollTaxRow"
                    vArr(12, 1) = "IDWRINCOME"
                    vArr(12, 2) = False
                    vArr(13, 0) = "WPTSDL1B_15"
                    vArr(13, 1) = "IDWRINCOME"
                    vArr(13, 2) = False
                    Return vArr
                ' This returns the message IsValid or Update stored here.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' ReadOnly and IgnoreChangeMemberCascade always read False here, even after the
                ' setter passes a different value to mData.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeReadOnly
                    Return False
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIgnoreChangeMemberCascade
                    Return False
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ' A fixed class ID returned for every instance.
                    Return 3177
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get

        Set(ByVal Value)
            ' Same split as the Field setter: objects other than strings use property assignment,
            ' and everything else uses let_Attributes.
            If IsReference(Value) AndAlso TypeName(Value) <> "String" Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set

    End Property

    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' The connection is replaced on every set, but mData is created only on the first one,
            ' so a later set does not change the connection mData already holds.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData is linked back to this wrapper and given the connection before InitFields
                ' runs.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
