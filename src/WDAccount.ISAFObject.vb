' Exposes WDAccount through the ISAFObject interface by forwarding most navigation, query, field
' and property calls to the mData implementation object. mData does not exist until SAFConnect is
' first assigned: that setter obtains it from the connection, wires it back to this instance and
' calls InitFields, so SAFConnect has to be set before any member that touches mData. SAFType,
' Parent and several attributes are answered here instead of by mData. The Field setter also
' resolves dotted names by writing through a child object held in a field.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports SAFParser
Imports Mellaria.SAF.ServFunctions

Partial Public Class WDAccount
    Implements ISAFObject, ISAFCallback

    ''' <summary>
    ''' Fixed type name reported to callers, independent of mData.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WDAccount"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' The result of mData.AddNew is captured first, then the OnAddNew hook runs whether or not
    ''' AddNew succeeded.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
        OnAddNew()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Offset and optional start are passed to mData unchanged; cursor rules live there.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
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

    ''' <summary>
    ''' All three flags are forwarded as given, keeping the defaults (member query on, not deep, not
    ''' local) when omitted.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAF_FIND_DEFAULT) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' Defaults, including rows = -1, are handed to mData as is; how they are read is up to mData.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the interface's Field setter so let-style assignments get the same object and
    ''' dotted-name handling as direct ones.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        CType(Me, ISAFObject).Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal index As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(index)
        End Get
        Set(value As Object)
            ' Non-string reference values are stored with the property setter, while strings and
            ' value types take the let path or the dotted-name path below.
            If IsReference(value) And Not TypeOf value Is String Then
                mData.Field(index) = value
            Else
                ' Only the first dot splits the name: for "A.B.C" the child field is "A" and "B.C"
                ' is passed whole to that child's Field setter. Object values never reach this
                ' branch, so a dotted name with an object value goes straight to mData.Field.
                If InStr(1, index, ".") > 0 Then
                    ' SAF_AutoGetParent is switched on before the child is read and is not
                    ' switched back off afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAF_AutoGetParent, True)
                    Dim iPos As Integer = InStr(1, index, ".")
                    ' The part before the dot must name a field whose value is an ISAFObject; with
                    ' Option Strict Off the conversion is checked only at run time.
                    Dim vObject As ISAFObject = mData.Field(Left$(index, iPos - 1))
                    vObject.Field(Mid$(index, iPos + 1)) = value
                Else
                    mData.let_Field(index, value)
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

    ''' <summary>
    ''' The query text is only stored on mData; any requery is left to the caller or to mData.
    ''' </summary>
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

    ''' <summary>
    ''' The bookmark is an opaque object passed through in both directions.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Reuses the Attributes setter so let-style calls get the same reference/value split.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        CType(Me, ISAFObject).Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The cases below are answered here and never consult mData; every other attribute
            ' falls through to Case Else.
            Select Case index

                ' A new params object is built on each read, so callers get a fresh copy. Each
                ' I_WDAccount_* entry stores a column name under the "Field_1" key, five entries
                ' in all, and both the clustered and primary keys are IDREF.
                Case ISAFObjectAttributeEnum.SAF_LinkFields
                    Dim vParams As ISAFParams
                    ' Reads mSAFConnect.Parent, so SAFConnect must already be assigned.
                    With mSAFConnect.Parent
                        vParams = .newISAFParams()
                        SAFServFunctions.ParamsValue(vParams, "I_WDAccount_IDWRPERSON", "Field_1") = "IDWRPERSON"
                        SAFServFunctions.ParamsValue(vParams, "I_WDAccount_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
                        SAFServFunctions.ParamsValue(vParams, "I_WDAccount_IDINTERIMACCOUNT", "Field_1") = "IDINTERIMACCOUNT"
                        SAFServFunctions.ParamsValue(vParams, "I_WDAccount_IDPAYOUTDOCTYPE", "Field_1") = "IDPAYOUTDOCTYPE"
                        SAFServFunctions.ParamsValue(vParams, "I_WDAccount_IDPAYOUTDOCSERIES", "Field_1") = "IDPAYOUTDOCSERIES"
                        SAFServFunctions.ParamsValue(vParams, "Clustered") = "IDREF"
                        SAFServFunctions.ParamsValue(vParams, "Primary") = "IDREF"
                    End With
                    ISAFObject_Attributes = vParams

                ' Returns a 39 by 3 table, because ReDim takes upper bounds (38 and 2) and VB
                ' arrays start at 0. Column 0 is an object type name, column 1 a column name in
                ' that type, and column 2 a Boolean flag. A type can appear more than once with
                ' different columns, as GDocRel does with IDPREVDOC and IDNEXTDOC. Adding a row
                ' means raising the first ReDim bound to match.
                Case ISAFObjectAttributeEnum.SAF_LinkedDocs
                    Dim vDocs(,) As Object
                    ReDim vDocs(38, 2)
                    vDocs(0, 0) = "WDocumentRow"
                    vDocs(0, 1) = "IDWDOCUMENT"
                    vDocs(0, 2) = False
                    vDocs(1, 0) = "WQReportRow"
                    vDocs(1, 1) = "IDWDOCUMENT"
                    vDocs(1, 2) = False
                    vDocs(2, 0) = "WPPayoutRow"
                    vDocs(2, 1) = "IDWDOCUMENT"
                    vDocs(2, 2) = False
                    vDocs(3, 0) = "WRSchedulePerson"
                    vDocs(3, 1) = "IDWDOCUMENT"
                    vDocs(3, 2) = False
                    vDocs(4, 0) = "VDVoucherRow"
                    vDocs(4, 1) = "IDSOURCEDOC"
                    ' One of only three rows with the flag set to True, together with BDBookingO
                    ' and DOPosition.
                    vDocs(4, 2) = True
                    vDocs(5, 0) = "GRComment"
                    vDocs(5, 1) = "IDGDOCUMENT"
                    vDocs(5, 2) = False
                    vDocs(6, 0) = "GDocRel"
                    vDocs(6, 1) = "IDPREVDOC"
                    vDocs(6, 2) = False
                    vDocs(7, 0) = "GDocRel"
                    vDocs(7, 1) = "IDNEXTDOC"
                    vDocs(7, 2) = False
                    vDocs(8, 0) = "GDTax"
                    vDocs(8, 1) = "IDGDOCUMENT"
                    vDocs(8, 2) = False
                    vDocs(9, 0) = "BBooking"
                    vDocs(9, 1) = "IDDOC"
                    vDocs(9, 2) = False
                    vDocs(10, 0) = "BDBookingO"
                    vDocs(10, 1) = "IDSOURCEDOC"
                    vDocs(10, 2) = True
                    vDocs(11, 0) = "BTBooking"
                    vDocs(11, 1) = "IDDOC"
                    vDocs(11, 2) = False
                    vDocs(12, 0) = "BPBookingRow"
                    vDocs(12, 1) = "IDDOC"
                    vDocs(12, 2) = False
                    vDocs(13, 0) = "BPDaybookRow"
                    vDocs(13, 1) = "IDGDOCUMENT"
                    vDocs(13, 2) = False
                    vDocs(14, 0) = "VPBalanceVoucher"
                    vDocs(14, 1) = "IDGDOCUMENT"
                    vDocs(14, 2) = False
                    vDocs(15, 0) = "VPBalanceDoc"
                    vDocs(15, 1) = "IDGDOCUMENT"
                    vDocs(15, 2) = False
                    vDocs(16, 0) = "VPIBalanceRow"
                    vDocs(16, 1) = "IDGDOCUMENT"
                    vDocs(16, 2) = False
                    vDocs(17, 0) = "VPIBalanceDoc"
                    vDocs(17, 1) = "IDGDOCUMENT"
                    vDocs(17, 2) = False
                    vDocs(18, 0) = "VPIBalanceDoc"
                    vDocs(18, 1) = "IDSOURCEDOC"
                    vDocs(18, 2) = False
                    vDocs(19, 0) = "VPIBalanceDoc"
                    vDocs(19, 1) = "IDSDINVOICE"
                    vDocs(19, 2) = False
                    vDocs(20, 0) = "VPIMadeOutVoucher"
                    vDocs(20, 1) = "IDGDOCUMENT"
                    vDocs(20, 2) = False
                    vDocs(21, 0) = "VPIMadeOutDoc"
                    vDocs(21, 1) = "IDGDOCUMENT"
                    vDocs(21, 2) = False
                    vDocs(22, 0) = "VPIMadeOutPenalty"
                    vDocs(22, 1) = "IDGDOCUMENT"
                    vDocs(22, 2) = False
                    vDocs(23, 0) = "VPFlowRow"
                    vDocs(23, 1) = "IDGDOCUMENT"
                    vDocs(23, 2) = False
                    vDocs(24, 0) = "VPFlowDoc"
                    vDocs(24, 1) = "IDGDOCUMENT"
                    vDocs(24, 2) = False
                    vDocs(25, 0) = "VPSettlVoucher"
                    vDocs(25, 1) = "IDGDOCUMENT"
                    vDocs(25, 2) = False
                    vDocs(26, 0) = "VPSettlDoc"
                    vDocs(26, 1) = "IDGDOCUMENT"
                    vDocs(26, 2) = False
                    vDocs(27, 0) = "SAFBTransaction"
                    vDocs(27, 1) = "IDSOURCEDOC"
                    vDocs(27, 2) = False
                    vDocs(28, 0) = "SAFBTransaction"
                    vDocs(28, 1) = "IDGDOCUMENT"
                    vDocs(28, 2) = False
                    vDocs(29, 0) = "VPTelebankRow"
                    vDocs(29, 1) = "IDGDOCUMENT"
                    vDocs(29, 2) = False
                    vDocs(30, 0) = "DOPosition"
                    vDocs(30, 1) = "IDGDOCUMENT"
                    vDocs(30, 2) = True
                    vDocs(31, 0) = "DDStoreDRow"
                    vDocs(31, 1) = "IDGDOCUMENT"
                    vDocs(31, 2) = False
                    vDocs(32, 0) = "DDStoreDRow"
                    vDocs(32, 1) = "IDDOC"
                    vDocs(32, 2) = False
                    vDocs(33, 0) = "SAFNoteRow"
                    vDocs(33, 1) = "IDGDOCUMENT"
                    vDocs(33, 2) = False
                    vDocs(34, 0) = "SAFNote"
                    vDocs(34, 1) = "IDGDOCUMENT"
                    vDocs(34, 2) = False
                    vDocs(35, 0) = "GDDraft"
                    vDocs(35, 1) = "IDCREATEDDOC1"
                    vDocs(35, 2) = False
                    vDocs(36, 0) = "GDDraft"
                    vDocs(36, 1) = "IDCREATEDDOC2"
                    vDocs(36, 2) = False
                    vDocs(37, 0) = "BPGLedgerRow"
                    vDocs(37, 1) = "IDGDOCUMENT"
                    vDocs(37, 2) = False
                    vDocs(38, 0) = "VPIKMDInf"
                    vDocs(38, 1) = "IDGDOCUMENT"
                    vDocs(38, 2) = False
                    ISAFObject_Attributes = vDocs

                Case ISAFObjectAttributeEnum.SAF_ErrorDescription
                    ' Read from the class's own mErrorDescription field, not from mData.
                    ISAFObject_Attributes = mErrorDescription

                ' Both of these flags are always False for this class, whatever mData holds.
                Case ISAFObjectAttributeEnum.SAF_UseDBS
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.SAF_UseSDBCmd
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.SAF_Version
                    ' Fixed constant returned on every read, not taken from mData.
                    ISAFObject_Attributes = 3119

                Case Else
                    ' Any attribute not listed above is read from mData.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' Writes always go to mData, even for the indexes the getter answers locally, so
            ' setting one of those has no effect on what the getter returns.
            If IsReference(value) And Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is kept on mData, so it cannot be read or written before SAFConnect has created
            ' mData.
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' The connection reference is replaced on every assignment, but mData is created only
            ' the first time, so later assignments do not update mData.SAFConnect.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Points mData back at this wrapper, so calls mData makes on its parent reach the
                ' WDAccount implementation.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs only after mData has its parent and connection, and only once,
                ' on first creation.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is stored only in mParent and is not forwarded to mData, whose own Parent stays
    ''' this instance.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
