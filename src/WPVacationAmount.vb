' Exposes the WPVACATIONAMOUNT table to COM callers as a data object that wraps a generic
' ISAFObject implementation obtained from the connection and forwards nearly every interface call
' to it. Assigning SAFConnect creates that inner object, points its Parent back at this wrapper
' and builds the field layout, so that assignment has to come before any other call. A few members
' add behaviour on top of the forwarding: Execute fills in default parameters, the Field setter
' resolves dotted names into linked objects, IsValid captures the inner error text that Attributes
' later returns, and Attributes answers some indexes itself, including an index layout.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ParserFunctions
Imports Mellaria.SAF.ww32
Imports VB = Microsoft.VisualBasic
Imports Mellaria.SAF.SAFParamsTypeLib

<ProgId("WPVacationAmount_NET.WPVacationAmount")>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class WPVacationAmount
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied by the host; Execute and the index-layout attribute call its Parent to
    ''' create parameter sets, so both fail until SAFConnect has been assigned.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work; it is created once, on the first SAFConnect
    ''' assignment, and every forwarding member below dereferences it without a null check.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent reported to callers of this wrapper; it is independent of mData.Parent, which always
    ''' points at this instance.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the inner object's error text from the last failed IsValid check, so that Attributes
    ''' can hand it back later; it is not cleared when a later check succeeds.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Only builds a parameter set when the caller passed none; caller-supplied params are
    ''' forwarded untouched, and pID is then ignored even when nonzero.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef [params] As ISAFParams = Nothing,
                              Optional pID As Integer = 0) As Object Implements ISAFObject.Execute

        '-> Set services parameters
        If [params] Is Nothing Then
            [params] = mSAFConnect.Parent.newISAFParams()

            '-> If exists the ID, set it
            If pID Then
                ' VB converts pID to Boolean, so any nonzero value counts; a pID of 0 leaves the
                ' new parameter set without an ID entry.
                SAFServFunctions.ParamsValue([params], "ID", "1") = pID
            End If
        End If

        ' The Select has only a Case Else, so every command name, known or not, goes straight to
        ' the inner object along with the parameters.
        Select Case name
            Case Else
                ISAFObject_Execute = mData.Execute(name, [params])
        End Select
    End Function


    ''' <summary>
    ''' Rebuilds the column list of the inner object from scratch and then sets its base query; it
    ''' must run after mData exists, and the ID column and index names here have to stay in step
    ''' with the index layout returned by Attributes.
    ''' </summary>
    Private Sub InitFields()
        Dim newFields As ISAFFields
        Dim newField As ISAFField

        newFields = mData.Fields

        '-> Limpia los campos existentes
        newFields.Clear()


        ' ID is the only column marked as the main index, matching the "Primary" and "Clustered"
        ' entries in the index layout.
        newField = newFields.newField()
        With newField
            .name = "ID"
            .FType = 4
            .Attributes(2) = True
            .Attributes(3) = True
            .IndexType = IndexTypeEnum.Main
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "SYS_FLAGS"
            .FType = 3
            .Attributes(3) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "AMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "AMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "AMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "BEGINDATE"
            .FType = 8
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "DAYAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "DAYAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "DAYAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "DAYCOUNT"
            .FType = 20
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "ENDDATE"
            .FType = 8
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "HOLIDAYCOUNT"
            .FType = 3
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "METHOD"
            .FType = 10
            .Size = 127
            .Attributes(1) = True
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "MISSED"
            .FType = 20
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "VACATIONAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "VACATIONAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "VACATIONAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "VACATIONDAYS"
            .FType = 20
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "VACATIONEXCEPTION"
            .FType = 20
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "WORKDAYS"
            .FType = 20
            .Attributes(5) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        ' Each foreign-key column is flagged the same way and placed in the Secondary1 index; each
        ' one has a matching named entry in the index layout built by Attributes.
        With newField
            .name = "IDWPVACATIONROW"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = IndexTypeEnum.Secondary1
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "IDWRPERSONDISABILITY"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = IndexTypeEnum.Secondary1
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "IDWRPERSONVACATION"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = IndexTypeEnum.Secondary1
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "IDWRPAYACCOUNT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = IndexTypeEnum.Secondary1
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        ' IDSAFUSER gets no IndexType here and no entry in the index layout, unlike the other
        ' foreign-key columns.
        With newField
            .name = "IDSAFUSER"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "IDWRPERSON"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = IndexTypeEnum.Secondary1
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "IDWPVACATION"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = IndexTypeEnum.Secondary1
        End With
        newFields.Add(newField)

        ' Link columns of type 1000 each pair with a foreign-key column: LinkObject names the
        ' target object, LinkQuery holds an "ID=<?>" placeholder, and LinkProperty maps the
        ' target's ID onto the local column named in value, here IDWPVACATIONROW.
        newField = newFields.newField()
        With newField
            .name = "WPVACATIONROW"
            .FType = 1000
            .LinkObject = "WPVACATIONROW"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .value = "IDWPVACATIONROW"
            End With
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "WRPERSONDISABILITY"
            .FType = 1000
            .LinkObject = "WRPERSONDISABILITY"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .value = "IDWRPERSONDISABILITY"
            End With
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "WRPERSONVACATION"
            .FType = 1000
            .LinkObject = "WRPERSONVACATION"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .value = "IDWRPERSONVACATION"
            End With
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "WRPAYACCOUNT"
            .FType = 1000
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .value = "IDWRPAYACCOUNT"
            End With
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "SAFUSER"
            .FType = 1000
            .LinkObject = "SAFUSER"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .value = "IDSAFUSER"
            End With
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "WRPERSON"
            .FType = 1000
            .LinkObject = "WRPERSON"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .value = "IDWRPERSON"
            End With
        End With
        newFields.Add(newField)

        newField = newFields.newField()
        With newField
            .name = "WPVACATION"
            .FType = 1000
            .LinkObject = "WPVACATION"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .value = "IDWPVACATION"
            End With
        End With
        newFields.Add(newField)
        ' Set only after all fields exist, so the inner object reads the full table once it is
        ' initialised; a later assignment through the Query property replaces this text.
        mData.Query = "SELECT * FROM WPVACATIONAMOUNT"
    End Sub


    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            Return "WPVacationAmount"
        End Get
    End Property


    ''' <summary>
    ''' Forwards to the inner object, so SAFConnect must already be set or mData is Nothing here.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' AddNew and Update pass the inner object's Boolean result through unchanged; no validation or
    ''' defaulting happens at this level.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim result As Boolean

        result = mData.AddNew()
        ISAFObject_AddNew = result
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim result As Boolean

        result = mData.Update
        ISAFObject_Update = result
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' The navigation members below simply forward, so record position and BOF/EOF state live
    ''' entirely in mData.
    ''' </summary>
    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFirstEq) As Boolean Implements ISAFObject.Find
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

    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub


    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Non-string reference values, such as linked objects, are passed to the inner Field
            ' property; strings and value types take one of the two branches below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf (InStr(1, pIndex, ".") > 0) Then
                mData.let_Attributes(ISAFObjectAttributeEnum.HasReferences, True)
                Dim pos As Integer
                pos = InStr(1, pIndex, ".")
                Dim pob As ISAFObject
                ' Assumes the field before the dot holds an ISAFObject; the value is written on
                ' that linked object, not on this record.
                pob = mData.Field(Left(pIndex, pos - 1))
                pob.Field(Mid(pIndex, pos + 1)) = value
            Else
                ' Plain names with simple values go through let_Field, the by-value path of the
                ' inner interface.
                mData.let_Field(pIndex, value)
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

    ''' <summary>
    ''' An invalid inner record returns False and copies its ErrorDescription attribute into
    ''' mErrorDescription; otherwise the result is True, whether or not the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret As Boolean

            ret = mData.IsValid
            If Not ret Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription)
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

    Private Sub ISAFObject_let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Three indexes are answered locally and never reach the inner object: 55 builds an
            ' index layout, 37 returns the stored error text, and 3 and 6 always read as False.
            ' All other indexes are forwarded.
            Select Case index
                Case 55
                    Dim params As ISAFParams

                    '-> Set services parameters
                    params = mSAFConnect.Parent.newISAFParams()
                    ' Clustered and Primary both name ID. Each secondary entry pairs an index name
                    ' with its single Field_1 column, and the index names are used exactly as
                    ' written.
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationAmount_IDWPVACATIONROW", "Field_1") = "IDWPVACATIONROW"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationAmount_IDWRPERSONDISABILI", "Field_1") = "IDWRPERSONDISABILITY"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationAmount_IDWRPERSONVACATION", "Field_1") = "IDWRPERSONVACATION"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationAmount_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationAmount_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    SAFServFunctions.ParamsValue(params, "I_WPVacationAmount_IDWPVACATION", "Field_1") = "IDWPVACATION"
                    ISAFObject_Attributes = params
                    Exit Property

                Case 37
                    ' Returns whatever the last failed IsValid stored, or an empty string if no
                    ' check has failed yet.
                    ISAFObject_Attributes = mErrorDescription
                Case 3, 6
                    ISAFObject_Attributes = False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' Same split as the Field setter: non-string references use the property set, and
            ' everything else goes through let_Attributes. Writes to indexes 55, 37, 3 or 6 reach
            ' the inner object even though reads of those indexes are answered here.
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
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates the inner object. Later assignments replace mSAFConnect
    ''' but leave mData bound to the connection it was given at creation.
    ''' </summary>
    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value

            If mData Is Nothing Then
                ' The order matters: Parent and SAFConnect are set on the inner object before
                ' InitFields, because InitFields reads mData.Fields and sets the query on the
                ' fully wired object.
                mData = mSAFConnect.GetISAFObjectImpl()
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
            ' Only stored locally; the inner object keeps this wrapper as its own parent.
            mParent = value
        End Set
    End Property
End Class
