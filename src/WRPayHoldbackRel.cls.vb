' Wraps a generic SAF data object, taken from the connection, as the business object for the
' WRPayHoldbackRel table, where each row pairs two WRPAYHOLDBACK records through two foreign-key
' columns. Assigning SAFConnect creates the inner object once and calls InitFields to define the
' columns, the two linked-object fields and the base query. After that, almost every ISAFObject
' member forwards to the inner object. Execute handles only UpdateTableStruc itself, which deletes
' rows lacking either key before passing the structure update on. Attributes answers the index
' layout, error text and detach flags locally and forwards every other attribute.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
<ClassInterface(ClassInterfaceType.None),
 ComVisible(True), ComDefaultInterface(GetType(ISAFObject)),
 ProgId("WRPayHoldbackRel_NET.WRPayHoldbackRel")> Public Class WRPayHoldbackRel
    Implements ISAFObject
    ''' <summary>
    ''' Connection supplied through the SAFConnect property; Execute and Attributes use its Parent
    ''' to create fresh parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that nearly every member delegates to; it stays Nothing until
    ''' SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner object reports invalid data, and returned by Attributes for
    ''' ISAFObjAttErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Reads LastStrucChange with a default of 0. Cleanup runs only when that value is nonzero and
    ''' below 38421, Action is Update_Table, and the table exists. For example, 38000 runs it, while
    ''' 0 or 38421 skips it.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        Dim lStrucVersion As Integer

        lStrucVersion = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0)

        If lStrucVersion <> 0 And lStrucVersion < 38421 Then
            ' Under Option Compare Text this comparison ignores case, so "update_table" matches
            ' too.
            If SAFServFunctions.ParamsValue(pParams, "Action") = "Update_Table" Then
                ' Removing rows with a null key keeps stored data in line with InitFields, which
                ' marks both key columns as must-enter.
                If SAFServFunctions.ExistsTable(mSAFConnect, "WRPayHoldbackRel") Then
                    ' Erasing incongruent rows
                    mSAFConnect.ExecuteSQL("DELETE FROM WRPayHoldbackRel WHERE IDWRPayHoldback IS NULL OR IDNotCountHoldback IS NULL")
                End If

            End If
        End If

        ' The inner object gets the structure update whether or not the cleanup branch ran.
        mData.Execute("UpdateTableStruc", pParams)

    End Function

    ''' <summary>
    ''' Dispatches named commands. Only UpdateTableStruc is handled here, and every other name goes
    ''' straight to the inner object. Because params is ByRef, a parameter object created here is
    ''' handed back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, _
    Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is used only when no params were passed; it is stored as ID under sub-key "1".
            ' When the caller supplies params, pID is ignored.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
        End Select
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Rebuilds the field list from scratch and sets the base query. It runs once, from the
    ''' SAFConnect setter, when the inner object is created. The two object fields refer to
    ''' IDWRPAYHOLDBACK and IDNOTCOUNTHOLDBACK by name in LinkProperty.Value, so renaming a key
    ''' column means changing the matching link too.
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As ISAFFields
        Dim lField As ISAFField
        lFields = mData.Fields
        lFields.Clear()

        lField = lFields.newField
        With lField
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttMustEnter) = True
            ' The unique index on ID matches the Primary and Clustered entries that Attributes
            ' reports for ISAFObjAttClusterProperties.
            .IndexType = IndexTypeEnum.IndexTypeUnique
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttMustEnter) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "IDWRPAYHOLDBACK"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttMustEnter) = True
            .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttForeignKey) = True
            ' This non-unique index corresponds to the I_WRPayHoldbackRel_IDWRPAYHOLDBACK entry
            ' built in Attributes.
            .IndexType = IndexTypeEnum.IndexTypeNonUnique
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "IDNOTCOUNTHOLDBACK"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttMustEnter) = True
            .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttForeignKey) = True
            .IndexType = IndexTypeEnum.IndexTypeNonUnique
        End With
        lFields.Add(lField)
        ' Object field that loads the WRPAYHOLDBACK record whose ID equals this row's
        ' IDWRPAYHOLDBACK, with the value filling the placeholder in LinkQuery.
        lField = lFields.newField
        With lField
            .Name = "WRPAYHOLDBACK"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WRPAYHOLDBACK"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYHOLDBACK"
            End With
        End With
        lFields.Add(lField)

        ' Links to the same WRPAYHOLDBACK object type, but is keyed by IDNOTCOUNTHOLDBACK, so one
        ' row ties together two records of the same kind. LinkAttributes carries the same 16384 as
        ' the field above.
        lField = lFields.newField
        With lField
            .Name = "NOTCOUNTHOLDBACK"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WRPAYHOLDBACK"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDNOTCOUNTHOLDBACK"
            End With
        End With
        lFields.Add(lField)

        mData.Query = "SELECT * FROM WRPAYHOLDBACKREL"

    End Sub

