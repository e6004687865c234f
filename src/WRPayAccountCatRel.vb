' A COM-visible business object for the WRPAYACCOUNTCATREL table that hands nearly every
' ISAFObject member to an inner ISAFObject obtained from the connection. Setting SAFConnect must
' come first: it creates that inner object, makes this wrapper its Parent, and builds its fields
' and base query through InitFields. Its own logic is limited to four members. IsValid checks that
' the account and category pair up before deferring to the inner validation. The Field setter
' routes dotted names into a linked object. Attributes answers some requests locally, and Execute
' supplies a params object when none is passed.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("WRPayAccountCatRel_NET.WRPayAccountCatRel"), _
 ClassInterface(ClassInterfaceType.None), _
 ComDefaultInterface(GetType(ISAFObject)), _
 ComVisible(True)> Public Class WRPayAccountCatRel
	Implements ISAFObject

	''' <summary>
	''' Set only through the SAFConnect property, then used to create the inner object, new params
	''' objects and translated error text.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' The inner implementation behind almost every member, so it stays Nothing until SAFConnect is
	''' assigned and any earlier call on a delegating member fails with a null reference.
	''' </summary>
	Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned here; the inner object's Parent is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Written only by IsValid and read back through the SAFErrorDescription attribute, so it keeps
    ''' its last value until IsValid writes a new one.
    ''' </summary>
    Private mErrorDescription As String = ""


    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Drops the last six characters of SAFType, e.g. "WRPayAccountCatRel" (18 chars)
            ' becomes "WRPayAccount" (12), giving the field names IDWRPayAccount and
            ' IDWRPayAccountCat.
            Dim mSAFType As String = Left(Me.SAFType, Len(Me.SAFType) - 6)
            With mData
                ' The category check runs only when both IDs are non-zero; with either ID at zero,
                ' validation falls through to the inner object's own rules.
                If CInt(.Field("ID" + mSAFType)) <> 0 And CInt(.Field("ID" + mSAFType + "Cat")) <> 0 Then
                    If Not SAFServFunctions.CheckCategory(mSAFConnect, mSAFType, _
                         CInt(.Field("ID" + mSAFType)), CInt(.Field("ID" + mSAFType + "Cat"))) Then
                        ' On a mismatch the translated "Err_CatRel" text is stored and the inner
                        ' validation is never consulted.
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.SAFEnglishLanguage, SAFLanguageEnum.SAFSpanishLanguage)
                        Return False
                    End If
                End If
            End With
            ' Reached when the pair check passed or was skipped; the inner object's verdict is
            ' returned and its error text copied so the SAFErrorDescription attribute can report
            ' it.
            IsValid = mData.IsValid
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
            End If
        End Get
    End Property

''' <summary>
''' When no params are passed, a new one is created and pID is stored under the path {"ID","1"} only
''' if non-zero; because params is ByRef, the caller receives the created object.
''' </summary>
Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
	If params Is Nothing Then
		params = mSAFConnect.Parent.newISAFParams
		If pID <> 0 Then SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
	End If
	Dim pName As String = name
	Execute = mData.Execute(name, params)
End Function

''' <summary>
''' Runs once, from the SAFConnect setter, when the inner object is first created; it clears any
''' existing fields before adding the seven definitions below.
''' </summary>
Private Sub InitFields()
    Dim mSAFField As ISAFField
    With mData.Fields
        .Clear()
        mSAFField = .newField
        With mSAFField
            .Name = "ID"
            .FType = SAFDataType.SAFLongType
            ' ID is the required primary key with a key index, matching the "Primary" entry
            ' returned for the SAFClustered attribute.
            .Attributes(ISAFFieldAttributeEnum.SAFPrimary) = True
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            .IndexType = IndexTypeEnum.SAFKeyIndex
        End With
        .Add(mSAFField)

        mSAFField = .newField
        With mSAFField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFByteType
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
        End With
        .Add(mSAFField)

        mSAFField = .newField
        With mSAFField
            ' Hidden, clustered 127-character index column.
            .Name = "SAFINDEX"
            .FType = SAFDataType.SAFVarChar4Type
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFHide) = True
            .Attributes(ISAFFieldAttributeEnum.SAFClustered) = True
        End With
        .Add(mSAFField)

        mSAFField = .newField
        With mSAFField
            .Name = "IDWRPAYACCOUNT"
            .FType = SAFDataType.SAFLongType
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            ' Both foreign-key columns are required and carry simple indexes, which the
            ' SAFClustered attribute describes as single-field indexes.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCopies) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        .Add(mSAFField)

        mSAFField = .newField
        With mSAFField
            .Name = "IDWRPAYACCOUNTCAT"
            .FType = SAFDataType.SAFLongType
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCopies) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        .Add(mSAFField)


        mSAFField = .newField
        With mSAFField
            .Name = "WRPAYACCOUNT" ' Bug 11399 : Se necesita el vinculo para poder buscar por nombre de la cuenta
            .FType = SAFDataType.SAFObjectType
            ' The linked object's ID is tied to this row's IDWRPAYACCOUNT through LinkProperty;
            ' this object-typed field is what a dotted name such as "WRPAYACCOUNT.X" resolves to
            ' in the Field setter.
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFMasterObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYACCOUNT"
            End With
        End With
        .Add(mSAFField)

        mSAFField = .newField
        With mSAFField
            .Name = "WRPAYACCOUNTCAT" ' Bug 11399 : Se necesita el vinculo para poder buscar por nombre de la cuenta
            .FType = SAFDataType.SAFObjectType
            ' Same link pattern as the account field, keyed by IDWRPAYACCOUNTCAT.
            .LinkObject = "WRPAYACCOUNTCAT"
            .LinkAttributes = LinkAttributeEnum.SAFMasterObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYACCOUNTCAT"
            End With
        End With
        .Add(mSAFField)
    End With

    ' Base query over all columns; the Query, Filter and Order properties write straight to the
    ' inner object, so a caller's Query replaces this.
    mData.Query = "SELECT * FROM WRPAYACCOUNTCATREL"
End Sub

Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
	Get
		' IsValid derives its field names from this string, so changing it changes which fields
		' are checked.
		SAFType = "WRPayAccountCatRel"
	End Get
End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

	''' <summary>
	''' AddNew through NextRec pass their arguments and results through to the inner object
	''' unchanged.
	''' </summary>
	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew
	End Function

	Private Function Update() As Boolean Implements ISAFObject.Update
		Update = mData.Update
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Delete = mData.Delete
	End Function

	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Move = mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		FirstRec = mData.FirstRec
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
			Count = mData.Count
		End Get
	End Property

	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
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
''' Routes through the Field setter so both assignment paths get the same dotted-name handling.
''' </summary>
Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
	Me.Field(pIndex) = pValue
End Sub

Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
        Field = mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
        ' Non-string reference values are assigned as objects, while strings and scalars go
        ' through let_Field.
        If IsReference(value) AndAlso Not TypeOf value Is String Then
            mData.Field(pIndex) = value
        ElseIf InStr(1, pIndex, ".") > 0 Then
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFNewLoad, True)
            Dim pos As Integer = InStr(1, pIndex, ".")
            With CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                .Field(Mid(pIndex, pos + 1)) = value
            End With
            Return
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

''' <summary>
''' Routes through the Attributes setter so the reference/value split applies.
''' </summary>
Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
	Me.Attributes(pIndex) = pValue
