' Exposes a table of rows to COM clients through ISAFObject, handing nearly every call to an inner
' implementation object supplied by the connection. Assigning SAFConnect must come first: it
' creates that inner object, points its Parent back at this wrapper, and builds the field list and
' base query, and until then any member that touches mData fails on Nothing. The field list
' defines an auto-increment ID key, numeric, date and text columns, three mandatory integer
' foreign keys, and three link fields that resolve those keys to related objects. Execute, the
' Field setter, Attributes and IsValid add small local behaviour before delegating, while the
' other members pass straight through. Option Compare Text makes string comparisons in this file
' case-insensitive unless a call asks for binary comparison.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF
''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients created by
''' this ProgId reach the class only through ISAFObject, which is why every member is a Private
''' implementation.
''' </summary>
<ProgId("WPTaxRetINF11Row_NET.WPTaxRetINF11Row")>
<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)> _
Public Class WPTaxRetINF11Row
    Implements ISAFObject

    'local variable(s) to hold property value(s)
    Private mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Created once, in the SAFConnect setter, and never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject     'Repository member που υλοποιεί όλες τις μεθόδους και ιδιότητες
    Private mParent As ISAFObject   'Pointer στο container object της κλάσης

    ''' <summary>
    ''' Filled only when IsValid fails, with the inner object's error text, and read back through
    ''' the SAFObjectErrorDescriptionAttr attribute; a later successful validation leaves the old
    ''' text in place.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so when the caller passes none, the caller's variable receives the newly
    ''' created params; a pID passed alongside existing params is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' For example Execute("x", Nothing, 42) builds fresh params carrying ID 42, while a
            ' pID of 0 leaves them empty.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' No name is matched here, so every call reaches mData.Execute with the params prepared
        ' above.
        Select Case name

        End Select 'name
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears the inner field collection before adding fields, so a repeated call rebuilds the list
    ''' rather than appending to it; it finishes by setting the base query.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As ISAFField
        With mData.Fields
            .Clear()
            vField = .newField
            With vField
                .Name = "ID"
                .FType = SAFDataType.dTypeInteger
                ' ID is the auto-increment primary key, matching the Primary and Clustered entries
                ' that the SAFObjectAddParams attribute reports.
                .Attributes(ISAFFieldAttributeEnum.SAFAutoIncrementField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFTransactionField) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndexType
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.dTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFTransactionField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                ' Every numeric column added from here through V9REF is an extended-type search
                ' field.
                .Name = "V10"
                .FType = SAFDataType.dTypeExtended
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V10REF"
                .FType = SAFDataType.dTypeExtended
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V11"
                .FType = SAFDataType.dTypeExtended
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V11REF"
                .FType = SAFDataType.dTypeExtended
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V2"
                .FType = SAFDataType.dTypeString
                ' V2 is the only text column and the only nullable one, limited to 127 characters.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFNullableField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V5"
                .FType = SAFDataType.dTypeExtended
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V8"
                .FType = SAFDataType.dTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V9"
                .FType = SAFDataType.dTypeExtended
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "V9REF"
                .FType = SAFDataType.dTypeExtended
                .Attributes(ISAFFieldAttributeEnum.SAFSearchField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                ' IDWPTAXRETINF11 and IDGRCOMPANY get secondary indexes that match the two named
                ' indexes in SAFObjectAddParams, while IDWROECD is mandatory but has no index.
                .Name = "IDWPTAXRETINF11"
                .FType = SAFDataType.dTypeInteger
                .Attributes(ISAFFieldAttributeEnum.SAFTransactionField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndexType
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "IDWROECD"
                .FType = SAFDataType.dTypeInteger
                .Attributes(ISAFFieldAttributeEnum.SAFTransactionField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.dTypeInteger
                .Attributes(ISAFFieldAttributeEnum.SAFTransactionField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndexType
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                ' Each link field joins the linked object's ID to one of this row's key columns
                ' through the "ID=<?>" query; the Field setter splits dotted names like
                ' "WPTAXRETINF11.x" so they write through these links.
                .Name = "WPTAXRETINF11"
                .FType = SAFDataType.dTypeLink
                .LinkObject = "WPTAXRETINF11"
                .LinkAttributes = LinkAttributeEnum.SAFChildLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTAXRETINF11"
                End With 'vField.LinkProperty
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "WROECD"
                .FType = SAFDataType.dTypeLink
                .LinkObject = "WROECD"
                .LinkAttributes = LinkAttributeEnum.SAFChildLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWROECD"
                End With 'vField.LinkProperty
            End With 'vField
            .Add(vField)
            vField = .newField
            With vField
                .Name = "GRCOMPANY"
                .FType = SAFDataType.dTypeLink
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFChildLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With 'vField.LinkProperty
            End With 'vField
            .Add(vField)
        End With 'mData.Fields
        ' Selects every column of the table; the Query, Filter and Order setters can change this
        ' later.
        mData.Query = "SELECT * FROM WPTAXRETINF11ROW"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WPTaxRetINF11Row"
        End Get
    End Property

    ''' <summary>
    ''' This and the navigation and editing members that follow return the inner object's result
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Defaults are forwarded as given: member query on, deep and local queries off.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' A rows value of -1 is passed along as is, along with the start position, field list and
    ''' bookmark flag.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes the late-bound assignment through the Field property setter, so it gets the same
    ''' reference and dotted-path handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal pValue As Object)
            Dim pos As Integer
            ' Object references other than strings are assigned as objects; strings and plain
            ' values go on to the path check below.
            If IsReference(pValue) AndAlso (Not TypeOf pValue Is String) Then
                mData.Field(pIndex) = pValue
            Else
                ' Binary comparison finds the first dot; for "GRCOMPANY.NAME" pos is 10, so Left
                ' gives "GRCOMPANY" and Mid gives "NAME".
                pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                If pos > 0 Then
                    ' The SAFUpdatePath attribute is switched on before the write through the
                    ' linked object and is not switched off here.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFUpdatePath, True)
                    ' The prefix must name a field whose value is an ISAFObject, such as one of
                    ' the link fields; otherwise CType throws InvalidCastException.
                    With CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                        .Field(Mid(pIndex, pos + 1)) = pValue
                    End With
                Else
                    mData.let_Field(pIndex, pValue)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' The result always equals the inner object's IsValid, because the EOF branch is reached only
    ''' when valid is already True; the only added effect is copying the error text on failure.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim valid As Boolean

            valid = CType(mData, ISAFObject).IsValid
            If Not valid Then
                ' Copied here so the error text can still be read through this wrapper's
                ' Attributes after the failed check.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectErrorDescriptionAttr)
                Return False
            ElseIf CType(mData, ISAFObject).EOF Then
                Return True
            Else
                Return valid
            End If

        End Get
    End Property

    '----------------------------Bookmark---------------------------------------
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    '-----------------------------Attributes------------------------------------
    Private Sub ISAFObject_let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' A few attributes are answered locally and the rest come from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As SAFParamsTypeLib.ISAFParams
            Select Case index
                ' Builds fresh params on each read, describing the indexes: clustered and primary
                ' on ID, plus two named secondary indexes of one field each, in line with
                ' InitFields.
                Case ISAFObjectAttributeEnum.SAFObjectAddParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_WPTaxRetINF11Row_IDWPTAXRETINF11", "Field_1") = "IDWPTAXRETINF11"
                    ParamsValue(params, "I_WPTaxRetINF11Row_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ISAFObject_Attributes = params
                ' Returns this wrapper's copy of the error text, not the inner object's.
                Case ISAFObjectAttributeEnum.SAFObjectErrorDescriptionAttr
                    ISAFObject_Attributes = mErrorDescription
                ' SAFObjectEmptyAttr and SAFObjectUpdateAttr always read False here, whatever the
                ' inner object holds.
                Case ISAFObjectAttributeEnum.SAFObjectEmptyAttr
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectUpdateAttr
                    ISAFObject_Attributes = False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Applies the same split between object references and values as the Field setter;
            ' because every write goes to mData, setting one of the locally answered attributes
            ' does not change what the getter returns.
            If IsReference(Value) AndAlso (Not TypeOf Value Is String) Then mData.Attributes(index) = Value Else mData.let_Attributes(index, Value)
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        'Pointer στο connector
        Get
            ' Returns the connection most recently assigned.
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(pVal As ISAFConnect)
            ' Each assignment replaces the stored connection, but only the first one creates
            ' mData, so later assignments do not reach the inner object's SAFConnect.
            mSAFConnect = pVal
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are given to the inner object before InitFields builds the
                ' field list on it.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' Set by the containing object; this wrapper keeps it and does not pass it to mData.
            ISAFObject_Parent = mParent
        End Get
        Set(pVal As ISAFObject)
            mParent = pVal
        End Set
    End Property

End Class
