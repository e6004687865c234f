' Exposes a formula table (ID, SYS_FLAGS, RECORD_STATE, CODE, DXCODE, FORMULA, NAME, TS) as a
' COM-visible ISAFObject by wrapping an inner data object held in mData, to which almost every
' member delegates. Assigning SAFConnect must come first: it creates mData, points the inner
' object back at this wrapper and builds the field list and query, and every member except SAFType
' and Parent dereferences mData. Update adds its own steps before saving: it fills or overwrites
' DXCODE, stamps TS, clears one SYS_FLAGS bit and rejects duplicate keys. The Attributes getter
' answers index layout, relations, delete, lock, help id and error text itself and forwards
' everything else. Option Compare Text makes the string comparisons and the Select Case here
' case-insensitive.
Option Compare Text
Option Explicit Off
Option Strict Off
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
<ProgId("WRFormula_NET.WRFormula")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class WRFormula
    Implements ISAFObject
    ''' <summary>
    ''' Connection to the host; its Parent supplies translations and new parameter collections, and
    ''' it holds the user options read in Update.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner data engine object; stays Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text produced by IsValid or Update; Attributes(AErrorDescription) returns this
    ''' value.
    ''' </summary>
    Dim mErrorDescription As String = ""

#Region "Validation"
    ''' <summary>
    ''' Checks run in order: an invalid inner object fails with its own message, a position at EOF
    ''' passes with no field checks, and otherwise Code must be present and non-empty.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.AErrorDescription)
                ISAFObject_IsValid = False
            ElseIf mData.EOF Then
                ISAFObject_IsValid = True
            ElseIf IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is the translated field name directly followed by the translated
                ' error text, with no separator added.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.Original, SAFLanguageEnum.User) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.Original, SAFLanguageEnum.User)
                ISAFObject_IsValid = False
            Else

                ISAFObject_IsValid = True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Every command name is forwarded to the inner object, because the Select Case holds only Case
    ''' Else. A params collection this method creates goes back to the caller through ByRef.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A nonzero pID counts as True and is stored as "ID" under "1"; a collection passed in
            ' by the caller is never changed.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Defines the record layout: ID is the auto-increment unique key, SYS_FLAGS and TS are also
    ''' marked as keys, and CODE and DXCODE are required, visible and indexed. The query is set
    ''' after all fields are added.
    ''' </summary>
    Private Sub InitFields()
        Dim f As ISAFField
        With mData.Fields
            ' Clearing first means the list holds only the eight fields added below, whatever the
            ' inner object held before.
            .Clear()
            f = .newField : With f
                .Name = "ID" : .FType = SAFDataType.AutoIncrement
                .Attributes(ISAFFieldAttributeEnum.AEditable) = True
                .Attributes(ISAFFieldAttributeEnum.AKey) = True
                .IndexType = IndexTypeEnum.Unique
            End With
            .Add(f)
            f = .newField : With f
                .Name = "SYS_FLAGS" : .FType = SAFDataType.Integer
                .Attributes(ISAFFieldAttributeEnum.AKey) = True
            End With
            .Add(f)
            f = .newField : With f
                .Name = "RECORD_STATE" : .FType = SAFDataType.AnsiChar
                .Size = 1 : .Attributes(ISAFFieldAttributeEnum.AVisible) = True
            End With
            .Add(f)
            f = .newField : With f
                .Name = "CODE" : .FType = SAFDataType.AnsiChar
                .Size = 127 : .Attributes(ISAFFieldAttributeEnum.ARequired) = True
                .Attributes(ISAFFieldAttributeEnum.AVisible) = True
                .IndexType = IndexTypeEnum.Index
            End With
            .Add(f)
            f = .newField : With f
                .Name = "DXCODE" : .FType = SAFDataType.AnsiChar
                .Size = 127 : .Attributes(ISAFFieldAttributeEnum.ARequired) = True
                .Attributes(ISAFFieldAttributeEnum.AVisible) = True
                .IndexType = IndexTypeEnum.Index
            End With
            .Add(f)
            f = .newField : With f
                .Name = "FORMULA" : .FType = SAFDataType.AnsiChar
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.AVisible) = True
            End With
            .Add(f)
            f = .newField : With f
                .Name = "NAME" : .FType = SAFDataType.AnsiChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ARequired) = True
                .Attributes(ISAFFieldAttributeEnum.AVisible) = True
            End With
            .Add(f)
            f = .newField : With f
                .Name = "TS" : .FType = SAFDataType.Timestamp
                .Attributes(ISAFFieldAttributeEnum.AKey) = True
            End With
            .Add(f)

        End With
        ' Reads the whole WRFORMULA table; Filter, Order and Query can change this later through
        ' the properties below.
        mData.Query = "SELECT * FROM WRFORMULA"
    End Sub
