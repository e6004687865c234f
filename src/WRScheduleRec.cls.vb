' Exposes one schedule record table to COM clients as an ISAFObject and passes almost every call
' on to an inner implementation object, mData, taken from the connection. Setting SAFConnect
' creates mData, makes this object its parent and runs InitFields to declare the columns, links
' and base query, so that property must be set before any other member is used. The class adds its
' own behaviour in four places: default parameters for Execute, dotted paths when a field is set,
' error capture in IsValid, and fixed index and collection metadata returned by Attributes.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("WRScheduleRec_NET.WRScheduleRec")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class WRScheduleRec
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property; Execute and the clustering attribute also use its
    ''' Parent to build parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, on the first SAFConnect assignment, and never replaced afterwards; every
    ''' delegating member dereferences it.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only when IsValid finds mData invalid, and read back through the
    ''' safObjectErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    '' Aqui definimos a funcao do metodo execute

    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When the caller passes no params, a new set is built here, and because params is ByRef
        ' the caller receives that same set back.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            '' Verificamos se foi solicitado algum ID
            If pID <> 0 Then
                ' Only a nonzero pID is written, so pID = 0 leaves the new params empty.
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' No name is handled locally, so every request reaches mData together with the params
        ' prepared above.
        Select Case name
        End Select
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Inicializa o objeto mData
    ''' com os mesmos atributos do objeto na base de dados
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitFields()
        ' Defines the schema mData works with: plain columns first, then object links that resolve
        ' the foreign keys.
        Dim ff As ISAFFields
        Dim f As ISAFField
        ff = mData.Fields
        With ff
            ' Clearing first means a repeated call rebuilds the list instead of appending
            ' duplicate fields.
            .Clear()

            ' Estes dois campos não podem ser NULL, são postos como NOT NULL default
            f = .newField
            ' ID is the primary key and the value that the row collection and the clustering
            ' attribute refer back to.
            With f
                .Name = "ID"
                .FType = SAFDataType.safInteger
                .Attributes(ISAFFieldAttributeEnum.safPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safNotNull) = True
                .IndexType = IndexTypeEnum.safNormal
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safNotNull) = True
            End With
            .Add(f)

            ' The ACTUAL, EXPECTED and BEGINDATE columns are dates or times flagged safLocalQuery,
            ' unlike the four foreign keys below, which are flagged safQueriable.
            f = .newField
            With f
                .Name = "ACTUALBEGIN"
                .FType = SAFDataType.safDate
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "ACTUALEND"
                .FType = SAFDataType.safDate
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "ACTUALTIME"
                .FType = SAFDataType.safTime
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "ACTUALTIMEE"
                .FType = SAFDataType.safTime
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "ACTUALTIMEN"
                .FType = SAFDataType.safTime
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "BEGINDATE"
                .FType = SAFDataType.safDate
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXPECTEDBEGIN"
                .FType = SAFDataType.safDate
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXPECTEDEND"
                .FType = SAFDataType.safDate
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXPECTEDTIME"
                .FType = SAFDataType.safTime
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXPECTEDTIMEE"
                .FType = SAFDataType.safTime
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXPECTEDTIMEN"
                .FType = SAFDataType.safTime
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXPLANATION"
                .FType = SAFDataType.safMemo
                .Attributes(ISAFFieldAttributeEnum.safLocalQuery) = True
            End With
            .Add(f)

            ' IDWRSCHEDULEPERSON, IDWRPERSON and IDWRSHIFT get non-unique indexes, and the
            ' clustering attribute names the same three columns; IDPLANNEDSHIFT is queriable but
            ' has no index.
            f = .newField
            With f
                .Name = "IDWRSCHEDULEPERSON"
                .FType = SAFDataType.safInteger
                .Attributes(ISAFFieldAttributeEnum.safNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safQueriable) = True
                .IndexType = IndexTypeEnum.safWithDuplicates
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDWRPERSON"
                .FType = SAFDataType.safInteger
                .Attributes(ISAFFieldAttributeEnum.safNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safQueriable) = True
                .IndexType = IndexTypeEnum.safWithDuplicates
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDWRSHIFT"
                .FType = SAFDataType.safInteger
                .Attributes(ISAFFieldAttributeEnum.safNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safQueriable) = True
                .IndexType = IndexTypeEnum.safWithDuplicates
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDPLANNEDSHIFT"
                .FType = SAFDataType.safInteger
                .Attributes(ISAFFieldAttributeEnum.safNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safQueriable) = True
            End With
            .Add(f)

            ' In each link the LinkQuery filters on the field named by LinkProperty.Name, and
            ' LinkProperty.Value names the column of this record that supplies the value; here the
            ' linked WRSCHEDULEPERSON is the one whose ID equals this record's IDWRSCHEDULEPERSON.
            f = .newField
            With f
                .Name = "WRSCHEDULEPERSON"
                .FType = SAFDataType.safObject
                .LinkObject = "WRSCHEDULEPERSON"
                .LinkAttributes = LinkAttributeEnum.safLinkAggregation
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDWRSCHEDULEPERSON"
            End With
            .Add(f)

            ' The link runs in the opposite direction here, a collection of WRSCHEDULERECROW
            ' objects whose IDWRSCHEDULEREC equals this record's ID, the same pair the collection
            ' description attribute returns.
            f = .newField
            With f
                .Name = "WRSCHEDULERECROW"
                .FType = SAFDataType.safObject
                .LinkObject = "WRSCHEDULERECROW"
                .LinkAttributes = LinkAttributeEnum.safLinkCollection Or LinkAttributeEnum.safLinkFindNoDirty
                .LinkQuery = "IDWRSCHEDULEREC=<?>"
                .LinkProperty.Name = "IDWRSCHEDULEREC"
                .LinkProperty.Value = "ID"
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "WRPERSON"
                .FType = SAFDataType.safObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.safLinkAggregation
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDWRPERSON"
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "WRSHIFT"
                .FType = SAFDataType.safObject
                .LinkObject = "WRSHIFT"
                .LinkAttributes = LinkAttributeEnum.safLinkAggregation
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDWRSHIFT"
            End With
            .Add(f)

            ' PLANNEDSHIFT points at the same WRSHIFT object type as the WRSHIFT field but
            ' resolves through IDPLANNEDSHIFT, so one record can refer to two different shifts.
            f = .newField
            With f
                .Name = "PLANNEDSHIFT"
                .FType = SAFDataType.safObject
                .LinkObject = "WRSHIFT"
                .LinkAttributes = LinkAttributeEnum.safLinkAggregation
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDPLANNEDSHIFT"
            End With
            .Add(f)
        End With

        ' The base query is set only after the fields exist; Requery, Filter and Order then work
        ' on top of it through mData.
        mData.Query = "SELECT * FROM WRSCHEDULEREC"
    End Sub

    ''
    ''   Estas são as propriedades e métodos do objecto ISAFObject
    ''

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "WRScheduleRec"
        End Get
    End Property

    ''' <summary>
    ''' Init and the navigation and editing members below return mData's result unchanged and have
    ''' no logic of their own.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim b As Boolean

        b = mData.AddNew()
        AddNew = b
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim r As Boolean

        r = mData.Update()
        Update = r
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count()
        End Get
    End Property

    ''' <summary>
    ''' All three flags pass straight through; the safObjectLocalQuery attribute returned by this
    ''' class is a separate value and does not change them.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindFirst) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routed through Field so that the dotted path handling in its setter also applies to
    ''' let-style assignments.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reading does not split dotted paths; the whole index is handed to mData as it
            ' stands.
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings go through property assignment, and plain
            ' values, strings included, go through let_Field or the dotted path branch.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Aqui, em setFld (numa alternativa à chamada directa)
                ' Serve para acesso a campos de objectos internos
                ' Permite atribuição directa do género
                '  Employee("Departement.Name")="Department A"
                ' Sem o executar, está errado.
                ' Esta forma permite o acesso a partir de macros, form scripts, etc. sempre
                ' que na string pIndex tenhamos um ou vários '.'
                ' Se tivermos mesmo um valor no vector, é atribuir e ponto final.

                If InStr(1, pIndex, ".") > 0 Then
                    ' Set Field("Departement.Name")="Department A" = value
                    ' Implica:
                    ' 1 - Garantir que existe uma Department, se não existir, criá-la
                    mData.let_Attributes(ISAFObjectAttributeEnum.safObjectForceCreate, True) '' forçar a criação sempre que for encontrada
                    ' 2 - Chamar a set Field da Department com o resto do valor da string 

                    Dim p As Integer     ' Position de '.'
                    Dim obj As ISAFObject

                    ' The name is split at the first dot only; any further dots stay in the
                    ' remainder and are handled by the linked object's own Field setter. For
                    ' example, "WRSHIFT.NAME" gives p = 8, so the first part is "WRSHIFT" and the
                    ' remainder is "NAME".
                    p = InStr(1, pIndex, ".")
                    ' The force create attribute set above is already in place when this link is
                    ' read, so the linked object can be created here instead of being found
                    ' missing.
                    obj = mData.Field(Left(pIndex, p - 1))
                    obj.Field(Mid(pIndex, p + 1)) = value
                Else
                    ' A name without a dot is a column of this record and goes straight to mData.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim r As Boolean

            ' An invalid state copies mData's error text into mErrorDescription before returning
            ' False, so the text survives for a later Attributes read.
            r = mData.IsValid
            If Not r Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.safObjectErrorDescription)
                Return False
            End If
            ' Once mData reports valid, both remaining paths return True, the EOF check included.
            If mData.EOF Then
                Return True
            End If
            Return r
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Like let_Field, this routes through the Attributes property so its setter decides between
    ''' reference and value assignment.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' The clustering answer is built locally: ID is both the clustered and the primary
                ' key, and each named index lists its single column under "Field_1".
                Case ISAFObjectAttributeEnum.safObjectAttributesClustering
                    Dim rr As ISAFParams
                    rr = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(rr, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(rr, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(rr, "I_WRScheduleRec_IDWRSCHEDULEPERSON", "Field_1") = "IDWRSCHEDULEPERSON"
                    SAFServFunctions.ParamsValue(rr, "I_WRScheduleRec_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    SAFServFunctions.ParamsValue(rr, "I_WRScheduleRec_IDWRSHIFT", "Field_1") = "IDWRSHIFT"
                    Attributes = rr
                    Exit Property

                Case ISAFObjectAttributeEnum.safObjectAttributesCollectionDescription
                    ' Returns a 1 by 3 array with one row per child collection, giving the child
                    ' object name, its foreign key column and a False flag.
                    Dim r(0 To 0, 0 To 2) As Object
                    r(0, 0) = "WRScheduleRecRow"
                    r(0, 1) = "IDWRSCHEDULEREC"
                    r(0, 2) = False
                    Attributes = r
                    Exit Property

                Case ISAFObjectAttributeEnum.safObjectErrorDescription
                    ' Returns the text captured by the last failed IsValid check, or the empty
                    ' initial value if none has failed.
                    Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.safObjectLocalQuery
                    Attributes = False
                Case ISAFObjectAttributeEnum.safObjectSQLJoins
                    Attributes = False
                Case ISAFObjectAttributeEnum.safObjectViews
                    ' The localQuery, SQLJoins and views answers are fixed here and never read
                    ' from mData.
                    Attributes = 1062
                Case Else
                    ' Every other attribute comes from mData, so only the five cases above are
                    ' answered locally.
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' The setter never writes locally: every attribute, including those the getter answers
            ' itself, goes to mData.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get

        Set(value As ISAFConnect)
            mSAFConnect = value
            ' Only the first assignment builds mData; a later assignment replaces mSAFConnect but
            ' leaves mData with the connection it received first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The parent and connection are set before InitFields, so mData is fully wired
                ' when its Fields collection is cleared and filled.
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
        Set(value As ISAFObject)
            ' Stored only in this wrapper; mData's own Parent remains this object.
            mParent = value
        End Set
    End Property
End Class
