' Option Compare Text makes string comparisons case-insensitive, including the action names and
' the Select Case in Execute. The class is a COM-visible business object that wraps a generic SAF
' object (mData) taken from the connection. It passes almost every ISAFObject member through to
' mData, while defining its own field layout, member-query attributes, access rights and
' validation-error capture. SAFConnect must be set before anything else, because that setter
' creates mData, links it back to this object and builds its fields. Execute sends "AfterUpdate"
' and "UpdateTableStruc" to local handlers and forwards every other command to mData.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum


''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients that create the
''' object through the ProgId see ISAFObject as its default interface.
''' </summary>
<ComVisible(True)>
<ProgId("WPTaxReturnL7T4_NET.WPTaxReturnL7T4")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class WPTaxReturnL7T4

    Implements ISAFObject
    ''' <summary>
    ''' Set only through the SAFConnect property; most members read it through mData, so they fail
    ''' until it is assigned.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that does the actual data work; created once, on the first SAFConnect
    ''' assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only; mData's own Parent is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last message captured by IsValid, exposed through the dbObjValidationError attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Migrates the backing table through temporary tables when the stored LastStrucChange option
    ''' is nonzero and below 38673, then always forwards the same params to mData's own
    ''' UpdateTableStruc. The "Action" parameter picks the stage: Update_Table saves existing rows
    ''' into tmpWPTaxReturnL7T4 and drops the table, and Update_View refills the table from
    ''' tmpWPTaxReturnL7T3.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        Dim c As Integer

        Dim out As Object = Nothing

        c = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        ' GetOption is given 0 as its default, so a missing option reads as 0 and no migration
        ' runs.
        If (c <> 0) And (c < 38673) Then

            If ParamsValue(pParams, "Action") = "Update_Table" Then
                If ExistsTable(mSAFConnect, "tmpWPTaxReturnL7T4") Then
                    ' An existing temp table is emptied instead of recreated, so rerunning
                    ' Update_Table does not pile up duplicate rows.
                    mSAFConnect.ExecuteSQL("DELETE FROM tmpWPTaxReturnL7T4", NoCountNoLock)
                Else
                    mSAFConnect.ExecuteSQL("CREATE TABLE tmpWPTaxReturnL7T4 (V1 nvarchar(255), V2 nvarchar(255), V3 nvarchar(255), V4 money, V5 datetime, V6 int, V7 int)", NoCountNoLock)
                End If
                If ExistsTable(mSAFConnect, "WPTaxReturnL7T4") Then
                    ' When the probe that selects V6 and V7 returns true, all seven columns are
                    ' copied. Otherwise only V1, V2 and V5 are carried over, V3 becomes '' and V4,
                    ' V6 and V7 become 0.
                    If RunQuery(mSAFConnect, "SELECT TOP 1 V6, V7 FROM WPTaxReturnL7T4") Then
                        mSAFConnect.ExecuteSQL("INSERT INTO tmpWPTaxReturnL7T4 (V1, V2, V3, V4, V5, V6, V7) SELECT V1, V2, V3, V4, V5, V6, V7 FROM WPTaxReturnL7T4", Normal)
                    Else
                        mSAFConnect.ExecuteSQL("INSERT INTO tmpWPTaxReturnL7T4 (V1, V2, V3, V4, V5, V6, V7) SELECT V1, V2, '', 0, V5, 0, 0 FROM WPTaxReturnL7T4", Normal)
                    End If
                    ' After the drop, the saved rows exist only in tmpWPTaxReturnL7T4.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'WPTaxReturnL7T4', N'U') IS NOT NULL DROP TABLE WPTaxReturnL7T4", NoCountNoLock)
                End If

            ElseIf ParamsValue(pParams, "Action") = "Update_View" Then
                If ExistsTable(mSAFConnect, "tmpWPTaxReturnL7T3") Then
                    ' Columns map by position: the temp table's V1, V2 and V3 go to V1, V2 and V3,
                    ' DocDate goes to V4 and Amount goes to V5.
                    mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnL7T4 (V1, V2, V3, V4, V5) SELECT V1, V2, V3, DocDate, Amount FROM tmpWPTaxReturnL7T3", NoCountNoLock)
                    ' Dropping the source makes a second Update_View find no temp table, so it
                    ' does nothing.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpWPTaxReturnL7T3', N'U') IS NOT NULL DROP TABLE tmpWPTaxReturnL7T3", NoCountNoLock)
                End If
            End If
        End If

        ' Runs whether or not a migration stage matched; its return value is discarded.
        mData.Execute("UpdateTableStruc", pParams, 0)

        ' out is never assigned, so callers always get Nothing.
        Return out

    End Function

    ''' <summary>
    ''' Recalculates reference fields for one record when at least one "ID" parameter is present,
    ''' using the first ID value as a filter. For example, an ID of 42 gives the condition "ID=42".
    ''' With no ID the method does nothing and returns Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object

        Dim out As Object = Nothing

        If ParamsCount(pParams, "ID") >= 1 Then
            CalculateRefFields(mSAFConnect, Me.ISAFObject_SAFType, "ID=" & ParamsValue(pParams, "ID", "1"))
        End If

        Return out

    End Function

    ''' <summary>
    ''' When no params are passed, a fresh set is created, and pID is stored as the first "ID" value
    ''' only if it is nonzero. Because params is ByRef, the created set replaces the caller's
    ''' Nothing.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The match ignores case, so "afterupdate" reaches AfterUpdate. Unmatched names go to
        ' mData with pID 0, since any ID is already inside params.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

