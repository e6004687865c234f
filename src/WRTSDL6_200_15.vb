''' <summary>
''' Klass WRTSDL6_200_15 sisaldab andmeelementi WRTSDL6_200_15
''' </summary>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("WRTSDL6_200_15_NET.WRTSDL6_200_15")> _
    Public Class WRTSDL6_200_15
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection given through the SAFConnect setter; Execute and the ISOA_TEMPLATE_PARAMS
    ''' attribute use its Parent to create parameter sets, and the first assignment also uses it to
    ''' create mData.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that nearly every member forwards to; it stays Nothing until SAFConnect is
    ''' first assigned, so forwarding members depend on that assignment having happened.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is not passed on to mData, which gets
    ''' this class as its own parent instead.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Holds the message from the last failed IsValid check and is returned for
    ''' ISOA_IS_VALID_MESSAGE; a later successful check does not clear it, so it can hold text from
    ''' an earlier failure.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' When params is Nothing a new parameter set is created and, because params is ByRef, handed
    ''' back to the caller; a nonzero pID is stored under "ID" with "1" as the extra argument, while
    ''' pID = 0 leaves the new set without an ID.
    ''' </summary>
    Public Function Execute(ByVal name As String, _
                            Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, _
                            Optional ByVal pID As Integer = 0) As Object  _
                            Implements SAFTypeLibNET.ISAFObject.Execute
        'Executes object method
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' With only Case Else, every method name, known or not, goes to the inner object together
        ' with the parameters prepared above.
        Select Case name

        Case Else
            ' Use default Execute for the DBObject
            Execute = mData.Execute(name, params)

        End Select

    End Function

    ''' <summary>
    ''' Called once from the SAFConnect setter, right after mData is created; defines the field
    ''' structure in a fixed order and then sets the base SELECT query.
    ''' </summary>
    Private Sub InitFields()
        ' The one variable is reassigned by .newField before each definition, and each definition
        ' is added before the next reassignment.
        Dim mask As SAFTypeLibNET.ISAFField
        With mData.Fields
            ' Starting from an empty list means the structure is exactly the fields added below,
            ' even if the inner object already had fields.
            .Clear()

            'MASK
            mask = .newField
            With mask
                ' Numeric key with the primary index, which matches the Clustered and Primary
                ' entries returned for ISOA_TEMPLATE_PARAMS.
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumber
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_FIXED) = True 'Fikseeritud po algoritm
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_ALWAYS_LOAD_ON_ADD_NEW) = True 'Alwais laed
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.ISIT_PRIMARY 'Primaarne indeks
            End With
            .Add(mask)

            'MASK
            mask = .newField
            With mask
                ' Integer field loaded on add new but, unlike C6240_VALIKOOD, not marked
                ' updatable.
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_ALWAYS_LOAD_ON_ADD_NEW) = True 'Alwais laed
            End With
            .Add(mask)

            'MASK
            mask = .newField
            With mask
                ' Currency field flagged for object requery and not marked updatable.
                .Name = "C6230_MSUMMA"
                .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_OBJECT_REQUERY) = True 'Obekti uuesti paringus
            End With
            .Add(mask)

            'MASK
            mask = .newField
            With mask
                ' Memo field limited to size 127; it is the only field here given the updatable
                ' attribute.
                .Name = "C6240_VALIKOOD"
                .FType = SAFTypeLibNET.SAFDataType.SAFMemo
                .Size = 127
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_UPDATABLE) = True 'Muudetav
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_OBJECT_REQUERY) = True 'Obekti uuesti paringus
            End With
            .Add(mask)

            'MASK
            mask = .newField
            With mask
                ' Required numeric key with a secondary index; the index
                ' I_WRTSDL6_200_15_IDWRTSD_15 in the template parameters names this same field.
                .Name = "IDWRTSD_15"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumber
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_ALWAYS_LOAD_ON_ADD_NEW) = True 'Alwais laed
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_REQUIRED) = True 'Kohustuslik
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.ISIT_SECONDARY 'Sekundaarne indeks
            End With
            .Add(mask)

            'MASK
            mask = .newField
            With mask
                ' Required numeric key for the GRCOMPANY link; unlike IDWRTSD_15 it gets no index.
                .Name = "IDGRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumber
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_ALWAYS_LOAD_ON_ADD_NEW) = True 'Alwais laed
                mask.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISFA_REQUIRED) = True 'Kohustuslik
            End With
            .Add(mask)

            'MASK
            mask = .newField
            With mask
                ' Record field linked by query to WRTSD_15; the link property pairs the name ID
                ' with the value IDWRTSD_15, the key field defined above, for the query text
                ' ID=<?>.
                .Name = "WRTSD_15"
                .FType = SAFTypeLibNET.SAFDataType.SAFRecord
                .LinkObject = "WRTSD_15" ' Object link
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.ISLA_QUERY ' Lingi tuup on paring
                .LinkQuery = "ID=<?>" ' Lingi paringu tekst
                With .LinkProperty ' Lingiga seotav tunnus
                    .Name = "ID"
                    .Value = "IDWRTSD_15" ' Tabelis WRTSDL6_200_15 loodud tunnus selleks ,et lisada struktuur
                End With
            End With
            .Add(mask)

            'MASK
            mask = .newField
            With mask
                ' Same link pattern as WRTSD_15, joining the GRCOMPANY object through the
                ' IDGRCOMPANY key field.
                .Name = "GRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFRecord
                .LinkObject = "GRCOMPANY" ' Object link
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.ISLA_QUERY ' Lingi tuup on paring
                .LinkQuery = "ID=<?>" ' Lingi paringu tekst
                With .LinkProperty ' Lingiga seotav tunnus
                    .Name = "ID"
                    .Value = "IDGRCOMPANY" ' Tabelis WRTSDL6_200_15 loodud tunnus selleks ,et lisada struktuur
                End With
            End With
            .Add(mask)

        End With

        'Set Query string
        mData.Query = "SELECT * FROM WRTSDL6_200_15"

    End Sub

    #Region "Interface Implementations and Properties"

