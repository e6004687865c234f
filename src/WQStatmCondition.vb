' Implements the ISAFObject interface for statement condition rows by wrapping an inner ISAFObject
' (mData) that does the storage, navigation and most of the work. Assigning SAFConnect creates
' mData, makes this object its parent and defines its fields and base query, so that assignment
' must come before any other call. Most members forward straight to mData. Validation, SortNo
' numbering, deriving Codes before a save, attribute answers, dotted field paths and command
' routing are handled here. Option Compare Text makes every string comparison in the file
' case-insensitive, including the Condition checks in IsValid.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
<ProgId("WQStatmCondition_NET.WQStatmCondition")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class WQStatmCondition
    Implements ISAFObject
    ''' <summary>
    ''' Connection used for options, SQL, translation and creating objects. It is null until the
    ''' SAFConnect setter runs, and most members dereference it or mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object created once by the SAFConnect setter. It receives every delegated call.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last validation message, filled by IsValid and returned through the SAFLastError
    ''' attribute.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Field and Argument may only be empty when Condition is a grouping or logic token ("Or",
    ''' "+-", "(", ")") or contains "exists". For example, Condition "(" with an empty Field passes
    ''' this check, while Condition "=" with an empty Argument fails with a translated message. Rows
    ''' that pass are then checked by mData, and its error text is copied on failure.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            With mData
                ' Because the comparisons are case-insensitive, "or" and "EXISTS" are accepted the
                ' same as "Or" and "exists".
                If (CStr(.Field("Field")) = "" Or CStr(.Field("Argument")) = "") _
                AndAlso (CStr(.Field("Condition")) <> "Or" _
                And CStr(.Field("Condition")) <> "+-" _
                And CStr(.Field("Condition")) <> "(" _
                And CStr(.Field("Condition")) <> ")" _
                And InStr(CStr(.Field("Condition")), "exists", CompareMethod.Text) = 0) Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_FieldAndArgumentNeeded", SAFLanguageEnum.SAFCurrentLanguage, SAFLanguageEnum.SAFEnglish)
                    Return False
                End If
                Dim ret As Boolean = mData.IsValid
                If Not ret Then
                    mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFLastError)
                End If

                Return ret
            End With
        End Get
    End Property

    ''' <summary>
    ''' The getter answers several attributes with fixed values or values built here, and passes
    ''' every other index to mData.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams
            Select Case index
                ' Describes the index layout as a new parameter set: ID as clustered and primary,
                ' plus an index named I_WQStatmCondition_IDWQSTATEMENTROW on the IDWQSTATEMENTROW
                ' column.
                Case ISAFObjectAttributeEnum.SAFProtectField
                    Dim lOutParams As ISAFParams
                    lOutParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lOutParams, "Clustered") = "ID"
                    ParamsValue(lOutParams, "Primary") = "ID"
                    ParamsValue(lOutParams, "I_WQStatmCondition_IDWQSTATEMENTROW", "Field_1") = "IDWQSTATEMENTROW"
                    Return lOutParams
                Case ISAFObjectAttributeEnum.SAFLastError
                    Return mErrorDescription
                ' Node text is produced by MoveRow, which receives the inner object under "OB" and
                ' the requested attribute under "Direction".
                Case ISAFObjectAttributeEnum.SAFNodeTextExp, ISAFObjectAttributeEnum.SAFNodeText
                    lParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "OB") = mData
                    ParamsValue(lParams, "Direction") = index
                    Return MoveRow(lParams)
                Case ISAFObjectAttributeEnum.SAFUseServerCursor
                    Return True
                Case ISAFObjectAttributeEnum.SAFStatusbarText
                    Return False
                Case ISAFObjectAttributeEnum.SAFShowAll
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are assigned by reference through the Attributes
            ' property. Strings and value types go through let_Attributes.
            If IsReference(value) And Not TypeOf value Is String Then
                If IsReference(value) Then
                    mData.Attributes(index) = value
                Else
                    mData.let_Attributes(index, value)
                End If
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Order is set to SortNo before mData.Init so rows load in SortNo order. The result reports
    ''' only the Init call, and the cursor is left on the first row.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        mData.Order = "SortNo"
        Dim ret As Boolean = mData.Init
        mData.LastRec()
        mData.FirstRec()
        Return ret
    End Function
    ''' <summary>
    ''' SortNo must be read from the last row before AddNew, because after AddNew the current row is
    ''' the new empty one. With Init's SortNo order, a last SortNo of 4 gives the new row 5. The
    ''' function returns the result of mData.AddNew.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim newPosition As Integer
        With mData
            .LastRec()
            newPosition = CInt(.Field("SortNo")) + 1
            AddNew = .AddNew
            .Field("SortNo") = newPosition
        End With

    End Function

    ''' <summary>
    ''' Codes is recomputed on every save from Field, Condition and Argument. A throwaway
    ''' WDocumentRow and the list name "WQList" are passed to QueryIDToCode. The inner object then
    ''' saves the row.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim lTempRow As ISAFObject
        lTempRow = mSAFConnect.Parent.NewObject("WDocumentRow")
        'Set codes field
        mData.Field("Codes") = QueryIDToCode(mData.Field("Field"), mData.Field("Condition"), mData.Field("Argument"), lTempRow, "WQList")
        lTempRow = Nothing
        Update = mData.Update
    End Function

    ''' <summary>
    ''' Forwards to MoveRecord from the service functions. Attributes uses it for node text, and
    ''' Execute uses it for the "MoveRow" command.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As ISAFParams)
        MoveRow = MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' Rebuilds the Codes column only when the stored LastStrucChange option is nonzero and below
    ''' 39149 and Action is "Update_View". In every case the call is then passed to mData, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        Dim lVersion As Integer
        Dim lTempRowset As ISAFObject
        Dim lTempRow As ISAFObject
        Dim lCodes As String
        UpdateTableStruc = Nothing
        lVersion = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        If lVersion <> 0 And lVersion < 39149 Then
            Select Case CStr(ParamsValue(pParams, "Action"))
                Case "Update_View"

                    ' When the CodeToID option is 0, Codes is filled with a copy of Argument by a
                    ' single SQL statement over the whole table.
                    If CInt(mSAFConnect.GetOption(0, "SAFQuery", "CodeToID", 0, False)) = 0 Then

                        mSAFConnect.ExecuteSQL("UPDATE " & SAFType & " SET Codes=Argument", SQLExecuteEnum.SAFExecuteNoRecords)
                    Else
                        lTempRow = mSAFConnect.Parent.NewObject("WDocumentRow")
                        ' Otherwise every row is read forward-only from the table named by
                        ' SAFType, and each row's Codes is computed and written separately.
                        lTempRowset = mSAFConnect.Parent.InitObject("SELECT ID, Field, Argument, Condition FROM " & SAFType, "", "", "", SAFRecordSetType.SAFForwardOnly)
                        With lTempRowset
                            Do While Not .EOF
                                'Set codes field
                                lCodes = QueryIDToCode(.Field("Field"), .Field("Condition"), .Field("Argument"), lTempRow, "WQList")
                                ' Single quotes are doubled so the value fits inside the N'...'
                                ' literal: a'b becomes a''b. The row is matched by its ID.
                                mSAFConnect.ExecuteSQL("UPDATE " & SAFType & " SET Codes=N'" & Replace(lCodes, "'", "''") & "' WHERE ID=" & CStr(.Field("ID")), SQLExecuteEnum.SAFExecuteDefault)
                                .NextRec()
                            Loop
                        End With
                        lTempRowset = Nothing
                        lTempRow = Nothing
                    End If
            End Select

        End If
        mData.Execute("UpdateTableStruc", pParams, 0)
        Return UpdateTableStruc
    End Function

    ''' <summary>
    ''' When the caller passes no parameters, a new set is created and a nonzero pID is stored under
    ''' "ID", "1". Because params is ByRef, the caller sees that set. MoveRow and UpdateTableStruc
    ''' are handled here, and every other name goes to mData with pID 0, since any ID is already
    ''' inside params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case "MoveRow"
                Execute = MoveRow(params)
            Case "UpdateTableStruc"
                Execute = UpdateTableStruc(params)
            Case Else
                Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Defines the table schema on mData and is called once from the SAFConnect setter. Clearing
    ''' first means a repeated call rebuilds the field list instead of appending to it.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField
        With mData.Fields
            .Clear()
            'Identity
            lField = .newField
            With lField
                .Name = "ID"
                .FType = SAFDataType.SAFLongInteger
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .IndexType = IndexTypeEnum.SAFIndex
            End With
            .Add(lField)
            'Class Fields
            lField = .newField()
            lField.Name = "SYS_FLAGS"
            lField.FType = SAFDataType.SAFByte
            lField.Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
            .Add(lField)
            lField = .newField()
            lField.Name = "ARGUMENT"
            lField.FType = SAFDataType.SAFString
            lField.Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Add(lField)
            lField = .newField()
            lField.Name = "CODES"
            lField.FType = SAFDataType.SAFString
            lField.Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Add(lField)
            lField = .newField()
            ' CONDITION and FIELD are marked both required and nullable, with a size of 127.
            lField.Name = "CONDITION"
            lField.FType = SAFDataType.SAFText
            lField.Size = 127
            lField.Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Add(lField)
            lField = .newField()
            lField.Name = "FIELD"
            lField.FType = SAFDataType.SAFText
            lField.Size = 127
            lField.Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Add(lField)
            lField = .newField()
            ' SAFINDEX is required but hidden. Nothing else in this class sets it.
            lField.Name = "SAFINDEX"
            lField.FType = SAFDataType.SAFText
            lField.Size = 127
            lField.Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
            .Add(lField)
            lField = .newField()
            ' SORTNO drives the row order set in Init and the numbering in AddNew.
            lField.Name = "SORTNO"
            lField.FType = SAFDataType.SAFLongInteger
            lField.Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Add(lField)


            lField = .newField()
            ' Holds the ID of the owning statement row. It is hidden, protected and carries the
            ' clustered index, and it feeds the link in the WQSTATEMENTROW member below.
            lField.Name = "IDWQSTATEMENTROW"
            lField.FType = SAFDataType.SAFLongInteger
            lField.Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFProtectField) = True
            lField.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFClusteredIndex
            .Add(lField)

            'Member
            lField = .newField()
            ' Property field that links to the WQSTATEMENTROW object as its master. The link query
            ' ID=<?> is paired with a link property that maps the master's ID to this row's
            ' IDWQSTATEMENTROW.
            lField.Name = "WQSTATEMENTROW"
            lField.FType = SAFTypeLibNET.SAFDataType.SAFProperty
            lField.LinkObject = "WQSTATEMENTROW"
            lField.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFMaster
            lField.LinkQuery = "ID=<?>"
            With lField.LinkProperty
                .Name = "ID"
                .Value = "IDWQSTATEMENTROW"
            End With

            .Add(lField)

        End With

        ' The base query reads every column of the WQSTATMCONDITION table.
        mData.Query = "SELECT * FROM WQSTATMCONDITION"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' This name also serves as the table name in the SQL built by UpdateTableStruc.
            Return "WQStatmCondition"
        End Get
    End Property



    ''' <summary>
    ''' This member and the navigation, query and structure members after it forward unchanged to
    ''' mData.
    ''' </summary>
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function


    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function


    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property


    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindNext) As Boolean Implements ISAFObject.Find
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

    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter reads from mData. The setter handles object values, dotted paths and plain values
    ''' differently.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are assigned by reference.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFNullable, True)
                Dim iPos = InStr(1, pIndex, ".", CompareMethod.Binary)

                With CType(mData.Field(Left(pIndex, iPos - 1)), ISAFObject)
                    .Field(Mid(pIndex, iPos + 1)) = value
                End With
            Else
                ' Plain values such as strings and numbers are passed by value through let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData from the connection, makes this object its parent and
    ''' defines its fields. Later assignments replace only mSAFConnect.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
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
    ''' This holds the parent of this object. It is separate from mData.Parent, which points back to
    ''' this object.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property


End Class
