' Exposes one record-set type to COM clients by wrapping an inner ISAFObject obtained from the
' connection and forwarding most interface members to it. Assigning SAFConnect creates that inner
' object and defines its fields, so it must happen before any other member is used. Execute
' handles two named actions locally and forwards every other name. UpdateTableStruc moves the old
' DocDate and Amount values into V4 and V5 through a temporary table in two calls: "Update_Table"
' copies the values out, and "Update_View" writes them back and drops the table. Option Compare
' Text makes the string comparisons on action names case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None suppresses the automatic class interface, so COM clients see ISAFObject
''' as the default interface and create the object by the ProgId.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("WPTaxReturnL6T4_NET.WPTaxReturnL6T4")> _
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
Public Class WPTaxReturnL6T4
Implements ISAFObject

    ''' <summary>
    ''' Connection used for every SQL statement and option read; set only through the SAFConnect
    ''' property.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the rows, fields and attributes. It stays Nothing until SAFConnect
    ''' is first assigned, so every forwarding member depends on that assignment.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when validation fails and returned through the ErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' The migration runs only when the stored LastStrucChange is nonzero and below 38673: a value
    ''' of 0 skips it, and 38000 lets it run. The two actions are meant to be called in order, copy
    ''' first and restore later, and the call is forwarded to the inner object in every case.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        Dim dblLastStrucChange As Integer

        ' The option defaults to 0 when absent, which makes the condition below false and skips
        ' the migration.
        dblLastStrucChange = CType(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False), Integer)

        If dblLastStrucChange <> 0 And dblLastStrucChange < 38673 Then
            If CStr(ParamsValue(pParams, "Action")) = "Update_Table" Then
                ' The copy proceeds only when RunQuery reports success for a select of the old
                ' DocDate and Amount columns.
                If RunQuery(mSAFConnect, "SELECT DocDate, Amount FROM WPTaxReturnL6T4") Then
                    ' An existing temporary table is emptied rather than recreated, so a repeated
                    ' run does not duplicate rows.
                    If ExistsTable(mSAFConnect, "tmpWPTaxReturnL6T4") Then
                        mSAFConnect.ExecuteSQL("DELETE FROM tmpWPTaxReturnL6T4")
                    Else
                        mSAFConnect.ExecuteSQL("CREATE TABLE tmpWPTaxReturnL6T4 (ID int, DocDate datetime, Amount float)")
                    End If
                    ' ID is copied along with the values so that Update_View can join each saved
                    ' row back to its record.
                    mSAFConnect.ExecuteSQL("INSERT INTO tmpWPTaxReturnL6T4 (ID, DocDate, Amount) SELECT ID, DocDate, Amount FROM WPTaxReturnL6T4")
                End If


            ElseIf CStr(ParamsValue(pParams, "Action")) = "Update_View" Then
                If ExistsTable(mSAFConnect, "tmpWPTaxReturnL6T4") Then
                    ' Joins on ID and writes the saved date into V4 and the saved amount into V5.
                    ' Records with no saved row are left unchanged.
                    mSAFConnect.ExecuteSQL("UPDATE R  SET V4=T.DocDate, V5=T.Amount from WPTaxReturnL6T4 R, tmpWPTaxReturnL6T4 T WHERE R.ID=T.ID", SQLExecuteEnum.sqlExecDirect)
                    ' The OBJECT_ID guard keeps the drop from failing if the table is already
                    ' gone.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpWPTaxReturnL6T4', N'U') IS NOT NULL DROP TABLE tmpWPTaxReturnL6T4")
                End If
            End If
        End If

        ' The local steps above always run before the inner object's own handling of the same
        ' call.
        mData.Execute("UpdateTableStruc", pParams, 0)
    End Function

    ''' <summary>
    ''' Recalculates reference fields only for the first ID in the parameters. For example, ID 42
    ''' produces the filter "ID=42". Without an ID nothing is recalculated.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)

        If ParamsCount(pParams, "ID") >= 1 Then
            CalculateRefFields(mSAFConnect, Me.SAFType, "ID=" & CStr(ParamsValue(pParams, "ID", "1")))
        End If
    End Function


