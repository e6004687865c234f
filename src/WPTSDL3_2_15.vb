' Wraps a generic data object supplied by the connection and exposes it to COM as the WPTSDL3_2_15
' record type, forwarding almost every ISAFObject member to that inner object. Setting SAFConnect
' must come first: it creates the inner object once, makes this wrapper its parent and calls
' InitFields to define the columns, links and base query, and until then every forwarding member
' reads an inner object that is still Nothing. The Field and Attributes setters route non-string
' references and plain values to different inner calls, and the Field setter also writes through a
' dotted path into a linked object. The Attributes getter answers four attributes itself,
' including the error text that IsValid captures from the inner object.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.utils.Project
Imports Mellaria.SAF.xt.Utils

''' <summary>
''' COM clients create the class by this ProgId and see only ISAFObject, since no class interface is
''' generated.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<System.Runtime.InteropServices.ProgId("WPTSDL3_2_15_NET.WPTSDL3_2_15")>
Public Class WPTSDL3_2_15
Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property; Execute and the DefaultFieldList attribute both
    ''' use its Parent to create new parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once in the SAFConnect setter and never replaced, so its field layout and query come
    ''' from a single InitFields run.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned; the inner object's Parent is set to this wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid on failure and never cleared, so the ErrorText attribute keeps the
    ''' last failure text even after a later successful check.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so a parameter object created here goes back to the caller. For example,
    ''' Execute("X", Nothing, 42) creates params holding 42 under "ID"/"1". With pID left at 0 the
    ''' new params stay empty, and when the caller supplies params, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' No names are handled here, so every call reaches the inner Execute; under Option Compare
        ' Text any case added here would match regardless of letter case.
        Select Case name
        End Select

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears any existing definition and then adds twenty fields in a fixed order, configuring
    ''' each one completely before Add. The three integer foreign-key columns each get a matching
    ''' object field that resolves the linked record.
    ''' </summary>
    Private Sub InitFields()
        Dim f As ISAFField
        With mData.Fields
            .Clear()
            f = .newField
            With f
                .Name = "ID"
                ' ID is the key-indexed column and cannot be updated; the DefaultFieldList
                ' attribute names the same column as both clustered and primary.
                .FType = 4 'SAFDInteger
                .Attributes(2) = True
                .Attributes(SAFFANotUpdateable) = True
                .IndexType = IndexTypeEnum_keyIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SYS_FLAGS"
                .FType = 3
                .Attributes(SAFFANotUpdateable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3040_KOODR"
                .FType = SAFDString
                ' Values for this code column are limited to 20 characters, and the two
                ' single-letter string columns below to 1.
                .Size = 20
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3070_KPV"
                .FType = SAFDDate
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3090_DSO"
                .FType = 5
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3100_OVSO"
                .FType = 5
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3110_VM"
                .FType = SAFDString
                .Size = 1
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3120_TULU"
                .FType = 5
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3130_KPTM"
                .FType = 5
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3140_KINNITUSTUN"
                .FType = SAFDString
                .Size = 1
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3150_TMMM"
                .FType = 5
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3160_VS"
                .FType = 5
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "C3170_NT"
                .FType = 5
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SORTNO"
                .FType = SAFDInteger
                .Attributes(SAFFAAllowNotNULL) = True
            End With
            .Add(f)

            ' The multiple index on this column corresponds to the I_WPTSDL3_2_15_IDWPTSDL3_15
            ' index that the DefaultFieldList attribute declares.
            f = .newField
            With f
                .Name = "IDWPTSDL3_15"
                .FType = SAFDInteger
                .Attributes(SAFFANotUpdateable) = True
                .Attributes(4) = True
                .IndexType = IndexTypeEnum_multipleIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDWRINCOME"
                .FType = SAFDInteger
                .Attributes(SAFFANotUpdateable) = True
                .Attributes(4) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRCOMPANY"
                .FType = SAFDInteger
                .Attributes(SAFFANotUpdateable) = True
                .Attributes(4) = True
            End With
            .Add(f)

            f = .newField
            With f
                ' Object field that loads a WPTSDL3_15 record through the query "ID=<?>", with the
                ' link property ID taking its value from the IDWPTSDL3_15 column;
                ' SAFFOAllowSetNULL is set as its link attribute. WRINCOME and GRCOMPANY below
                ' follow the same pattern with their own ID columns.
                .Name = "WPTSDL3_15"
                .FType = SAFDObject
                .LinkObject = "WPTSDL3_15"
                .LinkAttributes = SAFFOAllowSetNULL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTSDL3_15"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "WRINCOME"
                .FType = SAFDObject
                .LinkObject = "WRINCOME"
                .LinkAttributes = SAFFOAllowSetNULL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRINCOME"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRCOMPANY"
                .FType = SAFDObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = SAFFOAllowSetNULL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(f)
        End With
        ' The base query is set only after the field list is complete.
        mData.Query = "SELECT * FROM WPTSDL3_2_15"
    End Sub

    ''Interface implementation
    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            ' Returns a fixed type name that matches the ProgId and the table in the base query.
            ISAFObject_SAFType = "WPTSDL3_2_15"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    ''' <summary>
    ''' This method and the navigation, count and requery members below pass their arguments
    ''' unchanged and return the inner object's result.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' A missing start argument is passed on as Nothing, leaving its meaning to the inner Move.
    ''' </summary>
    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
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

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The default rows value of -1 is passed through as is.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        ' Routes through the Field property so that let-style writes get the same reference,
        ' dotted-path and plain handling.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property [ISAFObject_Field](pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Objects other than strings are assigned directly. Strings and value types either go
            ' through the inner let_Field or, when the name contains a dot, are written into a
            ' linked object.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the name. For "WRINCOME.NAME", p is 9, Left gives
                ' "WRINCOME", which is read as a linked object, and Mid gives "NAME", which is set
                ' on that object; any further dots are left to the linked object's own Field.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Inner attribute 7 is set to True before the linked object is written.
                    mData.let_Attributes(7, True)
                    Dim p As Integer
                    p = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim o As ISAFObject
                    o = mData.Field(Left(pIndex, p - 1))
                    o.Field(Mid(pIndex, p + 1)) = value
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
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(value As String)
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

    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim r As Boolean
            ' When the inner check fails, its error text is copied for the ErrorText attribute and
            ' False is returned; when it passes, the result is True.
            r = mData.IsValid
            If Not r Then
                mErrorDescription = mData.Attributes(SAFOErrorText)
                Return False
            ElseIf mData.EOF Then
                Return True
            Else
                Return r
            End If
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

    Private Sub ISAFObject_let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' DefaultFieldList, ErrorText, Browsable and Updateable are answered here, and every other
    ''' attribute is read from the inner object.
    ''' </summary>
    Private Property [ISAFObject_Attributes](index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim p As ISAFParams
            Select Case index
                Case SAFODefaultFieldList
                    ' A fresh parameter object is built on each read. It names ID as the clustered
                    ' and primary key and defines one index whose Field_1 is IDWPTSDL3_15.
                    p = mSAFConnect.Parent.newISAFParams
                    ParamsValue(p, "Clustered") = "ID"
                    ParamsValue(p, "Primary") = "ID"
                    '' If we adding a dependent object
                    ParamsValue(p, "I_WPTSDL3_2_15_IDWPTSDL3_15", "Field_1") = "IDWPTSDL3_15"
                    ISAFObject_Attributes = p
                Case SAFOErrorText
                    ISAFObject_Attributes = mErrorDescription
                Case SAFOBrowsable
                    ' Reported as False no matter what the inner object holds; Updateable is
                    ' handled the same way.
                    ISAFObject_Attributes = False
                Case SAFOUpdateable
                    ISAFObject_Attributes = False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' Applies the same reference-versus-value split as the Field setter. No attribute is
            ' handled locally here, so setting ErrorText changes the inner object, not
            ' mErrorDescription.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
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
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' The inner object exists only after the first assignment here. Later assignments
            ' replace mSAFConnect but leave the inner object, and the connection already passed to
            ' it, unchanged.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The parent must be set before InitFields, because InitFields needs the inner
                ' object to exist.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(value As ISAFObject)
            ' Kept only for the Parent getter; nothing else in the class reads it.
            mParent = value
        End Set
    End Property

End Class
