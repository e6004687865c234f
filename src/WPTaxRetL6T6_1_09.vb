' Wraps a generic record object from the SAF connection as a COM-visible ISAFObject, defining its
' fields, base query and a few behaviours of its own. Assigning SAFConnect creates the inner
' object once and builds its fields, so it must come before any other member is used. Almost every
' member forwards to that inner object. Execute routes "AfterUpdate" to a recalculation of
' reference fields, and the Field setter sends dotted names into a referenced sub-object. Option
' Compare Text makes the command-name match in Execute case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
System.Runtime.InteropServices.ProgId("WPTaxRetL6T6_1_09_NET.WPTaxRetL6T6_1_09"), _
System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPTaxRetL6T6_1_09 : Implements ISAFObject

    ''' <summary>
    ''' Connection set through SAFConnect; used to create params objects and to recalculate
    ''' reference fields in AfterUpdate.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the data, current record and field list. It stays Nothing until
    ''' SAFConnect is first assigned, so any forwarding member called before that raises a
    ''' NullReferenceException.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Set only when IsValid fails and read back through Attributes(saf_ErrorDescription); a later
    ''' successful check does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs only when the params hold at least one "ID" value, and then uses the first one to build
    ''' a filter such as "ID=42" for this type. Without an ID it does nothing, and in every case it
    ''' returns Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        If (ParamsCount(pParams, "ID") >= 1) Then
            SAFServFunctions.CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" + CStr(ParamsValue(pParams, "ID", "1")))
        End If
    End Function

    ''' <summary>
    ''' If no params are given, a new set is created, and a nonzero pID becomes its first "ID"
    ''' value. Execute("AfterUpdate", , 42) therefore acts like passing ID=42, while pID 0 adds no
    ''' ID. Because params is ByRef, the caller's variable receives the created object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, _
                      "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case Else
                ' Every other command goes to the inner object unchanged, with the same params.
                Return mData.Execute(name, params)
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list from scratch, then sets the base query. A fresh
    ''' newField follows every Add, so each entry is configured on its own object.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields, Field As ISAFField
        Fields = mData.Fields

        Fields.Clear()

        Field = Fields.newField


        ' Primary key. Its name must stay "ID", because Attributes(saf_LinkProperties) names "ID"
        ' as the primary and clustered key, and AfterUpdate filters on it.
        With Field
            .Name = "ID"
            .FType = SAFDataType.saf_Long
            .Attributes(ISAFFieldAttributeEnum.saf_WriteProtected) = True
            .Attributes(ISAFFieldAttributeEnum.saf_Hidden) = True
            .IndexType = IndexTypeEnum.saf_Primary
        End With
        Fields.Add(Field)
        Field = Fields.newField

        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.saf_Integer
            .Attributes(ISAFFieldAttributeEnum.saf_Hidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField


        '1ï¿½ riga [IDDip][Doc. chiuse ante 02/2018][Doc. aperte prima incasso fatture]
        '1ï¿½ riga 7007 Ass. Politico, 7006 Versamenti Contr. Volont ric. reddito
        '1ï¿½ riga 7000 Incapienza

        With Field
            ' The data columns from V11 through V9REF are all marked PrintHidden.
            .Name = "V11"
            .FType = SAFDataType.saf_Double
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        '2ï¿½ riga
        'V5 e V6 non utilizzati
        With Field
            .Name = "V2"
            .FType = SAFDataType.saf_FixedString
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        '2ï¿½ riga       [Rif. aggiuntivo] [Rif. aggiuntivo]
        'Da 7001 a 7003 Limite 75%
        'Da 7004 a 7005 Casa coniug./vedovo/documenti chiusi
        With Field
            ' V3 and V4 are the only 127-character fixed strings and the only fields flagged as
            ' properties.
            .Name = "V3"
            .FType = SAFDataType.saf_FixedString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saf_Property) = True
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        '3ï¿½ riga
        'Da 7001 a 7003 Limite 75%
        'Da 7004 a 7005 Casa coniug./vedovo/documenti chiusi
        With Field
            .Name = "V4"
            .FType = SAFDataType.saf_FixedString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saf_Property) = True
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        ' ^ -Salvo -Stampa -LarghezzaRiga -Mostra - DaContabilizzazione
        Field = Fields.newField

        'da 7001 a 7003 Limite 75% CILA E LET
        'Da 7004 a 7005 Casa coniug./vedovo/documenti chiusi
        With Field
            .Name = "V7"
            ' V7 is the only Currency column; the other numeric V fields are Double.
            .FType = SAFDataType.saf_Currency
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        ' Importo cedolino
        With Field
            .Name = "V8"
            .FType = SAFDataType.saf_Double
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        ' Rif. cedolino
        With Field
            .Name = "V8REF"
            .FType = SAFDataType.saf_Double
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        ' Codice Riga Dipendente
        With Field
            .Name = "V9"
            .FType = SAFDataType.saf_Double
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        ' Codice Riga CFC
        With Field
            .Name = "V9REF"
            .FType = SAFDataType.saf_Double
            .Attributes(ISAFFieldAttributeEnum.saf_PrintHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        With Field
            ' Holds the key of the linked WROECD record; it is hidden both on forms and in the
            ' grid.
            .Name = "IDWROECD"
            .FType = SAFDataType.saf_Long
            .Attributes(ISAFFieldAttributeEnum.saf_Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.saf_GridHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField

        ' WROECD
        With Field
            ' The link query template and the link property pair ID with IDWROECD, tying this
            ' reference to the column above, so the two must be renamed together. Dotted names in
            ' the Field setter, such as "WROECD.CODE", reach the linked object through this field.
            .Name = "WROECD"
            .FType = SAFDataType.saf_Reference
            .LinkObject = "WROECD"
            .LinkAttributes = LinkAttributeEnum.saf_OwnTable
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWROECD"
            End With
        End With
        Fields.Add(Field)


        ' Loads all columns of the table; the field list above describes them.
        mData.Query = "SELECT * FROM WPTAXRETL6T6_1_09"

    End Sub

    ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Also passed as the object type when AfterUpdate recalculates reference fields.
            Return "WPTaxRetL6T6_1_09"
        End Get
    End Property

    ''' <summary>
    ''' Needs SAFConnect set first, since the inner object is created there.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim ret As Boolean

        ' No extra logic runs here; AfterUpdate is reached only through Execute.
        ret = mData.AddNew

        Return ret
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim ret As Boolean

        ret = mData.Update

        Return ret
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Navigation members forward unchanged; the record position lives entirely in the inner
        ' object.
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

    ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.saf_FindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Sends writes through the Field setter, so both routes get the same handling of objects
        ' and dotted names.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned by reference, while strings and scalar values go
            ' through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the name. For "WROECD.CODE", ind is 7, Left gives
                ' "WROECD" and Mid from 8 gives "CODE". Any further dots are handled by the
                ' sub-object's own Field. Write-through is switched on for the inner object before
                ' the nested write, and this code never switches it off again.
                If InStr(1, pIndex, ".") > 0 Then
                    Dim ind As Integer
                    mData.let_Attributes(ISAFObjectAttributeEnum.saf_WriteThrough, True)
                    ind = InStr(1, pIndex, ".")
                    CType(mData.Field(Left(pIndex, ind - 1)), ISAFObject).Field(Mid(pIndex, ind + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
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

    ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' On failure it copies the inner object's error text and returns False. Otherwise
            ' every path returns True, so the EOF branch gives the same result as res.
            Dim res As Boolean
            res = mData.IsValid

            If Not res Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saf_ErrorDescription))
                Return False
            End If
            If mData.EOF Then Return True
            Return res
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

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim res As ISAFParams
            ' Five indexes get local answers, and all others come from the inner object. The
            ' setter below always writes to the inner object, so setting ReadOnly,
            ' ReferenceObject, SkipHTML, LinkProperties or ErrorDescription does not change what
            ' this getter returns.
            Select Case index
                Case ISAFObjectAttributeEnum.saf_LinkProperties
                    ' A new params object is built on each read, naming "ID" as both clustered and
                    ' primary key.
                    res = mSAFConnect.Parent.newISAFParams
                    ParamsValue(res, "Clustered") = "ID"
                    ParamsValue(res, "Primary") = "ID"
                    Return res
                Case ISAFObjectAttributeEnum.saf_ErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saf_ReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.saf_ReferenceObject
                    Return False
                Case ISAFObjectAttributeEnum.saf_SkipHTML
                    Return 3130
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string objects by reference, everything else
            ' through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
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
        Set(ByVal value As ISAFConnect)
            ' Only the first assignment creates the inner object, points its Parent back at this
            ' wrapper, hands it the connection and builds the fields. That order lets InitFields
            ' use a fully linked inner object. Later assignments replace only mSAFConnect; the
            ' inner object keeps its first connection and its fields are not rebuilt.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stored here only and not passed to the inner object, whose Parent stays this
            ' wrapper.
            mParent = value
        End Set
    End Property

End Class
