' Wraps a generic SAF data object, obtained from the connection, in a loan record type that
' defines its own field layout and base query. Assigning SAFConnect is the step that sets
' everything up: the first assignment creates the inner object, links it back to this wrapper and
' builds the field list. Every other member forwards to that inner object, so SAFConnect must be
' assigned before any of them is used. Only a few members add logic of their own: parameter
' creation in Execute, dotted field names in the Field setter, error capture in IsValid, and a few
' fixed attribute answers.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The ProgId attribute from InteropServices sets the COM identifier under which this class can be
''' created.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.OptionText(),
ProgId("WRINF14Loan_NET.WRINF14Loan")>
Public Class WRINF14Loan : Implements ISAFObject
    ''' <summary>
    ''' Assigned through the SAFConnect property. It also supplies the fresh parameter sets built in
    ''' Execute and in the link-property attribute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that almost every member forwards to. It is Nothing until SAFConnect is
    ''' first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only when IsValid finds the record invalid, and read back through the
    ''' attrErrorDescription attribute. It keeps its text until another failing check overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Everything is forwarded to the inner object's Execute. This wrapper only supplies a
    ''' parameter set when the caller gives none.
    ''' </summary>
    Private Function Execute(ByVal name As String,
                                   Optional ByRef params As ISAFParams = Nothing,
                                   Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        ' Because params is ByRef, a set created here is handed back to the caller as well. If the
        ' caller passes its own set, pID is ignored even when nonzero.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The Integer is tested as a Boolean, so any nonzero value, negative ones included,
            ' counts. For example, Execute("x", , 42) builds a new set holding 42 under "ID".
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If


        ' The only case is an empty Case Else, so no name is handled here and every name reaches
        ' the call below.
        Select Case name
            Case Else

        End Select

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Runs once per instance, from the SAFConnect setter, after the inner object exists. It
    ''' defines nine fields and then the base query.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            Dim pField As ISAFField

            ' Starts from an empty list, whatever fields the newly created inner object came with.
            .Clear()
            ' Each field is created by the collection, configured inside the With block, then
            ' added. The same variable is reused for the next field.
            pField = .newField
            With pField
                .Name = "ID"
                .FType = SAFDataType.dtquad
                .Attributes(ISAFFieldAttributeEnum.attrHidden) = True
                .Attributes(ISAFFieldAttributeEnum.attrPrivate) = True
                ' ID is the primary index. The link-property attribute below also names it as both
                ' Clustered and Primary.
                .IndexType = IndexTypeEnum.idxPrimary
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.dtlong
                .Attributes(ISAFFieldAttributeEnum.attrPrivate) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' The three text fields are limited to 127 characters and are both required and
                ' not empty. The decimal and date fields that follow are only marked not empty.
                .Name = "C22300_LAENU_SAAJA_REGKOOD"
                .FType = SAFDataType.dttext
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.attrRequired) = True
                .Attributes(ISAFFieldAttributeEnum.attrNotEmpty) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "C22310_LAENU_SAAJA_NIMI"
                .FType = SAFDataType.dttext
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.attrRequired) = True
                .Attributes(ISAFFieldAttributeEnum.attrNotEmpty) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "C22320_LAENU_LIIK"
                .FType = SAFDataType.dttext
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.attrRequired) = True
                .Attributes(ISAFFieldAttributeEnum.attrNotEmpty) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "C22330_LAENU_SUMMA"
                .FType = SAFDataType.dtDecimal
                .Attributes(ISAFFieldAttributeEnum.attrNotEmpty) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "C22340_TAGASTATUD_SUMMA"
                .FType = SAFDataType.dtDecimal
                .Attributes(ISAFFieldAttributeEnum.attrNotEmpty) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "C22350_INTRESS"
                .FType = SAFDataType.dtDecimal
                .Attributes(ISAFFieldAttributeEnum.attrNotEmpty) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "PAYOUTDATE"
                .FType = SAFDataType.dtdate
                .Attributes(ISAFFieldAttributeEnum.attrNotEmpty) = True
            End With
            .Add(pField)
        End With

        ' Reads the whole table. Narrowing and sorting are left to the Filter and Order
        ' properties, which forward to the inner object.
        mData.Query = "SELECT * FROM WRINF14LOAN"

    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' A fixed type name that does not depend on the data.
            Return "WRINF14Loan"
        End Get
    End Property

    ''' <summary>
    ''' Forwards directly. The call fails if SAFConnect has not been assigned, because mData is
    ''' still Nothing then.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim retVal As Boolean
        retVal = mData.AddNew

        Return retVal

    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim retVal As Boolean
        retVal = mData.Update

        Return retVal

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Moves by off records, counted from start when one is given; the inner object does the work.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (member query on, deep off, local off) are passed on unchanged.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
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

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field property setter, so the same routing of references, dotted names and
    ''' plain values applies.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are handed over with a plain property
            ' assignment. Strings are references in .NET but are treated as plain values here.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Before the linked write, the sum of the two attribute values is passed as a
                ' single index and set to True.
                mData.let_Attributes(ISAFObjectAttributeEnum.attrAmbiguous + ISAFObjectAttributeEnum.attrFromLinkedObject, True)
                Dim p As Integer = InStr(1, pIndex, ".")
                Dim rs As ISAFObject = mData.Field(Left(pIndex, p - 1))
                rs.Field(Mid(pIndex, p + 1)) = value
            Else
                ' Plain values, strings among them, go through let_Field.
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

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' When the check fails, the inner object's error text is copied into mErrorDescription
            ' so the Attributes getter can return it.
            Dim retVal As Boolean = mData.IsValid()   'Calculate validity
            If Not retVal Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.attrErrorDescription)
                Return False
            End If
            ' Only reached when retVal is True, so the property returns True whether or not the
            ' record pointer is at EOF.
            If mData.EOF Then Return True

            Return retVal
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            'you can override the default response to attribute queries here
            Select Case index
                ' Builds a new parameter set on every call; nothing is cached.
                Case ISAFObjectAttributeEnum.attrLinkProperty
                    'return a ISAFParams structure to define a new link property
                    Dim retVal As ISAFParams
                    retVal = mSAFConnect.Parent.newISAFParams

                    ParamsValue(retVal, "Clustered") = "ID"
                    ParamsValue(retVal, "Primary") = "ID"

                    Return retVal

                Case ISAFObjectAttributeEnum.attrErrorDescription
                    Return mErrorDescription

                ' These two attributes always answer False here; the inner object is not asked.
                Case ISAFObjectAttributeEnum.attrUsePropertyImage 'return FALSE for this attribute
                    Return False
                Case ISAFObjectAttributeEnum.attrCacheInPropertyImage 'return FALSE for this attribute
                    Return False

            End Select

            ' Any attribute not handled above is answered by the inner object.
            Return mData.Attributes(index)

        End Get
        Set(ByVal Value As Object)
            ' Uses the same split as the Field setter: non-string references are assigned
            ' directly, and all other values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Only the first assignment creates the inner object. Later assignments replace
            ' mSAFConnect here but do not pass the new connection to mData.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on the inner object before InitFields runs, since
                ' InitFields works through mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Stored only; the inner object's Parent stays set to this wrapper.
            mParent = Value
        End Set
    End Property

End Class