#Region "Interface ISAFObject"

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name, returned without touching mData.
            ISAFObject_SAFType = "WRFormula"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Plain delegation; the field list was already built when SAFConnect was assigned.
        ISAFObject_Init = mData.Init()

    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Prepares the current record before it is saved. DXCode is filled or overwritten, TS is set
    ''' to the current time, SYS_FLAGS is adjusted, and only then is uniqueness checked.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim msgerror As String
        ' An empty DXCode is always generated by GetDXCode. The UpdateRegisterXML user option
        ' applies only when DXCode already has a value, and it then replaces DXCode with Code.
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' X And (X Xor 256) clears bit 256 and keeps the other bits. For example, 260 gives 260
        ' And 4 = 4, and 4 gives 4 And 260 = 4.
        mData.let_Field("SYS_FLAGS", (CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)))

        ' A duplicate CODE or DXCODE cancels the pending edit and exits, so the function returns
        ' False. The message goes to the data engine's attributes and to mErrorDescription.
        msgerror = SAFServFunctions.CheckUniqueFields(mData)
        If msgerror <> "" Then
            ISAFObject_CancelUpdate()
            mErrorDescription = msgerror
            mData.Attributes(ISAFObjectAttributeEnum.AErrorNumber) = False
            mData.Attributes(ISAFObjectAttributeEnum.AErrorDescription) = msgerror
            Exit Function
        End If

        ' Reached only when CheckUniqueFields returned an empty string; the result is the inner
        ' object's Update result.
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal [start] As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Offset and start are passed unchanged, so their meaning is defined by the inner object.
        ISAFObject_Move = mData.Move(off, [start])
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec

    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec

    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec

    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec

    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ' Record count as reported by the inner object.
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The defaults (member query on, deep off, local off) apply when a caller omits them.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)

    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ' The search string and direction go straight to the inner object.
        ISAFObject_Find = mData.Find(vFind, direction)

    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' Passes the new field set to the inner object; the fields built by InitFields are not
        ' re-added here.
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)

    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal [start] As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default of -1 rows and the other arguments are passed through unchanged.
        ISAFObject_GetRows = mData.GetRows(rows, [start], fields, includeBookmarks)

    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routing through the Field setter means dotted paths and object values are handled the same
    ''' way for both entry points.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are assigned with reference assignment. Strings and
            ' values go through let_Field.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Field(pIndex) = Value
            ElseIf (InStr(1, pIndex, ".", CompareMethod.Binary) > 0) Then
                ' Access to a field of one member of the object
                ' We receive strings like this: FieldPerson.Contact.Name
                mData.let_Attributes(ISAFObjectAttributeEnum.AFields, True)
                ' Only the first dot splits the path. For "FieldPerson.Contact.Name", i = 12, the
                ' member field is "FieldPerson", and "Contact.Name" goes to that member's own
                ' Field, which may split it again.
                Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The named field must hold an ISAFObject; the rest of the path is assigned on
                ' that member.
                With CType(mData.Field(Left(pIndex, i - 1)), ISAFObject)
                    .Field(Mid(pIndex, i + 1)) = Value
                End With
            Else
                mData.let_Field(pIndex, Value)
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

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Some attribute indexes are answered here and the rest come from the inner object. The setter
    ''' always writes to the inner object, so a value set for an index answered here is not returned
    ''' by this getter.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The returned parameter collection describes the clustered and primary index on ID
            ' and two unique indexes, U_WRFormula_CODE on CODE and U_WRFormula_DXCODE on DXCODE.
            If index = ISAFObjectAttributeEnum.AClusteredIndex Then
                Dim params As ISAFParams
                params = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                SAFServFunctions.ParamsValue(params, "U_WRFormula_CODE", "Unique") = True
                SAFServFunctions.ParamsValue(params, "U_WRFormula_CODE", "Field_1") = "CODE"
                SAFServFunctions.ParamsValue(params, "U_WRFormula_DXCODE", "Unique") = True
                SAFServFunctions.ParamsValue(params, "U_WRFormula_DXCODE", "Field_1") = "DXCODE"
                ISAFObject_Attributes = params
            ElseIf index = ISAFObjectAttributeEnum.ARelations Then
                ' Each row gives a table name, one of its columns that refers to a formula, and a
                ' flag. There are 17 rows: the first 13 have True and the last 4, for WPPersonRows
                ' and WPTimeSheet, have False.
                Dim l(,) As Object = New Object(,) _
                    {{"WRPayAccount", "IDWRFORMULA", True}, _
                     {"WRPayAccount", "IDDAYFORMULA", True}, _
                     {"WRPayAccount", "IDHOURFORMULA", True}, _
                     {"WRPayHoldback", "IDHOURFORMULA", True}, _
                     {"WRPayHoldback", "IDWRFORMULA", True}, _
                     {"WRPayHoldback", "IDDAYFORMULA", True}, _
                     {"WRPersonAccount", "IDWRFORMULA", True}, _
                     {"WRPersonAccount", "IDHOURFORMULA", True}, _
                     {"WRPersonAccount", "IDDAYFORMULA", True}, _
                     {"WRPersonHoldback", "IDWRFORMULA", True}, _
                     {"WRPersonHoldback", "IDHOURFORMULA", True}, _
                     {"WRPersonHoldback", "IDDAYFORMULA", True}, _
                     {"WDocumentRow", "IDWRFORMULA", True}, _
                     {"WPPersonRows", "IDHOURFORMULA", False}, _
                     {"WPPersonRows", "IDDAYFORMULA", False}, _
                     {"WPPersonRows", "IDWRFORMULA", False}, _
                     {"WPTimeSheet", "IDWRFORMULA", False}}
                ISAFObject_Attributes = l
            ElseIf index = ISAFObjectAttributeEnum.AErrorDescription Then
                ' Returns only the message last set by IsValid or Update here. It is not read from the data
                ' engine.
                Return mErrorDescription
            ElseIf index = ISAFObjectAttributeEnum.ADelete Then
                ' ADelete and ALock always return False, whatever the inner object holds.
                ISAFObject_Attributes = False
            ElseIf index = ISAFObjectAttributeEnum.ALock Then
                ISAFObject_Attributes = False
            ElseIf index = ISAFObjectAttributeEnum.AHelpId Then
                ' Fixed help identifier returned for this object type.
                ISAFObject_Attributes = 3179
            Else
                ISAFObject_Attributes = mData.Attributes(index)
            End If
        End Get
        Set(ByVal Value As Object)
            ' Same rule as the Field setter: object references are assigned directly and all other
            ' values go through let_Attributes.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on the inner object, not on this wrapper.
            ISAFObject_Tag = mData.Tag

        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The connection is stored on every assignment. The inner object is created and
            ' InitFields runs only the first time, so a later connection is not passed on to
            ' mData.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Setting Parent to Me lets the inner object refer back to this wrapper rather
                ' than to itself.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            ' Parent is kept only in this wrapper and is not forwarded to mData.
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
