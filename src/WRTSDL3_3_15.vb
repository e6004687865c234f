' A single database table exposed as a COM-visible ISAFObject, with almost every call forwarded to
' an inner ISAFObject. Assigning SAFConnect is the first required step: the first assignment
' obtains the inner object from the connection, makes this wrapper its Parent and builds the field
' list and query with InitFields. Until then mData is Nothing, so any other member fails. The
' wrapper adds its own logic in only four places: default params for Execute, dotted field names
' in the Field setter, the statement text kept by IsValid, and four attributes whose values the
' getter fixes itself.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.ServFunctions


<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("WRTSDL3_3_15_NET.WRTSDL3_3_15")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WRTSDL3_3_15
    Implements ISAFObject

    ''' <summary>
    ''' Connection that supplies the inner object and every new params collection this class builds.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that receives nearly every call. It stays Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Text returned for the objStatement attribute. It is filled only when IsValid finds the inner
    ''' object invalid, and stays empty until then.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' If the caller passes no params, a fresh collection is made, and a nonzero pID is stored
    ''' under the path ID/1. For example, Execute("X", , 42) sends params with ID/1 = 42. If params
    ''' are supplied, pID is ignored, because the inner object always gets 0 as its third argument.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = CType(mSAFConnect.Parent.newISAFParams(), SAFParamsTypeLib.ISAFParams)
            If (pID <> 0) Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If

        End If

        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the field list from empty in a fixed order and then sets the table query. It runs
    ''' only once, from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim mFields As ISAFFields = mData.Fields
        mFields.Clear()

        ' ID - Счетчик
        Dim NewField As ISAFField = mFields.newField
        With NewField
            .Name = "ID"
            .FType = dtLong
            .Attributes(fldPrimaryKey) = True
            .Attributes(fldSystem) = True
            ' ID is the primary key with a unique index. The objObjectDesc attribute also names ID
            ' as the clustered and primary key.
            .IndexType = indUnique
        End With
        mFields.Add(NewField)

        ' SYS_FLAGS - Произвольная строка
        NewField = mFields.newField
        With NewField
            .Name = "SYS_FLAGS"
            .FType = dtString
            .Attributes(fldSystem) = True
        End With
        mFields.Add(NewField)

        ' C3X03_KPV - Сумма
        NewField = mFields.newField
        With NewField
            .Name = "C3X03_KPV"
            .FType = dtDecimal
            .Attributes(fldNotNull) = True
        End With
        mFields.Add(NewField)

        ' C3X04 - Логическое
        NewField = mFields.newField
        With NewField
            .Name = "C3X04"
            .FType = dtBoolean
            .Attributes(fldNotNull) = True
        End With
        mFields.Add(NewField)

        ' Type - Тип оплаты связка с XSPLPAY1_0
        NewField = mFields.newField
        With NewField
            .Name = "TYPE"
            .FType = dtChar
            ' TYPE is exactly one required character.
            .Size = 1
            .Attributes(fldNotNull) = True
        End With
        mFields.Add(NewField)

        ' IDWRTSD_15 - Ид.записи WRTSD_15
        NewField = mFields.newField
        With NewField
            .Name = "IDWRTSD_15"
            .FType = dtLong
            .Attributes(fldSystem) = True
            .Attributes(fldForeignKey) = True
            ' Duplicates are allowed in this index, so several rows may carry the same IDWRTSD_15.
            ' The index matches the I_WRTSDL3_3_15_IDWRTSD_15 entry reported by objObjectDesc.
            .IndexType = indDuplicates
        End With
        mFields.Add(NewField)

        ' IDGRCOMPANY - Подразделение
        NewField = mFields.newField
        With NewField
            .Name = "IDGRCOMPANY"
            .FType = dtLong
            .Attributes(fldSystem) = True
            .Attributes(fldForeignKey) = True
        End With
        mFields.Add(NewField)


        ' WRTSD_15 -Табличная часть управленческих отчетов
        NewField = mFields.newField
        With NewField
            .Name = "WRTSD_15"
            .FType = dtLinkObject
            .LinkObject = "WRTSD_15"
            .LinkAttributes = lnkIsQueryable Or lnkForDisplaying
            ' The link pairs the linked object's ID with this row's IDWRTSD_15 value, which is set
            ' by LinkProperty below, and fills it into the ID=<?> query.
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRTSD_15"
            End With
        End With
        mFields.Add(NewField)


        ' GRCOMPANY -Подразделения
        NewField = mFields.newField
        With NewField
            .Name = "GRCOMPANY"
            .FType = dtLinkObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = lnkIsQueryable Or lnkForDisplaying
            ' Same pattern as the WRTSD_15 link: the GRCOMPANY object's ID is matched against this
            ' row's IDGRCOMPANY.
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        mFields.Add(NewField)


        ' Reads every column of the table that has the same name as SAFType.
        mData.Query = "SELECT * FROM WRTSDL3_3_15"

    End Sub

    ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WRTSDL3_3_15"
        End Get
    End Property

    Function Init() As Boolean Implements ISAFObject.Init
        Return mData.init()
    End Function

    Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim Add As Boolean
        Add = mData.AddNew()
        Return Add
    End Function

    Function Update() As Boolean Implements ISAFObject.Update
        Dim ubool As Boolean
        ubool = mData.Update()


        Return ubool
    End Function

    Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.CurrentToBeginning) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the string default property, so dotted names and object values are handled the
    ''' same way as in a direct assignment.
    ''' </summary>
    Public Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me(pIndex) = pValue
    End Sub

    Default Property Index(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned through Field. Strings and plain values go
            ' through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(objObjectAware, True)
                Dim mDotPosition As Integer = InStr(1, pIndex, ".")
                Dim mLinkObject As ISAFObject = mData.Field(Left(pIndex, mDotPosition - 1))
                mLinkObject.Field(Mid(pIndex, mDotPosition + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal vOrder As String)
            mData.Order = vOrder
        End Set
    End Property

    Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal vFilter As String)
            mData.Filter = vFilter
        End Set
    End Property

    Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal vQuery As String)
            mData.Query = vQuery
        End Set
    End Property

    ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' When the inner object is invalid, its statement is copied into mErrorDescription so the
    ''' objStatement attribute can report it. A valid result returns True whether or not EOF is set.
    ''' </summary>
    ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim res As Boolean = mData.IsValid
            If res = False Then
                mErrorDescription = mData.Attributes(objStatement)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return res
        End Get
    End Property

    Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal vBookmark As Object)
            mData.Bookmark = vBookmark
        End Set
    End Property

    ''' <summary>
    ''' Because pIndex is the attribute enum, Me(pIndex) picks the attribute default property rather
    ''' than the field one.
    ''' </summary>
    Public Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
        Me(pIndex) = pValue
    End Sub

    Default Property Index(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' Four attributes are answered here and all others come from the inner object.
            ' objObjectDesc builds a new params set on each call. objIsBookmarkEnabled and
            ' objUpdatable always read False, whatever the inner object holds.
            Select Case pIndex
                Case objObjectDesc
                    Dim mLinkParams As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(mLinkParams, New String() {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(mLinkParams, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(mLinkParams, New String() {"I_WRTSDL3_3_15_IDWRTSD_15", "Field_1"}) = "IDWRTSD_15"
                    Return mLinkParams
                Case objStatement
                    Return mErrorDescription
                Case objIsBookmarkEnabled
                    Return False
                Case objUpdatable
                    Return False
                Case Else
                    Return mData.Attributes(pIndex)
            End Select
        End Get
        Set(ByVal value As Object)
            ' The setter intercepts none of the attributes and passes every value to the inner
            ' object. A value set for the four attributes handled in the getter is therefore never
            ' read back through this getter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(pIndex) = value
            Else
                mData.let_Attributes(pIndex, value)
            End If
        End Set
    End Property

    Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal vTag As Object)
            mData.Tag = vTag
        End Set
    End Property

    ''' <summary>
    ''' After the first assignment, later ones replace only mSAFConnect. The inner object keeps the
    ''' connection it was given first, and InitFields does not run again.
    ''' </summary>
    Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal vSAFConnect As ISAFConnect)
            mSAFConnect = vSAFConnect
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only in this wrapper and not passed to the inner object, whose Parent is always this
    ''' wrapper.
    ''' </summary>
    Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