End Sub

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim pParams As SAFParamsTypeLib.ISAFParams
            Select Case index
                ' Each read builds a fresh params object describing the clustered column, the
                ' primary key and two single-field indexes.
                Case ISAFObjectAttributeEnum.SAFClustered
                    pParams = mSAFConnect.Parent.newISAFParams()
                    ' This is used for Unposting feature Case 10049
                    SAFServFunctions.ParamsValue(pParams, New String() {"Clustered"}) = "IDWRPayAccount"
                    SAFServFunctions.ParamsValue(pParams, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(pParams, New String() {"I_WRPayAccountCatRel_IDWRPAYACCOUNT", "Field_1"}) = "IDWRPAYACCOUNT"
                    SAFServFunctions.ParamsValue(pParams, New String() {"I_WRPayAccountCatRel_IDWRPAYACCOUNTCA", "Field_1"}) = "IDWRPAYACCOUNTCAT"
                    Return pParams
                ' These four attributes are answered here and never read from the inner object, so
                ' values written through the setter do not change what they return;
                ' SAFJustForValidation and SAFRecursive always read False.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFJustForValidation
                    Return False
                Case ISAFObjectAttributeEnum.SAFRecursive
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string references are assigned as objects, and
            ' other values go through let_Attributes.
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
			SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			' The inner object is created only on the first assignment; later assignments update
			' mSAFConnect but leave the inner object on the connection it was given.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' Makes this wrapper the inner object's Parent.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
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
