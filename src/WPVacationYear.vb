' A COM-visible record object for the WPVACATIONYEAR table that wraps a generic data object
' obtained from its connection and forwards nearly every ISAFObject member to it. The first
' assignment to SAFConnect is the required first call: it creates that inner object, points its
' Parent back at this wrapper and builds its field list and default query through InitFields.
' Until that assignment, members that read mData fail on a Nothing reference. The wrapper adds its
' own behaviour in only a few places. Execute supplies default parameters, and the field and
' attribute setters route values by kind. The attribute getter answers the index layout, error
' text, sortable and lock queries itself, and the error text is the one IsValid stores when the
' inner object reports invalid.
Imports System.EventArgs
Imports Mellaria.SAF.SAFTypeLibNET
Imports SFP = Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ComDefaultInterface(GetType(ISAFObject))> <ClassInterface(ClassInterfaceType.None)> <ComVisible(True)> <ProgId("WPVacationYear_NET.WPVacationYear")> _
Public Class WPVacationYear
    Implements ISAFObject

    ''' <summary>
    ''' Stored by the SAFConnect setter; Execute and the saClustered attribute use its Parent to
    ''' create new parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created only when the first connection is assigned, so a later SAFConnect assignment keeps
    ''' this object and its fields.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned here; it is separate from mData.Parent, which the SAFConnect setter
    ''' points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid when the inner object is invalid and read through the
    ''' saErrorDescription attribute, so a later successful check leaves the old text in place.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Because params is ByRef, a set created here is handed back to the caller. For example,
    ''' Execute("X", , 5) builds a new set holding ID 5 and calls mData.Execute("X", params, 0). The
    ''' inner call always receives 0 as its ID argument.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SFP.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' For an Integer, comparing with Nothing is comparing with 0, so a pID of 0 adds no ID
            ' entry.
            If Not pID = Nothing Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' The Select has only Case Else, so every command name, known or not, goes to the inner
        ' object; any command-specific case would have to sit above it.
        Select Case name
            Case Else
                Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Builds the inner object's fifteen fields in order and then its default query. It is called
    ''' only from the SAFConnect setter when mData is new, and the Clear first keeps a second run
    ''' from duplicating fields.
    ''' </summary>
    Private Sub InitFields()

        With mData.Fields()
            .Clear()

            ' newField only creates a field, and f is reused for each one, so every block must end
            ' with Add before f is reassigned.
            Dim f As ISAFField = .newField()
            With f
                .Name = "ID"
                .FType = 4
                .Attributes(2) = True
                .Attributes(3) = True
                .IndexType = 2
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.otLong
                .Attributes(ISAFFieldAttributeEnum.saReferenced) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "BEGINDATE"
                .FType = SAFDataType.otDateTime
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "BEGINPERIOD"
                .FType = SAFDataType.otDateTime
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "DAYCOUNT"
                .FType = SAFDataType.otCurrency
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "ENDDATE"
                .FType = SAFDataType.otDateTime
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "ENDPERIOD"
                .FType = SAFDataType.otDateTime
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "TVACATIONDAYS"
                .FType = SAFDataType.otCurrency
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "VACATIONDAYS"
                .FType = SAFDataType.otCurrency
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "VACATIONTYPE"
                .FType = 10
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "YEARNUM"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.saExecutable) = True
            End With
            .Add(f)

            f = .newField()
            With f
                ' This key column and IDWRPERSON are the value sources for the two link fields at
                ' the end, and the saClustered attribute names both as single-field indexes.
                .Name = "IDWPVACATION"
                .FType = 4
                .Attributes(3) = True
                .Attributes(4) = True
                .IndexType = 1
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "IDWRPERSON"
                .FType = 4
                .Attributes(3) = True
                .Attributes(4) = True
                .IndexType = 1
            End With
            .Add(f)

            f = .newField()
            With f
                ' A link to a WPVACATION object joined on demand; LinkProperty pairs the linked
                ' object's ID with this row's IDWPVACATION, matching the ID=<?> query.
                .Name = "WPVACATION"
                .FType = SAFDataType.otLink
                .LinkObject = "WPVACATION"
                .LinkAttributes = LinkAttributeEnum.saJoinOnDemand
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPVACATION"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                ' Same link pattern as WPVACATION, tying the linked object's ID to this row's
                ' IDWRPERSON column.
                .Name = "WRPERSON"
                .FType = SAFDataType.otLink
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.saJoinOnDemand
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(f)
        End With


        ' The default query selects every column of the table; the Query setter below can replace
        ' it later.
        mData.Query = "SELECT * FROM WPVACATIONYEAR"

    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The reported type name differs from the ProgId registered on the class.
            Return "WPVacationYear"
        End Get
    End Property

    ''' <summary>
    ''' From here to Fields, each member passes straight to mData and returns its result unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim ret As Boolean
        ret = mData.AddNew()
        Return ret
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim ret As Boolean
        ret = mData.Update()
        Return ret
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
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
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
    ''' Routes through the FieldIndexed setter so both ways of writing a field share the same value
    ''' routing.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        FieldIndexed(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The setter picks one of three paths. A non-string object is assigned by reference. A name
    ''' with a dot writes into a linked object. Anything else goes through mData.let_Field. For
    ''' "WRPERSON.ID", InStr gives 9, Left takes "WRPERSON", Mid takes "ID", and that field is set
    ''' on the object held in WRPERSON after inner attribute 7 is set.
    ''' </summary>
    Private Property FieldIndexed(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types in .NET, so the TypeOf test is what keeps them on the
            ' value paths; an object value with a dotted name still takes this first branch.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(7, True)
                Dim n As Integer
                n = InStr(1, pIndex, ".")
                ' The part before the first dot must name a field whose value is an ISAFObject;
                ' any other value makes CType throw, and a Nothing value fails on the next line.
                Dim link As ISAFObject = CType(mData.Field(Left(pIndex, n - 1)), ISAFObject)
                link.Field(Mid(pIndex, n + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query pass through to mData; setting Query replaces the default set in
    ''' InitFields.
    ''' </summary>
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
    ''' Returns the inner result. When it is false, inner attribute 37 is first copied into
    ''' mErrorDescription so that saErrorDescription can report it. A valid object at EOF returns
    ''' True, as any valid object does.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim value As Boolean
            value = mData.IsValid

            If Not value Then
                mErrorDescription = mData.Attributes(37)
                IsValid = False
                Exit Property
            Else
                If mData.EOF Then
                    IsValid = True
                    Exit Property
                End If
            End If

            Return value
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
        AttributesIndexed(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Four indexes are answered locally and the rest come from mData. saSortable and saLock always
    ''' read False here, even after being written, because the setter changes only mData.
    ''' </summary>
    Private Property AttributesIndexed(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case pIndex
                ' Builds a new parameter set on each read. It names ID as both clustered and
                ' primary key, and it gives the two named indexes IDWPVACATION and IDWRPERSON as
                ' their Field_1 columns.
                Case ISAFObjectAttributeEnum.saClustered
                    Dim params As SFP.ISAFParams
                    params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationYear_IDWPVACATION", "Field_1") = "IDWPVACATION"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationYear_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Return params
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saSortable
                    Return False
                Case ISAFObjectAttributeEnum.saLock
                    Return False
                Case Else
                    Return mData.Attributes(pIndex)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same object-versus-value routing as the field setter, without the
            ' dotted-name case.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(pIndex) = value
            Else
                mData.let_Attributes(pIndex, value)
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
            ' The connection is stored before the check, so a later assignment updates this field
            ' while mData keeps the connection it was first given. Assigning Nothing as the first
            ' connection fails at GetISAFObjectImpl.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()

                ' Initialize dataset with the connection and its object
                mData.Parent = Me
                ' Parent and SAFConnect are set on mData before InitFields runs, so the fields are
                ' built on an object that already knows its owner and connection.
                mData.SAFConnect = mSAFConnect

                ' Initialize fields structure:
                Call InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
