' Wraps a generic data object supplied by the connection and presents it as the ISAFObject for the
' WPTaxReturnL7T2A table, passing most interface members straight through to it. Setting
' SAFConnect is the entry point: the first assignment creates the inner object, links it back to
' this wrapper and defines its fields and base query through InitFields, so it must be set before
' any member that reaches the inner object is used. Execute intercepts two command names.
' UpdateTableStruc may first copy rows out of an older temporary table, and AfterUpdate
' recalculates reference fields for one record; every other command goes to the inner object. The
' Attributes getter answers a few attributes itself and hands the rest on.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' The class is exposed to COM under its ProgId with no generated class interface, so COM clients
''' reach it only through ISAFObject.
''' </summary>
<ComVisible(True),
 ProgId("WPTaxReturnL7T2A_NET.WPTaxReturnL7T2A"),
 ClassInterface(ClassInterfaceType.None),
 ComDefaultInterface(GetType(ISAFObject))>
Public Class WPTaxReturnL7T2A
    Implements ISAFObject

    ''' <summary>
    ''' Assigned through the SAFConnect property; it supplies options, SQL execution and new
    ''' parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real data work; it is created once, on the first SAFConnect
    ''' assignment, and is never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is not passed on to mData.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Filled by IsValid when the inner validation fails, and returned by Attributes for the
    ''' error-description index.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs a one-off row copy for databases whose stored structure-change marker is older, then
    ''' always lets the inner object apply its own structure update with the same parameters.
    ''' </summary>
    Function UpdateTableStruc(ByRef pParams As ISAFParams)
        Dim olditems As Integer
        Dim ret

        ' A database with no stored LastStrucChange option yields the default 0, which the next
        ' test treats as nothing to migrate.
        olditems = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)

        ' Both conditions are required, so a marker of 0 or of 38673 or more skips the copy. For
        ' example, a stored 38000 passes both tests and 40000 fails the second.
        If olditems <> 0 And olditems < 38673 Then
            ' Because of Option Compare Text, this match ignores case.
            If CStr(ParamsValue(pParams, "Action")) = "Update_View" Then
                If ExistsTable(mSAFConnect, "tmpWPTaxReturnL7T2") Then
                    ' Only columns V1 to V10 are copied, so the V7REF, V8REF and V10REF fields and
                    ' ID come from the target table's own defaults or numbering.
                    mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnL7T2A" &
                                           " (V1, V2, V3, V4, V5, V6, V7, V8, V9, V10)" &
                                           " SELECT V1, V2, V3, V4, V5, V6, V7, V8, V9, V10" &
                                           " FROM tmpWPTaxReturnL7T2",
                                           SQLExecuteEnum.SQLExecNormal)
                    ' The OBJECT_ID guard makes the drop a no-op if the table has already gone.
                    ' The drop runs after the insert so that the rows are copied before their
                    ' source disappears.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpWPTaxReturnL7T2', N'U') IS NOT NULL DROP TABLE tmpWPTaxReturnL7T2",
                                           SQLExecuteEnum.SQLExecWhere)
                End If
            End If
        End If

        ' Runs whether or not the copy above happened, and passes the same parameters along.
        mData.Execute("UpdateTableStruc", pParams, 0)
        UpdateTableStruc = ret
    End Function

    ''' <summary>
    ''' Recalculates the reference fields of the record whose ID is passed in the parameters; with
    ''' no ID entry it does nothing.
    ''' </summary>
    Function AfterUpdate(ByRef pParams As ISAFParams)
        Dim ret

        If ParamsCount(pParams, "ID") >= 1 Then
            ' Only the first ID value is used, turned into a filter such as "ID=42" for ID 42.
            ' SAFType supplies the type name that CalculateRefFields works on.
            CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" & CStr(ParamsValue(pParams, "ID", "1")))
        End If

        AfterUpdate = ret
    End Function

    ''' <summary>
    ''' When params is Nothing, a new object is created and, because it is ByRef, handed back to the
    ''' caller. pID is used only in that case, stored as the first ID value, so
    ''' Execute("AfterUpdate", Nothing, 42) recalculates the record with ID 42.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of 0 adds no ID entry, so the new parameters stay empty.
            If pID = 0 Then
            Else
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Option Compare Text makes these command names case-insensitive, so "afterupdate" is also
        ' intercepted.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case Else
                ' The inner call always receives 0 as its ID, because any ID taken from pID has
                ' already been placed in params.
                Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Defines the table's columns on the inner object; clearing first keeps a repeated call from
    ''' adding them twice.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField
        Dim fields As ISAFFields

        fields = mData.Fields
        fields.Clear()

        ' ID is a read-only autonumber primary key, matching the Primary and Clustered values that
        ' Attributes reports for the table structure.
        field = fields.newField
        With field
            .Name = "ID"
            .FType = SAFDataType.FieldTypeAutonumber
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeInTable) = True
            .IndexType = IndexTypeEnum.IndexPrimary
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.FieldTypeLongInt
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeInTable) = True
        End With
        fields.Add(field)

        ' V1, V3 and V4 are the only fields marked Required, and V2 is the only short string,
        ' limited to 3 characters.
        field = fields.newField
        With field
            .Name = "V1"
            .FType = SAFDataType.FieldTypeString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V10"
            .FType = SAFDataType.FieldTypeCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V10REF"
            .FType = SAFDataType.FieldTypeCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V2"
            .FType = SAFDataType.FieldTypeString
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V3"
            .FType = SAFDataType.FieldTypeString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V4"
            .FType = SAFDataType.FieldTypeString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V5"
            .FType = SAFDataType.FieldTypeCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V6"
            .FType = SAFDataType.FieldTypeDouble
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V7"
            .FType = SAFDataType.FieldTypeCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V7REF"
            .FType = SAFDataType.FieldTypeCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V8"
            .FType = SAFDataType.FieldTypeCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V8REF"
            .FType = SAFDataType.FieldTypeCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "V9"
            .FType = SAFDataType.FieldTypeDouble
            .Attributes(ISAFFieldAttributeEnum.SAFAttributeProposed) = True
        End With
        fields.Add(field)


        ' The base query reads every column of the table and is set only after the field list is
        ' complete.
        mData.Query = "SELECT * FROM WPTAXRETURNL7T2A"

    End Sub

