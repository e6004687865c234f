' Wraps an inner ISAFObject, obtained from the connection, as a COM-visible record object and
' passes almost all record work to it. Assigning SAFConnect creates that inner object once, makes
' this wrapper its Parent and defines its fields and base query through InitFields. Every other
' member that touches mData therefore needs SAFConnect assigned first. Most members forward
' unchanged; the exceptions are the Field setter, which routes dotted names to a linked object,
' the Attributes getter, which answers index and link metadata itself, and Execute, which builds a
' params object when none is given.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum
''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, so COM clients reach this
''' object only through ISAFObject; that is why the Private members are still callable through the
''' interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> <ProgId("WPTSDL6_15_NET.WPTSDL6_15")> <ComVisible(True)> <ComDefaultInterface(GetType(ISAFObject))> Public Class WPTSDL6_15
    Implements ISAFObject

    ''' <summary>
    ''' Returned as SAFType; the same text is used as the table name in the base query and in the
    ''' index and link names below.
    ''' </summary>
    Const clVersion As String = "WPTSDL6_15"

    ''' <summary>
    ''' Set through SAFConnect; it also supplies the fresh params objects built in Execute and in
    ''' the AFODefaultParams attribute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Holds the data, the cursor and the editing state; it is Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is not passed on to mData.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled when IsValid finds the inner object invalid and returned by the AFOErrorDescription
    ''' attribute; it keeps the last failure text until the next failing check.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' With no params, a new params object is created and, because params is ByRef, handed back to
    ''' the caller. pID defaults to 0, so an ID is added only when it is nonzero: Execute("X", , 42)
    ''' sends params holding ID = 42. When params is supplied, pID is ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> Nothing Then ParamsValue(params, "ID", "1") = pID
        End If

        Dim v As String = name
        ' The inner object's result is returned unchanged.
        Execute = mData.Execute(name, params)

    End Function

    ''' <summary>
    ''' Called only from the SAFConnect setter, once, when mData is created. Clear comes first, so
    ''' the fields listed here are the whole definition. The ID and IDWPTSD_15 index settings must
    ''' stay in step with the AFODefaultParams attribute, and the two collection links with
    ''' AFOLinks.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField

        With mData.Fields
            .Clear()
            fld = .newField
            With fld
                .Name = "ID"
                .FType = AFInt4
                ' Derived, clustered and primary; AFODefaultParams names ID as both the Clustered
                ' and the Primary key.
                .Attributes(AFFDerived) = True
                .Attributes(AFFClustered) = True
                .IndexType = IdxPrimary
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Clustered but unindexed and not mandatory, unlike the amount fields that follow.
                .Name = "SYS_FLAGS"
                .FType = AFInt1
                .Attributes(AFFClustered) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' From here through C6170_TAGAST, 21 fields share one pattern: 64-bit integer,
                ' mandatory, no index. A new field of this kind should copy the same three
                ' settings.
                .Name = "C6000_TVAHE"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6010_TRSR"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6011_ETRSR"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6020_INTR"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6021_EINTR"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6030_KVARA"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6040_KKT"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6041_EKKT"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6050_PISTIS"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6060_LM"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6070_PDOKVM"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6080_KVMMUU"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6090_VPK"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6100_OSK"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6110_KAHJ"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6120_LAEN"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6130_KRKAH"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6140_MSVHND"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6150_SUMKOKKU"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6160_TASUTAV"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "C6170_TAGAST"
                .FType = AFInt8
                .Attributes(AFFMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Key for the many-to-one link below; its secondary index matches the
                ' I_WPTSDL6_15_IDWPTSD_15 entry with Field_1 = IDWPTSD_15 in AFODefaultParams, so
                ' renaming it means changing both places.
                .Name = "IDWPTSD_15"
                .FType = AFInt4
                .Attributes(AFFClustered) = True
                .Attributes(AFFManyToOne) = True
                .IndexType = IdxSecondary
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Single linked object; its LinkProperty pairs the linked object's ID with this
                ' record's IDWPTSD_15 for the "<?>" in LinkQuery, so a record with IDWPTSD_15 = 7
                ' corresponds to ID=7.
                .Name = "WPTSD_15"
                .FType = AFObject
                .LinkObject = "WPTSD_15"
                .LinkAttributes = AFFSingleObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSD_15"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "WPTSDL6_200_15"
                .FType = AFObject
                .LinkObject = "WPTSDL6_200_15"
                ' Dependent collection keyed by IDWPTSDL6_15 = this record's ID. The same child
                ' name and key field also appear in the AFOLinks array, so adding or renaming a
                ' child means editing both places.
                .LinkAttributes = AFFCollection Or AFFIsDependent
                .LinkQuery = "IDWPTSDL6_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSDL6_15"
                    .Value = "ID"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "WPTSDL6_140_15"
                .FType = AFObject
                .LinkObject = "WPTSDL6_140_15"
                ' Second dependent collection, set up the same way as WPTSDL6_200_15 and listed as
                ' row 1 of AFOLinks.
                .LinkAttributes = AFFCollection Or AFFIsDependent
                .LinkQuery = "IDWPTSDL6_15=<?>"
                With .LinkProperty
                    .Name = "IDWPTSDL6_15"
                    .Value = "ID"
                End With
            End With
            .Add(fld)

        End With

        ' Base query over every row and column; Order, Filter and Requery all act through mData on
        ' top of it, and assigning Query replaces it.
        mData.Query = "SELECT * FROM WPTSDL6_15"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' A constant, so it is readable even before SAFConnect is assigned.
            SAFType = clVersion
        End Get
    End Property

    ''' <summary>
    ''' Init through NextRec and the plain properties after it pass straight to mData and return its
    ''' result; each fails while mData is still Nothing.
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
        Return mData.Delete()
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

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = AFDNext) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' Routed through the Field setter so it follows the same three-way split.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter forwards as is. The setter takes three paths: object references go by reference
    ''' assignment, names containing a dot are handed to a linked object, and other values go
    ''' through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also true for strings, so the String check keeps text on the value
            ' path, where a dotted name can still apply.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Before the split, AFOSuspended, AFOReadOnly and AFOAllErrors are switched on
                ' together on the inner object; this setter does not switch them off again.
                mData.let_Attributes(AFOSuspended Or AFOReadOnly Or AFOAllErrors, True)
                Dim p As Integer
                Dim so As ISAFObject
                ' Only the first dot splits. For "WPTSD_15.ID", p = 9, Left gives "WPTSD_15" and
                ' Mid from 10 gives "ID"; any further dots stay in the part passed on.
                p = InStr(1, pIndex, ".")
                ' The field before the dot must hold an ISAFObject, such as the WPTSD_15 link or a
                ' child collection.
                so = mData.Field(Left(pIndex, p - 1))

                so.Field(Mid(pIndex, p + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query forward both ways without checks.
    ''' </summary>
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
    ''' Mirrors mData.IsValid. On failure, it copies the inner error text into mErrorDescription, so
    ''' a later AFOErrorDescription read returns it.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid

            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(AFOErrorDescription)
                Exit Property
            End If

            If mData.EOF Then Return True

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

    ''' <summary>
    ''' Routed through the Attributes setter.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers five attributes itself and passes all others to mData. The setter always
    ''' writes to mData, so writing one of the five attributes this getter answers itself does not
    ''' change what it returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case pIndex
                ' A new params object is built on each read: ID as clustered and primary key, plus
                ' one secondary index over IDWPTSD_15, matching InitFields.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.AFODefaultParams
                    Dim params As SAFParamsTypeLib.ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"

                    ParamsValue(params, "I_WPTSDL6_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
                    ISAFObject_Attributes = params


                Case SAFTypeLibNET.ISAFObjectAttributeEnum.AFOLinks
                    ' Bounds (1, 2) give two rows by three columns: one row per dependent
                    ' collection, holding the child object name, its key field and a False flag. A
                    ' third child would need the first bound raised to 2.
                    Dim links(1, 2) As Object
                    links(0, 0) = "WPTSDL6_200_15"
                    links(0, 1) = "IDWPTSDL6_15"
                    links(0, 2) = False

                    links(1, 0) = "WPTSDL6_140_15"
                    links(1, 1) = "IDWPTSDL6_15"
                    links(1, 2) = False
                    ISAFObject_Attributes = links
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.AFOErrorDescription
                    ISAFObject_Attributes = mErrorDescription

                ' AFOModified and AFONew always read as False here; mData is not asked.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.AFOModified
                    ISAFObject_Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.AFONew
                    ISAFObject_Attributes = False

                Case Else
                    ISAFObject_Attributes = mData.Attributes(pIndex)
            End Select

        End Get
        Set(ByVal Value As Object)
            ' Same reference or value split as the Field setter, always targeting mData.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(pIndex) = Value
            Else
                mData.let_Attributes(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored by mData, so it needs SAFConnect first like the other forwarded members.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored connection, or Nothing before assignment.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' On the first assignment only, the inner object is created, given this wrapper as
            ' Parent and the connection, and then InitFields defines its fields. Later assignments
            ' change mSAFConnect only; mData keeps its first connection and field list.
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
    ''' Stored and returned only; mData's Parent stays this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
