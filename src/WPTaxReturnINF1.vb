' Exposes the WPTAXRETURNINF1 record set to COM clients as an ISAFObject by wrapping an inner
' generic ISAFObject (mData) that does the storage, navigation and querying. Nearly every
' interface member is a one-line pass-through to mData. Assigning SAFConnect is the required first
' step, because it creates mData and defines the field list. Until then any forwarding member
' meets a Nothing mData. Locally, Execute routes "AfterUpdate" to a handler that recalculates
' reference fields for one record, Attributes answers a few attributes itself, and the Field
' setter can write through a dotted path into a linked child object.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM sees no generated class interface: clients create the object by this ProgId and talk to it
''' through ISAFObject as its default interface.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("WPTaxReturnINF1_NET.WPTaxReturnINF1")> _
Public Class WPTaxReturnINF1
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect setter; Execute and the sdoClusteredFields
    ''' attribute use its Parent to create parameter lists.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that every forwarding member delegates to; it is created once, on the first
    ''' SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Returned for the sdoErrorDescription attribute; nothing in this class assigns it after
    ''' initialization.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Reports True unconditionally, without checking mData or the connection.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Acts only when the params hold at least one "ID" value, and uses only the first one. With ID
    ''' 42 it calls CalculateRefFields with this object's SAFType and the filter "ID=42"; without an
    ''' ID it does nothing. It returns Nothing in both cases.
    ''' </summary>
    Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        Dim myRet As Object = Nothing
        Dim myParams As ISAFParams = pParams
        If ParamsCount(myParams, "ID") >= 1 Then
            CalculateRefFields(mSAFConnect, CType(Me, ISAFObject).SAFType, "ID=" & CStr(ParamsValue(pParams, "ID", 1)))
        End If
        Return myRet
    End Function

    ''' <summary>
    ''' When no params are passed, a fresh list is created, and a non-zero pID becomes its first
    ''' "ID" value. So Execute("AfterUpdate", , 42) reaches AfterUpdate with ID 42, while pID 0
    ''' leaves the list empty and AfterUpdate skips the recalculation. Because params is ByRef, the
    ''' caller's variable receives the created list.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", 1) = pID
        End If
        ' Under Option Compare Text this comparison ignores case, so "afterupdate" also reaches
        ' the local handler.
        Select Case name
            Case "AfterUpdate" : Return Me.AfterUpdate(params)
            ' pID is not passed on separately; it reaches mData only through the params created
            ' above when the caller passed none.
            Case Else : Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clears and rebuilds the field list, then sets the base query. The SAFConnect setter calls it
    ''' once, after mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            .Clear()
            fld = .newField
            With fld
                ' The unique key; the sdoClusteredFields attribute names this same field as
                ' clustered and primary.
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.sdfKey) = True
                .Attributes(ISAFFieldAttributeEnum.sdfUpdatable) = True
                .IndexType = IndexTypeEnum.itUnique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtDoubleWord
                .Attributes(ISAFFieldAttributeEnum.sdfUpdatable) = True
            End With
            .Add(fld)

            ' MONTHNUM, V5, V5_1, V5_1REF, V5REF, V6 and YEARNUM are all marked virtual and none
            ' is marked updatable, unlike ID, SYS_FLAGS and the two link IDs.
            fld = .newField
            With fld
                .Name = "MONTHNUM"
                .FType = SAFDataType.sdtDoubleWord
                .Attributes(ISAFFieldAttributeEnum.sdfVirtual) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V5"
                .FType = SAFDataType.sdtBCD
                .Attributes(ISAFFieldAttributeEnum.sdfVirtual) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V5_1"
                .FType = SAFDataType.sdtBCD
                .Attributes(ISAFFieldAttributeEnum.sdfVirtual) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V5_1REF"
                .FType = SAFDataType.sdtBCD
                .Attributes(ISAFFieldAttributeEnum.sdfVirtual) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V5REF"
                .FType = SAFDataType.sdtBCD
                .Attributes(ISAFFieldAttributeEnum.sdfVirtual) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "V6"
                .FType = SAFDataType.sdtBCD
                .Attributes(ISAFFieldAttributeEnum.sdfVirtual) = True
            End With
            .Add(fld)


            fld = .newField
            With fld
                .Name = "YEARNUM"
                .FType = SAFDataType.sdtDoubleWord
                .Attributes(ISAFFieldAttributeEnum.sdfVirtual) = True
            End With
            .Add(fld)

            ' Required and indexed; the index matches the I_WPTaxReturnINF1_IDWRPERSON entry
            ' reported by the sdoClusteredFields attribute.
            fld = .newField
            With fld
                .Name = "IDWRPERSON"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.sdfUpdatable) = True
                .Attributes(ISAFFieldAttributeEnum.sdfNotNULL) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(fld)

            ' Required like IDWRPERSON, but it gets no index here.
            fld = .newField
            With fld
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.sdfUpdatable) = True
                .Attributes(ISAFFieldAttributeEnum.sdfNotNULL) = True
            End With
            .Add(fld)

            ' Object field linked to WRPERSON through the query "ID=<?>". The LinkProperty pairs
            ' the linked object's ID with this record's IDWRPERSON field. The dotted Field setter
            ' writes into it, for example "WRPERSON.ID".
            fld = .newField
            With fld
                .Name = "WRPERSON"
                .FType = SAFDataType.sdtObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.sdfKnownData
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(fld)

            ' Same link pattern as WRPERSON, keyed by IDGRCOMPANY.
            fld = .newField
            With fld
                .Name = "GRCOMPANY"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.sdfKnownData
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(fld)

            ' Set after the fields are defined; it selects every column of WPTAXRETURNINF1.
            mData.Query = "SELECT * FROM WPTAXRETURNINF1"
        End With
    End Sub

    ''' <summary>
    ''' Fixed type name; AfterUpdate passes it to CalculateRefFields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPTaxReturnINF1"
        End Get
    End Property

    ''' <summary>
    ''' This and the following members up to Bookmark forward straight to mData, so they depend on
    ''' SAFConnect having been assigned.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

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

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sffdNone) As Boolean Implements ISAFObject.Find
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
    ''' Goes through the Field setter so both assignment styles get the same handling of objects and
    ''' dotted paths.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned with reference semantics through Field.
            ' Everything else uses let_Field, with dotted names redirected to a child first.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Both validity attributes are switched on before the linked child is read through
                ' mData.Field.
                mData.let_Attributes(ISAFObjectAttributeEnum.sdoValidChildren Or ISAFObjectAttributeEnum.sdoValidFields, True)
                ' Splits at the first dot only: "WRPERSON.ID" writes field ID of child WRPERSON,
                ' and "A.B.C" hands "B.C" to child A to resolve itself.
                Dim ind As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                With CType(mData.Field(Left(pIndex, ind - 1)), ISAFObject)
                    .Field(Mid(pIndex, ind + 1)) = value
                End With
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
            Dim myParams As ISAFParams

            ' These attributes are answered here without consulting mData; every other index falls
            ' through to mData.
            Select Case index
                ' A new params list is built on each read. It describes the index layout: ID as
                ' clustered and primary key, and one secondary index whose Field_1 is IDWRPERSON.
                Case ISAFObjectAttributeEnum.sdoClusteredFields
                    myParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(myParams, "Clustered") = "ID"
                    ParamsValue(myParams, "Primary") = "ID"
                    ParamsValue(myParams, "I_WPTaxReturnINF1_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Return myParams

                Case ISAFObjectAttributeEnum.sdoErrorDescription
                    Return mErrorDescription

                ' Remote fetch and logical delete both report False here, whatever mData holds.
                Case ISAFObjectAttributeEnum.sdoRemoteFetch
                    Return False

                Case ISAFObjectAttributeEnum.sdoLogicalDelete
                    Return False

                ' Returns the fixed value 3128 rather than mData's setting.
                Case ISAFObjectAttributeEnum.sdoMemoOptions
                    Return 3128

            End Select

            ' Reached for every attribute not handled by the Select Case above.
            Return mData.Attributes(index)
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string objects go through Attributes, and plain
            ' values and strings go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag storage lives in mData, so it is lost along with mData.
    ''' </summary>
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
            ' Each assignment replaces mSAFConnect, but mData is created only on the first one. It
            ' gets this wrapper as its parent and the connection before InitFields touches its
            ' Fields. Later assignments do not pass the new connection on to mData.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only in mParent; it is not passed on to mData, whose parent is always this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
