' Wraps an inner ISAFObject (mData), supplied by the connection, as a COM-visible record object
' for rows of a query list. It forwards most members to mData and adds its own rules on top.
' IsValid checks each row's field/argument pair against its condition. Update fills the Codes
' column from Field, Condition and Argument before saving, Init orders rows by SortNo, and AddNew
' numbers each new row after the last one. SAFConnect must be set first: its setter creates mData,
' makes this wrapper its Parent and defines the columns through InitFields, and most other members
' dereference mData. A few attribute requests are answered here, and the rest go to mData.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reaching this
''' class through the ProgId see only the ISAFObject members, all implemented privately below.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), System.Runtime.InteropServices.ProgId("WQListRow_NET.WQListRow"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class WQListRow
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Connection object; besides being handed to mData it supplies Translate, newISAFParams,
	''' NewObject, InitObject, GetOption and ExecuteSQL.
	''' </summary>
	Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Holds the records and does the real work; created once, on the first SAFConnect assignment.
	''' </summary>
	Private mData As ISAFObject

	''' <summary>
	''' Stored and returned only; mData's Parent is this wrapper, not this value.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Last message set by IsValid; returned for the SAFObjectErrorDescription attribute and empty
	''' until a check fails.
	''' </summary>
	Private mErrorDescription As String = ""
    Private ReadOnly Property _IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            With mData
            ' A row fails when Field or Argument is empty, unless Condition is one of the
            ' structural entries (Or, +-, DB-CR, HAVING, a parenthesis, or anything containing
            ' "exists"). Option Compare Text makes these comparisons and InStr case-insensitive.
            ' Example: Field "Amount", Argument "", Condition "=" fails; the same row with
            ' Condition "(" passes on to mData.IsValid.
            If (CStr(.Field("Field")) = "" Or CStr(.Field("Argument")) = "") AndAlso (CStr(.Field("Condition")) <> "Or" And CStr(.Field("Condition")) <> "+-" And CStr(.Field("Condition")) <> "DB-CR" And CStr(.Field("Condition")) <> "HAVING" And CStr(.Field("Condition")) <> "(" And CStr(.Field("Condition")) <> ")" And InStr(CStr(.Field("Condition")), "exists") = 0) Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_FieldAndArgumentNeeded")
                _IsValid = False
            Else
                ' When the local check passes, the inner validation decides, and its error text is
                ' copied so this wrapper's ErrorDescription attribute reports it.
                _IsValid = mData.IsValid
                If Not _IsValid Then mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectErrorDescription))
            End If
            End With
        End Get
    End Property
	Private Property _Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
		Get
			Dim l_params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
			Select Case index
                ' A new params object is built on each read, naming IDWQList as the clustered key
                ' and ID as the primary key.
                Case ISAFObjectAttributeEnum.SAFObjectObjectInfo
                    l_params = mSAFConnect.Parent.newISAFParams
                    With l_params
                        ParamsValue(l_params, "Clustered") = "IDWQList"
                        ParamsValue(l_params, "Primary") = "ID"
                    End With
                    _Attributes = l_params
                Case ISAFObjectAttributeEnum.SAFObjectErrorDescription
                    _Attributes = mErrorDescription
                ' Reading either move attribute performs the move: the inner object and the
                ' requested direction are packed into params, and the result of MoveRow is
                ' returned as the attribute value.
                Case ISAFObjectAttributeEnum.SAFObjectMoveLeft, ISAFObjectAttributeEnum.SAFObjectMoveRight
                    l_params = mSAFConnect.Parent.newISAFParams
                    With l_params
                        ParamsValue(l_params, "OB") = mData
                        ParamsValue(l_params, "Direction") = index
                    End With
                    _Attributes = MoveRow(l_params)
                ' These three flags are fixed here and never consult mData; ReadOnly is always
                ' True, the other two always False.
                Case ISAFObjectAttributeEnum.SAFObjectReadOnly
                    _Attributes = True
                Case ISAFObjectAttributeEnum.SAFObjectLastSystemChangeDate
                    _Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectInternalAttribute
                    _Attributes = False
                Case Else
                    _Attributes = mData.Attributes(index)
            End Select
		End Get
		Set(ByVal Value As Object)
			' Non-string reference values go through the property assignment; strings and value
			' types go through let_Attributes.
			If IsReference(Value) And Not TypeOf Value Is String Then
				If IsReference(Value) Then
					mData.Attributes(index) = Value
				Else
					mData.let_Attributes(index, Value)
				End If
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
    End Property
    Private Function _Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        ' A row with no Condition is not saved: the pending edit is cancelled and the function
        ' returns False, since its result is never assigned on this branch.
        If CStr(mData.Field("Condition")) = "" Then
            Call _CancelUpdate()
        Else
            ' A temporary WDocumentRow is created only to be passed to QueryIDToCode and is
            ' released before saving.
            Dim l_oDocumentRow As Mellaria.SAF.SAFTypeLibNET.ISAFObject
            With mSAFConnect.Parent
                l_oDocumentRow = .NewObject("WDocumentRow")
            End With
            With mData
                ' Codes is recomputed from the current Field, Condition and Argument right before
                ' the inner Update, so the stored codes follow the edited row.
                .Field("Codes") = QueryIDToCode(CStr(.Field("Field")), CStr(.Field("Condition")), CStr(.Field("Argument")), l_oDocumentRow, "WQList")
            End With
            l_oDocumentRow = Nothing
            _Update = mData.Update
        End If
    End Function
    Private Function _Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        ' Setting the order before the inner Init loads rows by SortNo, which AddNew relies on to
        ' find the highest number on the last record.
        mData.Order = "SortNo"
        _Init = mData.Init
    End Function
    Private Function _AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        With mData
            ' The next number is read from the last record before AddNew, because afterwards the
            ' new empty row is current. Example: if the last row has SortNo 4, the new row gets 5.
            .LastRec()
            Dim l_SortNo As Integer = CInt(.Field("SortNo")) + 1
            _AddNew = .AddNew
            .Field("SortNo") = l_SortNo
        End With
    End Function
    ''' <summary>
    ''' Forwards to MoveRecord; callers build pParams with "OB" (the inner object) and "Direction",
    ''' as the Attributes getter does.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As ISAFParams) As Object
        MoveRow = MoveRecord(pParams)
    End Function
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        UpdateTableStruc = Nothing
        Dim pTableName As String
        ' The structure upgrade runs only when the stored LastStrucChange option is nonzero and
        ' below 39149, and the Action parameter is "Update_View".
        Dim lastVersion As Integer = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0))
        If lastVersion <> 0 And lastVersion < 39149 Then
            If CStr(ParamsValue(pParams, "Action")) = "Update_View" Then
                ' With the CodeToID option at 0, one statement copies Argument into Codes for
                ' every row; otherwise each row is converted one at a time below.
                If CInt(mSAFConnect.GetOption(0, "SAFQuery", "CodeToID", 0)) = 0 Then
                    mSAFConnect.ExecuteSQL("UPDATE " & _SAFType & " SET Codes=Argument", SQLExecuteEnum.SQLExecuteUpdate)
                Else
                    Dim l_oDocumentRow As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                    With mSAFConnect.Parent
                        l_oDocumentRow = .NewObject("WDocumentRow")
                    End With
                    Dim l_Object As ISAFObject
                    ' _SAFType doubles as the table name, so the query reads every row of
                    ' WQListRow with the four columns that QueryIDToCode needs.
                    l_Object = mSAFConnect.Parent.InitObject("SELECT ID, Field, Argument, Condition FROM " & _SAFType)
                    With l_Object
                        Do Until .EOF
                            pTableName = QueryIDToCode(CStr(.Field("Field")), CStr(.Field("Condition")), CStr(.Field("Argument")), l_oDocumentRow, "WQList")
                            ' Single quotes are doubled so the computed codes fit inside the
                            ' N'...' literal; each row is updated by its own ID.
                            mSAFConnect.ExecuteSQL("UPDATE " & _SAFType & " SET Codes=N'" & Replace(pTableName, "'", "''") & "' WHERE ID=" & CStr(.Field("ID")))
                            .NextRec()
                        Loop
                    End With
                    l_Object = Nothing
                    l_oDocumentRow = Nothing
                End If
            End If
        End If
        ' The inner object's own structure update always runs, whether or not the upgrade above
        ' ran; its result is discarded, so this function returns Nothing.
        mData.Execute("UpdateTableStruc", pParams)
    End Function
    ''' <summary>
    ''' When no params are given, a new set is created and a nonzero pID is stored under "ID".
    ''' Because params is ByRef, the caller sees the created object. MoveRow and UpdateTableStruc
    ''' are handled here; every other name goes to mData.
    ''' </summary>
    Private Function _Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
        End Select
        Return mData.Execute(name, params)
    End Function
    ''' <summary>
    ''' Replaces mData's field list with this object's column layout and sets its base query; called
    ''' once, when mData is created.
    ''' </summary>
    Private Sub InitFields()

        Dim l_fields As Mellaria.SAF.SAFTypeLibNET.ISAFFields
        Dim l_field As Mellaria.SAF.SAFTypeLibNET.ISAFField

        l_fields = mData.Fields
        l_fields.Clear()

        ' ID is the primary index and cannot be changed by users or in list editing.
        l_field = l_fields.newField
        With l_field
            .Name = "ID"
            .FType = SAFDataType.SAFIntegerType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoUserUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoListUpdate) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        l_fields.Add(l_field)

        l_field = l_fields.newField
        With l_field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFLongType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoListUpdate) = True
        End With
        l_fields.Add(l_field)

        ' ARGUMENT and CODES are untyped variants; Update and UpdateTableStruc compute CODES from
        ' ARGUMENT together with FIELD and CONDITION.
        l_field = l_fields.newField
        With l_field
            .Name = "ARGUMENT"
            .FType = SAFDataType.SAFVariantType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        l_fields.Add(l_field)

        l_field = l_fields.newField
        With l_field
            .Name = "CODES"
            .FType = SAFDataType.SAFVariantType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        l_fields.Add(l_field)

        l_field = l_fields.newField
        With l_field
            .Name = "CONDITION"
            .FType = SAFDataType.SAFTextType
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        l_fields.Add(l_field)

        l_field = l_fields.newField
        With l_field
            .Name = "FIELD"
            .FType = SAFDataType.SAFTextType
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        l_fields.Add(l_field)

        l_field = l_fields.newField
        With l_field
            .Name = "SAFINDEX"
            .FType = SAFDataType.SAFTextType
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoListUpdate) = True
        End With
        l_fields.Add(l_field)

        l_field = l_fields.newField
        With l_field
            .Name = "SORTNO"
            .FType = SAFDataType.SAFIntegerType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        l_fields.Add(l_field)

        ' IDWQLIST is the hidden key of the owning list; it is the clustered key reported in the
        ' object info attribute.
        l_field = l_fields.newField
        With l_field
            .Name = "IDWQLIST"
            .FType = SAFDataType.SAFIntegerType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoListUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
        End With
        l_fields.Add(l_field)

        ' The WQLIST object column is resolved by querying the WQLIST object with ID=<?>, where
        ' the placeholder takes the value of this row's IDWQLIST column.
        l_field = l_fields.newField
        With l_field
            .Name = "WQLIST"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "WQLIST"
            .LinkAttributes = LinkAttributeEnum.SAFLinkPartialDelete
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWQLIST"
            End With
        End With
        l_fields.Add(l_field)

        ' The base query selects every column of WQLISTROW; Init later adds the SortNo order.
        mData.Query = "SELECT * FROM WQLISTROW"

    End Sub
    Private ReadOnly Property _SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' The same string is used as the table name in UpdateTableStruc's SQL.
            _SAFType = "WQListRow"
        End Get
    End Property
    ''' <summary>
    ''' From here on, most members forward directly to mData with no added logic.
    ''' </summary>
    Private Function _CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function _Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function
    Private Function _Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function _FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function _LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function _PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function _NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property _Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function _Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function _Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function _ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property _LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function _GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property _Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routes through the Field setter so dotted names are handled there too.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
        _Field(pIndex) = pValue
    End Sub
    Private Property _Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            _Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' A non-string reference is assigned as is. Otherwise a name with a dot is split at
            ' its first dot: the part before the dot names an object column of mData, and the rest
            ' is set on that object. Example: "WQLIST.Code" has its dot at position 7, so "WQLIST"
            ' is read and "Code" is set on it.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The ContinueAndLockError attribute is set on mData before the linked object is
                ' written.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectContinueAndLockError, True)
                Dim posit As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim l_local_object As ISAFObject
                l_local_object = mData.Field(Left(pIndex, posit - 1))
                l_local_object.Field(Mid(pIndex, posit + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property
    Private Property _Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            _Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property _Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            _Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property _Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            _Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property _BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property _EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    Private Property _Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    ''' <summary>
    ''' Routes through the Attributes setter so the reference/value split applies to COM let calls
    ''' as well.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
        _Attributes(pIndex) = pValue
    End Sub
    Private Property _Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    Private Property _mSAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    Private Property _Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