#Region "ISAFObject implementation"

    ''' <summary>
    ''' Fixed type name, also passed to CalculateRefFields in AfterUpdate.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WPTaxReturnL7T2A"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim ret As Boolean

        ret = mData.AddNew

        ISAFObject_AddNew = ret
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim ret As Boolean

        ret = mData.Update

        ISAFObject_Update = ret
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, _
        Optional ByVal deep As Boolean = False, _
        Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, _
        Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFrom) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, _
        Optional ByVal start As Object = Nothing, _
        Optional ByVal fields As Object = Nothing, _
        Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so that the reference, value and dotted-path handling below
    ''' applies to let-style calls too.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter reads straight from the inner object; the setter picks how to assign the value.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            Dim pos As Integer

            ' Strings are reference types to IsReference, so they are excluded here to go through
            ' the value paths below with other scalars.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the name. For "Owner.Name", pos is 6: the field
                ' "Owner" must hold an ISAFObject, and "Name" is set on it. For "A.B.C", the
                ' nested object receives "B.C" unchanged.
                pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                If pos > 0 Then
                    ' Set on the inner object before the nested assignment whenever a dotted path
                    ' is written.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFAttributeProposedFields, True)
                    DirectCast(mData.Field(Left(pIndex, pos - 1)), ISAFObject).Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Only a failed inner validation makes this return False, and that failure's description is
    ''' saved for Attributes; when the inner check passes, both later branches return True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret As Boolean

            ret = mData.IsValid

            If Not ret Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFAttributeErrorDescription)
                ISAFObject_IsValid = False
                Exit Property
            End If

            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If


            ISAFObject_IsValid = ret
        End Get
    End Property

    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' TablesStructure returns a new parameter object on each read, naming ID as both the clustered
    ''' and the primary key. ReadOnly and SystemOrPlugin are fixed at False, and TaxCenterID is the
    ''' constant 3128; all other indexes come from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams

            Select Case index
                Case ISAFObjectAttributeEnum.SAFAttributeTablesStructure
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    Return params

                Case ISAFObjectAttributeEnum.SAFAttributeErrorDescription
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.SAFAttributeReadOnly
                    Return False

                Case ISAFObjectAttributeEnum.SAFAttributeSystemOrPlugin
                    Return False

                Case ISAFObjectAttributeEnum.SAFAttributeTaxCenterID
                    Return 3128

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same reference-versus-value split as the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment builds the inner object. Later assignments change only this wrapper's
    ''' connection, and mData keeps the connection it was given at creation.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and connection are given to the inner object before InitFields, which
                ' works through mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                ' Προσθήκη πεδίων εδώ!
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
#End Region
End Class
