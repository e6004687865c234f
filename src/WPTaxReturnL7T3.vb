' Wraps a generic data object taken from the connection and exposes it to COM clients as an
' ISAFObject of type WPTaxReturnL7T3; nearly every interface member simply forwards to that inner
' object. Assigning SAFConnect must happen first, because it creates the inner object, points it
' back at this wrapper and builds the field layout in InitFields. Execute routes two action names,
' AfterUpdate and UpdateTableStruc, to local methods that add work such as reference-field
' recalculation or moving table data through temp tables, and passes every other name to the inner
' object. The Attributes getter overrides a few values, and Option Compare Text makes this file's
' string comparisons, including the Select Case on action names, case-insensitive.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("WPTaxReturnL7T3_NET.WPTaxReturnL7T3")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPTaxReturnL7T3
    Implements ISAFObject
    ''' <summary>
    ''' Set only through the SAFConnect property; it is Nothing until then, so any member that
    ''' reaches for options, SQL or new params before that assignment fails.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' mData is the inner object that almost all members delegate to and is created once in the
    ''' SAFConnect setter; mParent is only stored and returned by Parent and is never passed to
    ''' mData.
    ''' </summary>
    Private mData As ISAFObject, mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid from the inner object's error attribute and handed out through
    ''' Attributes(sfoErrorDescription); it keeps its last value until the next failed validation.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Migration runs only when the stored structure-change number is nonzero and below 38673, and
    ''' what it does depends on the Action parameter. Whatever branch runs or is skipped, the call
    ''' is then forwarded to the inner object, and the function itself returns Nothing.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        'update table struc
        Dim version As Integer
        UpdateTableStruc = Nothing
        ' GetOption is given 0 as its default, and a result of 0 skips migration just like a high
        ' value does: 0 skips, 38000 migrates, 38673 skips.
        version = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        If version <> 0 And version < 38673 Then
            If ParamsValue(pParams, "Action") = "Update_Table" Then
                'copy to tmp table
                If RunQuery(mSAFConnect, "SELECT DocDate, Amount FROM WPTaxReturnL7T3") = True Then
                    ' Reusing an existing temp table means emptying it first, so rows left by an
                    ' earlier run are not copied a second time.
                    If ExistsTable(mSAFConnect, "tmpWPTaxReturnL7T3") Then
                        mSAFConnect.ExecuteSQL("DELETE FROM tmpWPTaxReturnL7T3", SQLExecuteEnum.sqlDDL) 'delete data in tmp table
                    Else
                        mSAFConnect.ExecuteSQL("CREATE TABLE tmpWPTaxReturnL7T3 (V1 nvarchar(255), V2 nvarchar(255), V3 money, DocDate datetime, Amount float)", SQLExecuteEnum.sqlDDL) 'create tmp table
                    End If
                    'copy data in tmp table
                    mSAFConnect.ExecuteSQL("INSERT INTO tmpWPTaxReturnL7T3 (V1, V2, V3, DocDate, Amount) SELECT V1, V2, V3, DocDate, Amount FROM WPTaxReturnL7T3", 0)
                    ' The drop comes after the copy so the rows survive in the temp table; the
                    ' OBJECT_ID check with type 'U' turns the drop into a no-op when no such user
                    ' table exists.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'WPTaxReturnL7T3', N'U') IS NOT NULL DROP TABLE WPTaxReturnL7T3", SQLExecuteEnum.sqlDDL)
                End If
            ElseIf ParamsValue(pParams, "Action") = "Update_View" Then
                ' The Update_View step depends on a table named tmpWPTaxReturnL7T4 existing; if it
                ' is absent nothing is restored. The columns pair by name up to V6, and the
                ' seventh source column V7 goes into V8.
                If ExistsTable(mSAFConnect, "tmpWPTaxReturnL7T4") Then
                    mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnL7T3 (V1, V2, V3, V4, V5, V6, V8) SELECT V1, V2, V3, V4, V5, V6, V7 FROM tmpWPTaxReturnL7T4", SQLExecuteEnum.sqlDDL)
                    ' Dropping the temp table after the insert means a repeated Update_View call
                    ' finds no table and inserts nothing more.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpWPTaxReturnL7T4', N'U') IS NOT NULL DROP TABLE tmpWPTaxReturnL7T4", SQLExecuteEnum.sqlDDL)
                End If
            End If
        End If
        ' Forwarding after the local steps lets the inner object apply its own structure update
        ' using the fields defined in InitFields.
        mData.Execute("UpdateTableStruc", pParams, 0)
        Return UpdateTableStruc
    End Function

    ''' <summary>
    ''' Recalculates reference fields only for the first ID in the parameters, using the filter
    ''' "ID=" plus its value, so an ID of 42 gives "ID=42". With no ID nothing happens, and unlike
    ''' UpdateTableStruc it does not forward to the inner object.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        AfterUpdate = Nothing
        If ParamsCount(pParams, "ID") >= 1 Then
            CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" & ParamsValue(pParams, "ID", 1))
        End If
    End Function
    ''' <summary>
    ''' When the caller passes no params, an empty set is built and a nonzero pID is stored as the
    ''' first ID, so AfterUpdate can find it; because params is ByRef the caller sees that new set.
    ''' When params are supplied, pID is ignored, and names handled by mData always get 0 as the ID
    ''' argument.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", 1) = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
        End Select
        Return mData.Execute(name, params, 0)
    End Function
    ''' <summary>
    ''' Clears and rebuilds the inner field list, and the order of the Add calls is the field order.
    ''' Both ID and SYS_FLAGS carry the primary-key attribute, and ID is also auto-increment. V1 to
    ''' V3 are non-null strings of size 127, the rest are currency or float, and every V field is
    ''' marked calculated.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            .Clear()

            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataType.sdtINT
                .Attributes(ISAFFieldAttributeEnum.sfaAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.sfaPrimaryKey) = True
                .IndexType = IndexTypeEnum.itDefaultIndex
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtSINT
                .Attributes(ISAFFieldAttributeEnum.sfaPrimaryKey) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V1"
                .FType = SAFDataType.sdtSTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfaNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V2"
                .FType = SAFDataType.sdtSTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfaNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V3"
                .FType = SAFDataType.sdtSTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfaNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V4"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V5"
                .FType = SAFDataType.sdtFLOAT
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V6"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V6REF"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V7"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V7REF"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V8"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V8REF"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.sfaCalculated) = True
            End With
            .Add(fld)
            ' The query is set after the fields are added, so the inner object reads every column
            ' of the table into the layout just defined.
            mData.Query = "SELECT * FROM WPTAXRETURNL7T3"
        End With
    End Sub
    ''' <summary>
    ''' This name also identifies the record type when AfterUpdate calls CalculateRefFields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPTaxReturnL7T3"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim result As Boolean
        result = mData.AddNew
        Return result
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim result As Boolean
        result = mData.Update
        Return result
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sdNone) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' Routes the let form into the Field setter so both assignment paths share the same reference
    ''' and dotted-name handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also True for strings, so the TypeName test is what keeps strings on
            ' the value path. Only non-string objects use the plain property assignment on the
            ' inner object.
            If IsReference(value) = True And TypeName(value) <> "String" Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the name: for "A.B.C" the object held in field A is
                ' fetched and its field "B.C" receives the value. Path navigation is switched on
                ' for the inner object before that fetch.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.sfoNavigatePath, True)
                    Dim p As Integer
                    p = InStr(1, pIndex, ".")
                    Dim obj As ISAFObject
                    obj = mData.Field(Left(pIndex, p - 1))
                    obj.Field(Mid(pIndex, p + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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

    ''' <summary>
    ''' On failure it copies the inner error text into mErrorDescription so callers can read it
    ''' through Attributes. Both other branches return True, so the result always equals the inner
    ''' IsValid value.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim V As Boolean
            V = mData.IsValid
            If Not V Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sfoErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            Else
                Return V
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Each sfoDefaultIndex request builds a new params object naming ID as both the clustered and
    ''' the primary index. Create and delete permissions are always False, the help file value is
    ''' fixed, and the error text comes from this wrapper rather than the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sfoDefaultIndex
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    Return params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sfoErrorDescription
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sfoCreatePermission
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sfoDeletePermission
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sfoHelpFile
                    Return 3128
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same reference-versus-value rule as the Field setter, so string values go
            ' through let_Attributes.
            If IsReference(value) = True And TypeName(value) <> "String" Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The inner object is created only on the first assignment, and its Parent and connection are
    ''' set before InitFields runs. A later assignment replaces mSAFConnect here, but mData keeps
    ''' the connection it was first given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only in this wrapper; the inner object's Parent stays this wrapper and is not changed
    ''' here.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
