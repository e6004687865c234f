' Wraps a generic ISAFObject implementation obtained from the connection and exposes it to COM
' under its own type name, forwarding almost every interface member to that inner object.
' Assigning SAFConnect creates the inner object once, makes this class its parent and defines the
' table's fields and query, so it must happen before any other member is used. Execute intercepts
' two actions: UpdateTableStruc, which seeds year rows into an empty table before delegating, and
' AfterUpdate, which recalculates reference fields for one record. Attributes overrides a few
' object-level answers and passes the rest through. Option Compare Text makes every string
' comparison here case-insensitive, including action and method names.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' object only through ISAFObject, and they can create it late-bound by the ProgId.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("WPTaxReturnL7T1_NET.WPTaxReturnL7T1")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WPTaxReturnL7T1
    Implements ISAFObject

#Region " OBJETOS "
    ''' <summary>
    ''' Set only through the SAFConnect property; used to run SQL, to create parameter sets and to
    ''' obtain the inner object.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work; it stays Nothing until SAFConnect is first assigned,
    ''' so members called before that fail on a null reference.
    ''' </summary>
    Private mData As ISAFObject


    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts empty and is returned when the ErrorDescription attribute is requested.
    ''' </summary>
    Private mErrorDescription As String = ""

#End Region

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Runs the seeding insert only when Action is "Update_View", in any letter case, then always
    ''' hands the call to the inner object.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        UpdateTableStruc = Nothing

        With pParams
            If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then
                ' The count(*)=0 guard makes the insert run only on an empty table: an empty table
                ' gets six rows with YearNum 1994 to 1999, and a table with at least one row gets
                ' none, so repeated calls add no duplicates.
                mSAFConnect.ExecuteSQL("insert into WPTaxReturnL7T1(YearNum)
select Y.n
from (select 1994 as n union select 1995 union select 1996 union select 1997 union select 1998 union select 1999) Y
where (select count(*) from WPTaxReturnL7T1)=0", SQLExecuteEnum.ExecBatch)
            End If
            ' Calls mData directly rather than this object's Execute, so the call is not
            ' intercepted again and cannot recurse into this method.
            mData.Execute("UpdateTableStruc", pParams)
        End With
    End Function

    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        AfterUpdate = Nothing

        With pParams
            ' Does nothing unless at least one ID parameter is present; only the first ID value is
            ' used.
            If SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
                ' Builds a filter such as "ID=5" from ID value 5 and passes this object's type
                ' name so the reference fields of that record are recalculated.
                SAFServFunctions.CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")))
            End If
        End With
    End Function

    ''' <summary>
    ''' Names other than the two handled below fall through to the inner object unchanged.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        'Validamos los parametros
        If (params Is Nothing) Then
            ' params is ByRef, so the newly created parameter set is also returned to the caller.
            params = mSAFConnect.Parent.newISAFParams

            ' For an Integer, Nothing means 0, so a pID of 0 is treated as absent and no ID is
            ' stored; pID 7 stores 7 as the first ID value.
            If pID <> Nothing Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "UpdateTableStruc" : Return UpdateTableStruc(params)
        End Select

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Rebuilds the field list from scratch; it is called only once, from the SAFConnect setter,
    ''' after mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim pFields As ISAFFields = mData.Fields
        Dim pField As ISAFField

        pFields.Clear()

        pField = pFields.newField

        With pField
            ' ID is required and read-only, with a nonclustered index defined at field level.
            .Name = "ID" : .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
            .IndexType = IndexTypeEnum.NonClustered
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "SYS_FLAGS" : .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            ' Each currency amount has a matching field with a REF suffix, and all of them are
            ' open to data entry.
            .Name = "DIVIDEND" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "DIVIDENDREF" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "FUNDEMISSION" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "FUNDEMISSIONREF" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "INCOMETAX" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "INCOMETAXREF" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "NETPROFIT" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "NETPROFITREF" : .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        pField = pFields.newField

        With pField
            .Name = "YEARNUM" : .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFFieldDataEntry) = True
        End With

        pFields.Add(pField)

        ' Selects every column; the field list above describes the expected columns.
        mData.Query = "SELECT * FROM WPTAXRETURNL7T1"
    End Sub

    ''' <summary>
    ''' Also used by AfterUpdate to tell CalculateRefFields which object type to recalculate.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPTaxReturnL7T1"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim pResult As Boolean = mData.AddNew
        Return pResult
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim pResult As Boolean = mData.Update
        Return pResult
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation, paging and record-editing members from here on forward to the inner object and
    ''' return its result unchanged.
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

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindAllDirection) As Boolean Implements ISAFObject.Find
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
    ''' Routes through the Field setter so both entry points follow the same assignment rules.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned as references; strings and value
            ' types go through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                With mData
                    ' A dotted index names a field of a linked object: for "Link.Name", pos is 5,
                    ' Left gives "Link" and Mid gives "Name", so the value is written to Name on
                    ' the object held in Link.
                    If InStr(1, pIndex, ".") > 0 Then
                        ' Sets the combined link-property and read-only flag on the inner object
                        ' before the write is forwarded to the linked object.
                        mData.let_Attributes(ISAFObjectAttributeEnum.SAFFieldLinkProperty Or ISAFObjectAttributeEnum.SAFFieldReadOnly, True)
                        Dim pos As Integer = InStr(1, pIndex, ".")
                        Dim pObject As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                        pObject.Field(Mid(pIndex, pos + 1)) = value
                    Else
                        mData.let_Field(pIndex, value)
                    End If
                End With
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
            ' A few object-level attributes are answered here and override the inner object; all
            ' others are read from mData.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectClusterIndexes
                    ' A new parameter set is built on each request, naming ID as both the
                    ' clustered and the primary index.
                    Dim pClusters As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(pClusters, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(pClusters, "Primary") = "ID"
                    Return pClusters
                Case ISAFObjectAttributeEnum.SAFObjectErrorDescription : Return mErrorDescription
                ' Reports data entry and adding new records as not allowed, whatever the inner
                ' object would say.
                Case ISAFObjectAttributeEnum.SAFObjectHasDataEntry : Return False
                Case ISAFObjectAttributeEnum.SAFObjectIsAddNewAllowed : Return False
                ' Returns a fixed value instead of asking the inner object.
                Case ISAFObjectAttributeEnum.SAFObjectToFile : Return 3128
                Case Else : Return mData.Attributes(index)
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
            ' Each assignment replaces the stored connection, but the inner object is created and
            ' given a connection only on the first one.
            mSAFConnect = value

            If mData Is Nothing Then
                ' The inner object gets its parent before its connection, and InitFields runs last
                ' because it writes into mData's field list.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Only stored and returned; nothing else in this class reads it.
            mParent = value
        End Set
    End Property

End Class