#Region "Interface Implementation"

    ''' <summary>
    ''' When no parameters are passed, a new set is created, and a nonzero pID is stored as ID index
    ''' "1" so that AfterUpdate finds it. When the caller supplies parameters, pID is ignored.
    ''' Forwarded calls always pass 0 because any ID already travels in the parameters.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "UpdateTableStruc" : Return UpdateTableStruc(params)
            Case Else : Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Called once, from the first SAFConnect assignment. It clears the inner field list and
    ''' rebuilds it in a fixed order, ID first.
    ''' </summary>
    Private Sub InitFields()

        Dim Fields As ISAFFields
        Dim f As ISAFField

        Fields = mData.Fields
        Fields.Clear()

        'Polje ID
        f = Fields.newField
        ' ID may not be changed or cleared by the framework, and it carries index type 2.
        With f
            .Name = "ID"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.DoNotChange) = True
            .Attributes(ISAFFieldAttributeEnum.DoNotClear) = True
            .IndexType = 2
        End With
        Fields.Add(f)

        'Polje system flags
        f = Fields.newField
        With f
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.Logic
            .Attributes(ISAFFieldAttributeEnum.DoNotClear) = True
        End With
        Fields.Add(f)

        ' V1 and V2 are read-only text of 127 characters. V3 to V5REF are editable view fields.
        f = Fields.newField
        With f
            .Name = "V1"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.View) = True
        End With
        Fields.Add(f)

        f = Fields.newField
        With f
            .Name = "V2"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.View) = True
        End With
        Fields.Add(f)

        f = Fields.newField
        With f
            .Name = "V3"
            .FType = SAFDataType.Number
            .Attributes(ISAFFieldAttributeEnum.View) = True
        End With
        Fields.Add(f)

        ' V4 (date) and V5 (number) are the targets that UpdateTableStruc fills from the old
        ' DocDate and Amount.
        f = Fields.newField
        With f
            .Name = "V4"
            .FType = SAFDataType.Date
            .Attributes(ISAFFieldAttributeEnum.View) = True
        End With
        Fields.Add(f)

        f = Fields.newField
        With f
            .Name = "V5"
            .FType = SAFDataType.Number
            .Attributes(ISAFFieldAttributeEnum.View) = True
        End With
        Fields.Add(f)


        f = Fields.newField
        With f
            .Name = "V5REF"
            .FType = SAFDataType.Number
            .Attributes(ISAFFieldAttributeEnum.View) = True
        End With
        Fields.Add(f)

        ' Selects every column of the table. Only the fields defined above are declared on the
        ' object.
        Me.mData.Query = "SELECT * FROM WPTAXRETURNL6T4"

    End Sub

    ''' <summary>
    ''' AfterUpdate also passes this name to CalculateRefFields.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "WPTaxReturnL6T4"
        End Get
    End Property
    ''' <summary>
    ''' Init and the navigation, editing and query members below pass straight through to the inner
    ''' object and return its result unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function
    Private Function AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Dim RetVal As Boolean
        RetVal = mData.AddNew()
        Return RetVal
    End Function
    Private Function Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim RetVal As Boolean
        RetVal = mData.Update()
        Return RetVal
    End Function
    Private Function CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    Private Function Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    Private Function LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    Private Function PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    Private Function NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function
    Private ReadOnly Property Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfdForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routes through the Field setter so that both entry points follow the same dispatch.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned by reference. Strings and value types go
            ' through let_Field, with dotted names handled below.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            Else
                ' The name is split at the first dot. "A.B" sets field "B" on sub-object "A", and
                ' "A.B.C" passes "B.C" to sub-object "A", which splits it again. Sub-object
                ' creation is enabled on the inner object first.
                If InStr(1, pIndex, ".") > 0 Then
                    'Composite field
                    mData.let_Attributes(ISAFObjectAttributeEnum.AllowCreateSubObjects, True)
                    Dim index As Integer
                    index = InStr(1, pIndex, ".")
                    Dim ob As ISAFObject
                    ob = mData.Field(Left(pIndex, index - 1))
                    ob.Field(Mid$(pIndex, index + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property
    Private Property Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' A failed check copies the inner error text into mErrorDescription. When the check passes,
    ''' the result is True whether or not the record set is at EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim RetVal As Boolean
            RetVal = mData.IsValid
            If Not RetVal Then
                mErrorDescription = CType(mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription), String)
                Return False
            Else
                If mData.EOF Then
                    Return True
                Else
                    Return RetVal
                End If
            End If
        End Get
    End Property
    Private Property Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    Private Sub let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' Five indexes are answered locally. DataBaseClustered returns new parameters naming ID as
    ''' both clustered and primary key, ErrorDescription returns the saved text, ReadOnly and
    ''' DoNotSave are False, and DataBaseLocalTableName is 3128. The setter forwards every index, so
    ''' setting one of these five does not change what the getter returns.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.DataBaseClustered
                    Dim params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    Return params
                Case ISAFObjectAttributeEnum.ErrorDescription : Return mErrorDescription
                Case ISAFObjectAttributeEnum.ReadOnly : Return False
                Case ISAFObjectAttributeEnum.DoNotSave : Return False
                Case ISAFObjectAttributeEnum.DataBaseLocalTableName : Return 3128
                Case Else : Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: objects other than strings by reference,
            ' everything else through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    Private Property Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
    ''' <summary>
    ''' Only the first assignment creates the inner object, links it back to this object, gives it
    ''' the connection and defines the fields. Later assignments replace only mSAFConnect, and the
    ''' inner object keeps its first connection.
    ''' </summary>
    Private Property SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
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
    ''' Stored here only and not passed to the inner object, whose Parent is this wrapper.
    ''' </summary>
    Private Property Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

#End Region

End Class
