' Option Compare Text makes InStr and other string comparisons in this file case-insensitive. The
' class is a COM-visible data object for a relation table that pairs holdback records with
' holdback categories. Nearly every member forwards to an inner generic object, mData, which the
' connection supplies. This class adds the field layout, the base query, a category check before
' validation, a clustered-index description, and assignment through dotted field paths. SAFConnect
' must be set first, because that setter creates mData and builds its fields, and every other
' member dereferences mData or mSAFConnect.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices


''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only ISAFObject,
''' and the ProgId is the name they use to create the object.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True), _
 ProgId("WRPayHoldbackCatRel_NET.WRPayHoldbackCatRel"), _
 ComDefaultInterface(GetType(ISAFObject))> _
    Public Class WRPayHoldbackCatRel
    Implements ISAFObject

    ''' <summary>
    ''' Supplies new parameter objects, message translation and the inner object, and is also passed
    ''' to the category check.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Holds the field definitions, records and cursor state; Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only when a check fails, so a later passing check leaves the previous message in
    ''' place.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property CheckForValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Drops the last six characters of the type name: "WRPayHoldbackCatRel" (19 chars)
            ' becomes "WRPayHoldback" (13), giving the field names "IDWRPayHoldback" and
            ' "IDWRPayHoldbackCat".
            Dim hSAFType As String = Left(SAFType, Len(SAFType) - 6)
            With mData
                ' The category check runs only when both IDs are nonzero; if either is zero, only
                ' the inner object's validation applies.
                If CInt(.Field("ID" & hSAFType)) <> 0 And _
                CInt(.Field("ID" & hSAFType & "Cat")) <> 0 Then
                    ' A failed category check returns at once with a translated message, and the
                    ' inner object's validation is not reached.
                    If Not SAFServFunctions.CheckCategory(mSAFConnect, hSAFType, .Field("ID" & hSAFType), .Field("ID" & hSAFType & "Cat")) Then
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel", ISAFConnectEnum1_Is_Data, ISAFConnectEnum2_Is_Interface)
                        Return False
                    End If
                End If
            End With
            ' The result and its failure reason come from the inner object, and the reason is
            ' copied so Attributes(WhyNotValid) can report it.
            CheckForValid = mData.IsValid
            If Not CheckForValid Then mErrorDescription = mData.Attributes(ISAFObjectAttrib_WhyNotValid)
        End Get
    End Property

    ''' <summary>
    ''' Because params is ByRef, a parameter object created here is handed back to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' The Integer is used as a Boolean, so any nonzero pID is stored under "ID" with the
            ' further key "1".
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Dim hLowerName As String = name

        Return mData.Execute(name, params)
    End Function


    ''' <summary>
    ''' Called once, from the first SAFConnect assignment; it replaces any existing definitions with
    ''' seven fields and then sets the base query.
    ''' </summary>
    Private Sub InitFields()
        Dim HField As ISAFField
        With mData.Fields
            .Clear()

            ' Primary key, read-only and indexed.
            HField = .newField

            With HField
                .Name = "ID"
                .FType = SAFDataType_Int
                .Attributes(ISAFFieldAttrib_Indexed) = True
                .Attributes(ISAFFieldAttrib_ReadOnly) = True
                .IndexType = IndexTypeEnum.PrimaryIndex
            End With
            .Add(HField)

            HField = .newField

            With HField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType_Object
                .Attributes(ISAFFieldAttrib_ReadOnly) = True
            End With
            .Add(HField)

            ' Hidden calculated field with size 127.
            HField = .newField

            With HField
                .Name = "SAFINDEX"
                .FType = SAFDataType_VariantType
                .Size = 127
                .Attributes(ISAFFieldAttrib_Hidden) = True
                .Attributes(ISAFFieldAttrib_Calculated) = True
            End With
            .Add(HField)

            ' This field and the next hold the two foreign keys; both are read-only, indexed, and
            ' hidden from browsing.
            HField = .newField

            With HField
                .Name = "IDWRPAYHOLDBACK"
                .FType = SAFDataType_Int
                .Attributes(ISAFFieldAttrib_ReadOnly) = True
                .Attributes(ISAFFieldAttrib_NoBrowse) = True
                .IndexType = IndexTypeEnum.iIndex
            End With
            .Add(HField)

            HField = .newField

            With HField
                .Name = "IDWRPAYHOLDBACKCAT"
                .FType = SAFDataType_Int
                .Attributes(ISAFFieldAttrib_ReadOnly) = True
                .Attributes(ISAFFieldAttrib_NoBrowse) = True
                .IndexType = IndexTypeEnum.iIndex
            End With
            .Add(HField)

            ' Link to a WRPAYHOLDBACK object whose query fills the placeholder in "ID=<?>" from
            ' the ID property, which takes its value from the IDWRPAYHOLDBACK field.
            HField = .newField

            With HField
                .Name = "WRPAYHOLDBACK"
                .FType = SAFDataType_LinkType
                .LinkObject = "WRPAYHOLDBACK"
                .LinkAttributes = LinkAttributeEnum.LinkAttribute_New
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYHOLDBACK"
                End With

            End With
            .Add(HField)


            HField = .newField

            With HField
                .Name = "WRPAYHOLDBACKCAT"
                .FType = SAFDataType_LinkType
                .LinkObject = "WRPAYHOLDBACKCAT"
                .LinkAttributes = LinkAttributeEnum.LinkAttribute_New
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYHOLDBACKCAT"
                End With

            End With
            .Add(HField)

        End With
        mData.Query = "SELECT * FROM WRPAYHOLDBACKCATREL"
    End Sub

    ''' <summary>
    ''' CheckForValid derives field names from this string, so its last six characters must stay
    ''' "CatRel".
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "WRPayHoldbackCatRel"
        End Get
    End Property
    Private Function InitData() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' This and the following record and cursor members pass straight through, so position, BOF and
    ''' EOF all live in mData.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function
    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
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
        LastRec = mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function requery(Optional ByVal memberQuery As Boolean = True, _
                                     Optional ByVal deep As Boolean = False, _
                                     Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = FindDirectionEnum_First) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, _
                                 Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter so that by-reference and dotted assignments are handled the
    ''' same way.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub



    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned with reference semantics, and everything
            ' else with a plain value assignment.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' FullSave is set on the inner object before the linked object's field changes.
                mData.let_Attributes(ISAFObjectAttrib_FullSave, True)
                Dim hPos As Integer = InStr(1, pIndex, ".")
                ' Fails at runtime if the part before the dot does not return an ISAFObject.
                With CType(mData.Field(Left(pIndex, hPos - 1)), ISAFObject)

                    .Field(Mid(pIndex, hPos + 1)) = value
                End With
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' A few attributes are answered here; the rest are read from mData.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Each read builds a fresh parameter object describing the clustered key, the
                ' primary key and a two-column index over both foreign keys.
                Case ISAFObjectAttrib_Clustered
                    Dim hParams As ISAFParams = mSAFConnect.Parent.newISAFParams()

                    SAFServFunctions.ParamsValue(hParams, "Clustered") = "IDWRPayHoldback"
                    SAFServFunctions.ParamsValue(hParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(hParams, "I_WRPayHoldbackCatRel_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
                    SAFServFunctions.ParamsValue(hParams, "I_WRPayHoldbackCatRel_IDWRPAYHOLDBACK", "Field_2") = "IDWRPAYHOLDBACKCAT"

                    Return hParams
                Case ISAFObjectAttrib_WhyNotValid
                    ' Holds a meaningful message only after IsValid has been read and has failed.
                    Return mErrorDescription
                ' SortedIndex and ReadOnly always read as False here, even though writes to them
                ' still reach mData.
                Case ISAFObjectAttrib_SortedIndex
                    Return False
                Case ISAFObjectAttrib_ReadOnly
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same object-versus-value split as the Field setter.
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
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Later assignments replace only this reference; mData keeps the connection it
            ' received when it was created.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' mData's Parent is set to this object, so the inner object reports this object as
                ' its owner.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the owning object; it is separate from mData.Parent, which always points at this
    ''' object.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