#Region "Basic ISAFObject interface implementations"

    ''' <summary>
    ''' Fixed type name, the same text as the class name and the table in the base query.
    ''' </summary>
    Public ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "WRTSDL6_200_15"
        End Get

    End Property

    Public Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Init = mData.Init
    End Function

    ''' <summary>
    ''' Returns the inner object's result unchanged; no defaults or checks are added here.
    ''' </summary>
    Public Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim mRet As Boolean

        mRet = mData.AddNew
        Return mRet
    End Function

    ''' <summary>
    ''' Saves through the inner object only; IsValid is not called first, so callers that want the
    ''' validation message must check it themselves.
    ''' </summary>
    Public Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Dim mRet As Boolean

        mRet = mData.Update
        Return mRet
    End Function

    Public Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Public Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete
    End Function

    ''' <summary>
    ''' The offset and optional start position pass through unchanged.
    ''' </summary>
    Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Public Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Public Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Public Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Public Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Public ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Defaults of memberQuery True, deep False and localQuery False are passed on as given.
    ''' </summary>
    Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' The default direction 0 is passed as is.
    ''' </summary>
    Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0&) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Public Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Public ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The default rows value of -1 is forwarded untouched, like the other arguments.
    ''' </summary>
    Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Public ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes the interface's let_Field through the Field setter, so callers using let_Field also
    ''' get the dotted-path handling.
    ''' </summary>
    Private Sub LetISAFObject_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub
#Disable Warning BC42106 ' Attribute 'Optional' is not valid on this declaration type. It is only valid on 'Declare' statements.
#Disable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
    ''' <summary>
    ''' The getter reads straight from the inner object; the setter picks one of three ways to write
    ''' based on the value and the index text.
    ''' </summary>
    Public Overloads Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            'Main Data Object passes requests to sub-objects
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                ' Object references other than strings are assigned as references; strings and
                ' plain values fall through to the other branches.
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The flag is set on the inner object before the sub-object is written, and
                ' nothing in this class clears it again.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.ISOA_UPDATE_OBJECTS, True)
                Dim DotPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' DirectCast throws InvalidCastException if the named field does not hold an
                ' ISAFObject, such as a plain numeric field.
                DirectCast(mData.Field(Left(pIndex, DotPos - 1)), SAFTypeLibNET.ISAFObject).Field(Mid(pIndex, DotPos + 1)) = value
            Else
                ' A name without a dot is written directly as a value on the inner object.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property
#Enable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
#Enable Warning BC42106 ' Attribute 'Optional' is not valid on this declaration type. It is only valid on 'Declare' statements.

    Public Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Public Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this replaces the SELECT statement assigned at the end of InitFields.
    ''' </summary>
    Public Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Public ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Returns False and saves the message only when the inner check fails; both other branches
    ''' return True, so the EOF test does not change the result.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim lvalid As Boolean

            lvalid = mData.IsValid

            If lvalid = False Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.ISOA_IS_VALID_MESSAGE)
                Return False
            ElseIf mData.EOF = True Then
                Return True
            Else
                Return lvalid
            End If

        End Get

    End Property


#End Region

#Region "Extended Data Manipulation"
    ''' <summary>
    ''' Position markers are neither read nor changed here; they pass straight through.
    ''' </summary>
    Public Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Sends the interface's let_Attributes through the Attributes setter so both paths use the
    ''' same reference rule.
    ''' </summary>
    Private Sub LetISAFObject_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
#Disable Warning BC42106 ' Attribute 'Optional' is not valid on this declaration type. It is only valid on 'Declare' statements.
#Disable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
    ''' <summary>
    ''' The getter answers four indices itself and forwards all others; the setter always forwards,
    ''' so setting one of those four has no effect on what the getter returns.
    ''' </summary>
    Public Overloads Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
            Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISOA_TEMPLATE_PARAMS
                Dim mParams As SAFParamsTypeLib.ISAFParams
                ' A new parameter set is built on each read, so changes a caller makes to it are
                ' not kept.
                mParams = mSAFConnect.Parent.newISAFParams
                ServFunctions.SAFServFunctions.ParamsValue(mParams, "Clustered") = "ID"
                ServFunctions.SAFServFunctions.ParamsValue(mParams, "Primary") = "ID"
                ServFunctions.SAFServFunctions.ParamsValue(mParams, "I_WRTSDL6_200_15_IDWRTSD_15", "Field_1") = "IDWRTSD_15"
                Return mParams

            Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISOA_IS_VALID_MESSAGE
                 ' Returns the empty string until an IsValid call has failed.
                 Return mErrorDescription

            ' Fixed at False here whatever the inner object would report.
            Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISOA_SUPPORTS_QUERY_STRING
                Return False

            ' Also fixed at False here, without asking the inner object.
            Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISOA_IS_SUBOBJECT
                Return False
            Case Else
                Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: object references other than strings are assigned as
            ' references, everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
#Enable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
#Enable Warning BC42106 ' Attribute 'Optional' is not valid on this declaration type. It is only valid on 'Declare' statements.

    Public Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates the inner object, sets its parent to this class and its
    ''' connection, and only then builds the fields; later assignments change only mSAFConnect, and
    ''' mData keeps the connection it first received.
    ''' </summary>
    Public Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)

            mSAFConnect = Value

            ' Guards the creation so InitFields runs only once per instance.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl

                'Set the parent properties for the mData
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                'InitFields
                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stored for callers only; nothing in this class reads it.
    ''' </summary>
    Public Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
#End Region


End Class
