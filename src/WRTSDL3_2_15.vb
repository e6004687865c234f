' Exposes a COM-creatable record object that describes the WRTSDL3_2_15 table and hands nearly all
' record work to an inner ISAFObject held in mData. Assigning SAFConnect must come before any
' other member is used. On the first assignment it obtains mData from the connection, makes this
' instance its parent and builds the field list and query in InitFields. Until then mData is
' Nothing, and every forwarding member would raise a NullReferenceException. Only a few members
' add their own logic: Execute builds default parameters, the Field setter resolves dotted paths,
' IsValid keeps the validation message, and Attributes answers index and mark requests itself.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach this object
''' only through ISAFObject, which is also its default interface.
''' </summary>
<ProgId("WRTSDL3_2_15_NET.WRTSDL3_2_15"), ClassInterface(ClassInterfaceType.None), ComVisible(True), ComDefaultInterface(GetType(ISAFObject))>
Public Class WRTSDL3_2_15
    Implements ISAFObject

    ''' <summary>
    ''' This is set through the SAFConnect property. Execute and the UDM attribute also use it to
    ''' create parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' This is the inner object that does the record work. It is created once, on the first
    ''' SAFConnect assignment, and most members below just forward to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' This is stored and returned only. It is not passed on to mData, whose parent is this
    ''' instance.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' This is written only when IsValid fails, so it keeps the last failure's text even after a
    ''' later check succeeds.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so when the caller passes Nothing, the new parameter object created here is
    ''' handed back to the caller. A supplied params object is used unchanged and pID is ignored.
    ''' With pID = 0, no ID entry is added.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' No command is handled locally; every name goes to mData. A new Case added here would
        ' intercept a command, and because of Option Compare Text it would match regardless of
        ' case.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clears and rebuilds the inner object's field list, then sets its query. The SAFConnect
    ''' setter calls it once, after mData exists. Fields are added in the order written here.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()

            ' Each field follows the same pattern: get a field from newField, configure it inside
            ' the With block, then Add it to the list.
            Dim R0 As SAFTypeLibNET.ISAFField
            R0 = .newField
            With R0
                .Name = "ID"
                .FType = SAFDataType.dtINT
                ' ID is auto-incremented, read-only and the primary index, so callers never assign
                ' it directly.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FA_AUTOINCREMENT) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FA_READONLY) = True
                .IndexType = IndexTypeEnum.itPRIMARY
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.dtLONG
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAF_FA_READONLY) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3040_KOODR"
                .FType = SAFDataType.dtSTRING
                ' String fields carry an explicit Size; this one allows 20 characters, while
                ' C3110_VM and C3140_KINNITUSTUN allow 1.
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3070_KPV"
                .FType = SAFDataType.dtDATE
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3090_DSO"
                .FType = SAFDataType.dtDOUBLE
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3100_OVSO"
                .FType = SAFDataType.dtDOUBLE
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3110_VM"
                .FType = SAFDataType.dtSTRING
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3120_TULU"
                .FType = SAFDataType.dtDOUBLE
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3130_KPTM"
                .FType = SAFDataType.dtDOUBLE
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "C3140_KINNITUSTUN"
                .FType = SAFDataType.dtSTRING
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_BROWSEABLE) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                ' This is the only one of the three ID columns marked with a foreign index,
                ' matching the single named index that the UDM attribute reports.
                .Name = "IDWRTSD_15"
                .FType = SAFDataType.dtINT
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_READONLY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_MUSTEXIST) = True
                ' IDWRINCOME and IDGRCOMPANY below have the same read-only and must-exist flags,
                ' but no index type.
                .IndexType = IndexTypeEnum.itFOREIGN
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "IDWRINCOME"
                .FType = SAFDataType.dtINT
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_READONLY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_MUSTEXIST) = True
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.dtINT
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_READONLY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_MUSTEXIST) = True
            End With
            .Add(R0)

            ' This link field pairs the linked object's ID, through LinkProperty, with this row's
            ' IDWRTSD_15 value, and uses the "ID=<?>" query. NewField and newField are the same
            ' member, since VB names are case-insensitive.
            R0 = .NewField
            With R0
                .Name = "WRTSD_15"
                .FType = SAFDataType.dtLINK
                .LinkObject = "WRTSD_15"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LA_Select
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRTSD_15"
                End With
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "WRINCOME"
                .FType = SAFDataType.dtLINK
                .LinkObject = "WRINCOME"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LA_Select
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRINCOME"
                End With
            End With
            .Add(R0)

            R0 = .newField
            With R0
                .Name = "GRCOMPANY"
                .FType = SAFDataType.dtLINK
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LA_Select
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(R0)

        End With

        ' The query is set after the field list is complete, as the last step of initialisation.
        mData.Query = "SELECT * FROM WRTSDL3_2_15"

    End Sub

    ' METHODS
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Returns the same name used for the table in the query and in the ProgId class part.
            ISAFObject_SAFType = "WRTSDL3_2_15"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim R0 As Boolean
        R0 = mData.AddNew()
        ISAFObject_AddNew = R0
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim R0 As Boolean
        R0 = mData.Update()
        ISAFObject_Update = R0
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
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
    ''' The optional arguments keep the same defaults and are passed straight through, so omitted
    ''' arguments reach mData as True, False, False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True,
                                        Optional ByVal deep As Boolean = False,
                                        Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String,
                                     Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    ' Properties
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1,
                                        Optional ByVal start As Object = Nothing,
                                        Optional ByVal fields As Object = Nothing,
                                        Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field property setter so that both entry points share the same reference
    ''' and dotted-path handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects are assigned by reference. Strings are excluded because IsReference returns
            ' True for String, and a string must take the value path instead. For example, "abc"
            ' goes to the Else branch.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A value for a name such as "WRINCOME.ID" is split at the first dot: InStr gives
                ' 9, Left takes "WRINCOME" and Mid from 10 gives "ID". Any further dots are
                ' resolved by the nested object's own Field setter. Object values with dots never
                ' reach here.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Deep mode is switched on in mData before the nested object is fetched.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAF_OA_DEEP, True)
                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The part before the dot must name a field whose value implements ISAFObject.
                    ' Otherwise the conversion throws an InvalidCastException, or the next line
                    ' throws a NullReferenceException if the value is Nothing.
                    Dim obj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    obj.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
    ''' On failure, this copies the inner object's validation message into mErrorDescription. That
    ''' is how the SAF_OA_VALIDATIONMESSAGE attribute of this wrapper can report it.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim R0 As Boolean
            R0 = mData.IsValid

            If Not R0 Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_OA_VALIDATIONMESSAGE)
                Return False
            End If

            If mData.EOF Then Return True

            Return R0
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new parameter object is built on every read, so changes a caller makes to the
                ' returned params are not kept. It names ID as the clustered and primary key, and
                ' declares one named index over IDWRTSD_15.
                Case ISAFObjectAttributeEnum.SAF_OA_UDM
                    Dim mParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(mParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(mParams, "Primary") = "ID"

                    SAFServFunctions.ParamsValue(mParams, "I_WRTSDL3_2_15_IDWRTSD_15", "Field_1") = "IDWRTSD_15"

                    ISAFObject_Attributes = mParams
                ' This answers from this wrapper's own copy, not from mData, so it returns
                ' whatever the last failed IsValid stored.
                Case ISAFObjectAttributeEnum.SAF_OA_VALIDATIONMESSAGE
                    ISAFObject_Attributes = mErrorDescription
                ' Both mark attributes always read as False here, whatever mData holds.
                Case ISAFObjectAttributeEnum.SAF_OA_MARKNEW,
                     ISAFObjectAttributeEnum.SAF_OA_MARKOLD
                    ISAFObject_Attributes = False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' This uses the same split as the Field setter: non-string objects are assigned by
            ' reference, and strings and plain values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            ' Later assignments only replace mSAFConnect. mData is created once and keeps the
            ' connection it received first.
            mSAFConnect = value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The parent and connection are set on mData before InitFields, which reads
                ' mData.Fields and writes mData.Query.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

End Class
