' Exposes the WPTSDL4_15 record set as a COM-visible ISAFObject that wraps an inner ISAFObject
' (mData) from the connection and hands almost every call to it. Assigning SAFConnect creates that
' inner object and defines its field layout and base query through InitFields. So SAFConnect must
' be set before any other member except Parent; until then mData is Nothing and nearly every call
' fails with a null reference. The wrapper adds its own behaviour in only a few places: default
' parameters in Execute, dotted field paths in the Field setter, several fixed attribute answers,
' and keeping the error text when IsValid fails.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients create this class through the ProgId and see only ISAFObject, because
''' ClassInterfaceType.None suppresses an automatic class interface and ComDefaultInterface names
''' ISAFObject as the default.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
        System.Runtime.InteropServices.ProgId("WPTSDL4_15_NET.WPTSDL4_15"), _
        System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
        System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPTSDL4_15
    Implements ISAFObject

    ''' <summary>
    ''' Connection given by the SAFConnect setter; Execute and the default bag attribute also use
    ''' its Parent as a factory for new ISAFParams objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and does the real work; it is created once, on the first
    ''' SAFConnect assignment, and is never replaced afterward.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored only for the Parent property and never passed to mData, whose own Parent is this
    ''' wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last failure text copied by IsValid; Attributes returns it in place of asking
    ''' mData for its error description.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Every command name goes to mData.Execute, because the Select Case below has only a Case Else
    ''' branch.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, _
            Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so when the caller passes nothing, the caller's variable receives the
        ' bag created here.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is only stored when a new bag is built; if the caller supplies params, pID is
            ' ignored, and with pID = 0 an empty bag is passed on.
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case Else
                Return (mData.Execute(name, params))
        End Select
    End Function

    ''' <summary>
    ''' Called once from the SAFConnect setter; it defines the inner object's columns and then its
    ''' base query.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first means the schema below is the whole field list, with nothing left
            ' over from before.
            .Clear()
            Dim m_newField As ISAFField
            ' Each field follows the same pattern: create it from the collection with newField,
            ' set name, type and attributes, then Add it.
            m_newField = .newField
            With m_newField
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                ' ID is the required integer key and uses indexDuplicateNo, unlike IDWPTSD_15
                ' further down.
                .Attributes(ISAFFieldAttributeEnum.SAFIsKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNeedValue) = True
                .IndexType = IndexTypeEnum.indexDuplicateNo
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                ' SYS_FLAGS is a required short integer and, unlike the C-prefixed columns, is not
                ' marked as a subtotal.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShortInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNeedValue) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                ' From here to C4181_SMES, every column has the same setup: SAFNumeric with the
                ' SAFIsSubtotal attribute and no index.
                .Name = "C4000_ELKULU"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4010_KIKULU"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4020_LAKULU"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4030_IS"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4040_TS"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4050_MV"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4060_SOLAEN"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4061_TURUINTR"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4062_LAENINTR"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4070_ALLATH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4071_TH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4072_RH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4080_OOTULU"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4081_OOTH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4082_ORH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4083_OP"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4090_YLETH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4091_RH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4092_TH"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4100_LOOBURN"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4110_KOKULU"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4120_TEKULU"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4130_MES"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4140_ESSUMMA"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4150_EITM"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4160_EISM"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4170_TMEJ"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4180_SM"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                .Name = "C4181_SMES"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFIsSubtotal) = True
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                ' IDWPTSD_15 is a required integer that may act as a foreign key; its index uses
                ' indexDuplicateIgnore, and the WPTSD_15 link below names it.
                .Name = "IDWPTSD_15"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNeedValue) = True
                .Attributes(ISAFFieldAttributeEnum.SAFCanBeFKey) = True
                .IndexType = IndexTypeEnum.indexDuplicateIgnore
            End With
            .Add(m_newField)
            m_newField = .newField
            With m_newField
                ' WPTSD_15 is a clustered link field to the WPTSD_15 object, with the LinkQuery
                ' template ID=<?>.
                .Name = "WPTSD_15"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WPTSD_15"
                .LinkAttributes = LinkAttributeEnum.linkClustered
                .LinkQuery = "ID=<?>"
                ' The link property pairs the name ID with the value IDWPTSD_15, which is the
                ' integer column defined just above.
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSD_15"
                End With
            End With
            .Add(m_newField)
        End With
        ' The base query is set only after all fields are added, and it selects every column of
        ' the WPTSDL4_15 table.
        mData.Query = "SELECT * FROM WPTSDL4_15"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Same string as the table in the base query and the class part of the ProgId.
            Return "WPTSDL4_15"
        End Get
    End Property

    ''' <summary>
    ''' Init, the record editing and navigation members, Count, Requery, Find and ChangeStructure
    ''' all return exactly what the matching mData member returns, with no extra checks here.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim retVal As Boolean
        retVal = mData.AddNew
        Return retVal
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim retVal As Boolean
        retVal = mData.Update
        Return retVal
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer,
            Optional ByVal start As Object = Nothing) As Boolean _
            Implements ISAFObject.Move
        ' start defaults to Nothing and is passed on unchanged, so its meaning is decided by
        ' mData.Move.
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean _
            Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean _
            Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean _
            Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean _
            Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer _
            Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, _
            Optional ByVal deep As Boolean = False, _
            Optional ByVal localQuery As Boolean = False) As Boolean _
            Implements ISAFObject.Requery
        ' All three options are passed through as given, with their defaults True, False and
        ' False.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, _
            Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean _
            Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean _
        Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty _
            Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, _
            Optional ByVal start As Object = Nothing, _
            Optional ByVal fields As Object = Nothing, _
            Optional ByVal includeBookmarks As Boolean = True) As Object _
            Implements ISAFObject.GetRows
        ' rows defaults to -1 and, like the other optional arguments, is forwarded as is.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field property so that plain Let assignments get the same dotted-path
    ''' handling as the setter.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object values go straight to the inner Field setter and are never split on dots;
            ' String is excluded because it is a reference type but must take the value path.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFIsForDelayedSave, True)
                Dim p As Integer
                ' The split uses only the first dot; for "WPTSD_15.X", p is 9, so Left takes
                ' "WPTSD_15" and Mid from 10 gives "X", and "A.B.C" would send "B.C" to the object
                ' held in field A.
                p = InStr(1, pIndex, ".")
                ' The value in the prefix field must be an ISAFObject; the assignment below writes
                ' to that object, not to this record.
                Dim obj As ISAFObject = mData.Field(Left(pIndex, p - 1))
                obj.Field(Mid(pIndex, p + 1)) = value
            Else
                ' Plain values on undotted names use let_Field on the inner object.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String _
            Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String _
            Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String _
            Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean _
            Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean _
            Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean _
            Implements ISAFObject.IsValid
        Get
            ' When mData is invalid, its error description is copied into mErrorDescription so a
            ' later Attributes(SAFErrorDescription) read returns it.
            Dim retVal As Boolean = mData.IsValid
            If Not retVal Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If
            ' Any path that reaches this point has retVal True, so a valid object reports True
            ' whether or not it is at EOF.
            If mData.EOF Then
                Return True
            End If
            Return retVal
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object _
            Implements ISAFObject.Bookmark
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
            ' Four attributes are answered here; every other index falls through to mData below.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFDefaultBagParams
                    ' A new bag is built on each read: Clustered and Primary name ID, and the
                    ' index I_WPTSDL4_15_IDWPTSD_15 lists IDWPTSD_15 as Field_1, matching the
                    ' indexed columns in InitFields.
                    Dim retVal As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(retVal, "Clustered") = "ID"
                    ParamsValue(retVal, "Primary") = "ID"
                    ParamsValue(retVal, "I_WPTSDL4_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
                    Return retVal
                ' Returns the wrapper's own text, which is set only by a failing IsValid, rather
                ' than the inner object's current description.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' This wrapper always reports that it is not a linked object and that editing is
                ' not locked, whatever mData holds.
                Case ISAFObjectAttributeEnum.SAFIsLinkedObject
                    Return False
                Case ISAFObjectAttributeEnum.SAFLockEditing
                    Return False
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal value As Object)
            ' Object references go through the inner Attributes property and plain values (strings
            ' included) through let_Attributes, the same split used by the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object _
            Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect _
            Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The connection is replaced on each assignment, but only the first one creates mData;
            ' later ones leave the inner object holding the connection it was given first.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Setting mData.Parent to this wrapper and passing the connection before
                ' InitFields means the inner object is wired up before its fields are defined.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject _
            Implements ISAFObject.Parent
        Get
            Return (mParent)
        End Get
        Set(ByVal Value As ISAFObject)
            ' Only stored here; the inner object keeps this wrapper as its parent.
            mParent = Value
        End Set
    End Property

End Class
