' A COM-visible register object for the WRPAYACCOUNTCAT table that wraps an inner ISAFObject
' (mData) supplied by the connection. It forwards most navigation and editing to mData, and adds
' its own field schema, a Code check, pre-save preparation, record aggregation and locally
' answered attributes. Setting SAFConnect must come first, because it creates mData once and
' builds its fields, and nearly every other member dereferences mData or mSAFConnect. Option
' Compare Text makes string comparisons case-insensitive throughout the file, including the Select
' Case on command names in Execute and the InStr dot search in the Field setter.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients see this class only through ISAFObject, since no class interface is generated; they
''' reach the public AggregateRecords through Execute.
''' </summary>
<System.Runtime.InteropServices.ProgId("WRPayAccountCat_NET.WRPayAccountCat"), _
 System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), _
 System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
 System.Runtime.InteropServices.ComVisible(True)> _
Public Class WRPayAccountCat
    Implements ISAFObject

    ''' <summary>
    ''' Connection assigned through the SAFConnect setter; it is used for translation, audit,
    ''' logging, user options and new parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object created by the SAFConnect setter; it holds the records and does the actual data
    ''' work for almost every member.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is not passed on to mData.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Set by IsValid and Update, and returned when SAF_OA_LASTERROR is read through Attributes.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' The checks run in order: inner validity first, then EOF, then Code. A failure of the inner
    ''' check copies mData's own last error. Being at EOF counts as valid because there is no
    ''' current record to check. A null or empty Code fails with two translated texts joined
    ''' together.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not CBool(mData.IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_OA_LASTERROR)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            If IsDBNull(mData.Field("Code")) _
            OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.MSG_AS_CMC, SAFLanguageEnum.SAF_LNG_ENG) _
                    & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.MSG_AS_CMC, SAFLanguageEnum.SAF_LNG_ENG)
                Return False
            End If
            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' The function has no declared type, so it returns Object: Nothing when no AggrRec call
    ''' succeeds, and True when at least one does. For example, IDs 5, 0 and 7 call AggrRec for 5
    ''' and 7, each receiving the full pParams; the 0 entry is skipped.
    ''' </summary>
    Public Function AggregateRecords(ByRef pParams As ISAFParams)
        AggregateRecords = Nothing
        ' Each listed ID is merged into TargetID; an ID of 0 is skipped.
        For Each lIDParams As ISAFParams In SAFServFunctions.ParamsObject(pParams, "ID")
            If CInt(SAFServFunctions.ParamsValue(lIDParams, "")) <> 0 Then
                If SAFServFunctions.AggrRec(mData, CInt(SAFServFunctions.ParamsValue(lIDParams, "")), pParams) Then AggregateRecords = True
            End If
        Next
        ' A log entry is written only when GetAudit returns 4 and the TargetID record exists; it
        ' carries that record's Code.
        If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, 4) = 4 Then
            ' Val turns TargetID into a number before it goes into the SQL, so non-numeric text
            ' becomes 0 and "12abc" becomes 12. SAFType supplies the table name.
            Dim lTarget As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & Val(SAFServFunctions.ParamsValue(pParams, "TargetID")), "", "", "", SAFRecordSetType.SAFRecordSetStatic)
            If Not lTarget.EOF Then mSAFConnect.WriteLog(LogActionEnum.SAFLogAggrUpdate, SAFType, SAFServFunctions.ParamsValue(pParams, "TargetID"), SAFType & " Aggregated/Updated", CStr(lTarget.Field("Code")), 0)
        End If
    End Function

    ''' <summary>
    ''' When no params are given, a fresh set is created, and a nonzero pID is stored under ID/1 so
    ''' AggregateRecords sees one ID entry. Because params is ByRef, the caller gets that new object
    ''' back.
    ''' </summary>
    Private Function ISAFObject_Execute( _
            ByVal name As String, _
            Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        ' Only AggregateRecords is handled here, matched without regard to case; every other
        ' command name goes to mData with 0 as its third argument.
        Select Case name
            Case "AggregateRecords"
                ISAFObject_Execute = AggregateRecords(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Clears and rebuilds mData's schema, then sets the base query. The SAFConnect setter calls it
    ''' only once, right after mData is created. Fields are added in the order shown.
    ''' </summary>
    Private Sub InitFields()
        Dim mField As ISAFField
        With mData.Fields
            Call .Clear()
            mField = .newField
            With mField
                .Name = "ID"
                .FType = SAFDataType.SAF_FTYP_INTNUMBERS
                ' ID is the primary key and a system field; CREATEINDEXIES also names it as the
                ' clustered and primary index.
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_PK) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SYSTEM) = True
                .IndexType = IndexTypeEnum.DB_31_CPVCSC
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAF_FTYP_INTEGERS
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SYSTEM) = True
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAF_FTYP_STRING
                ' RECORD_STATE holds a single character.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_UPDATABLE) = True
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "CATEGORY"
                .FType = SAFDataType.SAF_FTYP_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NOEMPTY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_UPDATABLE) = True
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "CODE"
                .FType = SAFDataType.SAF_FTYP_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NOEMPTY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_UPDATABLE) = True
                ' CODE and DXCODE are the two fields with unique indexes declared under
                ' CREATEINDEXIES, and Update checks uniqueness before every save.
                .IndexType = IndexTypeEnum.DB_30_CPVCSR
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "DXCODE"
                .FType = SAFDataType.SAF_FTYP_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NOEMPTY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_UPDATABLE) = True
                .IndexType = IndexTypeEnum.DB_30_CPVCSR
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "NAME"
                .FType = SAFDataType.SAF_FTYP_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NOEMPTY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_UPDATABLE) = True
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAF_FTYP_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NOEMPTY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_UPDATABLE) = True
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                .Name = "TS"
                .FType = SAFDataType.SAF_FTYP_DATETIME
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SYSTEM) = True
            End With
            Call .Add(mField)
            mField = .newField
            With mField
                ' A list field that exposes WRPAYACCOUNTCATREL child records rather than a column.
                .Name = "WRPAYACCOUNTCATREL"
                .FType = SAFDataType.SAF_FTYP_LIST
                .LinkObject = "WRPAYACCOUNTCATREL"
                ' The link flags are combined by addition, so each must be a distinct bit value.
                .LinkAttributes = _
                    SAFLinkAttributeEnumsEx.SAFT_LA_APPENDCOND _
                    + SAFLinkAttributeEnumsEx.SAFT_LA_GUI _
                    + SAFLinkAttributeEnumsEx.SAFT_LA_CASCADE
                .LinkQuery = "IDWRPAYACCOUNTCAT=<?>"
                ' Pairs the child column IDWRPAYACCOUNTCAT, the same column named in LinkQuery,
                ' with this object's ID field.
                With .LinkProperty
                    .Name = "IDWRPAYACCOUNTCAT"
                    .Value = "ID"
                End With
            End With
            Call .Add(mField)
        End With
        ' The query is set last, after the field list is complete.
        mData.Query = "SELECT * FROM WRPAYACCOUNTCAT"

    End Sub

    ''' <summary>
    ''' The type name, also used as the table name in the AggregateRecords lookup and as the type in
    ''' its audit and log calls.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "WRPayAccountCat"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim lResult As Boolean = mData.AddNew()

        Return lResult
    End Function

    ''' <summary>
    ''' The steps run in order: fill DXCode, stamp TS, clear one SYS_FLAGS bit, check uniqueness,
    ''' and only then call mData.Update. Because the uniqueness check comes after DXCode is set, a
    ''' generated or copied DXCode is checked too.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim vError As String, lResult As Boolean
        ' An empty or null DXCode is generated by GetDXCode. Otherwise, when the UpdateRegisterXML
        ' user option is on, DXCode is overwritten with Code.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears only bit 256. For 257: 257 Xor 256 = 1 and 257 And 1 = 1. For
        ' 5: 5 Xor 256 = 261 and 5 And 261 = 5, so it is unchanged.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' A non-empty message means a unique field clashes. The pending edit is cancelled, and the
        ' message is stored on mData and in mErrorDescription so LASTERROR returns it.
        vError = SAFServFunctions.CheckUniqueFields(mData)
        If vError <> "" Then
            Call ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAF_OA_ONSYSTEM) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAF_OA_LASTERROR) = vError
            mErrorDescription = vError
            Return False
        End If
        lResult = mData.Update()

        Return lResult
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation, counting, requery, find and structure changes pass straight to mData with their
    ''' arguments unchanged.
    ''' </summary>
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
            ISAFObject_Count = mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty()
        End Get
    End Property

    ''' <summary>
    ''' The defaults, rows -1 and includeBookmarks True, apply only when the caller omits them; the
    ''' values are forwarded to mData.GetRows unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so the dotted-name handling below also applies to let_Field
    ''' calls.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned through the Field property itself.
            ' Strings and value types fall through to the dotted-name check or to let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_OA_DATALESSMEMBERS, True)
                Dim vDot As Integer = InStr(1, pIndex, ".")
                Dim vRef As ISAFObject
                vRef = mData.Field(Left(pIndex, vDot - 1))
                vRef.Field(Mid(pIndex, vDot + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order() = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter() = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query() = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF()
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark()
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter so references and plain values are passed on the same
    ''' way.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams
            ' Several attributes are answered here instead of by mData: the index layout, the
            ' subclass table, the last error, two fixed False values and a fixed category number.
            ' All other attributes go to mData.
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_OA_CREATEINDEXIES
                    ' Builds a parameter set describing ID as the clustered and primary index,
                    ' plus two unique single-field indexes, one on CODE and one on DXCODE.
                    lParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lParams, New String() {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(lParams, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(lParams, New String() {"U_WRPayAccountCat_CODE", "Unique"}) = True
                    SAFServFunctions.ParamsValue(lParams, New String() {"U_WRPayAccountCat_CODE", "Field_1"}) = "CODE"
                    SAFServFunctions.ParamsValue(lParams, New String() {"U_WRPayAccountCat_DXCODE", "Unique"}) = True
                    SAFServFunctions.ParamsValue(lParams, New String() {"U_WRPayAccountCat_DXCODE", "Field_1"}) = "DXCODE"
                    ISAFObject_Attributes = lParams
                Case ISAFObjectAttributeEnum.SAF_OA_SUBCLASSES
                    ' Nine rows, each holding a type name, a column name in that type, and False;
                    ' EPPerson and WPVacation appear with several columns each.
                    Dim vArray(,) As Object = { _
                        {"EPPerson", "IDWRPAYACCOUNTCAT", False}, _
                        {"EPPerson", "IDEXTRAPACAT", False}, _
                        {"EPPerson", "IDSOCIALPACAT", False}, _
                        {"WRPayAccountCatRel", "IDWRPAYACCOUNTCAT", False}, _
                        {"WPVacation", "IDWRPAYACCOUNTCAT", False}, _
                        {"WPVacation", "IDMISSEDPACCOUNTCAT", False}, _
                        {"WPVacation", "IDSOCIALPACAT", False}, _
                        {"WPVacation", "IDEXTRAPACAT", False}, _
                        {"WPVacation", "IDVACATIONPACAT", False}}
                    ISAFObject_Attributes = vArray
                Case ISAFObjectAttributeEnum.SAF_OA_LASTERROR
                    ' Returns this wrapper's own message, not mData's; IsValid copies mData's
                    ' error here when the inner check fails.
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.SAF_OA_REMOVEFROMREVISIONS
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAF_OA_SERVERREVISION
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAF_OA_OBJECT_CATEGORY
                    ISAFObject_Attributes = 3172
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are assigned through the Attributes property, and
            ' everything else through let_Attributes, matching the Field setter.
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
        Set(ByVal value As ISAFConnect)
            ' The connection is always replaced, but mData is created only on the first
            ' assignment, so later assignments leave mData with the connection it received first.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData gets this wrapper as its parent before its connection is set and its
                ' fields are built.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept separate from mData's Parent, which the SAFConnect setter points at this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
