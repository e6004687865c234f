' Wraps an inner generic SAF data object, held in mData, as a COM-visible ISAFObject for the
' WPTaxReturnL7T2 table, and passes almost every navigation, edit and property call straight
' through to it. SAFConnect must be assigned first: that setter creates the inner object, makes
' this class its parent and builds the field list and query through InitFields, and nearly every
' other member dereferences mData. Execute handles two named actions here and forwards every other
' name to the inner object. Option Compare Text makes string equality and Select Case in this file
' case-insensitive, so "update_table" or "afterupdate" match as well.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("WPTaxReturnL7T2_NET.WPTaxReturnL7T2")>
<ComVisible(True)>
Public Class WPTaxReturnL7T2
    Implements ISAFObject
    ''' <summary>
    ''' Connection supplied through the SAFConnect setter, which is also where mData is created.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work; it is Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner object reports invalid, and read back through
    ''' Attributes(SAFObjectDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Before delegating, this saves the rows of an older table layout into tmpWPTaxReturnL7T2 and
    ''' drops the table, but only when all three guards pass: a recorded structure date exists, it
    ''' is earlier than the fixed serial, and the Action param is "Update_Table".
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)

        Dim dateInBase As Date
        ' The stored option is read as an OLE Automation date serial, with a default of 0 when it
        ' is absent, and is converted with CInt before becoming a Date.
        dateInBase = Date.FromOADate(CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)))
        ' A serial of 0 means no structure change was recorded, so the migration is skipped.
        ' Because And does not short-circuit in VB, both comparisons are always evaluated.
        If dateInBase <> Date.FromOADate(0) And dateInBase < Date.FromOADate(38673) Then
            If CStr(ParamsValue(pParams, "Action")) = "Update_Table" Then
                ' The copy goes ahead only when RunQuery returns True for a query that names
                ' columns V9 and V10.
                If RunQuery(mSAFConnect, "SELECT V9, V10 FROM WPTaxReturnL7T2") Then
                    ' Reusing an existing temp table means emptying it first, so that rows from an
                    ' earlier run are not copied twice.
                    If ExistsTable(mSAFConnect, "tmpWPTaxReturnL7T2") Then
                        mSAFConnect.ExecuteSQL("DELETE FROM tmpWPTaxReturnL7T2", SQLExecuteEnum.SQLExec_None)
                    Else
                        mSAFConnect.ExecuteSQL("CREATE TABLE tmpWPTaxReturnL7T2 (V1 nvarchar(255), V2 nvarchar(255), V3 nvarchar(255), V4 nvarchar(255), V5 money, V6 datetime, V7 int, V8 int, V9 datetime, V10 money)", SQLExecuteEnum.SQLExec_None)
                    End If
                    ' The copy must finish before the DROP below; otherwise the rows are lost.
                    ' This statement runs with SQLExec_CurrentCluster, while the other statements
                    ' use SQLExec_None.
                    mSAFConnect.ExecuteSQL("INSERT INTO tmpWPTaxReturnL7T2 (V1, V2, V3, V4, V5, V6, V7, V8, V9, V10) SELECT V1, V2, V3, V4, V5, V6, V7, V8, V9, V10 FROM WPTaxReturnL7T2", SQLExecuteEnum.SQLExec_CurrentCluster)

                    ' The OBJECT_ID check with type 'U' keeps the DROP from failing when no user
                    ' table of that name exists.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'WPTaxReturnL7T2', N'U') IS NOT NULL DROP TABLE WPTaxReturnL7T2", SQLExecuteEnum.SQLExec_None)
                End If
            End If
        End If

        ' The inner object's UpdateTableStruc always runs, whether or not the migration branch
        ' above ran.
        mData.Execute("UpdateTableStruc", pParams, 0)
    End Function

    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        ' Reference fields are recalculated only when at least one "ID" value is present. For ID
        ' 42 the filter passed on is "ID=42", built from the "ID" entry at index "1".
        If ParamsCount(pParams, "ID") >= 1 Then
            CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" & _
                CStr(ParamsValue(pParams, "ID", "1")))
        End If
    End Function

    ''' <summary>
    ''' Because params is ByRef, a params object created here when the caller passed Nothing goes
    ''' back to the caller. A nonzero pID is stored under "ID" index "1", the same slot AfterUpdate
    ''' reads. For example, Execute("AfterUpdate", Nothing, 42) recalculates the row with ID=42.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If IsNothing(params) Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case Else
                ' Every other action name goes to the inner object unchanged, with pID 0, since
                ' any ID already sits in params.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Runs once, from the first SAFConnect assignment, and defines the layout the inner object
    ''' works with. Clear comes first so that the list never holds duplicate definitions.
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As ISAFFields
        lFields = mData.Fields
        With lFields
            .Clear()
            Dim field As ISAFField
            field = lFields.newField()
            With field
                ' ID is unique, protected and the primary index. This matches the Clustered and
                ' Primary values that Attributes returns for SAFObjectClusteredIndex.
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnique) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldProtected) = True
                .IndexType = IndexTypeEnum.DBPrimaryIndex
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldProtected) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V1"
                .FType = SAFDataType.SAFString
                ' String sizes are 127 for V1, V3 and V4 and 3 for V2; V1, V3 and V4 are also
                ' marked required.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V2"
                .FType = SAFDataType.SAFString
                .Size = 3
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V3"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V4"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V5"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V6"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V7"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V7REF"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V8"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

            field = lFields.newField()
            With field
                .Name = "V8REF"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEditable) = True
            End With
            .Add(field)

        End With

        ' All columns are selected, so the table must hold columns that match the fields defined
        ' above.
        mData.Query = "SELECT * FROM WPTAXRETURNL7T2"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The SAF type name, which AfterUpdate also passes to CalculateRefFields.
            Return "WPTaxReturnL7T2"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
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
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' The let_ form routes through the Field property so that both setter paths apply the same
        ' rules.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are assigned to the inner field by reference. Plain
            ' values go through let_Field or the dotted-path branch below.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name such as "Owner.Name" sets a field on a joined object. For it, p is
                ' 6, the inner field "Owner" must hold an ISAFObject, and "Name" is set on that
                ' object. Only the first dot splits the name; the rest after it is passed on
                ' whole.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The join attribute is switched on before the joined object is changed.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectJoinFieldsOther, True)
                    Dim p As Integer
                    p = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim lObj As ISAFObject
                    lObj = mData.Field(Left(pIndex, p - 1))
                    lObj.Field(Mid(pIndex, p + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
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
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's description is copied only on failure, so a later read of
            ' SAFObjectDescription returns the most recent failure text. When the object is valid,
            ' both the EOF path and the normal path return True.
            Dim res As Boolean
            res = mData.IsValid
            If Not res Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return res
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

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Five attributes are answered by this class itself, and every other index is
            ' forwarded to the inner object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectClusteredIndex
                    Dim p As ISAFParams
                    p = mSAFConnect.Parent.newISAFParams
                    ' Both the clustered and the primary index are on ID, which matches the field
                    ' definition in InitFields.
                    ParamsValue(p, "Clustered") = "ID"
                    ParamsValue(p, "Primary") = "ID"
                    Return p
                Case ISAFObjectAttributeEnum.SAFObjectDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjectEmptyReferenceAllowed
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectEOFBOF
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectVersion
                    Return 3128
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' The same split between reference and value is used as in the Field setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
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
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' The inner object is created only on the first assignment. A later assignment
            ' replaces mSAFConnect but leaves mData and its connection as they were.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and connection are set on the inner object before InitFields runs, and
                ' InitFields then uses mData.Fields.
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
