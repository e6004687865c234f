' Exposes the WPTAXRETURNL3 table as a COM-visible ISAFObject by wrapping an inner implementation
' object that it gets from the connection. The first assignment of SAFConnect creates that inner
' object and points its Parent back at this wrapper. It then defines the field layout and base
' query through InitFields. That assignment must come before anything else, because nearly every
' other member just forwards to mData. Execute handles "AfterUpdate" itself and passes every other
' command through, while the Field and Attributes members route values by kind and answer a few
' attribute requests locally.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET


''' <summary>
''' With ClassInterfaceType.None and ComDefaultInterface, COM clients that create this class by its
''' ProgId see only the ISAFObject interface.
''' </summary>
<ComVisible(True)> _
<ProgId("WPTaxReturnL3_NET.WPTaxReturnL3")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class WPTaxReturnL3
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect property; it also provides the inner object and
    ''' the new params objects built in Execute and Attributes.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the data work; it stays Nothing until SAFConnect is first assigned.
    ''' </summary>
    Dim mData As ISAFObject
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Returned by the LastError attribute; it starts as an empty string.
    ''' </summary>
    Dim mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' Returns True without any check.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Takes the first "ID" value in pParams and passes the filter "ID=&lt;value&gt;" with this
    ''' object's type name to CalculateRefFields; for example, ID 42 gives "ID=42". With no ID entry
    ''' nothing happens, and both paths return Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        Dim retVal As Object = Nothing
        If ParamsCount(pParams, "ID") >= 1 Then
            CalculateRefFields(mSAFConnect, Me.ISAFObject_SAFType, "ID=" & ParamsValue(pParams, "ID", 1))
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' pID defaults to Nothing, which for an Integer is 0, so 0 means no ID was given.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        Dim retVal As Object
        ' Builds a fresh params object only when the caller passed none, and adds the ID only when
        ' pID is nonzero. Because params is ByRef, the caller's variable receives the new object.
        ' When params is supplied, pID is ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", 1) = pID
            End If
        End If

        ' Option Compare Text makes this match case-insensitive, so "afterupdate" also reaches
        ' AfterUpdate.
        Select Case name
            Case "AfterUpdate"
                retVal = AfterUpdate(params)
            Case Else
                ' Every other command goes to the inner object with an ID argument of 0, so any ID
                ' must travel inside params.
                retVal = mData.Execute(name, params, 0)
        End Select
        Return retVal
    End Function

    ''' <summary>
    ''' Clears the field list first, so calling this again rebuilds the list rather than duplicating
    ''' it. The order of the Add calls sets the field order.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField
        With mData.Fields

            .Clear()

            ' ID is the primary key, indexed and read-only.
            newField = .newField
            With newField
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Indexed) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ReadOnly) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.Primary
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' MONTHNUM through YEARNUM are all flagged CalculatedField.
                .Name = "MONTHNUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "V10"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "V7"
                .FType = SAFTypeLibNET.SAFDataType.SAFString
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "V7REF"
                .FType = SAFTypeLibNET.SAFDataType.SAFString
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "V8"
                .FType = SAFTypeLibNET.SAFDataType.SAFString
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "V8REF"
                .FType = SAFTypeLibNET.SAFDataType.SAFString
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "V9"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "YEARNUM"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CalculatedField) = True
            End With
            .Add(newField)

            ' IDWROECD and IDGRCOMPANY are read-only but carry the Insert attribute; they hold the
            ' keys that the two linked fields below use.
            newField = .newField
            With newField
                .Name = "IDWROECD"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ReadOnly) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Insert) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDGRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ReadOnly) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Insert) = True
                ' This secondary index matches the I_WPTaxReturnL3_IDGRCOMPANY entry that the
                ' SAFDefaultSort attribute reports.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.Index
            End With
            .Add(newField)
            newField = .newField
            ' Linked field whose LinkObject names the target type; its LinkProperty pairs the
            ' target's ID with this object's IDWROECD field for the "ID=<?>" LinkQuery.
            With newField
                .Name = "WROECD"
                .FType = SAFTypeLibNET.SAFDataType.SAFLINKED
                .LinkObject = "WROECD"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCompositeAI
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWROECD"
                End With
            End With
            .Add(newField)
            newField = .newField
            ' Same link pattern as WROECD, keyed by IDGRCOMPANY.
            With newField
                .Name = "GRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFLINKED
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCompositeAI
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(newField)

        End With
        ' The base query reads every column of the table; Filter and Order are kept separately and
        ' forwarded to mData.
        mData.Query = "SELECT * FROM WPTAXRETURNL3"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Also passed to CalculateRefFields by AfterUpdate.
            Return "WPTaxReturnL3"
        End Get
    End Property

    ''' <summary>
    ''' This member and the record, navigation and property members below forward to mData and
    ''' return its result unchanged. If SAFConnect has not been assigned yet, mData is Nothing and
    ''' the call throws a NullReferenceException.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim returnValue As Boolean = mData.AddNew

        Return returnValue
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim returnValue As Boolean = mData.Update

        Return returnValue
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' The offset and optional start bookmark are passed through unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Forwards with defaults memberQuery True, deep False and localQuery False, unless the caller
    ''' overrides them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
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
    ''' rows defaults to -1 and is forwarded as is, along with start, fields and includeBookmarks.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter, so the same value routing applies.
    ''' </summary>
    Private Sub ISAFObject_let_Field(pIndex As String, pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Reference-type values other than strings use object assignment. A name containing a
            ' dot is treated as a path into a linked object. Any other value is set through
            ' let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Switches on DoJoins before the linked field is read; the attribute stays on
                ' afterwards, because nothing here resets it.
                mData.let_Attributes(ISAFObjectAttributeEnum.DoJoins, True)
                Dim dotPos As Integer = InStr(1, pIndex, ".")
                ' Splits at the first dot: for "A.B", dotPos is 2, so Left gives "A", the field
                ' holding the linked object, and Mid from position 3 gives "B", the field set on
                ' it.
                Dim refObject As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
                refObject.Field(Mid(pIndex, dotPos + 1)) = value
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

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the Attributes setter, so the same value routing applies.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' Answers four attribute kinds here and hands every other kind to mData.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFDefaultSort
                    ' Builds a new params object on each call that describes the indexes: ID as
                    ' both clustered and primary key, and IDGRCOMPANY as the first field of the
                    ' I_WPTaxReturnL3_IDGRCOMPANY index.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_WPTaxReturnL3_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    Return params
                Case ISAFObjectAttributeEnum.LastError
                    Return mErrorDescription
                ' Both of these report False whatever the current position.
                Case ISAFObjectAttributeEnum.HasFollowingRec, ISAFObjectAttributeEnum.HasPreviousRec
                    Return False
                Case ISAFObjectAttributeEnum.SAFDataType
                    ' Returns a fixed value rather than asking mData.
                    Return 3128
            End Select
            Return mData.Attributes(index)
        End Get
        Set(value As Object)
            ' Applies the same routing as the Field setter, without the dotted-path case.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' Replaces the stored connection on every assignment, but the inner object is created
            ' and its fields defined only the first time. Later assignments leave mData with the
            ' connection it received at creation.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Points the inner object's Parent at this wrapper before its fields are defined.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            ' Stored only here; mData's Parent remains this wrapper.
            mParent = value
        End Set
    End Property

End Class
