' Exposes one payroll tax row record type to COM clients through ISAFObject, passing nearly every
' call on to an inner ISAFObject that the connection supplies. The first assignment of SAFConnect
' creates that inner object, makes this wrapper its parent and builds its field layout in
' InitFields. Until that happens mData is Nothing, so SAFConnect must be set before any other
' member is used. The layout has a primary ID key, currency and date columns, hidden integer key
' columns, and object fields that link each key column to another record type by ID. The wrapper
' adds its own behaviour in only a few places: Execute fills in default params, the Field setter
' handles dotted names, IsValid captures error text, and Attributes answers some indexes itself.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices
''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface means COM clients see only ISAFObject. Every
''' member is Private and implements an interface member, so it can be reached only through an
''' ISAFObject reference.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ProgId("WPPayrollTaxRow_NET.WPPayrollTaxRow")> Public Class WPPayrollTaxRow
    Implements ISAFObject

    ''' <summary>
    ''' The connection assigned through the SAFConnect property. Execute and
    ''' Attributes(sdClusteredQuery) use its Parent to create fresh ISAFParams sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that does the real record work. Every delegating member dereferences it, so
    ''' it must not be Nothing when they run; the SAFConnect setter is the only place that assigns
    ''' it.
    ''' </summary>
    Private mData As ISAFObject 'ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is not passed on to mData.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid whenever the inner object reports itself invalid, and returned by
    ''' Attributes(sdErrorDescription). It starts empty and is not cleared by a later successful
    ''' IsValid, so it can hold text from an earlier failure.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' If the caller passes no params, a new set is created from the connection's parent, and pID
    ''' is stored as its "ID" value when pID is nonzero. Because params is ByRef, the caller gets
    ''' that new set back. If params are supplied, they are forwarded untouched and pID is ignored.
    ''' The inner Execute always receives 0 as its ID. Example: Execute("X", Nothing, 42) forwards a
    ''' new set holding ID=42, while Execute("X", p, 42) forwards p unchanged.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If (params Is Nothing) Then
            params = mSAFConnect.Parent.newISAFParams()
            If (pID <> 0) Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Dim executeName As String = name
        ISAFObject_Execute = mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's column list in a fixed order and then sets its default query. It
    ''' is called only from the SAFConnect setter, right after the inner object gets its parent and
    ''' connection.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim field As ISAFField
        fields = mData.Fields
        ' Clearing first means the list holds exactly the fields added below, even if the inner
        ' object came with fields of its own.
        fields.Clear()
        ' Every column follows the same pattern: newField creates a field, the With block
        ' configures it, and Add appends it. The same variable is reused for each new field.
        field = fields.newField()
        ' ID is the only key field and the only primary index. Every other indexed column below is
        ' a secondary index.
        With field
            .Name = "ID"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdKeyField) = True
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .IndexType = IndexTypeEnum.sdPrimaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        ' The only string column, and the only scalar value column that is neither calculated nor
        ' hidden.
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.sdString
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
        End With
        fields.Add(field)
        field = fields.newField()
        ' AMOUNT and the eight currency and date columns after it are all marked calculated. None
        ' of them is nullable or hidden here.
        With field
            .Name = "AMOUNT"
            .FType = SAFDataType.sdCurrency
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "AMOUNTBASE"
            .FType = SAFDataType.sdCurrency
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "AMOUNTREF"
            .FType = SAFDataType.sdCurrency
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "BEGINDATE"
            .FType = SAFDataType.sdDateTime
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "ENDDATE"
            .FType = SAFDataType.sdDateTime
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "TAXFREEAMOUNT"
            .FType = SAFDataType.sdCurrency
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "TAXFREEAMOUNTBASE"
            .FType = SAFDataType.sdCurrency
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "TAXFREEAMOUNTREF"
            .FType = SAFDataType.sdCurrency
            .Attributes(ISAFFieldAttributeEnum.sdCalculated) = True
        End With
        fields.Add(field)
        ' IDWPPAYROLLTAX is a hidden, nullable integer key column with a secondary index. This
        ' index is one of the eight that Attributes(sdClusteredQuery) lists, so changes to indexes
        ' here must be mirrored there.
        field = fields.newField()
        With field
            .Name = "IDWPPAYROLLTAX"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        ' The ten register key columns are hidden and nullable but have no index, so
        ' Attributes(sdClusteredQuery) does not list them. The same holds for IDSAFUSER, IDWORKER
        ' and IDWRINCOME.
        field = fields.newField()
        With field
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDWORKER"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        ' IDDRSTORE and the next five key columns, through IDGRDEPARTMENT, each carry a secondary
        ' index that appears in Attributes(sdClusteredQuery).
        field = fields.newField()
        With field
            .Name = "IDDRSTORE"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDWRPAYHOLDBACK"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDWRPERSON"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
            .IndexType = IndexTypeEnum.sdSecondaryIndex
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDWRINCOME"
            .FType = SAFDataType.sdInteger
            .Attributes(ISAFFieldAttributeEnum.sdNullable) = True
            .Attributes(ISAFFieldAttributeEnum.sdHidden) = True
        End With
        fields.Add(field)
        ' Each object field that follows links to a record type named in LinkObject and is marked
        ' clustered. Its LinkProperty pairs the target's ID with one of this record's key columns,
        ' and that column supplies the value the LinkQuery "ID=<?>" compares against. For example,
        ' WPPAYROLLTAX uses this row's IDWPPAYROLLTAX.
        field = fields.newField()
        With field
            .Name = "WPPAYROLLTAX"
            .FType = SAFDataType.sdObject
            .LinkObject = "WPPAYROLLTAX"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPPAYROLLTAX"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER1"
            .FType = SAFDataType.sdObject
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER2"
            .FType = SAFDataType.sdObject
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER3"
            .FType = SAFDataType.sdObject
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER4"
            .FType = SAFDataType.sdObject
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER5"
            .FType = SAFDataType.sdObject
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER1"
            .FType = SAFDataType.sdObject
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER2"
            .FType = SAFDataType.sdObject
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER3"
            .FType = SAFDataType.sdObject
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER4"
            .FType = SAFDataType.sdObject
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER5"
            .FType = SAFDataType.sdObject
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "SAFUSER"
            .FType = SAFDataType.sdObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(field)
        ' WORKER is the only link field whose name differs from its LinkObject: it links to
        ' EREMPLOYEE through IDWORKER. Renaming the field therefore does not change the type it
        ' links to.
        field = fields.newField()
        With field
            .Name = "WORKER"
            .FType = SAFDataType.sdObject
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DRSTORE"
            .FType = SAFDataType.sdObject
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "WRPAYHOLDBACK"
            .FType = SAFDataType.sdObject
            .LinkObject = "WRPAYHOLDBACK"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYHOLDBACK"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "WRPERSON"
            .FType = SAFDataType.sdObject
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRCOMPANY"
            .FType = SAFDataType.sdObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "BRACCOUNT"
            .FType = SAFDataType.sdObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRPROJECT"
            .FType = SAFDataType.sdObject
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.sdObject
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "WRINCOME"
            .FType = SAFDataType.sdObject
            .LinkObject = "WRINCOME"
            .LinkAttributes = LinkAttributeEnum.sdClustered
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRINCOME"
            End With
        End With
        fields.Add(field)
        ' The default query is set after all fields exist and selects every column of
        ' WPPAYROLLTAXROW. Callers can replace it through the Query property.
        mData.Query = "SELECT * FROM WPPAYROLLTAXROW"
    End Sub

