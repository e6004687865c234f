' Implements the ISAFObject contract as a COM-visible wrapper that passes almost every call
' through to an inner ISAFObject taken from the connection. Assigning SAFConnect is the required
' first step: it creates the inner object, makes this wrapper its parent and runs InitFields to
' define the columns and base query, and every other member assumes that has happened. Field and
' attribute setters pick between reference assignment and value assignment, and a dotted field
' name is routed to a linked object. The Attributes getter answers index layout, error text and
' the update/delete flags itself, and forwards everything else.
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices


<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("WPINF14Row_NET.WPINF14Row"), ComDefaultInterface(GetType(ISAFObject))> Public Class WPINF14Row
    Implements ISAFObject

    ''' <summary>
    ''' Connection set through SAFConnect; it supplies the params factory used by Execute and
    ''' Attributes, and the inner implementation.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation, created once on the first SAFConnect assignment; navigation, data,
    ''' query and most attribute calls are forwarded to it.
    ''' </summary>
    Dim mData As ISAFObject
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner object reports invalid, and returned by
    ''' Attributes(SAFErrorDescriptionAttribute); a later passing check does not clear it.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' When no params are passed, a fresh set is made and, because params is ByRef, handed back to
    ''' the caller. A nonzero pID is moved into that set under key ID, sub-key "1", and the inner
    ''' call always gets 0 as its ID. For example Execute("X", Nothing, 42) forwards Execute("X",
    ''' params with ID/1 = 42, 0). If the caller supplies params, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then params.ParamsValue("ID", "1") = pID
        End If

        ' No cases are listed, so every command name reaches the inner object unchanged.
        Select Case name
        End Select

        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the inner field list from scratch, so the order of the Add calls is the field
    ''' order. It is called only from the SAFConnect setter, after mData exists.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim lField As ISAFField

            ' ID accepts null and empty values and has a descending index; Attributes also reports
            ' it as the clustered and primary key.
            lField = .newField
            lField.Name = "ID"
            lField.FType = SAFDataType.SAFLong
            lField.Attributes(ISAFFieldAttributeEnum.SAFCanBeNullAttribute) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFCanBeEmptyAttribute) = True
            lField.IndexType = IndexTypeEnum.DESC
            .Add(lField)

            lField = .newField
            lField.Name = "SYS_FLAGS"
            lField.FType = SAFDataType.SAFInteger
            lField.Attributes(ISAFFieldAttributeEnum.SAFCanBeEmptyAttribute) = True
            .Add(lField)

            ' The amount, exceeded-amount, month-count and sort fields all carry SAFLoadOnDemand
            ' and no index.
            lField = .newField
            lField.Name = "AMOUNTA"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "AMOUNTAREF"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "AMOUNTN"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "AMOUNTNREF"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "EXCEEDEDAMOUNTA"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "EXCEEDEDAMOUNTAREF"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "EXCEEDEDAMOUNTN"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "EXCEEDEDAMOUNTNREF"
            lField.FType = SAFDataType.SAFCurrency
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "MONTHCOUNTA"
            lField.FType = SAFDataType.SAFInteger
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "MONTHCOUNTN"
            lField.FType = SAFDataType.SAFInteger
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            lField = .newField
            lField.Name = "SORTNO"
            lField.FType = SAFDataType.SAFLong
            lField.Attributes(ISAFFieldAttributeEnum.SAFLoadOnDemand) = True
            .Add(lField)

            ' Foreign key with a hash index; the WPINF14 link field below names this field as the
            ' value for the linked object's ID, and Attributes lists it as index
            ' I_WPINF14Row_IDWPINF14.
            lField = .newField
            lField.Name = "IDWPINF14"
            lField.FType = SAFDataType.SAFLong
            lField.Attributes(ISAFFieldAttributeEnum.SAFCanBeEmptyAttribute) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFForeignKeyAttribute) = True
            lField.IndexType = IndexTypeEnum.hash
            .Add(lField)

            ' Foreign key with a unique index type, listed by Attributes as index
            ' I_WPINF14Row_IDWRPERSON.
            lField = .newField
            lField.Name = "IDWRPERSON"
            lField.FType = SAFDataType.SAFLong
            lField.Attributes(ISAFFieldAttributeEnum.SAFCanBeEmptyAttribute) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFForeignKeyAttribute) = True
            lField.IndexType = IndexTypeEnum.unique
            .Add(lField)

            ' Foreign key with no IndexType set and no entry in the clustered-fields params.
            lField = .newField
            lField.Name = "IDWRPERSONAUTO"
            lField.FType = SAFDataType.SAFLong
            lField.Attributes(ISAFFieldAttributeEnum.SAFCanBeEmptyAttribute) = True
            lField.Attributes(ISAFFieldAttributeEnum.SAFForeignKeyAttribute) = True
            .Add(lField)

            ' Link field with the SAFLinkToParent attribute: its LinkProperty pairs the WPINF14
            ' object's ID with this row's IDWPINF14 field, matching the ID=<?> query form.
            ' WRPERSON and WRPERSONAUTO follow the same pattern with their own ID fields.
            lField = .newField
            lField.Name = "WPINF14"
            lField.FType = SAFDataType.SAFLinkType
            lField.LinkObject = "WPINF14"
            lField.LinkAttributes = LinkAttributeEnum.SAFLinkToParent
            lField.LinkQuery = "ID=<?>"
            With lField.LinkProperty
                .Name = "ID"
                .Value = "IDWPINF14"
            End With
            .Add(lField)

            lField = .newField
            lField.Name = "WRPERSON"
            lField.FType = SAFDataType.SAFLinkType
            lField.LinkObject = "WRPERSON"
            lField.LinkAttributes = LinkAttributeEnum.SAFLinkToParent
            lField.LinkQuery = "ID=<?>"
            With lField.LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
            .Add(lField)

            lField = .newField
            lField.Name = "WRPERSONAUTO"
            lField.FType = SAFDataType.SAFLinkType
            lField.LinkObject = "WRPERSONAUTO"
            lField.LinkAttributes = LinkAttributeEnum.SAFLinkToParent
            lField.LinkQuery = "ID=<?>"
            With lField.LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSONAUTO"
            End With
            .Add(lField)

        End With
        ' Base query over all columns of WPINF14ROW, set after the fields so it replaces whatever
        ' query the inner object had.
        mData.Query = "SELECT * FROM WPINF14ROW"
    End Sub


    ''' <summary>
    ''' Fixed type name, independent of the inner object.
    ''' </summary>
    ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPINF14Row"
        End Get
    End Property

    ''' <summary>
    ''' Needs SAFConnect set first, since mData is Nothing until then.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' These members and the ones that follow pass straight through to mData and return its result
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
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

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFCurrent) As Boolean Implements ISAFObject.Find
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
    ''' Routes through the Field property setter so both ways of assigning a field share the same
    ''' reference/value and dotted-path handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings go through property assignment on the inner field;
            ' strings and value types take the let_Field path or the dotted-path branch. A
            ' reference value with a dotted name therefore skips the split below.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' Only the first dot splits the name. For "WPINF14.ID" = 5, lPos is 8, Left gives
                ' "WPINF14", which is fetched from the inner object as a linked ISAFObject, and
                ' Mid gives "ID", which is set to 5 on it. Any further dots stay in the remainder
                ' for the linked object to handle. SAFNavigatorOffAttribute is set on the inner
                ' object first and is not reset here.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFNavigatorOffAttribute, True)
                    Dim lPos As Integer = InStr(1, pIndex, ".")
                    Dim lObj As ISAFObject = mData.Field(Left(pIndex, lPos - 1))
                    lObj.Field(Mid(pIndex, lPos + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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

    ''' <summary>
    ''' On failure the inner error text is cached before returning False, so a later
    ''' Attributes(SAFErrorDescriptionAttribute) read can report it. When the inner object is valid,
    ''' True is returned whether or not it is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim res As Boolean = mData.IsValid
            If Not res Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescriptionAttribute)
                Return False
            ElseIf mData.EOF Then
                Return True
            End If
            Return res
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes property setter so both assignment paths share the same
    ''' reference/value split.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Four attributes are answered here rather than by the inner object, and every other
            ' index is forwarded.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFClusteredFieldsAttribute
                    ' A new params set is built on each read: ID is both clustered and primary
                    ' key, and each named secondary index lists its single column under Field_1.
                    Dim lParams As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    lParams.ParamsValue("Clustered") = "ID"
                    lParams.ParamsValue("Primary") = "ID"
                    lParams.ParamsValue("I_WPINF14Row_IDWPINF14", "Field_1") = "IDWPINF14"
                    lParams.ParamsValue("I_WPINF14Row_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Return lParams

                Case ISAFObjectAttributeEnum.SAFErrorDescriptionAttribute
                    Return mErrorDescription

                ' Update and delete are always reported as not allowed, whatever the inner object
                ' holds; assigning these attributes still reaches mData through the setter, but
                ' this getter keeps returning False.
                Case ISAFObjectAttributeEnum.SAFCanUpdateAttribute
                    Return False

                Case ISAFObjectAttributeEnum.SAFCanDeleteAttribute
                    Return False

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: objects other than strings use property assignment,
            ' and everything else goes through let_Attributes.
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

    ''' <summary>
    ''' The connection is replaced on every assignment, but the inner object is created and
    ''' initialised only the first time, so later connections are not passed on to mData. InitFields
    ''' runs last, after the inner object has its parent and connection.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only in this wrapper and not passed to mData, whose parent is always this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
