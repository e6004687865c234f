' Wraps a generic record object taken from the connection and forwards nearly every ISAFObject
' member to it. Assigning SAFConnect is the step that must come first: it creates the inner
' object, points its Parent back at this wrapper and builds the field list and base query, and any
' forwarded member fails before that because mData is Nothing. The schema holds an auto key, an
' auto flags field, three required numeric values and a foreign key whose link field reaches the
' related WRTSD_15 record by ID. The wrapper answers only a few attributes itself and adds
' dotted-path assignment into linked objects.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum
Imports Mellaria.SAF.ServFunctions

<ProgId("WRTSDL6_140_15_NET.WRTSDL6_140_15")> <ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> <ComDefaultInterface(GetType(ISAFObject))> Public Class WRTSDL6_140_15
    Implements ISAFObject
    ''' <summary>
    ''' Supplied through the SAFConnect setter, which also uses it to build mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation that does the real work; Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned here; it is not passed on to mData, whose Parent is this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text captured by IsValid and returned through Attributes(SAFObjErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

    'Execute
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Callers may omit params; a fresh set is made from the connection's parent so the inner
        ' Execute always receives one.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' An Integer in If counts any nonzero value as True, so pID 0 adds no ID entry.
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' With Option Compare Text this match would ignore case, but no names are handled here, so
        ' every call falls through to the inner object.
        Select Case name

        End Select
        Return mData.Execute(name, params)
    End Function
    Private Sub InitFields()
        Dim fieldList As ISAFFields
        Dim newField As ISAFField

        fieldList = mData.Fields
        ' Clearing first means the inner object ends up with exactly the seven fields defined
        ' below.
        fieldList.Clear()

        ' Auto-valued primary key that the index layout in Attributes clusters on.
        newField = fieldList.newField
        With newField
            .Name = "ID"
            .FType = SAFInteger
            .Attributes(SAFFieldIsKey) = True
            .Attributes(SAFFieldAutoValue) = True
            .IndexType = IndexTypeEnum.SAFPrimaryKey
        End With
        fieldList.Add(newField)

        newField = fieldList.newField
        With newField
            .Name = "SYS_FLAGS"
            .FType = SAFLong
            .Attributes(SAFFieldAutoValue) = True
        End With
        fieldList.Add(newField)

        newField = fieldList.newField
        With newField
            .Name = "C6141_KUU"
            .FType = SAFLong
            .Attributes(SAFFieldRequired) = True
        End With
        fieldList.Add(newField)

        newField = fieldList.newField
        With newField
            .Name = "C6142_AASTA"
            .FType = SAFLong
            .Attributes(SAFFieldRequired) = True
        End With
        fieldList.Add(newField)

        newField = fieldList.newField
        With newField
            .Name = "C6143_SUMMA"
            .FType = SAFFloat
            .Attributes(SAFFieldRequired) = True
        End With
        fieldList.Add(newField)

        ' Stores the ID of the related WRTSD_15 record; the link field below uses it.
        newField = fieldList.newField
        With newField
            .Name = "IDWRTSD_15"
            .FType = SAFInteger
            .Attributes(SAFFieldAutoValue) = True ' Foreign key
            .Attributes(SAFFieldIsForeignKey) = True
            .IndexType = IndexTypeEnum.SAFForeignKey
        End With
        fieldList.Add(newField)

        'Link
        newField = fieldList.newField
        With newField
            .Name = "WRTSD_15"
            .FType = SAFLink
            ' The link targets WRTSD_15 through the template "ID=<?>", pairing the linked side's
            ' ID with this object's IDWRTSD_15 field.
            .LinkObject = "WRTSD_15"
            .LinkAttributes = SAFLinkEnabled
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRTSD_15"
            End With
        End With
        fieldList.Add(newField)

        ' Base query over the whole table; Filter and Order set later are forwarded to the inner
        ' object.
        mData.Query = "SELECT * FROM WRTSDL6_140_15"
    End Sub

    ''' <summary>
    ''' Fixed type name, the same text as the table in the base query.
    ''' </summary>
    ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return "WRTSDL6_140_15"
        End Get
    End Property
    Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function
    Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update
    End Function
    Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function
    Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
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
    ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fieldList As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fieldList, includeBookmarks)
    End Function

    ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routes through the Field setter so dotted paths and object values are handled in one place.
    ''' </summary>
    Sub setField(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub
    Property Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Non-string objects are assigned by reference, while strings and value types go
            ' through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Turned on before the link field is read and left on afterwards.
                mData.let_Attributes(SAFLinkedFieldAsProperty, True)
                Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The prefix must name a link field, since the value read is used as an
                ' ISAFObject.
                Dim linkedObject As ISAFObject = mData.Field(Left(pIndex, i - 1))
                linkedObject.Field(Mid(pIndex, i + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Property Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property
    Property Filter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property
    Property Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(value As String)
            mData.Query = value
        End Set
    End Property
    ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            ' On failure the inner object's error text is saved; it is not cleared by a later
            ' valid check. Past that case valid is True, so the result is True whether or not EOF
            ' is set.
            Dim valid As Boolean = mData.IsValid
            If Not valid Then
                mErrorDescription = mData.Attributes(SAFObjErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return valid
        End Get
    End Property
    Property Bookmark As Object Implements ISAFObject.Bookmark
        Set(value As Object)
            mData.Bookmark = value
        End Set
        Get
            Return mData.Bookmark
        End Get
    End Property
    Sub setAttributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub
    Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Index layout is rebuilt on each read: ID as clustered and primary key, and a
                ' named index on the IDWRTSD_15 link field.
                Case SAFObjSelectParams
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_WRTSDL6_140_15_IDWRTSD_15", "Field_1") = "IDWRTSD_15" 'Link field
                    Return params
                Case SAFObjErrorDescription
                    Return mErrorDescription
                ' Always reports a writable table and not a view, whatever the inner object holds.
                Case SAFObjIsReadOnly
                    Return False
                Case SAFObjIsDBView
                    Return False
            End Select

            ' Every other attribute comes from the inner object.
            Return mData.Attributes(index)
        End Get
        Set(value As Object)
            ' Same by-reference rule as the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    Property Tag() As Object Implements ISAFObject.Tag
        Set(value As Object)
            mData.Tag = value
        End Set
        Get
            Return mData.Tag
        End Get
    End Property
    Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value
            ' Only the first assignment builds the inner object; a later connection replaces
            ' mSAFConnect, but the inner object keeps the one it was given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's parent is this wrapper, so it refers back here rather than to
                ' the raw implementation.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            ' Kept only in this wrapper; the inner object is not told.
            mParent = value
        End Set
    End Property
End Class