#Region "ISAFObject Methods"

    ''' <summary>
    ''' Rebuilds mData's field list from scratch: ID is an auto-increment primary key, SYS_FLAGS is
    ''' an updatable byte, and V1 through V5REF are required values. Trimmed 127-character text is
    ''' used for V1 and V2, currency for V3, V5 and V5REF, and decimal for V4.
    ''' </summary>
    Private Sub InitFields()
        Dim wFld As ISAFField
        Dim wFields As ISAFFields = mData.Fields

        ' Clearing first keeps the list from doubling if this routine runs again.
        wFields.Clear()

        wFld = wFields.newField
        With wFld
            .Name = "ID"
            .FType = SAFLongInteger
            .Attributes(dbFldAutoIncrField) = True
            .Attributes(dbFldUpdatableField) = True
            .IndexType = PrimaryIndex
        End With
        wFields.Add(wFld)

        wFld = wFields.newField
        With wFld
            .Name = "SYS_FLAGS"
            .FType = SAFByte
            .Attributes(dbFldUpdatableField) = True
        End With
        wFields.Add(wFld)

        wFld = wFields.newField
        With wFld
            .Name = "V1"
            .FType = SAFChar
            .Size = 127
            .Attributes(dbFldTrimmed) = True
            .Attributes(dbFldRequired) = True
        End With
        wFields.Add(wFld)

        wFld = wFields.newField
        With wFld
            .Name = "V2"
            .FType = SAFChar
            .Size = 127
            .Attributes(dbFldTrimmed) = True
            .Attributes(dbFldRequired) = True
        End With
        wFields.Add(wFld)

        wFld = wFields.newField
        With wFld
            .Name = "V3"
            .FType = SAFCurrency
            .Attributes(dbFldRequired) = True
        End With
        wFields.Add(wFld)

        wFld = wFields.newField
        With wFld
            .Name = "V4"
            .FType = SAFDecimal
            .Attributes(dbFldRequired) = True
        End With
        wFields.Add(wFld)

        wFld = wFields.newField
        With wFld
            .Name = "V5"
            .FType = SAFCurrency
            .Attributes(dbFldRequired) = True
        End With
        wFields.Add(wFld)

        wFld = wFields.newField
        With wFld
            .Name = "V5REF"
            .FType = SAFCurrency
            .Attributes(dbFldRequired) = True
        End With
        wFields.Add(wFld)

        ' Base query that mData uses to load records, all columns of the table.
        mData.Query = "SELECT * FROM WPTAXRETURNL7T4"

    End Sub

    ''' <summary>
    ''' Fixed type name; AfterUpdate passes it when recalculating reference fields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPTaxReturnL7T4"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record, navigation and query members that follow pass straight to mData and
    ''' return its result unchanged.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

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

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True,
                                Optional ByVal deep As Boolean = False,
                                Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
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

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1,
                                Optional ByVal start As Object = Nothing,
                                Optional ByVal fields As Object = Nothing,
                                Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter reads from mData. The setter takes one of three routes: object references other
    ''' than strings are assigned directly, names containing a dot target a sub-object, and plain
    ''' values go through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The dirty flag is set on the outer object, because the value itself is written
                ' into the sub-object and would not otherwise mark this record as changed.
                mData.let_Attributes(dbObjDirty, True)
                ' For "Sub.Name" dotPos is 4, so Left gives "Sub" (the field holding the
                ' sub-object) and Mid from position 5 gives "Name".
                Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim subObject As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
                subObject.Field(Mid(pIndex, dotPos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Routes through the same setter, so the dotted-name handling also applies here.
    ''' </summary>
    Private Sub ISAFObject_let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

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
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Only a failed mData.IsValid yields False, and in that case the error text is copied into
    ''' mErrorDescription first. A successful check leaves the previous message in place rather than
    ''' clearing it.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim out As Boolean

            out = mData.IsValid()
            If Not out Then
                mErrorDescription = mData.Attributes(dbObjValidationError)
                Return False
            End If

            If mData.EOF Then
                Return True
            End If

            Return out
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark() = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers several attributes locally: a member query naming ID as both clustered
    ''' and primary key, the captured validation error, False for parent and membership, and fixed
    ''' access rights. All other attributes come from mData. The setter splits object references
    ''' from plain values the same way Field does.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim memberQuery As ISAFParams
            Select Case index
                Case dbObjMemberQuery
                    ' A new params set is built on every read, so changes made by a caller do not
                    ' affect later reads.
                    memberQuery = mSAFConnect.Parent.newISAFParams
                    ParamsValue(memberQuery, "Clustered") = "ID"
                    ParamsValue(memberQuery, "Primary") = "ID"
                    Return memberQuery
                Case dbObjValidationError
                    Return mErrorDescription
                Case dbObjHasParent
                    Return False
                Case dbObjIsMemberOf
                    Return False
                Case dbObjAccessRights
                    Return &HC38
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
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

    ''' <summary>
    ''' The first assignment creates mData, makes this wrapper its parent, hands it the connection
    ''' and builds its fields. Later assignments only replace mSAFConnect, and mData keeps the
    ''' connection it was first given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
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
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
#End Region

End Class
