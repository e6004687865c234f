Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
<ProgId("WQList_NET.WQList")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
Public Class WQList
    Implements ISAFObject

    ''' <summary>
    ''' Connection to the host framework, set only through the SAFConnect property; its first
    ''' assignment also creates mData, so it must be set before any other member is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner record-set object to which nearly every ISAFObject member delegates; this class adds
    ''' WQList-specific validation, save, delete and query logic on top of it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Holds whatever the caller assigns through Parent; it is kept apart from mData.Parent, which
    ''' the SAFConnect setter points back at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Last validation or save error, filled by IsValid and Update and returned by the
    ''' ErrorDescription attribute instead of the inner object's own value.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Failures reported by the inner object come first, and its own message is copied so
            ' the ErrorDescription attribute returns it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription)
                Return False
            End If

            ' With no current record there is nothing to check, so an empty or exhausted set
            ' counts as valid.
            If mData.EOF Then
                Return True
            End If
            ' Option Compare Text is on, so the empty-string test ignores case; a DBNull and an
            ' empty string are both rejected.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field label followed directly by the translated
                ' error text, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.slDefault, SAFLanguageEnum.slEnglish) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.slDefault, SAFLanguageEnum.slEnglish)
                Return False
            End If
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription)
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Update fills DXCode, stamps TS, clears one system flag and checks unique fields before
    ''' anything is written; only when the unique check passes does mData.Update run and supply the
    ''' result.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated from the current record; a filled one is overwritten with
        ' Code only when the user option is true, and is otherwise kept.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        Else
            'check program option
            'if true then
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If

        ' TS is set on every save attempt, including ones later refused by the unique check.
        mData.Field("TS") = Now()

        'clear flag &H100
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100))

        ' A non-empty return is taken as an error message about a duplicate in the unique fields.
        Dim MsgT As String = CheckUniqueFields(mData)
        If MsgT <> "" Then
            ' The pending edit is cancelled first; the IsNew attribute and both error slots are
            ' set only after that, so they describe the refused save.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.IsNew) = False
            mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription) = MsgT
            mErrorDescription = MsgT
            Return False
        End If

        ' The result of the inner save is passed on to the caller unchanged.
        Return mData.Update()
    End Function

    ''' <summary>
    ''' Dependent rows are removed by IDWQList before the list record itself, so report rows are
    ''' gone before the reports, and both before this record.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        SQLDelete(mSAFConnect, "DELETE FROM WQReportRow WHERE IDWQList = " & CStr(mData.Field("ID")), SQLExecuteEnum.exDefault)
        ' Both statements are built from the current record's ID field, so a current record must
        ' exist when Delete is called.
        SQLDelete(mSAFConnect, "DELETE FROM WQReport WHERE IDWQList = " & CStr(mData.Field("ID")), SQLExecuteEnum.exDoNotCheckDBR)

        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Fills a SAFQuery.QueryInfo that names the source, output and definition tables, builds the
    ''' output-delete condition and a filter string from pParams, then hands it all to
    ''' SAFQuery.MakeQuery and returns that result unchanged.
    ''' </summary>
    Public Function MakeQuery(ByRef pParams As ISAFParams) As Object
        Dim Query As SAFQuery.QueryInfo

        ' The document header and row tables are the data source, WQReportRow is the output, and
        ' the WQList tables supply the query definition, statement conditions and sort view.
        Query.HeaderTable = "WDocument"
        Query.RowTable = "WDocumentRow"
        Query.RowIDField = "IDWDocument"
        Query.OutputTable = "WQReportRow"
        Query.QueryTable = "WQList"
        Query.QueryRowTable = "WQListRow"
        Query.QueryIDField = "IDWQList"
        Query.StatmTable = "WQStatmCondition"
        Query.StatmIDField = "IDWQStatementRow"
        Query.SortTable = "WQListView"
        Query.SortIDField = "IDWQList"

        ' Without an IDWQReport parameter, the output rows to clear are those for the current user
        ' and this list, taken from parameter "ID"/"1", the same slot Execute fills from pID.
        If Trim(ParamsValue(pParams, "IDWQReport")) = "" Then
            Query.OutputDelete = "IDSAFUser = " & mSAFConnect.UserID & " AND IDWQList = " & CStr(ParamsValue(pParams, "ID", "1"))
        Else
            ' With IDWQReport given, only that report's output rows are cleared.
            Query.OutputDelete = "IDWQReport = " & Trim(ParamsValue(pParams, "IDWQReport"))
            ' New Object(0, 1) is one row of two columns, pairing the IDWQReport column name with
            ' the trimmed parameter value.
            Query.ConstFields = New Object(0, 1) {}
            CType(Query.ConstFields, Object(,))(0, 0) = "IDWQReport"
            CType(Query.ConstFields, Object(,))(0, 1) = Trim(ParamsValue(pParams, "IDWQReport"))
        End If

        ' The caller's filter comes first, and the document-name restriction is joined with AND
        ' only when that filter is non-empty.
        Query.FilterRenamed = ParamsValue(pParams, "Filter")
        ' <ALIAS> and <ROW_ALIAS> are passed on as literal placeholder text inside the filter
        ' handed to SAFQuery.MakeQuery.
        Query.FilterRenamed &= If(Query.FilterRenamed = "", "", " AND ") & "<ALIAS>.DocName In ('WDAccount', 'WDHoldback')"

        ' PeriodType chooses the date column: "V" filters the header PayoutDate, "P" filters the
        ' row BeginDate/EndDate pair, and any other value filters the header DocDate; Option
        ' Compare Text makes "v" and "p" match too.
        Select Case CStr(ParamsValue(pParams, "PeriodType"))
            ' In each branch a date before 1900 is treated as not given; with neither date given
            ' no date filter is added.
            Case "V"
                'BeginDate/EndDate null
                If CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# And _
                            CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
                ElseIf CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# Then
                    ' Only an end date: documents up to it plus those with no PayoutDate at all.
                    Query.FilterRenamed &= " AND (<ALIAS>.PayoutDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, False) & " OR <ALIAS>.PayoutDate Is Null)"
                ElseIf CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
                    ' Only a begin date: documents on or after it; rows with a null PayoutDate are
                    ' not included here.
                    Query.FilterRenamed &= " AND <ALIAS>.PayoutDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, False)
                Else
                    ' Both dates: an inclusive range, and null PayoutDates drop out.
                    Query.FilterRenamed &= " AND <ALIAS>.PayoutDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, False) _
                               & " AND <ALIAS>.PayoutDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, False)
                End If
            Case "P"
                'BeginDate/EndDate null
                If CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# And _
                            CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
                ElseIf CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# Then
                    ' Only an end date on rows: rows ending by it, or rows with both BeginDate and
                    ' EndDate null.
                    Query.FilterRenamed &= " AND (<ROW_ALIAS>.EndDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, False) _
                                & " OR (<ROW_ALIAS>.BeginDate Is Null AND <ROW_ALIAS>.EndDate Is Null))"
                ElseIf CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
                    ' Only a begin date on rows: rows starting on or after it, or rows with no
                    ' dates at all.
                    Query.FilterRenamed &= " AND (<ROW_ALIAS>.BeginDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, False) _
                                    & " OR (<ROW_ALIAS>.BeginDate Is Null AND <ROW_ALIAS>.EndDate Is Null))"
                Else
                    ' Both dates: the row's period must lie inside the range, and rows with null
                    ' dates are excluded.
                    Query.FilterRenamed &= " AND <ROW_ALIAS>.BeginDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, False) _
                               & " AND <ROW_ALIAS>.EndDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, False)
                End If
            Case Else
                'BeginDate/EndDate null
                If CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# And _
                            CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
                ElseIf CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# Then
                    ' Only an end date: documents dated up to it, or with no DocDate.
                    Query.FilterRenamed &= " AND (<ALIAS>.DocDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, False) & " OR <ALIAS>.DocDate Is Null)"
                ElseIf CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
                    Query.FilterRenamed &= " AND <ALIAS>.DocDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, False)
                Else
                    ' Both dates: an inclusive DocDate range.
                    Query.FilterRenamed &= " AND <ALIAS>.DocDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, False) _
                               & " AND <ALIAS>.DocDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, False)
                End If
        End Select

        ' WRPersonIDs is inserted as written into an In (...) list, so it must already be a
        ' comma-separated list of IDs.
        If Trim(ParamsValue(pParams, "WRPersonIDs")) <> "" Then
            Query.FilterRenamed &= " AND <ROW_ALIAS>.IDWRPerson In (" & Trim(ParamsValue(pParams, "WRPersonIDs")) & ")"
        End If

        If Trim(ParamsValue(pParams, "WRPersonCatIDs")) <> "" Then
            ' A category list keeps a row only if its person's employee is linked to at least one
            ' of the listed employee categories.
            Query.FilterRenamed &= " AND Exists (SELECT * FROM EREmployeeCatRel ERC INNER JOIN WRPerson WR ON ERC.IDEREmployee = WR.IDEREmployee" _
                                               & " WHERE WR.ID = <ROW_ALIAS>.IDWRPerson AND ERC.IDEREmployeeCat In (" & Trim(ParamsValue(pParams, "WRPersonCatIDs")) & "))"
        End If

        Return SAFQuery.MakeQuery(mSAFConnect, Query, pParams)
    End Function

    ''' <summary>
    ''' Execute makes sure a params object exists, then runs MakeQuery itself and passes every other
    ''' command name on to the inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            ' params is ByRef, so the caller gets back the params object created here.
            params = mSAFConnect.Parent.newISAFParams
            ' pID is stored under "ID"/"1" only when params was not supplied; a caller-supplied
            ' params object is used as it stands and pID is ignored.
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this string match ignore case, so "makequery" also reaches
        ' MakeQuery.
        Select Case name

            Case "MakeQuery"
                Return MakeQuery(params)

            Case Else
                Return mData.Execute(name, params, 0)

        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list from scratch, so repeated calls do not add duplicate
    ''' fields; it ends by setting the base query.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim vFld As ISAFField

            ' ID is the unique identity key, clustered-indexed, and is the value the linked
            ' collections below match on.
            vFld = .newField()
            With vFld
                .Name = "ID"
                .FType = SAFDataType.DATAFLD_TYPE_LONG
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Identity) = True
                .IndexType = IndexTypeEnum.iTypeClust
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.DATAFLD_TYPE_BYTE
                .Attributes(ISAFFieldAttributeEnum.Identity) = True
            End With
            .Add(vFld)

            ' CODE, DXCODE, NAME and SAFINDEX all carry the uniquecomb attribute.
            vFld = .newField()
            With vFld
                .Name = "CODE"
                .FType = SAFDataType.DATAFLD_TYPE_CHAR
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.uniquecomb) = True
                .Attributes(ISAFFieldAttributeEnum.Readonly) = True
                .IndexType = IndexTypeEnum.iTypeNonclust
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "DESCRIPTION"
                .FType = SAFDataType.DATAFLD_TYPE_MEMO
                .Attributes(ISAFFieldAttributeEnum.Readonly) = True
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "DIRECTSQL"
                .FType = SAFDataType.DATAFLD_TYPE_MEMO
                .Attributes(ISAFFieldAttributeEnum.Readonly) = True
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "DXCODE"
                .FType = SAFDataType.DATAFLD_TYPE_CHAR
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.uniquecomb) = True
                .Attributes(ISAFFieldAttributeEnum.Readonly) = True
                .IndexType = IndexTypeEnum.iTypeNonclust
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "ISCERTIFIED"
                .FType = SAFDataType.DATAFLD_TYPE_BOOLEAN
                .Attributes(ISAFFieldAttributeEnum.Readonly) = True
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "NAME"
                .FType = SAFDataType.DATAFLD_TYPE_CHAR
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.uniquecomb) = True
                .Attributes(ISAFFieldAttributeEnum.Readonly) = True
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "SAFINDEX"
                .FType = SAFDataType.DATAFLD_TYPE_CHAR
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.uniquecomb) = True
                .Attributes(ISAFFieldAttributeEnum.Identity) = True
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "TS"
                .FType = SAFDataType.DATAFLD_TYPE_TIME
                .Attributes(ISAFFieldAttributeEnum.Identity) = True
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "IDDEFAULTREPORT"
                .FType = SAFDataType.DATAFLD_TYPE_LONG
                .Attributes(ISAFFieldAttributeEnum.Identity) = True
                .Attributes(ISAFFieldAttributeEnum.AllowNull) = True
                .IndexType = IndexTypeEnum.iTypeNormal
            End With
            .Add(vFld)

            ' Each ROWS field loads rows of LinkObject whose IDWQLIST equals this record's ID;
            ' LinkProperty pairs the child column (Name) with the parent column (Value) that fills
            ' the <?> in LinkQuery.
            vFld = .newField()
            With vFld
                .Name = "WQLISTROW"
                .FType = SAFDataType.DATAFLD_TYPE_ROWS
                .LinkObject = "WQLISTROW"
                ' The three definition collections add save-before and lazy-load flags to content
                ' binding; GRREPORT and WQSTATEMENTROW below carry content binding only.
                .LinkAttributes = LinkAttributeEnum.safLinkBeforeSAVE Or LinkAttributeEnum.safLinkLazyLoad Or LinkAttributeEnum.safLinkContentbound
                .LinkQuery = "IDWQLIST=<?>"

                With .LinkProperty
                    .Name = "IDWQLIST"
                    .Value = "ID"
                End With
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "WQLISTROW2"
                .FType = SAFDataType.DATAFLD_TYPE_ROWS
                .LinkObject = "WQLISTROW2"
                .LinkAttributes = LinkAttributeEnum.safLinkBeforeSAVE Or LinkAttributeEnum.safLinkLazyLoad Or LinkAttributeEnum.safLinkContentbound
                .LinkQuery = "IDWQLIST=<?>"

                With .LinkProperty
                    .Name = "IDWQLIST"
                    .Value = "ID"
                End With
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "WQLISTVIEW"
                .FType = SAFDataType.DATAFLD_TYPE_ROWS
                .LinkObject = "WQLISTVIEW"
                .LinkAttributes = LinkAttributeEnum.safLinkBeforeSAVE Or LinkAttributeEnum.safLinkLazyLoad Or LinkAttributeEnum.safLinkContentbound
                .LinkQuery = "IDWQLIST=<?>"

                With .LinkProperty
                    .Name = "IDWQLIST"
                    .Value = "ID"
                End With
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "GRREPORT"
                .FType = SAFDataType.DATAFLD_TYPE_ROWS
                .LinkObject = "GRREPORT"
                .LinkAttributes = LinkAttributeEnum.safLinkContentbound
                .LinkQuery = "IDWQLIST=<?>"

                With .LinkProperty
                    .Name = "IDWQLIST"
                    .Value = "ID"
                End With
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                ' DEFAULTREPORT reverses the link direction: a single GRREPORT row whose ID equals
                ' this record's IDDEFAULTREPORT.
                .Name = "DEFAULTREPORT"
                .FType = SAFDataType.DATAFLD_TYPE_ROWS
                .LinkObject = "GRREPORT"
                .LinkAttributes = LinkAttributeEnum.safLinkSingleRow
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDEFAULTREPORT"
                End With
            End With
            .Add(vFld)

            vFld = .newField()
            With vFld
                .Name = "WQSTATEMENTROW"
                .FType = SAFDataType.DATAFLD_TYPE_ROWS
                .LinkObject = "WQSTATEMENTROW"
                .LinkAttributes = LinkAttributeEnum.safLinkContentbound
                .LinkQuery = "IDWQLIST=<?>"

                With .LinkProperty
                    .Name = "IDWQLIST"
                    .Value = "ID"
                End With
            End With
            .Add(vFld)


        End With
        ' The base query is set after the fields, as the last step of initialisation.
        mData.Query = "SELECT * FROM WQLIST"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WQList"
        End Get
    End Property

    ''' <summary>
    ''' Init, the navigation members, Count, Requery, Find and the structure members all forward to
    ''' mData unchanged.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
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
            Return mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, _
            Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function


    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function


    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' let_Field is routed through the Field setter so that dotted names and object values are
    ''' handled the same way.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)

            ' Object values other than strings are assigned as references; all other values go
            ' through let_Field.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.RelatedField, True)
                Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim relObject As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
                relObject.Field(Mid(pIndex, dotPos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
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
            Return mData.EOF()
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
    ''' let_Attributes goes through the Attributes setter for the same reference or value handling.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub


    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get

            Select Case index

                ' Index definitions: clustered and primary on ID, unique indexes on CODE and
                ' DXCODE, and a plain index on IDDEFAULTREPORT, which agrees with the index types
                ' set in InitFields.
                Case ISAFObjectAttributeEnum.ClusteredIndex
                    Dim aParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(aParams, "Clustered") = "ID"
                    ParamsValue(aParams, "Primary") = "ID"
                    ParamsValue(aParams, "U_WQList_CODE", "Unique") = True
                    ParamsValue(aParams, "U_WQList_CODE", "Field_1") = "CODE"
                    ParamsValue(aParams, "U_WQList_DXCODE", "Unique") = True
                    ParamsValue(aParams, "U_WQList_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(aParams, "I_WQList_IDDEFAULTREPORT", "Field_1") = "IDDEFAULTREPORT"
                    Return aParams

                Case ISAFObjectAttributeEnum.ShortcutsDefinition
                    ' Eight rows of three columns: a related table name, its IDWQLIST link column,
                    ' and a Boolean flag, which is True for SAFShortcut, GRReport and
                    ' WQStatementRow.
                    Dim aParams(,) As Object = New Object(7, 2) {}

                    aParams(0, 0) = "SAFShortcut"
                    aParams(0, 1) = "IDWQLIST"
                    aParams(0, 2) = True

                    aParams(1, 0) = "WQListRow"
                    aParams(1, 1) = "IDWQLIST"
                    aParams(1, 2) = False

                    aParams(2, 0) = "WQListRow2"
                    aParams(2, 1) = "IDWQLIST"
                    aParams(2, 2) = False

                    aParams(3, 0) = "WQListView"
                    aParams(3, 1) = "IDWQLIST"
                    aParams(3, 2) = False

                    aParams(4, 0) = "WQReportRow"
                    aParams(4, 1) = "IDWQLIST"
                    aParams(4, 2) = False

                    aParams(5, 0) = "GRReport"
                    aParams(5, 1) = "IDWQLIST"
                    aParams(5, 2) = True

                    aParams(6, 0) = "WQStatementRow"
                    aParams(6, 1) = "IDWQLIST"
                    aParams(6, 2) = True

                    aParams(7, 0) = "WQReport"
                    aParams(7, 1) = "IDWQLIST"
                    aParams(7, 2) = False

                    Return aParams


                ' Returns the message kept by this class, not the inner object's, so errors from
                ' IsValid and Update are what callers read.
                Case ISafObjectAttributeEnum.ErrorDescription
                    Return mErrorDescription

                Case ISafObjectAttributeEnum.IsNewEmployee
                    Return False

                Case ISafObjectAttributeEnum.LockRecord
                    Return False

                ' A fixed constant is returned for this attribute; every other attribute not
                ' listed here comes from mData.
                Case ISafObjectAttributeEnum.CurrentAliasType
                    Return 3149

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' As in the Field setter, non-string objects are assigned by reference and everything
            ' else by value.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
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

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal vValue As ISAFConnect)
            ' Only the first assignment builds mData; later ones replace the connection kept here,
            ' while mData keeps the connection it was given first.
            mSAFConnect = vValue
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object is pointed back at this wrapper and given the same connection
                ' before InitFields defines its fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property


    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