#Region " Class ISAFObject implementation "

#Region "                  *** DO NOT MODIFY ***"

    ''' <summary>
    ''' A fixed type name that matches the class part of the ProgId and the I_WPPayrollTaxRow_
    ''' prefix of the index names in Attributes.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WPPayrollTaxRow"
        End Get
    End Property

    ''' <summary>
    ''' Init and the editing and navigation members below are direct pass-throughs, so their results
    ''' and failures come entirely from the inner object.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' The offset and the optional start bookmark are forwarded unchanged, including Nothing when
    ''' start is omitted.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (memberQuery True, deep False, localQuery False) are forwarded as given.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' When no direction is given, sdFind_ is forwarded.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sdFind_) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Replaces the inner object's fields with newFields; the layout from InitFields is not
    ''' reapplied afterwards.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' All four arguments, including the defaults -1, Nothing, Nothing and True, are forwarded
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the interface's Field setter, so the reference and dotted-name handling there
    ''' applies to let_Field calls too.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        CType(Me, ISAFObject).Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter forwards pIndex unchanged, dotted or not. Only the setter splits dotted names.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are assigned as references. Strings count as references
            ' in IsReference, so the TypeOf check sends them, along with numbers and other value
            ' types, down the value path below.
            If (IsReference(Value) AndAlso Not TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name writes into a linked object. For "WORKER.NAME", pos is 7, Left
                ' gives "WORKER" and Mid from position 8 gives "NAME". Only the first dot splits
                ' the name, so "A.B.C" sends "B.C" to field A's object as a single name.
                If (InStr(1, pIndex, ".") > 0) Then
                    ' The clustered attribute is switched on before the linked field is read and
                    ' is left on afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.sdClustered, True)
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    ' If the prefix names a field whose value is not an ISAFObject, the implicit
                    ' conversion throws. If the value is Nothing, the next line throws a
                    ' NullReferenceException.
                    Dim fld As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    fld.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    ' Plain names go through let_Field, the value-assignment form that matches the
                    ' reference path above.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the SELECT set by InitFields until a caller replaces it.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' On failure, the inner object's error description is copied into mErrorDescription before
    ''' False is returned, and that text is what Attributes(sdErrorDescription) later reports. A
    ''' valid inner object yields True whether or not it is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim valid As Boolean = mData.IsValid
            If Not valid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sdErrorDescription)
                Return False
            Else
                If mData.EOF Then
                    Return True
                Else
                    Return valid
                End If
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter so both ways of writing take the same path.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        CType(Me, ISAFObject).Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Four indexes are answered here; every other index is read from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Each read builds a new params set: Clustered and Primary both name ID, and each
                ' secondary-indexed column from InitFields gets an entry named
                ' I_WPPayrollTaxRow_<column> whose Field_1 is that column. There are eight such
                ' entries, matching the eight secondary indexes declared in InitFields, so the two
                ' lists must change together.
                Case ISAFObjectAttributeEnum.sdClusteredQuery
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDWPPAYROLLTAX", "Field_1") = "IDWPPAYROLLTAX"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDDRSTORE", "Field_1") = "IDDRSTORE"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
                    SAFServFunctions.ParamsValue(params, "I_WPPayrollTaxRow_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    Return params
                ' Returns the text captured by the last failed IsValid, or the empty string if
                ' IsValid has never failed.
                Case ISAFObjectAttributeEnum.sdErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                ' Both capability flags are always False for this type, whatever the inner object
                ' would report.
                Case ISAFObjectAttributeEnum.sdCanWriteAttributes
                    Return False
                Case ISAFObjectAttributeEnum.sdCanQueryObject
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same reference-versus-value rule as the Field setter. Every index is
            ' written to the inner object, so writing sdErrorDescription, sdCanWriteAttributes or
            ' sdCanQueryObject does not change what the getter returns for those indexes.
            If (IsReference(Value) AndAlso Not TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter always stores the new connection, but it builds the inner object only while mData
    ''' is Nothing. A later assignment keeps the existing inner object, which stays tied to the
    ''' first connection, while Execute and Attributes start using the new one.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal pValue As ISAFConnect)
            mSAFConnect = pValue
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object gets this wrapper as its parent and is given the connection
                ' before InitFields runs, so the fields are built on an object that is already
                ' connected.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is kept only in mParent. The inner object's parent stays this wrapper whatever is
    ''' assigned here.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal pValue As ISAFObject)
            mParent = pValue
        End Set
    End Property

#End Region

#End Region

End Class
