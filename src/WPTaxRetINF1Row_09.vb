' Wraps one table of tax-return detail rows as a COM object behind ISAFObject and passes almost
' every call to an inner ISAFObject taken from the connection. Assigning SAFConnect is the
' required first step. It creates the inner object, makes this wrapper its parent and builds the
' field list and base query through InitFields. Until then, every member that touches mData would
' fail on a null reference. The wrapper adds its own handling only in Execute (default params), in
' the Field and Attributes setters (dotted paths, reference values) and in the Attributes getter
' (fixed answers for several indices).
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ComVisible(True)>
<ProgId("WPTaxRetINF1Row_09_NET.WPTaxRetINF1Row_09")>
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
Public Class WPTaxRetINF1Row_09
    Implements ISAFObject

    ''' <summary>
    ''' Set on every SAFConnect assignment and used by Execute and by attribute 55 to create new
    ''' params objects through its Parent.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that does the actual record work. It is created once, on the first SAFConnect
    ''' assignment, and later assignments keep the same instance.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Only stored and returned here; nothing in this class reads it for its own logic.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject


    ''' <summary>
    ''' Filled by IsValid from the inner object's attribute 37 when validation fails, and returned
    ''' by this object's own attribute 37.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Because params is ByRef, a params object created here is handed back to the caller, who can
    ''' read what the inner Execute wrote into it.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams

            ' The ID is added only when the caller passed no params. When params are supplied, pID
            ' is ignored even if it is nonzero.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If


        ' No command name is handled locally, so every name, in any letter case under Option
        ' Compare Text, goes to the inner Execute.
        Select Case name

        End Select

        ISAFObject_Execute = mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Called only from the SAFConnect setter, after mData exists and knows its parent. Clear runs
    ''' first, so calling it again rebuilds the list instead of adding duplicates.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()

            Dim f As SAFTypeLibNET.ISAFField

            ' ID is the only field given IndexType 2. The three foreign-key columns further down
            ' use IndexType 1.
            f = .newField()
            With f
                .Name = "ID"
                .FType = 4
                .Attributes(2) = True
                .Attributes(3) = True
                .IndexType = 2
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "SYS_FLAGS"
                .FType = 3
                .Attributes(3) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "C13010_VALISREGKOOD"
                .FType = 10
                .Size = 50
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "C13040_VALISAADRESS"
                .FType = 10
                .Size = 500
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "C13072_MVTSUMMA"
                .FType = 5
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "C13073_TMMAAR"
                .FType = 20
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "C13074_KPTMSUMMA"
                .FType = 5
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "V10"
                .FType = 5
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "V3"
                .FType = 10
                .Size = 127
                .Attributes(1) = True
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "V7"
                .FType = 10
                .Size = 3
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "V8"
                .FType = 5
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "V8REF"
                .FType = 5
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "V9"
                .FType = 5
                .Attributes(5) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "V9REF"
                .FType = 5
                .Attributes(5) = True
            End With
            .Add(f)

            ' These three key columns hold the values that the link fields below look up by ID.
            f = .newField()
            With f
                .Name = "IDWPTAXRETINF1_09"
                .FType = 4
                .Attributes(3) = True
                .Attributes(4) = True
                .IndexType = 1
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "IDGRCOMPANY"
                .FType = 4
                .Attributes(3) = True
                .Attributes(4) = True
                .IndexType = 1
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "IDWRPERSON"
                .FType = 4
                .Attributes(3) = True
                .Attributes(4) = True
                .IndexType = 1
            End With
            .Add(f)

            ' A link field with FType 1000. Its LinkProperty binds the target's ID to the column
            ' named in Value, so its query "ID=<?>" is filled from IDWPTAXRETINF1_09 for the
            ' current row.
            f = .newField()
            With f
                .Name = "WPTAXRETINF1_09"
                .FType = 1000
                .LinkObject = "WPTAXRETINF1_09"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTAXRETINF1_09"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "GRCOMPANY"
                .FType = 1000
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "WRPERSON"
                .FType = 1000
                .LinkObject = "WRPERSON"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(f)

            ' The base query is set after the field list. Query, Order and Filter can later be
            ' changed through the pass-through properties.
            mData.Query = "SELECT * FROM WPTAXRETINF1ROW_09"

        End With
    End Sub



    Private ReadOnly Property ISAFObject_SAFType As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WPTaxRetINF1Row_09"
        End Get
    End Property


    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function


    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function


    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function


    ''' <summary>
    ''' Each navigation and record member in this stretch returns the inner object's result
    ''' unchanged.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field property so that value-style assignments get the same dotted-path
    ''' handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned straight to the inner field and never take
            ' the dotted path, even if the name contains a dot.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' For a name such as "GRCOMPANY.X", the dot is found at position 10. Left(…, 9)
                ' gives "GRCOMPANY", whose value is cast to ISAFObject, and "X" is then set on
                ' that sub-object. Attribute 7 on the inner object is set to True before the
                ' sub-object is reached.
                mData.let_Attributes(7, True)
                ' Only the first dot splits the name, so any further dots stay in the name passed
                ' to the sub-object.
                Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim sub_obj As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, i - 1))
                sub_obj.Field(Mid$(pIndex, i + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the inner object reports itself invalid. In that case its attribute
    ''' 37 is copied to mErrorDescription, so reading attribute 37 afterwards gives the reason.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim res As Boolean
            res = mData.IsValid

            If Not res Then
                mErrorDescription = mData.Attributes(37)
                ISAFObject_IsValid = False
                Exit Property
            End If

            ' When the inner object is at EOF and reported valid, True is returned at once.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If

            ISAFObject_IsValid = res
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes property so that reference and value arguments are split the
    ''' same way as in the setter.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers indices 55, 37, 3 and 6 itself and sends every other index to the inner
    ''' object. The setter never intercepts any index.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim p As ISAFParams
            Select Case index
                ' A new params object is built on every read. It names ID as both clustered and
                ' primary key, plus three entries that each list one key column under "Field_1".
                Case 55
                    p = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(p, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(p, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(p, "I_WPTaxRetINF1Row_09_IDWPTAXRETINF1_0", "Field_1") = "IDWPTAXRETINF1_09"
                    SAFServFunctions.ParamsValue(p, "I_WPTaxRetINF1Row_09_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(p, "I_WPTaxRetINF1Row_09_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    ISAFObject_Attributes = p

                ' Returns the text saved by the last failed IsValid, or an empty string if none
                ' has failed yet.
                Case 37
                    ISAFObject_Attributes = mErrorDescription

                ' Indices 3 and 6 always read as False here, whatever the inner object holds. A
                ' value written to them still reaches the inner object.
                Case 3
                    ISAFObject_Attributes = False

                Case 6
                    ISAFObject_Attributes = False

                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings go through the Attributes property. Strings and value
            ' types go through let_Attributes, the same split as in the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The setter is where the object comes to life. Assigning a different connection later
    ''' replaces only mSAFConnect, while mData keeps the connection it was created with.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal rs As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = rs
            ' The Nothing check makes field setup run once, so reassigning the connection does not
            ' reset the inner object's fields or query.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on the inner object before InitFields, which then
                ' works on the fields of this fully wired object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever parent a caller assigns. It is separate from the inner object's Parent, which
    ''' always points back to this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

End Class