#Region " implementación de ISAFObject "


    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WRPayHoldbackRel"
        End Get
    End Property

    ''' <summary>
    ''' This member and the forwarding members after it rely on mData, so SAFConnect must be
    ''' assigned before any of them is called.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init

        Return mData.Init

    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew

        ISAFObject_AddNew = mData.AddNew


    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update

        ISAFObject_Update = mData.Update

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate

        Return mData.CancelUpdate

    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete

        Return mData.Delete

    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move

        Return mData.Move(off, start)

    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec

        Return mData.FirstRec

    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec

        Return mData.LastRec

    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec

        Return mData.PrevRec

    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec

        Return mData.NextRec

    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get

            Return mData.Count

        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery

        Return mData.Requery(memberQuery, deep, localQuery)

    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find

        Return mData.Find(vFind, direction)


    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure

        Return mData.ChangeStructure(newFields)


    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get

            Return mData.LinkProperty

        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows

        Return mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get

            Return mData.Fields

        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter, so dotted names and object values get the same handling as
    ''' a direct property assignment.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field

        ' Agregado nuevo para manejar objeto como propiedad
        ISAFObject_Field(pIndex) = pValue
        Exit Sub

    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get

            Return mData.Field(pIndex)

        End Get
        Set(ByVal Value As Object)

            ' Object values, excluding strings, are assigned as references on the inner field.
            ' Strings and other plain values go through let_Field or the dotted-path branch.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' Only the first dot splits the name. For "WRPAYHOLDBACK.X", curPos is 14, Left
                ' gives "WRPAYHOLDBACK" and Mid gives "X". A longer path such as "A.B.C" becomes
                ' "A" and "B.C", and the linked object handles the remainder.
                If InStr(1, pIndex, ".") > 0 Then
                    ' The link-recursive attribute is set on the inner object before the linked
                    ' object is read and written.
                    mData.let_Attributes(ISAFObjectAttributeEnum.ISAFObjAttLinkRecursive, True)
                    Dim curPos As Integer
                    curPos = InStr(1, pIndex, ".")
                    CType(mData.Field(Left$(pIndex, curPos - 1)), ISAFObject).Field(Mid$(pIndex, curPos + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get

            Return mData.Order

        End Get
        Set(ByVal Value As String)

            mData.Order = Value

        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get

            Return mData.Filter

        End Get
        Set(ByVal Value As String)

            mData.Filter = Value

        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get

            Return mData.Query

        End Get
        Set(ByVal Value As String)

            mData.Query = Value

        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get

            Return mData.BOF

        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get

            Return mData.EOF

        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get

            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                ' Copies the inner object's error text so that
                ' Attributes(ISAFObjAttErrorDescription) on this wrapper can report it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAFObjAttErrorDescription)
                Exit Property
            End If
            If mData.EOF Then
                Return True
            End If
            Return ISAFObject_IsValid
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get

            Return mData.Bookmark

        End Get
        Set(ByVal Value As Object)

            mData.Bookmark = Value

        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes

        ISAFObject_Attributes(pIndex) = pValue
        Exit Sub

    End Sub

    ''' <summary>
    ''' The four attributes handled in the Select are answered here and never reach the inner
    ''' object; all others are forwarded.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim params As ISAFParams

            Select Case index
                Case ISAFObjectAttributeEnum.ISAFObjAttClusterProperties
                    ' A new params object is built on each read. It names ID as clustered and
                    ' primary, and adds one single-field index per key column, matching the
                    ' non-unique indexes declared in InitFields.
                    params = CType(mSAFConnect.Parent.newISAFParams, ISAFParams)
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_WRPayHoldbackRel_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
                    SAFServFunctions.ParamsValue(params, "I_WRPayHoldbackRel_IDNOTCOUNTHOLDBACK", "Field_1") = "IDNOTCOUNTHOLDBACK"
                    Return params
                Case ISAFObjectAttributeEnum.ISAFObjAttErrorDescription
                    ' Returns the text captured by the last invalid IsValid check, or an empty
                    ' string if none has failed yet.
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.ISAFObjAttDeleteOnDetachLink
                    Return False
                Case ISAFObjectAttributeEnum.ISAFObjAttRefreshOnDetachLink
                    Return False
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)

            ' Uses the same split as the Field setter: reference objects are assigned directly,
            ' while strings and plain values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get

            Return mData.Tag

        End Get
        Set(ByVal Value As Object)

            mData.Tag = Value

        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get

            Return mSAFConnect

        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)

            ' The connection is replaced on every assignment, but the inner object is created and
            ' initialised only the first time. It keeps the connection it received then.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object gets this wrapper as its parent, plus its connection, before
                ' InitFields defines its fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Only stored here; it is not passed on to the inner object, whose parent is always this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

#End Region
End Class
