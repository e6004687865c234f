' Defines the WRTSDL2_2 business object as a thin wrapper around an inner ISAFObject, which it
' gets from the connection and then describes with a fixed field list and a SELECT over the
' WRTSDL2_2 table. Setting SAFConnect must come first: it creates the inner object, makes this
' wrapper its parent and builds the fields. Until then, every delegating member and Execute would
' dereference Nothing. Navigation, editing, querying and most properties pass straight through,
' while the Field and Attributes setters route values by kind, Attributes answers a few indexes
' itself, and IsValid keeps the last error text locally. Option Compare Text makes plain string
' comparisons, such as the Select Case on the method name, case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("WRTSDL2_2_NET.WRTSDL2_2")> _
Public Class WRTSDL2_2
    Implements ISAFObject


    ''' <summary>
    ''' Connection given through SAFConnect; it is also the source of the new ISAFParams objects
    ''' built in Execute and in Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real data work; it is created once, on the first SAFConnect
    ''' assignment, and is not replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent reported by this wrapper, held apart from the inner object's Parent, which is set to
    ''' this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Last error text copied from the inner object when IsValid finds it invalid; it stays empty
    ''' until then and is what Attributes returns for safObj_ErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""

    '*****************************************************************************************************
    'Funktion        : Execute
    'Sisend/Väljund  : name     - Sub-objekti (grid, combo, form jne) nimi, mis on seotud antud Data-objektiga,
    '                           või meetod, mis rakendub antud Data-objektile,
    '                           või täielik tingimus objekti reale viitamiseks
    '                  params   - Funktsiooni parameterite objekt, millesse on pandud kõik antud meetodile
    '                             edasi antavad parameetrid
    '                  pID      - Kirje ID
    'Kirjeldus       : Meetodi käivitamine
    '*****************************************************************************************************
    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute

        'SAF Client komponent viitab antud meetodi välja kutsumisel params-objektile, mida siin ei loodud.

        'Kui params-objekti pole moodustatud, siis 
        If params Is Nothing Then
            'Moodustame params-objekti
            params = mSAFConnect.Parent.newISAFParams

            'ja, kui on määratud parameetreid ja neid on ainult id-parameeter,
            'loome antud parameetri id ja väärtus
            If pID <> 0 Then
                ' Stores pID under the ID name so a caller passing only a record ID still reaches
                ' the method with it; a zero pID leaves the new params without an ID.
                ParamsValue(params, "ID", "1") = pID

            End If

        End If

        'Kutsume parameterite moodustatud params-objekti abil välja soovitud meetodi, 
        'mis asub otse objektis või mõnes tema Tag-objektis
        Select Case name
            'No-Code-Client:
            'Default-meetodi välja kutsumisel:
            'sisestame funktsiooni Execute väljakutse alla Default-meetodi
        End Select

        ' The ID travels inside params, so the inner Execute receives 0 as its own pID; because
        ' params is ByRef, a caller that passed Nothing gets back the params object created above.
        Return mData.Execute(name, params, 0)

    End Function

    '******************************************************************************
    'Procedure      : InitFields
    'Kirjeldus      : Andmeobjekti koostamine
    '******************************************************************************

    Private Sub InitFields()

        'Loome andmeobjekti jaoks vajaminevad väljad

        Dim newField As ISAFField

        'Tagastame olemasolevate väljade objekti
        With mData.Fields

            'Tühjendame antud väljade objekti
            .Clear()

            'Lisame väljadele veerud

            '----------------------------------------------------------------

            newField = .newField()

            ' Key column, marked as identity and row version and given a unique index; it matches
            ' the ID name that Attributes reports as both clustered and primary index for
            ' safObj_Index.
            With newField

                .Name = "ID"

                .FType = SAFDataType.saftypInteger

                .Attributes(ISAFFieldAttributeEnum.safFld_Identity) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_RowVersion) = True

                .IndexType = IndexTypeEnum.safidxIxUnique


            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                ' System flags column, which joins ID in the row version.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.safTypSysFlags
                .Attributes(ISAFFieldAttributeEnum.safFld_RowVersion) = True
            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                ' The text columns from here on share one pattern: string type, 127 characters,
                ' option text and the send-to-table attribute.
                .Name = "C2700_KOOD"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                .Name = "C2710_NIMI"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                .Name = "C2720_RIIKKOOD"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                .Name = "C2730_FVKOOD"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                .Name = "C2740_FVNIMI"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                .Name = "C2750_FVRIIKKOOD"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                .Name = "C2760_VALIKOOD"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                ' The only numeric data column, so it takes a double type and the send-to-table
                ' attribute but not option text.
                .Name = "C2770_SUMMA"
                .FType = SAFDataType.saftypDouble
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '----------------------------------------------------------------

            newField = .newField()

            With newField
                .Name = "C2780_OSALUS"
                .FType = SAFDataType.saftypString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFld_OptionText) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_SendTable) = True

            End With

            .Add(newField)

            '------------------------------------------------------------------

            'CB033312 - Implement DataView support into MELLARIA Data Access components.

            newField = .newField()

            With newField
                ' Hidden integer holding the key of the linked WRTSD_15 record; it is part of the
                ' row version but is not displayed.
                .Name = "IDWRTSD_15"
                .FType = SAFDataType.saftypInteger

                .Attributes(ISAFFieldAttributeEnum.safFld_RowVersion) = True
                .Attributes(ISAFFieldAttributeEnum.safFld_FldNotDisplayed) = True

            End With

            .Add(newField)

            newField = .newField()

            With newField
                .Name = "WRTSD_15"
                ' Object-typed field that resolves to a WRTSD_15 record rather than holding a
                ' plain value; the field above supplies its key.
                .FType = SAFDataType.saftypObject

                .LinkObject = "WRTSD_15"

                'Viitab kuvatava objekti primaarvõtmele
                .LinkAttributes = LinkAttributeEnum.enaLnk_RefPrimary

                'Tehakse päring seotud objektile andmete laadimiseks
                .LinkQuery = "ID=<?>"

                'Esitame viidatud objekti primaarvõtme välja, kus edaspidi hoitakse kuvatava objekti asendajat
                With .LinkProperty
                    ' Pairs the linked object's ID with this object's IDWRTSD_15 field, the same
                    ' ID name that the link query filters on.
                    .Name = "ID"
                    .Value = "IDWRTSD_15"
                End With

            End With

            .Add(newField)

        End With


        ' The query is assigned only after the field list is complete; it selects every column,
        ' and the fields above describe how those columns are typed and flagged.
        mData.Query = "SELECT * FROM WRTSDL2_2"

    End Sub

    ''' <summary>
    ''' Returns a fixed type name that does not depend on any data or connection state.
    ''' </summary>
    Public ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            'Antame olemasoleva objekti nime sõltuvalt programminimest

            Return "WRTSDL2_2"

        End Get
    End Property

    ''' <summary>
    ''' Init and the record-level members below delegate one-to-one to the inner object, so they
    ''' work only after SAFConnect has been set.
    ''' </summary>
    Public Function Init() As Boolean Implements ISAFObject.Init

        Return mData.Init()

    End Function

    Public Function AddNew() As Boolean Implements ISAFObject.AddNew

        Return mData.AddNew()

    End Function

    Public Function Update() As Boolean Implements ISAFObject.Update

        Return mData.Update()

    End Function

    Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate

        Return mData.CancelUpdate()

    End Function

    ''' <summary>
    ''' Delete, AddNew, Update and CancelUpdate return the inner object's result unchanged.
    ''' </summary>
    Public Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' The offset and the optional start position are passed through unchanged.
    ''' </summary>
    Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move

        Return mData.Move(off, start)

    End Function

    ''' <summary>
    ''' Cursor movement and its boolean outcome come entirely from the inner object.
    ''' </summary>
    Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Public Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Public Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Public ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags are forwarded unchanged with their defaults: member query on, deep and local
    ''' off.
    ''' </summary>
    Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' The structure change is applied to the inner object only; InitFields is not run again.
    ''' </summary>
    Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure

        Return mData.ChangeStructure(newFields)

    End Function


    Public ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            'Lingitud objektile antavad omadused
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults, rows -1 and bookmarks included, are passed through, so the inner object
    ''' decides what they mean.
    ''' </summary>
    Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows

        Return mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    Public ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field property setter so that both entry points apply the same
    ''' value-routing rules.
    ''' </summary>
    Public Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    '26.04.2010 Task: 1026 Wrappimata väärtuste (Object ja Variant) AddAttribute erinev tulemus (IssueID:1026)
    Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string reference values are assigned as objects; strings and value types take
            ' the let path below, which also handles dotted names.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value

            Else
                ' A dot marks a path into a linked object. For example, with pIndex WRTSD_15.NAME
                ' the dot is at position 9, so Left gives WRTSD_15 and Mid from position 10 gives
                ' NAME.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then

                    ' The inner object is flagged as having a linked object before the value is
                    ' written through the link.
                    mData.let_Attributes(ISAFObjectAttributeEnum.safObj_LinkExists, True)

                    Dim intPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)

                    ' Only the first dot splits the name; everything after it, any further dots
                    ' included, is handed whole to the linked object's Field.
                    Dim linked As ISAFObject = mData.Field(Left(pIndex, intPos - 1))

                    linked.Field(Mid(pIndex, intPos + 1)) = value

                Else
                    ' A plain name is written through the inner object's let_Field.
                    mData.let_Field(pIndex, value)

                End If

            End If

        End Set
    End Property

    Public Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Public Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are stored only on the inner object; setting Query replaces the
    ''' SELECT assigned in InitFields.
    ''' </summary>
    Public Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF are read straight from the inner object's cursor.
    ''' </summary>
    Public ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    'CB026711 - Don't overwrite current sytem event with false in case EOF Is true. 
    Public ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim result As Boolean
            result = mData.IsValid
            ' When the inner object is invalid, its error description is copied locally before
            ' False is returned, so a later Attributes read of safObj_ErrorDescription returns
            ' that text.
            If Not result Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.safObj_ErrorDescription))
                Return False
            End If
            ' Reached only when the inner object reports valid; an EOF position is returned as
            ' valid explicitly.
            If mData.EOF Then
                Return True
            Else
                Return result
            End If
        End Get
    End Property

    'CB111112 - Present bookmark as SystemEvent into NLClient
    Public Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ' The bookmark is read and written on the inner object, so it identifies a position in
            ' the inner record set.
            Return mData.Bookmark

        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value

        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter, so object and plain values are split the same way as
    ''' in Field.
    ''' </summary>
    Public Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    '26.04.2010 Task: 1026 Wrappimata väärtuste (Object ja Variant) AddAttribute erinev tulemus (IssueID:1026)
    Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new params object is built on every read, naming ID as both the clustered and
                ' the primary index.
                Case ISAFObjectAttributeEnum.safObj_Index

                    Dim pars As ISAFParams
                    pars = mSAFConnect.Parent.newISAFParams
                    ParamsValue(pars, "Clustered") = "ID"
                    ParamsValue(pars, "Primary") = "ID"

                    Return pars
                ' Answered from the local copy filled by IsValid, not from the inner object.
                Case ISAFObjectAttributeEnum.safObj_ErrorDescription
                    Return mErrorDescription
                ' These two indexes are reported as False whatever the inner object holds.
                Case ISAFObjectAttributeEnum.safObj_IfRecUpdate
                    Return False
                Case ISAFObjectAttributeEnum.safObj_IfNewSysFlagsRequest
                    Return False
                ' Every other index is read from the inner object.
                Case Else
                    'CB013010
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' Same split as in Field: non-string reference values by property assignment,
            ' everything else through let_Attributes. Writes are not intercepted, so setting
            ' safObj_ErrorDescription does not change what the getter returns.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value

            Else
                mData.let_Attributes(index, value)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object.
    ''' </summary>
    Public Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag

        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Public Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)

            'Otsustatakse Object-objekt, mida kasutatakse sisemise objektina andmete laadimiseks

            mSAFConnect = Value

            ' The inner object is created only once; a later assignment updates mSAFConnect but
            ' leaves the existing inner object and its connection as they were.
            If mData Is Nothing Then

                'NL18-1027
                mData = mSAFConnect.GetISAFObjectImpl


                ' Parent and connection are given to the inner object before InitFields works on
                ' its field collection.
                mData.Parent = Me

                mData.SAFConnect = mSAFConnect

                ' Runs only on this first assignment, so the field layout and base query are built
                ' once per wrapper.
                InitFields()

                'CB037742 - No-Code Client: Params object containing foreach/if/else structure evaluates always by default True
                'evaluation of Execute-method must be removed from business model constructor

            End If

        End Set
    End Property

    ''' <summary>
    ''' Plain holder; setting it does not touch the inner object, whose Parent stays this wrapper.
    ''' </summary>
    Public Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
