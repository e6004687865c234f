' This class presents a single database-backed record set through ISAFObject by passing nearly
' every call on to an inner ISAFObject obtained from the connection. The first assignment to
' SAFConnect creates that inner object, makes this wrapper its parent and runs InitFields, which
' defines the column layout and the query on table WPTSDL1_15. SAFConnect must therefore be set
' before any other member, since the others use mData or mSAFConnect. The wrapper adds its own
' behaviour in a few places: Execute builds default parameters, the Field setter routes dotted
' names into linked objects, IsValid keeps the error text, and Attributes reports a fixed index
' layout and denies deletion and update.
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterface None together with ComDefaultInterface means COM clients created through the
''' ProgId see only the ISAFObject members, all of which are implemented privately below.
''' </summary>
<ProgId("WPTSDL1_15_NET.WPTSDL1_15"), ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))>
Public Class WPTSDL1_15
    Implements ISAFObject
    ''' <summary>
    ''' Set through the SAFConnect property and also used as the factory for new parameter objects
    ''' in Execute and in the clustering attribute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation that receives the delegated calls; it stays Nothing until SAFConnect is
    ''' first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is never passed to mData, whose parent
    ''' is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only when IsValid finds the inner object invalid, and read back through
    ''' Attributes(SAFAttrErrorDescription); a later successful validation does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' When no params are given, a new params object is created, and because params is ByRef the
    ''' caller receives it. Example: Execute("X", Nothing, 42) builds params holding ID 42 and
    ''' forwards them with pID 0, since the ID already travels in params. If params are supplied,
    ''' pID is ignored entirely.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The Integer acts as a condition, so any nonzero value, negatives included, stores
            ' the ID, while 0 leaves params empty.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The Select has no branches, so every command name goes on to the inner object unchanged.
        Select Case name

        End Select
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the inner field list in a fixed order and then sets the query. It is called only
    ''' from the SAFConnect setter, right after mData is created, because it needs mData.Fields to
    ''' exist.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField
        With mData.Fields
            ' Clearing first keeps a repeated call from appending a second copy of every field.
            .Clear()
            lField = .newField
            With lField
                ' Integer key that is marked system and not editable, with a clustered index; it
                ' matches the Clustered and Primary entries reported by
                ' Attributes(SAFAttrClustering).
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoEdit) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
                .IndexType = IndexTypeEnum.ClusteredIndex
            End With
            .Add(lField)

            'Sistēmas lauks
            lField = .newField
            With lField
                ' Byte field marked system only, without the edit attribute given to the data
                ' columns below.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFByte
                .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                ' Each C-prefixed column is marked editable; character columns carry an explicit
                ' Size (20, 500, 50 and 2 here and below), while money and date columns set none.
                .Name = "C1000"
                .FType = SAFDataType.SAFChar
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1010"
                .FType = SAFDataType.SAFChar
                .Size = 500
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1020"
                .FType = SAFDataType.SAFChar
                .Size = 50
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1030_SUMMA"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1040"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1050"
                .FType = SAFDataType.SAFChar
                .Size = 2
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1060_SMVM"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1070_TVPVAH"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1080_KUUMVAH"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1090_KUUMSUUR"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1100_SM"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1110_KP"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1120_TKVM"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1130_TK"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1140_TTK"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1160_610"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1160_620"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1160_630"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1160_640"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "C1170_TM"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                ' Editable integer kept alongside the data columns, with no index.
                .Name = "SORTNO"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldEdit) = True
            End With
            .Add(lField)


            'Kolonnas
            lField = .newField
            With lField
                ' The three integer key columns are marked system and FFK and hold the IDs that
                ' the three object fields at the end of the method use to reach their linked
                ' records.
                .Name = "IDWPTSD_15"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldFFK) = True
                ' This nonclustered index matches the I_WPTSDL1_15_IDWPTSD_15 entry reported by
                ' Attributes; the IDWRPERSON index likewise has its own entry.
                .IndexType = IndexTypeEnum.NonClusteredIndex
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "IDWRPERSON"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldFFK) = True
                .IndexType = IndexTypeEnum.NonClusteredIndex
            End With
            .Add(lField)


            lField = .newField
            With lField
                ' Unlike the other two key columns, this one has no IndexType, and Attributes
                ' lists no index for it.
                .Name = "IDWRINCOME"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldFFK) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                ' Forward-link object field to a WPTSD_15 object: the query ID=<?> is paired with
                ' a link property that names the target ID and the local column IDWPTSD_15. A
                ' dotted name passed to the Field setter, such as WPTSD_15.X, reaches into this
                ' linked object.
                .Name = "WPTSD_15"
                .FType = SAFDataType.SAFObject
                .LinkObject = "WPTSD_15"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeFwdLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSD_15"
                End With
            End With
            .Add(lField)

            ' Same link pattern, joining WRPERSON by its ID to the local IDWRPERSON column.
            lField = .newField
            With lField
                .Name = "WRPERSON"
                .FType = SAFDataType.SAFObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeFwdLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(lField)


            ' Same link pattern, joining WRINCOME by its ID to the local IDWRINCOME column.
            lField = .newField
            With lField
                .Name = "WRINCOME"
                .FType = SAFDataType.SAFObject
                .LinkObject = "WRINCOME"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeFwdLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRINCOME"
                End With
            End With
            .Add(lField)

        End With
        ' Set after the fields so that the query selects every column of the table that those
        ' fields describe; rows are not fetched here.
        mData.Query = "SELECT * FROM WPTSDL1_15"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name, identical to the table name used in the query and the index names.
            Return "WPTSDL1_15"
        End Get
    End Property

    ''' <summary>
    ''' Forwarded unchanged; like every member below, it depends on SAFConnect having created mData
    ''' first.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' AddNew, Update and Delete forward directly and do not consult the Deletable and Updatable
    ''' values that Attributes reports as False.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' The offset and the optional start bookmark are passed through unchanged, so their meaning is
    ''' the inner object's.
    ''' </summary>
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

    ''' <summary>
    ''' The defaults (member query on, deep off, local off) are applied here when the caller omits
    ''' them and then forwarded.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFromBegin) As Boolean Implements ISAFObject.Find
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
    ''' A rows value of -1 and a missing start or field list are passed on as given; this layer adds
    ''' no row limit.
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
    ''' Goes through the Field property setter so that the reference, dotted-name and plain-value
    ''' cases are handled in one place.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are assigned with a property set, while strings and
            ' plain values go through let_Field, keeping reference and value assignment apart.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The internal-call attribute is turned on before the linked object is touched and
                ' is not reset afterwards in this setter.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFAttrInternalCall, True)
                Dim i As Integer = InStr(1, pIndex, ".")
                ' The named field's value must be an ISAFObject, such as the object fields defined
                ' in InitFields, for the nested assignment to work.
                Dim lfield As ISAFObject = mData.Field(Left(pIndex, i - 1))
                lfield.Field(Mid(pIndex, i + 1)) = value
            Else
                mData.let_Field(pIndex, value)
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
    ''' On failure, the inner error text is copied to mErrorDescription so that Attributes can
    ''' return it; on success, both the EOF branch and the final return give True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim lresult As Boolean = mData.IsValid
            If Not lresult Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFAttrErrorDescription))
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return lresult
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

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Clustering gets a freshly built params object describing ID as clustered and primary, plus
    ''' two named indexes each with Field_1. Deletable and Updatable are always False, the error
    ''' text comes from this wrapper, and every other attribute is read from mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams
            Select Case pIndex
                Case ISAFObjectAttributeEnum.SAFAttrClustering
                    lParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "I_WPTSDL1_15_IDWPTSD_15", "Field_1") = "IDWPTSD_15"
                    SAFServFunctions.ParamsValue(lParams, "I_WPTSDL1_15_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Return lParams
                Case ISAFObjectAttributeEnum.SAFAttrErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFAttrDeletable
                    Return False
                Case ISAFObjectAttributeEnum.SAFAttrUpdatable
                    Return False
                Case Else
                    Return mData.Attributes(pIndex)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same reference-or-value split as the Field setter; nothing is intercepted,
            ' so setting Deletable or Updatable here does not change what the getter returns.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(pIndex) = value
            Else
                mData.let_Attributes(pIndex, value)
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

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' Every assignment replaces the stored connection, but only the first one builds
            ' mData, so the inner object keeps the connection that was given first.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The parent and connection are set before InitFields so that the inner object is
                ' fully wired when its fields are defined.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned as given, with no effect on mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
