' Defines a COM-visible record-set object of type WPTSDL7_200_15 that implements ISAFObject by
' passing almost every call on to an inner ISAFObject obtained from the connection. Assigning
' SAFConnect first creates that inner object, makes this class its parent and builds the field
' layout and base query in InitFields, so that assignment must come before any other member is
' used. Reads, navigation, editing and queries go straight through to the inner object. Field and
' Attributes add dotted-path writes, a fixed cluster order and a refusal of inserts and deletes,
' and IsValid keeps the inner object's error text for later reads.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients see only
''' ISAFObject; since every member is Private, callers reach them only through that interface, never
''' through the class itself.
''' </summary>
<System.Runtime.InteropServices.ProgId("WPTSDL7_200_15_NET.WPTSDL7_200_15"),
        System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)),
        System.Runtime.InteropServices.ComVisible(True)>
Public Class WPTSDL7_200_15
    Implements ISAFObject

    ''' <summary>
    ''' Connection passed in through SAFConnect; Execute and the soaDefaultClusterOrder attribute
    ''' use its Parent to create parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work; it stays Nothing until SAFConnect is first set, so
    ''' SAFConnect must be assigned before any delegating member is called.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; the inner object's own parent is this
    ''' class, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text copied from the inner object by IsValid and returned for
    ''' soaErrorDescription; a later successful check does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Creates a parameter set when none is given, then forwards the named command to the inner
    ''' object. Because pID is an Integer, comparing it with Nothing compares it with 0, so an ID of
    ''' 0 counts as absent and no ID is written. The empty Select Case forwards every name
    ''' unchanged, and because params is ByRef, a caller who passes Nothing in a variable gets the
    ''' created set back.
    ''' </summary>
    Private Overloads Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is written only into a set created here; when the caller supplies params, pID is
            ' ignored.
            If pID <> Nothing Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
        End Select

        Return mData.Execute(name, params)
    End Function


    ''' <summary>
    ''' Rebuilds the field layout from scratch. Clear runs first so the list holds only the fields
    ''' added here, then each field is created with newField, configured and added in order, and
    ''' finally the base query is set.
    ''' </summary>
    Private Sub InitFields()
        Dim ff As ISAFFields = mData.Fields
        ff.Clear()
        Dim f As ISAFField

        ' ID is the primary index key, locked and hidden; the cluster order returned by Attributes
        ' for soaDefaultClusterOrder names this field.
        f = ff.newField()
        With f
            .Name = "ID"
            .FType = SAFDataType.dtLong
            .set_Attributes(ISAFFieldAttributeEnum.sfaLocked, True)
            .set_Attributes(ISAFFieldAttributeEnum.sfaInvisible, True)
            .IndexType = IndexTypeEnum.stPrimary
        End With
        ff.Add(f)


        ' SYS_FLAGS is hidden but, unlike ID, neither locked nor read-only.
        f = ff.newField()
        With f
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.dtInteger
            .set_Attributes(ISAFFieldAttributeEnum.sfaInvisible, True)
        End With
        ff.Add(f)

        ' The data columns from here to C7280_MVT all carry sfaNoCalc and differ only in type:
        ' currency amounts, integer values and one date-time value.
        f = ff.newField()
        With f
            .Name = "C7211_TAGASTATUDLAEN"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7212_LAENUSUMMA"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7213_LAENUKUU"
            .FType = SAFDataType.dtInteger
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7214_LAENUAASTA"
            .FType = SAFDataType.dtInteger
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7215_TAGCFC"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7216_TAGLAHKUMISMAKS"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7220_KPV"
            .FType = SAFDataType.dtDateTime
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7230_OSALUSDIV"
            .FType = SAFDataType.dtInteger
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7240_OSALUSOMAKAP"
            .FType = SAFDataType.dtInteger
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7250_SUMMA"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7260_VRTASUTUDTM"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7270_VRMAKSUSTKASUM"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "C7280_MVT"
            .FType = SAFDataType.dtCurrency
            .set_Attributes(ISAFFieldAttributeEnum.sfaNoCalc, True)
        End With
        ff.Add(f)

        '7.8.2. IDWPTSDL7_15

        f = ff.newField()
        ' IDWPTSDL7_15, IDGRCOMPANY and IDWROECD are hidden, read-only key columns; each supplies
        ' the value for one of the link fields defined further down.
        With f
            .Name = "IDWPTSDL7_15"
            .FType = SAFDataType.dtLong
            .set_Attributes(ISAFFieldAttributeEnum.sfaInvisible, True)
            .set_Attributes(ISAFFieldAttributeEnum.sfaReadOnly, True)
            ' This stFree index matches the I_WPTSDL7_200_15_IDWPTSDL7_15 entry that Attributes
            ' returns for soaDefaultClusterOrder.
            .IndexType = IndexTypeEnum.stFree
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.dtLong
            .set_Attributes(ISAFFieldAttributeEnum.sfaInvisible, True)
            .set_Attributes(ISAFFieldAttributeEnum.sfaReadOnly, True)
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "IDWROECD"
            .FType = SAFDataType.dtLong
            .set_Attributes(ISAFFieldAttributeEnum.sfaInvisible, True)
            .set_Attributes(ISAFFieldAttributeEnum.sfaReadOnly, True)
        End With
        ff.Add(f)

        '7.9. N-1 seose kirjeldamine

        f = ff.newField()
        ' Each link field is an interface-typed column pointing at another object type, with
        ' clustering. LinkQuery holds a <?> placeholder, and the LinkProperty named ID takes its
        ' value from the key column named in .Value, so renaming a key column above means changing
        ' the matching .Value here.
        With f
            .Name = "WPTSDL7_15"
            .FType = SAFDataType.dtInterface
            .LinkObject = "WPTSDL7_15"
            .LinkAttributes = LinkAttributeEnum.seClustering
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPTSDL7_15"
            End With
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "GRCOMPANY"
            .FType = SAFDataType.dtInterface
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.seClustering
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        ff.Add(f)

        f = ff.newField()
        With f
            .Name = "WROECD"
            .FType = SAFDataType.dtInterface
            .LinkObject = "WROECD"
            .LinkAttributes = LinkAttributeEnum.seClustering
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWROECD"
            End With
        End With
        ff.Add(f)

        ' Every column of table WPTSDL7_200_15 is selected; the fields declared above describe the
        ' columns this object exposes.
        mData.Query = "SELECT * FROM WPTSDL7_200_15"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "WPTSDL7_200_15"
        End Get
    End Property

    ''' <summary>
    ''' Init and the navigation, editing and query members that follow pass straight through to the
    ''' inner object and return its result unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' AddNew and Delete still forward to the inner object even though Attributes reports
    ''' soaCanInsert and soaCanDelete as False; those flags do not stop these calls here.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()

    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()

    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count

        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sffCurrentField) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty

        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields

        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so that plain values and dotted paths get the same handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue

    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData(pIndex)

        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned as references through the default property;
            ' strings and other plain values take the branch below.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData(pIndex) = value
            Else
                ' A dotted name addresses a field of a linked object. For GRCOMPANY.NAME, p is 10,
                ' the object in field GRCOMPANY is fetched and its field NAME is set. Only the
                ' first dot splits the name, so A.B.C passes B.C on to the linked object.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Full-path lookup is switched on for the inner object before the linked field
                    ' is read, and it stays on afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.soaFindUsingFullPath, True)
                    Dim p As Integer = InStr(1, pIndex, ".")
                    Dim o As ISAFObject = mData(Left(pIndex, p - 1))
                    o(Mid(pIndex, p + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If

            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value

        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value

        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value

        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF

        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF

        End Get
    End Property

    ''' <summary>
    ''' Asks the inner object to validate. On failure its error text is saved for
    ''' soaErrorDescription and False is returned; otherwise True is returned whether or not the
    ''' record set is at EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret As Boolean = mData.IsValid

            If Not ret Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.soaErrorDescription)
                Return False
            Else
                If mData.EOF Then Return True
            End If

            Return ret
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark

        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value

        End Set
    End Property

    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a fresh parameter set on each read: clustered and primary order on ID,
                ' plus an index named I_WPTSDL7_200_15_IDWPTSDL7_15 whose Field_1 is IDWPTSDL7_15.
                ' This needs mSAFConnect to be set.
                Case ISAFObjectAttributeEnum.soaDefaultClusterOrder
                    Dim params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_WPTSDL7_200_15_IDWPTSDL7_15", "Field_1") = "IDWPTSDL7_15"
                    Return params
                Case ISAFObjectAttributeEnum.soaErrorDescription
                    Return mErrorDescription
                ' Insert and delete permission are always reported as False here, whatever the
                ' inner object says; all other attributes come from it.
                Case ISAFObjectAttributeEnum.soaCanInsert
                    Return False
                Case ISAFObjectAttributeEnum.soaCanDelete
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select


        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string objects go through property assignment,
            ' other values through let_Attributes.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag

        End Get
        Set(ByVal value As Object)
            mData.Tag = value

        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect

        End Get
        Set(ByVal value As ISAFConnect)
            ' The first assignment creates the inner object, makes this class its parent, hands it
            ' the connection and builds the fields; InitFields runs only after mData exists and
            ' has its connection. Later assignments replace only mSAFConnect here and leave the
            ' inner object on its original connection.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()

                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent

        End Get
        Set(ByVal value As ISAFObject)
            ' Stored only; the value is not passed on to the inner object.
            mParent = value

        End Set
    End Property



End Class
